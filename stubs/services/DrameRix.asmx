<%@ WebService Language="vb" Class="Services.DrameRix" %>
