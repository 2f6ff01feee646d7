<%@ WebService Language="VB" Class="WSInvoxToPLAN" %>
