<%@ WebService Language="VB" Class="WSPlan" %>
