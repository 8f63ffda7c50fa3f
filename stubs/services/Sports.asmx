<%@ WebService Language="vb" Class="Services.Sports" %>
