<%@ WebService Language="vb" Class="Services.ServiciosTIGO" %>
