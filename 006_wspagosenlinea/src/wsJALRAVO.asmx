<%@ WebService Language="vb" Class="wspagosenlinea.wsJALRAVO" %>
