Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.IO
Imports TALLETRA.Escritorio.Contraseña
Imports TALLETRA.Escritorio.Contraseña.MODDECLAR
Imports System.Data.SqlClient
Imports NotificacionesCumpleañeros.Gestor.Notificaciones
Imports System.Web
Partial Class index
    Inherits System.Web.UI.Page

    ''' <summary> 
    ''' envio de email
    ''' </summary>
    ''' <remarks></remarks>
    Private envioEmail As New NotificacionesCumpleañeros.Gestor.Notificaciones.GestorSMS
    ''' <summary>
    ''' Nombre de la imagen
    ''' </summary>
    ''' <remarks></remarks>
    Dim imgName As String = ""
    ''' <summary>
    ''' Clase de números aleatorios
    ''' </summary>
    ''' <remarks></remarks>
    Private rand As New Random()
    Private Property VGAmbiente As String
    ''' <summary>
    ''' Carga inicial de la posición
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim UsergAgent As String = Request.ServerVariables("HTTP_USER_AGENT")

        Dim objAlphaNumericRegEx As New Regex("android|iphone|ipad|ipod|blackberry|symbianos", RegexOptions.IgnoreCase)

        Dim b As Boolean = objAlphaNumericRegEx.IsMatch(If(UsergAgent, ""))

        ' Only the first GET builds a captcha; on postbacks each button handler regenerates the
        ' image itself after an attempt, so the picture shown and the code kept in Session stay
        ' paired.
        If Not IsPostBack Then
            ' CreateCaptchaImage sets the imgName field as a side effect, so it must run before
            ' the ImageUrl below is built from that field.
            CreateCaptchaImage()
            Image1.ImageUrl = "~/captcha/" & imgName
            IngresaLog(System.DateTime.Now & " Crea Captcha index")
        End If
    End Sub

    ''' <summary>
    ''' Crea la imagen con un texto aleatorio
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateCaptchaImage()
        Dim objAlphaNumericRegEx As New Regex("android|iphone|ipad|ipod|blackberry|symbianos", RegexOptions.IgnoreCase)
        Dim isMobile As Boolean = False
        ' Mins joins the time to the second with a GUID in its 32-hex-digit "N" form, so two
        ' requests in the same second still get distinct file names.
        Dim Mins As String = Now.ToString("ddMMyyyyHHmmss") & Guid.NewGuid().ToString("N")

        ' GetRandomText also stores the code in Session("CaptchaCodeL"), which is the value
        ' CaptchaCoincide later compares against.
        Dim CaptchaCode As String = GetRandomText()

        'Cadena de caracteres

        Dim CaptchaBitMap As Bitmap
        Dim Canvas As Graphics

        'Tamaño de la imagen
        CaptchaBitMap = New Bitmap(200, 60, PixelFormat.Format32bppPArgb)
        Canvas = Graphics.FromImage(CaptchaBitMap)

        Dim Pen As New Pen(Color.Black)
        Dim Area As New Rectangle(0, 0, 200, 60)

        Dim brush As New SolidBrush(Color.Gray)
        Dim brushFont As New SolidBrush(Color.White)
        ' The Finally disposes every GDI+ object created above even when drawing or saving throws,
        ' because Bitmap, Graphics, Pen and brushes hold unmanaged handles.
        Try

        Dim Xpos As Integer = 0

        'Color de la imagen
        Canvas.DrawRectangle(Pen, Area)
        ' The gray fill spans the whole 200x60 bitmap and becomes the background the white
        ' characters are drawn on.
        Canvas.FillRectangle(brush, Area)

        'Imprime los caracteres
        For i As Integer = 0 To CaptchaCode.Length - 1
            ' Each character gets its own size: rand.Next(15, 20) returns 15 to 19, so sizes run
            ' from 25 to 29 points, and Using releases the font right after its single character
            ' is drawn.
            Using captchaFont As New Font("Tahoma", 10 + rand.[Next](15, 20), FontStyle.Italic)
                Canvas.DrawString(CaptchaCode(i).ToString(), captchaFont, brushFont, New PointF(10 + Xpos, 10))
            End Using
            ' Characters advance 28 pixels each, so six characters start at x = 10, 38, 66, 94,
            ' 122 and 150.
            Xpos = Xpos + 28
        Next

        ' Dibuja lineas
        DrawRandomLines(Canvas)

        'Ruta de la imagen
        Dim CapthaPath As String
        ' MapPath turns the virtual captcha folder into a physical directory, and the file name is
        ' appended directly to that path.
        CapthaPath = Server.MapPath("~/captcha/")
        'Nombre de la imagen
        imgName = "captcha" & Mins & ".jpeg"
        ' imgName is kept in the page field so callers can build the image URL after this method
        ' returns.
        CapthaPath = CapthaPath & imgName
        'Creación de la imagen
        CaptchaBitMap.Save(CapthaPath, ImageFormat.Jpeg)

        Finally
        'Liberación de recursos
        brushFont.Dispose()
        brush.Dispose()
        Pen.Dispose()
        Canvas.Dispose()
        CaptchaBitMap.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Función que genera un texto de 6 letras random
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRandomText() As String
        'Letras que se van a utilizar
        Dim allowChars As String = "012345679ACEFGHKLMNPRSWXYZ"
        Dim letra As Char
        Dim rand1 As New Random()

        Dim RandomText As String = String.Empty

        ' The bounds are inclusive, so i runs 0 to 5 and the text always has six characters.
        For i As Integer = 0 To 5
            ' Next(n) returns 0 to n-1, so every index falls inside allowChars, and characters may
            ' repeat.
            letra = allowChars(rand1.[Next](allowChars.Length))
            RandomText += letra.ToString()
        Next

        ' Each new code overwrites the previous one in Session, so only the most recently
        ' generated image can be matched by this user.
        Session("CaptchaCodeL") = RandomText.ToString()
        Return Session("CaptchaCodeL").ToString()
    End Function

    ''' <summary>
    ''' Compara el texto ingresado con el captcha de la sesión; el captcha solo sirve para un intento
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CaptchaCoincide() As Boolean
        ' TryCast yields Nothing instead of throwing when the entry is missing or not a string,
        ' for example after the session has expired.
        Dim esperado As String = TryCast(Session("CaptchaCodeL"), String)
        ' The code is cleared before comparing, so each generated code allows exactly one attempt
        ' whether it matches or not.
        Session("CaptchaCodeL") = Nothing
        ' The empty check makes a missing code fail even when the box is also blank; the
        ' comparison is ordinal and case-sensitive, so "a" does not match "A", while spaces around
        ' the input are trimmed first.
        Return Not String.IsNullOrEmpty(esperado) AndAlso String.Equals(esperado, RTrim(LTrim(txtCaptcha.Text)), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Dibuja lineas random
    ''' </summary>
    ''' <param name="g"></param>
    ''' <remarks></remarks>
    Private Sub DrawRandomLines(g As Graphics)
        Using redBrush As New SolidBrush(Color.Black)
            ' Twenty noise lines are drawn over the characters, each with its own one-pixel pen.
            For i As Integer = 0 To 19
                Using linePen As New Pen(redBrush, 1)
                    ' DrawLines with the two points from GetRandomPoints draws a single segment.
                    g.DrawLines(linePen, GetRandomPoints())
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Crea dos puntos en un espacio definido
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRandomPoints() As Point()
        ' 2 Puntos (una linea)
        Dim p As Point() = New Point(1) {}
        Dim point1 As New Point()

        ' The first point lands at x 0 to 149 and y 1 to 149, and the second at x 0 to 199 and y 1
        ' to 189; since the image is only 60 pixels high, parts of a segment can fall outside it
        ' and be clipped.
        point1 = New Point(rand.[Next](0, 150), rand.[Next](1, 150))
        p(0) = point1
        point1 = New Point(rand.[Next](0, 200), rand.[Next](1, 190))
        p(1) = point1
        Return p
    End Function

    ''' <summary>
    ''' Checks the captcha first, then existence, validity period and state of the code, each in its
    ''' own database round trip, and activates the code only when every check passes.
    ''' </summary>
    Protected Sub btnActivarPromocion_Click(sender As Object, e As EventArgs) Handles btnActivarPromocion.Click
        Dim codigo As String
        Dim existe As String
        Dim vigencia As String
        Dim estado As String
        Dim fechaVigencia As String


        Try
            If CaptchaCoincide() Then
                IngresaLog(System.DateTime.Now & " Captcha coincide en index")
                ' The code is trimmed on both sides before any lookup, so surrounding spaces don't
                ' make a valid code miss.
                codigo = RTrim(LTrim(txtCodigo.Text))
                existe = ""
                ' codigoExiste leaves existe untouched when no row comes back or the query fails,
                ' so "" covers both cases and is reported as an incorrect code.
                codigoExiste(codigo, existe)
                If existe = "1" Then
                    vigencia = ""
                    obtieneVigenciaCodigo(codigo, vigencia)
                    ' Only a validity value of "1" continues; any other value is logged and sent
                    ' to the error page.
                    If vigencia = "1" Then
                        estado = ""
                        obtieneEstadoCodigo(codigo, estado)
                        ' Only state "I" leads to activation; any other value, including "", is
                        ' reported as already activated.
                        If estado = "I" Then
                            ' activaCodigo rethrows on failure, so a failed activation ends up in
                            ' the Catch below instead of showing the success alert.
                            activaCodigo(codigo)
                            Response.Write("<script language=""javascript"">alert('Codigo activado correctamente!!!');</script>")
                            txtCodigo.Text = ""
                            txtCaptcha.Text = ""
                            Session("CaptchaCodeL") = Nothing
                            CreateCaptchaImage()
                            Image1.ImageUrl = "~/captcha/" & imgName
                            Try
                                ' With endResponse False the response is not ended, so execution
                                ' continues and the following Write still runs; the surrounding
                                ' Try swallows anything thrown here.
                                Response.Redirect("http:\\www.banco.example\", False)
                                Response.Write("<script language=""javascript"">alert('Codigo activado correctamente!!!');</script>")
                            Catch
                            End Try

                        Else
                            Response.Write("<script language=""javascript"">alert('Codigo ya activado!!!');</script>")
                            CreateCaptchaImage()
                            Image1.ImageUrl = "~/captcha/" & imgName
                        End If
                    Else
                        IngresaLog(System.DateTime.Now & " Vigencia no disponible  codigo: " & codigo)
                        Response.Redirect("ErrorMessage.aspx")
                    End If
                Else
                    Response.Write("<script language=""javascript"">alert('Codigo incorrecto!!!');</script>")
                    CreateCaptchaImage()
                    Image1.ImageUrl = "~/captcha/" & imgName
                End If
            Else
                ' A wrong captcha shows no message; the box is cleared and a new image is issued,
                ' because the old code was already consumed.
                txtCaptcha.Text = ""
                CreateCaptchaImage()
                Image1.ImageUrl = "~/captcha/" & imgName
            End If

        Catch ex As Exception
            ' After an exception the code is read again: if it now has validity "1" and state "A",
            ' the failure is treated as coming after activation, and success is reported.
            obtieneVigenciaCodigo(codigo, fechaVigencia)
            ' obtieneEstadoCodigo rethrows, so it gets its own Try and a failed read leaves estado
            ' empty, which leads to the error page.
            Try
                obtieneEstadoCodigo(codigo, estado)
            Catch
                estado = ""
            End Try
            If fechaVigencia = "1" And estado = "A" Then
                Response.Write("<script language=""javascript"">alert('Codigo activado correctamente!!!');</script>")
            Else
                IngresaLog(System.DateTime.Now & " Error inesperado al registrar codigo Error: " & ex.Message)
                Response.Redirect("ErrorMessage.aspx")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs operation 3 of the procedure on the code, logs success, and on error logs and rethrows
    ''' so the calling handler decides what the user sees.
    ''' </summary>
    Sub activaCodigo(ByVal codigo As String)
        Try
            Using conn As New clsConexionSQL("PRD_CUMPLE", Ambiente.ACTESA_PR)
                ' Closing first makes sure Open below starts from a closed connection.
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Open()
                ' Switches the connection to the catalog that holds the stored procedure before
                ' the command is created.
                conn.ChangeDatabase("cob_bvirtual")
                Using comm As SqlCommand = New SqlCommand("psp_OperacionesCampaniaNotificacion", conn.ConexionDB)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.Parameters.Add("@i_operacion", SqlDbType.Int).Value = 3
                    comm.Parameters.Add("@i_codigo", SqlDbType.VarChar).Value = codigo
                    comm.ExecuteNonQuery()
                    IngresaLog(System.DateTime.Now & " Codigo activado index " & codigo)
                End Using
            End Using
        Catch ex As Exception
            IngresaLog(System.DateTime.Now & " Codigo incorrecto en index se redirige a pagina error " & codigo & "Error: " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same captcha, existence, validity and state checks as btnActivarPromocion_Click,
    ''' but also reads the customer's data and sends a notification email after activating the code.
    ''' </summary>
    Protected Sub btnSolicitaProducto_Click(sender As Object, e As EventArgs) Handles btnSolicitaProducto.Click
        Dim codigo As String = ""
        Dim nombre As String = ""
        Dim dpi As String = ""
        Dim telefono As String = ""
        Dim correo As String = ""
        Dim resultadoEmail As String = ""
        Dim resultadoSMS As String = ""
        Dim fechaVigencia As String = ""

        Try
            Dim existe As String
            Dim vigencia As String
            Dim estado As String

            ' The code is read before the captcha check, and the captcha is consumed even if the
            ' code turns out invalid.
            codigo = RTrim(LTrim(txtCodigo.Text))
            If CaptchaCoincide() Then
                IngresaLog(System.DateTime.Now & " Captcha coincide en registro completo")
                existe = ""
                codigoExiste(codigo, existe)
                If existe = "1" Then
                    vigencia = ""
                    obtieneVigenciaCodigo(codigo, vigencia)
                    If vigencia = "1" Then
                        estado = ""
                        obtieneEstadoCodigo(codigo, estado)
                        If estado = "I" Then
                            ' Customer data is read before activation, and both calls rethrow, so
                            ' a failed read stops the flow before the code is activated.
                            obtieneDatosCliente(codigo, nombre, dpi, correo, telefono, fechaVigencia)
                            activaCodigo(codigo)
                            Response.Write("<script language=""javascript"">alert('En unos momentos un asesor TALLETRA \nse estará comunicando para atender su solicitud.\n Agradecemos su preferencia.');</script>")
                            ' The notification is sent after activation, so any exception while
                            ' sending reaches the general Catch with the code already activated.
                            enviaNotificacion(codigo, nombre, dpi, telefono, correo, "", "", "mercadeo@banco.example", fechaVigencia)
                            txtCodigo.Text = ""
                            txtCaptcha.Text = ""
                            CreateCaptchaImage()
                            Image1.ImageUrl = "~/captcha/" & imgName
                            Try
                                Response.Redirect("http:\\www.banco.example\", False)
                                Response.Write("<script language=""javascript"">alert('En unos momentos un asesor TALLETRA \nse estará comunicando para atender su solicitud.\n Agradecemos su preferencia.');</script>")
                            Catch ex As Exception
                            End Try
                        Else
                            Response.Write("<script language=""javascript"">alert('Codigo ya activado!!!');</script>")
                            CreateCaptchaImage()
                            Image1.ImageUrl = "~/captcha/" & imgName
                        End If
                    Else
                        Response.Redirect("ErrorMessage.aspx")
                    End If
                Else
                    Response.Write("<script language=""javascript"">alert('Codigo incorrecto!!!');</script>")
                    CreateCaptchaImage()
                    Image1.ImageUrl = "~/captcha/" & imgName
                End If
            Else
                txtCaptcha.Text = ""
                CreateCaptchaImage()
                Image1.ImageUrl = "~/captcha/" & imgName
            End If
        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            ' Any other exception is logged and the user is redirected to the error page.
            IngresaLog(System.DateTime.Now & " Error inesperado en registro completo Error: " & ex.Message)
            Response.Redirect("ErrorMessage.aspx")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Verifica que el codigo introducido corresponda al codigo promocional
    ''' </summary>
    ''' <param name="codigo"></param>
    ''' <param name="respuesta"></param>
    ''' <remarks></remarks>
    Sub codigoExiste(ByVal codigo As String, ByRef respuesta As String)
        ' Runs operation 7 and copies the first column of the first row into respuesta; with no
        ' rows respuesta keeps the value the caller passed in.
        Dim datos As SqlDataReader

        Try
            Using conn As New clsConexionSQL("PRD_CUMPLE", Ambiente.ACTESA_PR)
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Open()
                conn.ChangeDatabase("cob_bvirtual")
                Using comm As SqlCommand = New SqlCommand("psp_OperacionesCampaniaNotificacion", conn.ConexionDB)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.Parameters.Add("@i_operacion", SqlDbType.Int).Value = 7
                    comm.Parameters.Add("@i_codigo", SqlDbType.VarChar).Value = codigo
                    datos = comm.ExecuteReader()
                    If datos.HasRows Then
                        datos.Read()
                        respuesta = datos.GetValue(0).ToString
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller cannot tell a failed query from a
            ' missing code.
            IngresaLog(System.DateTime.Now & " Error al validar la existencia del codigo: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene la vigencia del código promocional
    ''' </summary>
    ''' <param name="codigo"></param>
    ''' <remarks></remarks>
    Sub obtieneVigenciaCodigo(ByVal codigo As String, ByRef vigencia As String)
        ' Runs operation 6 and copies the first column of the first row into vigencia, which the
        ' handlers require to equal "1"; errors are logged and swallowed, leaving vigencia
        ' unchanged.
        Dim datos As SqlDataReader

        Try
            Using conn As New clsConexionSQL("PRD_CUMPLE", Ambiente.ACTESA_PR)
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Open()
                conn.ChangeDatabase("cob_bvirtual")
                Using comm As SqlCommand = New SqlCommand("psp_OperacionesCampaniaNotificacion", conn.ConexionDB)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.Parameters.Add("@i_operacion", SqlDbType.Int).Value = 6
                    comm.Parameters.Add("@i_codigo", SqlDbType.VarChar).Value = codigo
                    datos = comm.ExecuteReader()
                    If datos.HasRows Then
                        datos.Read()
                        vigencia = datos.GetValue(0).ToString
                    End If
                End Using
            End Using
        Catch ex As Exception
            IngresaLog(System.DateTime.Now & " Error al obtener la vigencia del codigo: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs operation 5 and maps result columns by position: 8 to name, 1 to dpi, 2 to phone, 3 to
    ''' email and 10 to the validity date; with no rows the ByRef values keep what the caller
    ''' passed.
    ''' </summary>
    Sub obtieneDatosCliente(ByVal codigo As String, ByRef nombre As String, ByRef dpi As String, ByRef correo As String, ByRef telefono As String, ByRef fechaVigencia As String)
        Dim datos As SqlDataReader

        Try
            Using conn As New clsConexionSQL("PRD_CUMPLE", Ambiente.ACTESA_PR)
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Open()
                conn.ChangeDatabase("cob_bvirtual")
                Using comm As SqlCommand = New SqlCommand("psp_OperacionesCampaniaNotificacion", conn.ConexionDB)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.Parameters.Add("@i_operacion", SqlDbType.Int).Value = 5
                    comm.Parameters.Add("@i_codigo", SqlDbType.VarChar).Value = codigo
                    datos = comm.ExecuteReader()
                    If datos.HasRows Then
                        datos.Read()
                        nombre = datos.GetValue(8)
                        dpi = datos.GetValue(1).ToString
                        correo = datos.GetValue(3).ToString
                        telefono = datos.GetValue(2).ToString
                        fechaVigencia = datos.GetValue(10).ToString
                    End If
                End Using
            End Using
        Catch ex As Exception
            IngresaLog(System.DateTime.Now & " Error al obtener los datos del cliente: " & ex.Message)
            ' Rethrowing lets btnSolicitaProducto_Click stop before activaCodigo runs and show the
            ' error page.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds an HTML message with the customer's details and sends it to correoDestino through
    ''' envioEmail as an EMAIL message.
    ''' </summary>
    Sub enviaNotificacion(ByVal codigo As String, ByVal nombre As String, ByVal dpi As String, ByVal telefono As String, ByVal correo As String, ByVal tc As String, ByVal td As String, ByVal correoDestino As String, ByVal fechaVigencia As String)
        Dim producto As String
        Dim cuerpo As String
        Dim fecha As String
        Dim idPromocion As String
        Dim resultadoEmail As String

        If td = "1" And tc = "0" Then
            producto = "Tarjeta de débito"
        ElseIf td = "1" And tc = "1" Then
            producto = "Tarjeta de débito y Tarjeta de crédito"
        ElseIf td = "0" And tc = "1" Then
            producto = "Tarjeta de crédito"
        End If

        ' The body is concatenated piece by piece, with customer values inserted as returned by
        ' the database.
        cuerpo = "<html>  "
        cuerpo += "<head> "
        cuerpo += vbTab & vbTab & "<img src='https://servicios.banco.example/img/logoTALLETRA.jpg' align='right' width='180' height='68'>     "
        cuerpo += "</head>   "
        cuerpo += "<body> "
        cuerpo += "<br/>"
        cuerpo += "<br/>"
        cuerpo += "<br/>"
        cuerpo += "<br/>Estimado/a  Colaborador"
        cuerpo += "<br/>"
        cuerpo += "<br/>"
        cuerpo += "Se le informa que el siguiente cliente ha solicitado una tarjeta TALLETRA para participar en la promoción de "
        cuerpo += "triple punto/milla por su mes de cumpleaños: "
        cuerpo += vbTab & vbTab & "<ul>"
        cuerpo += "<li>Nombre del Cliente: <strong>" & nombre & "</strong></li>"
        cuerpo += "<li>DPI: <strong>" & dpi & "</strong></li>"
        cuerpo += "<li>Telefono: <strong>" & telefono & "</strong></li>"
        cuerpo += "<li>Correo: <strong>" & correo & "</strong></li>"
        cuerpo += "<li>Interesado en: <strong> un producto de débito/crédito TALLETRA </strong></li>"
        cuerpo += "</ul>"
        cuerpo += "<br/>"
        ' fechaVigencia is shown exactly as the string read from result column 10.
        cuerpo += "<br/>Favor contactar al cliente lo más pronto posible, ya que la promoción tiene vigencia hasta el <strong>" & fechaVigencia & "</strong>.  "
        cuerpo += "Aplican todas las tarjetas TALLETRA (Puntos, MileagePlus, Lifemiles, MAXCASH)<br><br> "
        cuerpo += "<img src='https://servicios.banco.example/img/pf_firma.jpg' align='left' width='530' height='85'>  "
        cuerpo += "</body>   "
        cuerpo += "</html> "

        ' fecha is the current day in dd/MM/yyyy form and is passed to enviarMensaje together with
        ' the message.
        fecha = System.DateTime.Now.ToString("dd/MM/yyyy")
        ' idPromocion is the current time to the second, so two sends within the same second get
        ' the same value.
        idPromocion = System.DateTime.Now.ToString("yyyyMMddHHmmss")

        resultadoEmail = envioEmail.enviarMensaje(dpi, "Mercadeo", "16", dpi, TipoMoneda.Quetzales, cuerpo, "0.0", "16", TipoMensaje.EMAIL, correoDestino, fecha, idPromocion)
        ' The log line is written whatever enviarMensaje returned in resultadoEmail.
        IngresaLog(System.DateTime.Now & " Notifica Email en registro completo")
    End Sub

    ''' <summary>
    ''' Uses the same operation 5 as obtieneDatosCliente but reads only result column 5, the state
    ''' compared with "I" and "A" by the handlers.
    ''' </summary>
    Sub obtieneEstadoCodigo(ByVal codigo As String, ByRef estado As String)
        Dim datos As SqlDataReader

        Try
            Using conn As New clsConexionSQL("PRD_CUMPLE", Ambiente.ACTESA_PR)
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Open()
                conn.ChangeDatabase("cob_bvirtual")
                Using comm As SqlCommand = New SqlCommand("psp_OperacionesCampaniaNotificacion", conn.ConexionDB)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.Parameters.Add("@i_operacion", SqlDbType.Int).Value = 5
                    comm.Parameters.Add("@i_codigo", SqlDbType.VarChar).Value = codigo
                    datos = comm.ExecuteReader()
                    If datos.HasRows Then
                        datos.Read()
                        estado = datos.GetValue(5).ToString
                    End If
                End Using
            End Using
        Catch ex As Exception
            IngresaLog(System.DateTime.Now & " Error al obtener el estado del codigo: " & ex.Message)
            ' Unlike codigoExiste and obtieneVigenciaCodigo, this rethrows, so the handlers must
            ' wrap calls to it.
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Appends one line to a log file named by the current date, so each day gets its own file.
    ''' </summary>
    Public Sub IngresaLog(ByVal texto As String)
        Dim sw As StreamWriter = Nothing
        Try
            ' The True argument opens the file for appending, so earlier lines from the same day
            ' are kept.
            sw = New StreamWriter("c:\Cumpleaños\Cumpleañeros" & Now.ToString("yyyyMMdd") & ".txt", True)
            sw.WriteLine(texto)
        Catch ex As Exception
        Finally
            If sw IsNot Nothing Then sw.Close()
            sw = Nothing
        End Try
    End Sub

End Class
