<%@ WebService Language="vb" Class="Services.DeclaraGuate" %>
