<%@ WebService Language="vb" Class="Services.LORLETIX_mod" %>
