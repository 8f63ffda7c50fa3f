<%@ WebService Language="vb" Class="Services.Syvodex" %>
