<%@ WebService Language="vb" Class="Services.Procedimientos" %>
