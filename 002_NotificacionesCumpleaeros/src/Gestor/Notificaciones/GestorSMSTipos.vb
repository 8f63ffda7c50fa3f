Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace Gestor.Notificaciones

    ''' <summary>
    ''' Currency of the operation a notification tells of.
    ''' </summary>
    <XmlType([Namespace]:="http://tempuri.org/")> _
    Public Enum TipoMoneda
        ''' <summary>
        ''' This enum has one member. XmlSerializer writes its member name, so renaming it changes
        ''' the text sent.
        ''' </summary>
        Quetzales
    End Enum

    ''' <summary>
    ''' How the gateway sends the notification.
    ''' </summary>
    <XmlType([Namespace]:="http://tempuri.org/")> _
    Public Enum TipoMensaje
        ''' <summary>
        ''' EMAIL is the only choice here, and its name is what gets serialized.
        ''' </summary>
        EMAIL
    End Enum

    ''' <summary>
    ''' Format of the message text.
    ''' </summary>
    <XmlType([Namespace]:="http://tempuri.org/")> _
    Public Enum FormatoMensaje
        ''' <summary>
        ''' Texto is likewise the only format, serialized by its name.
        ''' </summary>
        Texto
    End Enum

    ''' <summary>
    ''' There is one delegate per asynchronous variant. Each takes its own event-args type, and all
    ''' of them share enviarMensajeCompletedEventArgs as a base.
    ''' </summary>
    Public Delegate Sub enviarMensajeCompletedEventHandler(ByVal sender As Object, ByVal e As enviarMensajeCompletedEventArgs)
    Public Delegate Sub enviarMensaje1CompletedEventHandler(ByVal sender As Object, ByVal e As enviarMensaje1CompletedEventArgs)
    Public Delegate Sub enviarMensaje2CompletedEventHandler(ByVal sender As Object, ByVal e As enviarMensaje2CompletedEventArgs)
    Public Delegate Sub enviarMensaje3CompletedEventHandler(ByVal sender As Object, ByVal e As enviarMensaje3CompletedEventArgs)
    Public Delegate Sub enviarMensaje4CompletedEventHandler(ByVal sender As Object, ByVal e As enviarMensaje4CompletedEventArgs)
    Public Delegate Sub enviarMensaje5CompletedEventHandler(ByVal sender As Object, ByVal e As enviarMensaje5CompletedEventArgs)

    ''' <summary>
    ''' The gateway's answer to an asynchronous enviarMensaje call.
    ''' </summary>
    Public Class enviarMensajeCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        ''' <summary>
        ''' This array holds the call's returned values, and only index 0 is read.
        ''' </summary>
        Private ReadOnly results() As Object

        ''' <summary>
        ''' The constructor is Friend, so only code in this assembly creates these objects. The
        ''' exception and cancelled arguments go to AsyncCompletedEventArgs.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                ' This throws TargetInvocationException when Error is set, or
                ' InvalidOperationException when Cancelled is true. Check Error and Cancelled
                ' before reading Result.
                Me.RaiseExceptionIfNecessary()
                ' An empty array fails here. A non-string value throws InvalidCastException, and
                ' Nothing is returned as Nothing.
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' This subclass adds no members and exists only to give its delegate a distinct argument type.
    ''' Result works exactly as in the base class.
    ''' </summary>
    Public Class enviarMensaje1CompletedEventArgs
        Inherits enviarMensajeCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class enviarMensaje2CompletedEventArgs
        Inherits enviarMensajeCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class enviarMensaje3CompletedEventArgs
        Inherits enviarMensajeCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class enviarMensaje4CompletedEventArgs
        Inherits enviarMensajeCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class enviarMensaje5CompletedEventArgs
        Inherits enviarMensajeCompletedEventArgs
        ''' <summary>
        ''' All four arguments are passed to the base unchanged, as in the other numbered
        ''' subclasses.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class
End Namespace
