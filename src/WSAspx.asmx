<%@ WebService Language="VB" Class="WSAspx" %>
