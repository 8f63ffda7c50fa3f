<%@ Page Language="vb" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Promoción de cumpleaños</title>
</head>
<body>
    <p>No fue posible activar el código promocional: no existe, ya no está vigente o hubo un error. Intente de nuevo más tarde.</p>
    <p><a href="index.aspx">Regresar</a></p>
</body>
</html>
