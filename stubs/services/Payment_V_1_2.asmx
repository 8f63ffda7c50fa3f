<%@ WebService Language="vb" Class="Services.Eldavel.Payment_V_1_2" %>
