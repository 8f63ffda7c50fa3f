<%@ WebService Language="vb" Class="Services.wsQualalia" %>
