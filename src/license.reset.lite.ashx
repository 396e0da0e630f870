<%@ WebHandler Language="VB" Class="license_reset_lite" %>
