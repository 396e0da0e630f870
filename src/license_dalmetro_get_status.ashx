<%@ WebHandler Language="VB" Class="license_dalmetro_get_status" %>
