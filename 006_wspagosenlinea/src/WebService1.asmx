<%@ WebService Language="vb" Class="wspagosenlinea.PAGOSENLINEA" %>
