<%@ WebService Language="VB" Class="ajxtool" %>
