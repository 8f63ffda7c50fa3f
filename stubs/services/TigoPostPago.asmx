<%@ WebService Language="vb" Class="Services.TigoPostPago" %>
