<%@ WebHandler Language="vb" Class="Services.SegurosDaldevioCobro" %>
