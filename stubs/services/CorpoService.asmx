<%@ WebService Language="vb" Class="Services.CorpoService" %>
