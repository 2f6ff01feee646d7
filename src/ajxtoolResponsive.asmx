<%@ WebService Language="VB" Class="ajxtoolResponsive" %>
