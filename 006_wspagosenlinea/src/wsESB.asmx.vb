' Returns True or False for a teller transaction code, agency and cashier, according to switches
' held in application settings. ValidacionESB first checks a global switch for each transaction
' group, and that check can return early. It then applies product switches tied to specific
' agencies, optionally narrowed to cashiers listed as pipe-separated values. Any exception inside
' the checks yields False, and so does any combination that no branch matches.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Configuration
Imports System.Data.OracleClient
Imports System.Web
Imports System.Data.SqlClient
Imports wspagosenlinea.jTellerCommon


Public Class wsESB

    'Cargar cajero y agencia ESB
    Public Function ValidacionESB(ByVal Transaccion As Integer, ByVal Agencia As Integer, ByVal Cajero As Long) As Boolean
        'Recuperando datos que se cargaran en los arreglos y parámetros
        Dim Trucho As Boolean = False
        ' All keys are read without a default; the cashier lists are pipe-separated, so for
        ' example "1001|1234" splits into two entries.
        Dim TranESB As String = ConfigurationSettings.AppSettings.Get("TranESB")
        Dim AgenciaESB As String = ConfigurationSettings.AppSettings.Get("ESB_Agencia")
        Dim CajeroESB As String = ConfigurationSettings.AppSettings.Get("ESB_Cajero")
        Dim CajeroESB_TC As String = ConfigurationSettings.AppSettings.Get("ESB_Cajero_TC")
        Dim CajeroESB_CLARO As String = ConfigurationSettings.AppSettings.Get("ESB_Cajero_CLARO")
        Dim CajeroESB_EEGSA As String = ConfigurationSettings.AppSettings.Get("ESB_Cajero_EEGSA")

        Dim Tran As Object = Split(TranESB, "|")
        Dim Age As Object = Split(AgenciaESB, "|")
        Dim Caj As Object = Split(CajeroESB, "|")
        Dim Caj_TC As Object = Split(CajeroESB_TC, "|")
        Dim Caj_CLARO As Object = Split(CajeroESB_CLARO, "|")
        Dim Caj_EEGSA As Object = Split(CajeroESB_EEGSA, "|")

        'Límites de los arreglos
        Dim iCaj As Integer = UBound(Caj)
        Dim iTCCaj As Integer = UBound(Caj_TC)
        Dim iCLAROCaj As Integer = UBound(Caj_CLARO)
        Dim iEEGSACaj As Integer = UBound(Caj_EEGSA)

        'Leer parámetros
        Dim FullAgencia As Integer = System.Configuration.ConfigurationSettings.AppSettings.Get("ESB_FullAgencia")

        ' These Integer conversions happen before the Try, so a setting that cannot convert to
        ' Integer raises an exception to the caller instead of yielding False.
        Dim FullTCBAM As Integer = System.Configuration.ConfigurationSettings.AppSettings.Get("ESB_TCBAM")
        Dim FullCLARO As Integer = System.Configuration.ConfigurationSettings.AppSettings.Get("ESB_CLARO")
        Dim FullEEGSA As Integer = System.Configuration.ConfigurationSettings.AppSettings.Get("ESB_EEGSA")

        Dim UsuarioFullTCBAM As Integer = System.Configuration.ConfigurationSettings.AppSettings.Get("usr_ESB_TCBAM")
        Dim UsuarioFullCLARO As Integer = System.Configuration.ConfigurationSettings.AppSettings.Get("usr_ESB_CLARO")
        Dim UsuarioFullEEGSA As Integer = System.Configuration.ConfigurationSettings.AppSettings.Get("usr_ESB_EEGSA")

        Dim FullTC As Integer = System.Configuration.ConfigurationSettings.AppSettings.Get("ESB_FullTC")
        Dim FullCLARO_TARJ_FISICA As Integer = System.Configuration.ConfigurationSettings.AppSettings.Get("ESB_FullCLARO")
        Dim FullEEGSA_TARJ_FISICA As Integer = System.Configuration.ConfigurationSettings.AppSettings.Get("ESB_FullEEGSA")

        Try
            ' Each listed transaction group is checked against its own global switch. The credit
            ' group always returns here, while the others return True only when their switch is
            ' set and otherwise fall through to the agency checks below.
            Select Case Transaccion
                'Credito: desembolsos (818, 1818), aplicar pago de depósito (934, 1934), crear producto (972)
                Case 818, 1818, 934, 1934, 972
                    'Validar Go Live Credito retorna trucho
                    If FullAgencia = 1 Then
                        Trucho = True
                        Return Trucho
                    Else
                        Trucho = False
                        Return Trucho
                    End If

                'Teléfono Fijo CLARO (816,820)
                Case 816, 820
                    If FullCLARO_TARJ_FISICA = 1 Then
                        Trucho = True
                        Return Trucho
                    End If

                'Tarjeta de Crédito
                '1815 Adelantos 1819 Avances en efectivo
                Case 815, 1815, 819, 1819
                    'Go Live Tarjeta De Credito
                    If FullTC = 1 Then
                        Trucho = True
                        Return Trucho
                    End If

                'EEGSA (78, 69)
                Case 78, 69
                    ' Unlike the other switches, this one tests for any non-zero value, so a
                    ' setting of 2 also returns True.
                    If FullEEGSA_TARJ_FISICA <> 0 Then
                        Trucho = True
                        Return Trucho
                    End If
            End Select

            ' Reached only when the first block did not return; agencies other than 16 and 1, or
            ' unlisted transactions for them, leave Trucho False.
            Select Case Agencia

                'Aplicar Pago TC Crececito Efectivo
                Case 16
                    Select Case Transaccion
                        Case 815, 1815, 819, 1819

                            ' When the product switch is 1 and the user switch is also 1, only
                            ' cashiers in the list get True; with the user switch at any other
                            ' value, every cashier does. Example: with ESB_TCBAM=1,
                            ' usr_ESB_TCBAM=1 and ESB_Cajero_TC="1001|1234", Cajero 1234 gives
                            ' True and Cajero 999 gives False.
                            If FullTCBAM = 1 Then
                                If UsuarioFullTCBAM = 1 Then
                                    For x As Integer = 0 To iTCCaj
                                        ' The string entry is compared with a Long by late
                                        ' binding, so it is converted to a number first: "01234"
                                        ' matches 1234, and reaching a non-numeric or empty entry
                                        ' throws, which the Catch turns into False.
                                        If Caj_TC(x) = Cajero Then
                                            Trucho = True
                                            Exit For
                                        End If
                                    Next
                                    Return Trucho
                                Else
                                    Trucho = True
                                    Return Trucho
                                End If
                            Else
                                Trucho = False
                                Return Trucho
                            End If

                        Case 816, 820
                            ' Same rule as the card branch, using the CLARO switch, the CLARO user
                            ' switch and the CLARO cashier list.
                            If FullCLARO = 1 Then
                                If UsuarioFullCLARO = 1 Then
                                    For x As Integer = 0 To iCLAROCaj
                                        If Caj_CLARO(x) = Cajero Then
                                            Trucho = True
                                            Exit For
                                        End If
                                    Next
                                    Return Trucho
                                Else
                                    Trucho = True
                                    Return Trucho
                                End If
                            Else
                                Trucho = False
                                Return Trucho
                            End If

                    End Select
                    'Aplicar Pago EEGSA
                Case 1
                    Select Case Transaccion
                        Case 78, 69
                            ' Same rule for agency 1 and the EEGSA transactions, using the EEGSA
                            ' switch, the EEGSA user switch and the EEGSA cashier list.
                            If FullEEGSA = 1 Then
                                If UsuarioFullEEGSA = 1 Then
                                    For x As Integer = 0 To iEEGSACaj
                                        If Caj_EEGSA(x) = Cajero Then
                                            Trucho = True
                                            Exit For
                                        End If
                                    Next
                                    Return Trucho
                                Else
                                    Trucho = True
                                    Return Trucho
                                End If

                            Else
                                Trucho = False
                                Return Trucho
                            End If
                    End Select

            End Select

            ' Default result when no branch returned, which is still False.
            Return Trucho

        Catch ex As Exception
            ' Any runtime failure inside the checks, including a bad cashier entry, reports False
            ' rather than propagating.
            Trucho = False
            Return Trucho
        End Try

    End Function

End Class
