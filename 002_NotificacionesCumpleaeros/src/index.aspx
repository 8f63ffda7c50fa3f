<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="index.aspx.vb" Inherits="NotificacionesCumpleañeros.index" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Promoción de cumpleaños</title>
</head>
<body>
    <form id="form1" runat="server">
        <p>Código promocional: <asp:TextBox ID="txtCodigo" runat="server" MaxLength="20" /></p>
        <p><asp:Image ID="Image1" runat="server" AlternateText="Captcha" /></p>
        <p>Escriba el texto de la imagen: <asp:TextBox ID="txtCaptcha" runat="server" MaxLength="6" autocomplete="off" /></p>
        <p>
            <asp:Button ID="btnActivarPromocion" runat="server" Text="Activar promoción" />
            <asp:Button ID="btnSolicitaProducto" runat="server" Text="Activar y solicitar tarjeta" />
        </p>
    </form>
</body>
</html>
