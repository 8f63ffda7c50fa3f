<%@ WebService Language="vb" Class="Services.Service_Transaction" %>
