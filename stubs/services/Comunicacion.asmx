<%@ WebService Language="vb" Class="Services.Comunicacion" %>
