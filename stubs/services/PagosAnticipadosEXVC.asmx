<%@ WebService Language="vb" Class="Services.PagosAnticipadosEXVC" %>
