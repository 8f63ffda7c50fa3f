Imports System.DirectoryServices

''' <summary>
''' Holds one DirectoryEntry for the directory path in vrgDominio, bound with the service account
''' of the UsuarioLDAP and ClaveLDAP settings.
''' </summary>
Public Class clsLDAP

    Private _conexionLDAP As DirectoryEntry
    Dim vrlMensaje As String


    ''' <summary>
    ''' Returns Nothing until Open has been called; each Open replaces the entry.
    ''' </summary>
    Public ReadOnly Property ConexionLDAP() As DirectoryEntry
        Get
            Try
                Return _conexionLDAP
            Catch ex As Exception
                vrlMensaje = vrlMensaje & vbCrLf & "--" & vbCrLf & "Control de Excepción:" & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "--"
                Throw New Exception(vrlMensaje, ex.InnerException)
            End Try
        End Get
    End Property

    Public Sub Open()
        Try
            ' The constructor does not contact the directory, so bind and credential errors appear
            ' on first use.
            _conexionLDAP = New DirectoryEntry(vrgDominio, vrgUsuarioLDAP, vrgClaveLDAP)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub
End Class
