<%@ WebService Language="vb" Class="Services.WSIUSIMIXCO" %>
