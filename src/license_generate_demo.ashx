<%@ WebHandler Language="VB" Class="license_generate_demo" %>
