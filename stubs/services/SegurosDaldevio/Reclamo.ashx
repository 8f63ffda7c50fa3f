<%@ WebHandler Language="vb" Class="Services.SegurosDaldevioReclamo" %>
