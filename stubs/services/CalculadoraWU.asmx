<%@ WebService Language="vb" Class="Services.CalculadoraWU" %>
