<%@ WebService Language="vb" Class="Services.Abastos" %>
