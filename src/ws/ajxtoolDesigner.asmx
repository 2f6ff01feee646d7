<%@ WebService Language="VB" Class="ajxtoolDesigner" %>
