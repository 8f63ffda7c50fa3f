<%@ WebService Language="vb" Class="Services.ConsultaCalcomanias" %>
