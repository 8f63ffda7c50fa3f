<%@ WebService Language="vb" Class="Services.WSTalvatix" %>
