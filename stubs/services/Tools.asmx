<%@ WebService Language="vb" Class="Services.Tools" %>
