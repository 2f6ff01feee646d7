<%@ WebService Language="VB" Class="WSagenda" %>
