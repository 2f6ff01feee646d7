<%@ WebService Language="VB" Class="ajxtooltnod" %>
