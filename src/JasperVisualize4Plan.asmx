<%@ WebService Language="VB" Class="JasperVisualize4Plan" %>
