<%@ WebHandler Language="vb" Class="Services.SegurosDaldevioAviso" %>
