<%@ WebHandler Language="vb" Class="Services.SegurosDaldevioNombre" %>
