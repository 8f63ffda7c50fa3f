' Wraps a remote SOAP service that sends text messages, with six overloads of enviarMensaje that
' carry optional hidden-text markers and a message format. Every overload has a blocking call that
' waits for the reply string and a non-blocking pair that starts the call and reports back through
' its own completion handler and event. The endpoint address comes from application settings. The
' class tracks whether default credentials were chosen by the caller or switched on automatically
' for a localhost endpoint, so that moving to another host can switch them off again.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Gestor.Notificaciones
    
    ''' <summary>
    ''' The binding name and namespace here set the SOAP binding that every operation below uses.
    ''' Each overload's SoapDocumentMethodAttribute sets its SOAP action and request element, and
    ''' its WebMethodAttribute MessageName sets the name the base class looks the overload up by.
    ''' Those two names are offset by one: the overload with MessageName enviarMensaje1 sends the
    ''' enviarMensaje2 element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GestorSMSSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class GestorSMS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegates, one per operation, start empty and are created on the first
        ''' asynchronous call of that operation. Later calls reuse the same delegate.
        ''' </summary>
        Private enviarMensajeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private enviarMensaje1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private enviarMensaje2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private enviarMensaje3OperationCompleted As System.Threading.SendOrPostCallback
        
        Private enviarMensaje4OperationCompleted As System.Threading.SendOrPostCallback
        
        Private enviarMensaje5OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once credentials count as the caller's choice, either set through
        ''' UseDefaultCredentials or decided in the constructor for a non-local URL. While it is
        ''' false, the Url setter may switch default credentials off when the endpoint leaves
        ''' localhost.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor runs first, so the base Url is still empty when the shadowed
            ' Url setter below checks it. Its localhost test then returns false and leaves the
            ' credentials alone.
            MyBase.New
            ' The endpoint comes from the application's settings, so redeploying to another server
            ' only needs a configuration change. The assignment goes through the shadowed Url
            ' setter, not straight to the base.
            Me.Url = Global.NotificacionesCumpleañeros.My.MySettings.Default.NotificacionesCumpleañeros_Gestor_Notificaciones_GestorSMS
            ' A localhost URL on port 1024 or higher counts as a local service. The caller's
            ' Windows credentials are then turned on without the caller asking.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Going through the shadowed property also sets the explicit flag to true as a
                ' side effect.
                Me.UseDefaultCredentials = true
                ' This must come after the line above. It resets the flag so that default
                ' credentials count as automatic, which lets a later Url change to another host
                ' turn them off.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint, the current credential setting counts as deliberate,
                ' so later Url changes never touch it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that changing the endpoint can also reset credentials that were
        ''' only turned on for a local service.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes to the base property directly, so the explicit flag stays false.
                    ' A later move back to localhost does not switch credentials on again.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The old URL has to be tested before it is replaced, so this assignment must stay
                ' last.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so that any assignment by outside code marks the credential
        ''' choice as explicit. The Url setter will then no longer override it.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' The value is stored in the base class, where the request actually reads it.
                MyBase.UseDefaultCredentials = value
                ' This is set even when the value is false, which also blocks the Url setter from
                ' changing the setting later.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event enviarMensajeCompleted As enviarMensajeCompletedEventHandler
        
        '''<remarks/>
        Public Event enviarMensaje1Completed As enviarMensaje1CompletedEventHandler
        
        '''<remarks/>
        Public Event enviarMensaje2Completed As enviarMensaje2CompletedEventHandler
        
        '''<remarks/>
        Public Event enviarMensaje3Completed As enviarMensaje3CompletedEventHandler
        
        '''<remarks/>
        Public Event enviarMensaje4Completed As enviarMensaje4CompletedEventHandler
        
        '''<remarks/>
        Public Event enviarMensaje5Completed As enviarMensaje5CompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/enviarMensaje1", RequestElementName:="enviarMensaje1", RequestNamespace:="http://tempuri.org/", ResponseElementName:="enviarMensaje1Response", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function enviarMensaje(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String) As <System.Xml.Serialization.XmlElementAttribute("enviarMensaje1Result")> String
            ' This is the basic overload: client code, product, channel, account, currency, text,
            ' amount, office, send type, destination, date and sequence number. The array order
            ' must match the parameter order, because the base class binds values by position. The
            ' name "enviarMensaje" picks this overload by its default message name, while on the
            ' wire it sends the enviarMensaje1 element.
            Dim results() As Object = Me.Invoke("enviarMensaje", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial})
            ' The service returns a single string, taken from the first slot of the result array.
            ' Transport and SOAP faults surface as exceptions from Invoke before this line runs.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub enviarMensajeAsync(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String)
            ' Passes Nothing as the user state. With no state, this call cannot be singled out
            ' later through CancelAsync.
            Me.enviarMensajeAsync(CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub enviarMensajeAsync(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal userState As Object)
            ' The delegate is created only once and then cached, so repeated calls do not allocate
            ' a new one.
            If (Me.enviarMensajeOperationCompleted Is Nothing) Then
                Me.enviarMensajeOperationCompleted = AddressOf Me.OnenviarMensajeOperationCompleted
            End If
            ' Returns at once; the reply arrives later through OnenviarMensajeOperationCompleted.
            ' A non-null userState must be unique among calls still pending, because the base
            ' class keys pending operations on it and rejects a duplicate.
            Me.InvokeAsync("enviarMensaje", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial}, Me.enviarMensajeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The base class calls this when the request ends, whether it succeeded, failed or was
        ''' cancelled. It uses the synchronization context of the thread that started the call, so
        ''' handlers on a UI thread can touch controls.
        ''' </summary>
        Private Sub OnenviarMensajeOperationCompleted(ByVal arg As Object)
            ' enviarMensajeCompletedEvent is the hidden delegate field that Visual Basic creates
            ' behind the event. If nobody has subscribed, the result is dropped without any work.
            If (Not (Me.enviarMensajeCompletedEvent) Is Nothing) Then
                ' The base class always passes InvokeCompletedEventArgs, so this cast matches what
                ' it delivers.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied into the operation's own
                ' event arguments. A failure arrives as Error, not as a thrown exception, so
                ' handlers must check it before they read the result.
                RaiseEvent enviarMensajeCompleted(Me, New enviarMensajeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/enviarMensaje2", RequestElementName:="enviarMensaje2", RequestNamespace:="http://tempuri.org/", ResponseElementName:="enviarMensaje2Response", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        <System.Web.Services.WebMethodAttribute(MessageName:="enviarMensaje1")>  _
        Public Function enviarMensaje(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String) As <System.Xml.Serialization.XmlElementAttribute("enviarMensaje2Result")> String
            ' Adds IniTextoOculto and FinTextoOculto after the base twelve arguments. Invoke finds
            ' this overload through MessageName enviarMensaje1, and it travels as the
            ' enviarMensaje2 element.
            Dim results() As Object = Me.Invoke("enviarMensaje1", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, IniTextoOculto, FinTextoOculto})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub enviarMensaje1Async(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String)
            ' Adds a Nothing user state, so the call cannot be cancelled on its own.
            Me.enviarMensaje1Async(CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, IniTextoOculto, FinTextoOculto, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub enviarMensaje1Async(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String, ByVal userState As Object)
            ' Uses its own cached delegate, separate from the other overloads, so each operation
            ' raises only its own event.
            If (Me.enviarMensaje1OperationCompleted Is Nothing) Then
                Me.enviarMensaje1OperationCompleted = AddressOf Me.OnenviarMensaje1OperationCompleted
            End If
            ' Uses the same name and argument order as the blocking overload, so both reach the
            ' same operation.
            Me.InvokeAsync("enviarMensaje1", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, IniTextoOculto, FinTextoOculto}, Me.enviarMensaje1OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The same completion pattern as the first operation, raising enviarMensaje1Completed
        ''' instead.
        ''' </summary>
        Private Sub OnenviarMensaje1OperationCompleted(ByVal arg As Object)
            ' If no handler is attached, the result is dropped.
            If (Not (Me.enviarMensaje1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the outcome in this operation's own argument type, so one handler can
                ' receive results from just this overload.
                RaiseEvent enviarMensaje1Completed(Me, New enviarMensaje1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/enviarMensaje3", RequestElementName:="enviarMensaje3", RequestNamespace:="http://tempuri.org/", ResponseElementName:="enviarMensaje3Response", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        <System.Web.Services.WebMethodAttribute(MessageName:="enviarMensaje2")>  _
        Public Function enviarMensaje(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String, ByVal IniTextoOculto2 As String, ByVal FinTextoOculto2 As String) As <System.Xml.Serialization.XmlElementAttribute("enviarMensaje3Result")> String
            ' Adds a second pair of hidden-text markers, making sixteen arguments. Invoke finds
            ' the overload through MessageName enviarMensaje2, and it travels as the
            ' enviarMensaje3 element.
            Dim results() As Object = Me.Invoke("enviarMensaje2", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, IniTextoOculto, FinTextoOculto, IniTextoOculto2, FinTextoOculto2})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub enviarMensaje2Async(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String, ByVal IniTextoOculto2 As String, ByVal FinTextoOculto2 As String)
            ' Adds a Nothing user state.
            Me.enviarMensaje2Async(CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, IniTextoOculto, FinTextoOculto, IniTextoOculto2, FinTextoOculto2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub enviarMensaje2Async(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String, ByVal IniTextoOculto2 As String, ByVal FinTextoOculto2 As String, ByVal userState As Object)
            ' Creates the delegate once, on first use.
            If (Me.enviarMensaje2OperationCompleted Is Nothing) Then
                Me.enviarMensaje2OperationCompleted = AddressOf Me.OnenviarMensaje2OperationCompleted
            End If
            ' The name must stay equal to the MessageName on the matching blocking overload, or
            ' the base class cannot find the operation.
            Me.InvokeAsync("enviarMensaje2", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, IniTextoOculto, FinTextoOculto, IniTextoOculto2, FinTextoOculto2}, Me.enviarMensaje2OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises enviarMensaje2Completed for this operation only.
        ''' </summary>
        Private Sub OnenviarMensaje2OperationCompleted(ByVal arg As Object)
            If (Not (Me.enviarMensaje2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Any error or cancellation is passed along in the event arguments and is not
                ' thrown.
                RaiseEvent enviarMensaje2Completed(Me, New enviarMensaje2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/enviarMensaje4", RequestElementName:="enviarMensaje4", RequestNamespace:="http://tempuri.org/", ResponseElementName:="enviarMensaje4Response", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        <System.Web.Services.WebMethodAttribute(MessageName:="enviarMensaje3")>  _
        Public Function enviarMensaje(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal FormatoTexto As FormatoMensaje) As <System.Xml.Serialization.XmlElementAttribute("enviarMensaje4Result")> String
            ' Adds a FormatoMensaje value after the base twelve arguments, with no hidden-text
            ' markers. Invoke finds it through MessageName enviarMensaje3, and it travels as the
            ' enviarMensaje4 element.
            Dim results() As Object = Me.Invoke("enviarMensaje3", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, FormatoTexto})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub enviarMensaje3Async(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal FormatoTexto As FormatoMensaje)
            ' Adds a Nothing user state.
            Me.enviarMensaje3Async(CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, FormatoTexto, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub enviarMensaje3Async(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal FormatoTexto As FormatoMensaje, ByVal userState As Object)
            ' Creates the delegate once, on first use.
            If (Me.enviarMensaje3OperationCompleted Is Nothing) Then
                Me.enviarMensaje3OperationCompleted = AddressOf Me.OnenviarMensaje3OperationCompleted
            End If
            ' The argument order must match the blocking overload, because values are bound by
            ' position.
            Me.InvokeAsync("enviarMensaje3", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, FormatoTexto}, Me.enviarMensaje3OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises enviarMensaje3Completed for this operation only.
        ''' </summary>
        Private Sub OnenviarMensaje3OperationCompleted(ByVal arg As Object)
            If (Not (Me.enviarMensaje3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results and status are copied unchanged into the event arguments.
                RaiseEvent enviarMensaje3Completed(Me, New enviarMensaje3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.WebMethodAttribute(MessageName:="enviarMensaje4"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/enviarMensaje5", RequestElementName:="enviarMensaje5", RequestNamespace:="http://tempuri.org/", ResponseElementName:="enviarMensaje5Response", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function enviarMensaje(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal FormatoTexto As FormatoMensaje, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String) As <System.Xml.Serialization.XmlElementAttribute("enviarMensaje5Result")> String
            ' Combines the format with one pair of hidden-text markers, the format coming first.
            ' Invoke finds it through MessageName enviarMensaje4, and it travels as the
            ' enviarMensaje5 element.
            Dim results() As Object = Me.Invoke("enviarMensaje4", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, FormatoTexto, IniTextoOculto, FinTextoOculto})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub enviarMensaje4Async(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal FormatoTexto As FormatoMensaje, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String)
            ' Adds a Nothing user state.
            Me.enviarMensaje4Async(CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, FormatoTexto, IniTextoOculto, FinTextoOculto, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub enviarMensaje4Async(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal FormatoTexto As FormatoMensaje, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String, ByVal userState As Object)
            ' Creates the delegate once, on first use.
            If (Me.enviarMensaje4OperationCompleted Is Nothing) Then
                Me.enviarMensaje4OperationCompleted = AddressOf Me.OnenviarMensaje4OperationCompleted
            End If
            ' Returns at once; the outcome arrives through OnenviarMensaje4OperationCompleted.
            Me.InvokeAsync("enviarMensaje4", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, FormatoTexto, IniTextoOculto, FinTextoOculto}, Me.enviarMensaje4OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises enviarMensaje4Completed for this operation only.
        ''' </summary>
        Private Sub OnenviarMensaje4OperationCompleted(ByVal arg As Object)
            If (Not (Me.enviarMensaje4CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A failure appears in Error, not as an exception.
                RaiseEvent enviarMensaje4Completed(Me, New enviarMensaje4CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.WebMethodAttribute(MessageName:="enviarMensaje5"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/enviarMensaje6", RequestElementName:="enviarMensaje6", RequestNamespace:="http://tempuri.org/", ResponseElementName:="enviarMensaje6Response", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function enviarMensaje(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal FormatoTexto As FormatoMensaje, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String, ByVal IniTextoOculto2 As String, ByVal FinTextoOculto2 As String) As <System.Xml.Serialization.XmlElementAttribute("enviarMensaje6Result")> String
            ' The widest overload, with seventeen arguments: the format and then two pairs of
            ' hidden-text markers. Invoke finds it through MessageName enviarMensaje5, and it
            ' travels as the enviarMensaje6 element.
            Dim results() As Object = Me.Invoke("enviarMensaje5", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, FormatoTexto, IniTextoOculto, FinTextoOculto, IniTextoOculto2, FinTextoOculto2})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub enviarMensaje5Async(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal FormatoTexto As FormatoMensaje, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String, ByVal IniTextoOculto2 As String, ByVal FinTextoOculto2 As String)
            ' Adds a Nothing user state.
            Me.enviarMensaje5Async(CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, FormatoTexto, IniTextoOculto, FinTextoOculto, IniTextoOculto2, FinTextoOculto2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub enviarMensaje5Async(ByVal CodigoCliente As String, ByVal Producto As String, ByVal Canal As String, ByVal Cuenta As String, ByVal Moneda As TipoMoneda, ByVal Mensaje As String, ByVal MontoTran As String, ByVal Oficina As String, ByVal TipoEnvio As TipoMensaje, ByVal Destino As String, ByVal fecha As String, ByVal secuencial As String, ByVal FormatoTexto As FormatoMensaje, ByVal IniTextoOculto As String, ByVal FinTextoOculto As String, ByVal IniTextoOculto2 As String, ByVal FinTextoOculto2 As String, ByVal userState As Object)
            ' Creates the delegate once, on first use.
            If (Me.enviarMensaje5OperationCompleted Is Nothing) Then
                Me.enviarMensaje5OperationCompleted = AddressOf Me.OnenviarMensaje5OperationCompleted
            End If
            ' The argument order must match the blocking overload, because values are bound by
            ' position.
            Me.InvokeAsync("enviarMensaje5", New Object() {CodigoCliente, Producto, Canal, Cuenta, Moneda, Mensaje, MontoTran, Oficina, TipoEnvio, Destino, fecha, secuencial, FormatoTexto, IniTextoOculto, FinTextoOculto, IniTextoOculto2, FinTextoOculto2}, Me.enviarMensaje5OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises enviarMensaje5Completed for this operation only.
        ''' </summary>
        Private Sub OnenviarMensaje5OperationCompleted(ByVal arg As Object)
            If (Not (Me.enviarMensaje5CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results and status go through unchanged to subscribers.
                RaiseEvent enviarMensaje5Completed(Me, New enviarMensaje5CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending call that was started with this same userState object, whichever
            ' overload started it. Calls started with a Nothing state cannot be picked out this
            ' way. The event then reports Cancelled.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing URL counts as not local, so the constructor and the Url setter can call
            ' this before any address is set.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A string that is not an absolute URI makes the Uri constructor throw. That exception
            ' passes on to whoever set the Url.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Uri fills in the scheme's default port when none is written, for example 80 for http
            ' and 443 for https. So only an explicit high port on localhost passes this test.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any other host, or a port below 1024, counts as remote, and the automatic credential
            ' handling does not apply.
            Return false
        End Function
    End Class
    
End Namespace
