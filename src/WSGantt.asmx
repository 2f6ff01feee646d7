<%@ WebService Language="VB" Class="WSGantt" %>
