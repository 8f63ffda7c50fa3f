<%@ WebService Language="vb" Class="Services.wsProcesaTrama" %>
