Option Explicit On
Option Strict Off

''' <summary>
''' ASP.NET wires the handlers below to their events by method name, so renaming one silently
''' stops it from running.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'Global
        '
        components = New System.ComponentModel.Container()
    End Sub

#End Region

Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
    ' Se desencadena al iniciarse la aplicación
End Sub

Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
    ' Se desencadena al iniciarse la sesión
End Sub

Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
    ' Se desencadena al principio de cada solicitud
End Sub

Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
    ' Se desencadena en un intento de utilizar la autenticación
End Sub

''' <summary>
''' This handler is empty, so unhandled errors go to ASP.NET's default handling and nothing is
''' logged here.
''' </summary>
Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
    ' Se desencadena al producirse un error
End Sub

''' <summary>
''' This event fires only with in-process session state.
''' </summary>
Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
    ' Se desencadena al finalizar la sesión
End Sub

Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
    ' Se desencadena al finalizar la aplicación
End Sub

End Class
