<%@ WebService Language="vb" Class="Services.PagosTALLETRA" %>
