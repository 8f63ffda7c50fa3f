' Part of the patched xsp4 (see build-xsp4.sh): stand-ins for the Mono.Security.Protocol.Tls types
' that Mono 6 removed and that Debian's xsp4 4.2 still names. xsp4 touches them only for --https,
' which the program does not use.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

<Assembly: System.Reflection.AssemblyVersion("1.0.0.0")>

Namespace Mono.Security.Protocol.Tls

    <Flags> Public Enum SecurityProtocolType
        [Default] = &HC0000000
        Ssl2 = 12
        Ssl3 = 48
        Tls = 192
        Tls11 = 768
        Tls12 = 3072
    End Enum

    Public Delegate Function PrivateKeySelectionCallback(ByVal certificate As X509Certificate, ByVal targetHost As String) As AsymmetricAlgorithm
    Public Delegate Function CertificateValidationCallback(ByVal certificate As X509Certificate, ByVal certificateErrors As Integer()) As Boolean

    Public MustInherit Class SslStreamBase
        Inherits Stream

        Public ReadOnly Property CipherStrength() As Integer
            Get
                ' Fixed at 0 here, where Mono reports the strength of the negotiated cipher.
                Return 0
            End Get
        End Property

        Public ReadOnly Property KeyExchangeStrength() As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

    Public Class SslServerStream
        Inherits SslStreamBase

        Public Sub New(ByVal stream As Stream, ByVal certificate As X509Certificate, ByVal clientCertificateRequired As Boolean, ByVal ownsStream As Boolean)
            ' Throws on every call, unlike Mono's SslServerStream, whose constructor wraps the
            ' stream for a TLS server. Since this is the only constructor, no instance is ever
            ' built and the members below never run.
            Throw New NotSupportedException("HTTPS is not available in this xsp4 build")
        End Sub

        Public Property PrivateKeyCertSelectionDelegate As PrivateKeySelectionCallback
        Public Property ClientCertValidationDelegate As CertificateValidationCallback

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return 0
            End Get
        End Property

        Public Overrides Property Position As Long

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
            Return 0
        End Function

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Return 0
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
        End Sub

        Public Overrides Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
        End Sub
    End Class

End Namespace
