<%@ WebService Language="vb" Class="Services.PagoTercero" %>
