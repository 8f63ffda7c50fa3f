<%@ WebService Language="vb" Class="Services.wsUnionAldezo" %>
