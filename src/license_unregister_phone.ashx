<%@ WebHandler Language="VB" Class="license_unregister_phone" %>
