<%@ WebHandler Language="VB" Class="license_activate_new_trial" %>
