<%@ WebService Language="vb" Class="Services.BusServicios" %>
