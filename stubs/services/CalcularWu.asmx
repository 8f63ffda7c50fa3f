<%@ WebService Language="vb" Class="Services.CalcularWu" %>
