<%@ WebService Language="vb" Class="Services.GestorSMS" %>
