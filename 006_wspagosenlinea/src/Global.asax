<%@ Application Inherits="wspagosenlinea.Global" Language="vb" %>
