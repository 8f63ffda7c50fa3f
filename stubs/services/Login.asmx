<%@ WebService Language="vb" Class="Services.Eldavel.Login" %>
