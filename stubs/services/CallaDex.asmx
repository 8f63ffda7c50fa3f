<%@ WebService Language="vb" Class="Services.CallaDex" %>
