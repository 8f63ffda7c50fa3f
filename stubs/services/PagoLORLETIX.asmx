<%@ WebService Language="vb" Class="Services.PagoLORLETIX" %>
