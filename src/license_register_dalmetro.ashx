<%@ WebHandler Language="VB" Class="license_register_dalmetro" %>
