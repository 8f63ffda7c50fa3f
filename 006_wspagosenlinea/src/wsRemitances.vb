' Exchanges tab-separated remittance files with an external sender and keeps a SQL Server
' remittance database in step with them. The import routine splits each input line into fields and
' decides per line whether it is a new remittance, a cancellation or a rejection. For a new
' remittance it upserts the customer and beneficiary through stored procedures and inserts the
' remittance, then writes one 21-column confirmation line per processed input line. The pay-file
' routine reads one branch's paid and voided remittances for a day and writes them in the same
' column layout. Each database method opens its own connection through GetConnection, runs its
' command through the shared sql field and closes the connection before returning.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text


''' <summary>
''' Apart from the shared command field, methods carry nothing between calls: each database method
''' builds its own connection and command and releases the connection before it returns.
''' </summary>
Public Class wsRemitances
    ''' <summary>
    ''' Shared by the database methods: each one assigns a fresh SqlCommand here, replacing whatever
    ''' command a previous call left, so two overlapping calls on one instance would use the same
    ''' field.
    ''' </summary>
    Dim sql As SqlCommand
    Private usuario, clave As String
    Dim igsInputPath, isOutputPath, isInputfile, isOutputFile, ErrText As String
    Private ApplStatus, ErrNo As Integer
    ' ***********************************************************************
    '     Property    : User
    '     Description : Store an user name
    '     arguments   : none
    ' ***********************************************************************
    Public Property user() As String
        Get
            Return usuario
        End Get
        Set(ByVal Value As String)
            usuario = Value
        End Set
    End Property
    ' ***********************************************************************
    '     Property    : Password
    '     Description : Store a password
    '     arguments   : none
    ' ***********************************************************************
    Public Property password() As String
        Get
            Return clave
        End Get
        Set(ByVal Value As String)
            clave = Value
        End Set
    End Property
    ''' <summary>
    ''' Left-pads after trimming: prepends asPADChar until the length reaches aiLen, e.g. padl("
    ''' 42", "0", 5) trims to "42" and returns "00042". Text already at or beyond aiLen comes back
    ''' trimmed but never cut, because the loop bound is then zero or negative and the body does not
    ''' run.
    ''' </summary>
    Function padl(ByVal asInputText As String, ByVal asPADChar As String, ByVal aiLen As Short) As String
        Dim liCont As Short
        padl = Trim(asInputText)
        For liCont = 1 To (aiLen - Len(padl))
            padl = asPADChar & padl
        Next liCont
    End Function
    ''' <summary>
    ''' Right-pad counterpart of padl: trims first, then appends asPADChar up to aiLen, e.g.
    ''' padr("PAGADO", " ", 30) gives the 6 letters plus 24 spaces. Because of the trim, leading
    ''' blanks in the input are lost, unlike String.PadRight used elsewhere in this class.
    ''' </summary>
    Function padr(ByVal asInputText As String, ByVal asPADChar As String, ByVal aiLen As Short) As String
        Dim liCont As Short
        padr = Trim(asInputText)
        For liCont = 1 To (aiLen - Len(padr))
            padr = padr & asPADChar
        Next liCont
    End Function
    '**********************************************************************
    'NOMBRE DE LA FUNCION     : GetConnection
    'DESCRIPCION              : Se establece coneccion contra la BDD
    'FECHA DE CREACION        : 04/05/2009 
    '*********************************************************************
    Public Function GetConnection() As SqlConnection
        Dim liReturn As Integer
        ' Reads the connection string from the sqlServerRemesas app setting and tries to open it.
        ' A failed open is shown by MsgBox and swallowed, so the returned connection may be
        ' closed; most callers test State = Open before running commands. Every caller owns the
        ' returned connection and must close and dispose it.
        Dim Connection As New SqlClient.SqlConnection()
        Dim strConnString As String
        strConnString = ConfigurationSettings.AppSettings.Get("sqlServerRemesas")
        Connection.ConnectionString = strConnString
        Try
            Connection.Open()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return Connection
    End Function
    ''' <summary>
    ''' Filters a string down to an allowed character set and returns the kept characters in their
    ''' original order. Asc codes 44 to 57 keep the comma, hyphen, period, slash and digits; 65 to
    ''' 90 and 97 to 122 keep ASCII letters; 32 keeps the space. The listed codes above 127 keep
    ''' characters that depend on the ANSI code page Asc uses. Example: "A#b 1" returns "Ab 1".
    ''' </summary>
    Function CheckSpecialCharacters(ByVal hilera As String) As String
        Dim numbers As String = ""
        Dim Cont As Integer
        ' In VB string comparison Nothing equals String.Empty, so a null input also returns ""
        ' here instead of failing on hilera.Length.
        If hilera = String.Empty Then
            Return numbers
        End If
        ' Mid is 1-based, so Cont runs from 1 to Length inclusive and each character is tested
        ' once.
        For Cont = 1 To hilera.Length
            If (Asc(Mid(hilera, Cont, 1)) >= 44 And Asc(Mid(hilera, Cont, 1)) <= 57) _
               Or (Asc(Mid(hilera, Cont, 1)) >= 65 And Asc(Mid(hilera, Cont, 1)) <= 90) _
               Or (Asc(Mid(hilera, Cont, 1)) >= 97 And Asc(Mid(hilera, Cont, 1)) <= 122) _
               Or Asc(Mid(hilera, Cont, 1)) = 130 Or Asc(Mid(hilera, Cont, 1)) = 160 _
               Or Asc(Mid(hilera, Cont, 1)) = 161 Or Asc(Mid(hilera, Cont, 1)) = 162 _
               Or Asc(Mid(hilera, Cont, 1)) = 163 Or Asc(Mid(hilera, Cont, 1)) = 164 _
               Or Asc(Mid(hilera, Cont, 1)) = 165 Or Asc(Mid(hilera, Cont, 1)) = 193 _
               Or Asc(Mid(hilera, Cont, 1)) = 201 Or Asc(Mid(hilera, Cont, 1)) = 205 _
               Or Asc(Mid(hilera, Cont, 1)) = 209 Or Asc(Mid(hilera, Cont, 1)) = 211 _
               Or Asc(Mid(hilera, Cont, 1)) = 218 Or Asc(Mid(hilera, Cont, 1)) = 32 Then

                numbers = numbers + Mid(hilera, Cont, 1)
            End If

        Next

        Return numbers
    End Function
    ''' <summary>
    ''' Returns the current value of one sequence column in a drawer's RM_DRAWER row, chosen by
    ''' asType: R reads FILESEQ, P reads PAYSEQ and M reads MODSEQ. It only reads; storing a new
    ''' value is done by UpdateFileSequence. With abUpdate set it first compares the drawer's
    ''' PROCESS_DT with today. On a new day it rewrites PROCESS_DT to today without touching any
    ''' sequence column.
    ''' </summary>
    Public Function GetNewFileSeq(ByVal abUpdate As Boolean, ByVal aiDrawer As Integer, ByVal asType As String) As Integer
        Dim sqlConect As SqlConnection
        Dim bError As Boolean
        Dim liSeq As Short
        Dim ldLastUpdateDate As Date
        Dim ldToday As Date
        Dim loFecha As Object
        Dim bNewDay As Boolean
        Dim liPayseq As Short
        Dim sSeqField As String
        ' If the connection did not open, every query is skipped and 0, the default of liSeq, is
        ' returned.
        sqlConect = GetConnection()
        If sqlConect.State = ConnectionState.Open Then
            sql = New SqlCommand()
            sql.Connection = sqlConect
            If abUpdate Then
                ldToday = Today
                sql.CommandText = "SELECT PROCESS_DT FROM RM_DRAWER WHERE DRAWER_NO = " & CStr(aiDrawer)
                Try
                    ' The scalar is converted to Date implicitly; on a query failure bError skips
                    ' the day comparison, so PROCESS_DT is left as it is.
                    ldLastUpdateDate = sql.ExecuteScalar
                Catch ex As Exception
                    bError = True
                    MsgBox(ex.Message)
                End Try
                'bnewday stands for change of day
                If Not bError Then
                    ' Whole Date values are compared, and Today carries no time part. A missing
                    ' drawer row gives Nothing, which converts to the minimum Date and so counts
                    ' as a new day; the UPDATE then matches no row.
                    If ldLastUpdateDate <> ldToday Then
                        bNewDay = True
                    End If
                    If bNewDay Then
                        ' Builds the date as month, day and year numbers without leading zeros,
                        ' joined by slashes, so the text in the UPDATE is month-first whatever the
                        ' current culture is.
                        loFecha = DatePart(DateInterval.Month, ldToday) & "/" & DatePart(DateInterval.Day, ldToday) _
                                  & "/" & DatePart(DateInterval.Year, ldToday)
                        ' Only the date is rewritten; if the UPDATE fails, MsgBox reports it and
                        ' the sequence read below still runs.
                        sql.CommandText = "UPDATE RM_DRAWER SET PROCESS_DT  = '" & loFecha & "' WHERE DRAWER_NO = " & CStr(aiDrawer)
                        Try
                            sql.ExecuteNonQuery()
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                    End If
                End If
            End If
            ' Any asType other than R, P or M leaves sSeqField Nothing. The SELECT below is then
            ' malformed, its exception is caught and 0 is returned.
            Select Case asType
                Case "R"
                    sSeqField = "FILESEQ"
                Case "P"
                    sSeqField = "PAYSEQ"
                Case "M"
                    sSeqField = "MODSEQ"
            End Select
            ' ISNULL maps a NULL column to -1, so -1 means the drawer row exists with no sequence
            ' yet. A result of 0 can come from a missing row, because Nothing converts to 0, or
            ' from a failed query.
            sql.CommandText = "SELECT isnull(" & sSeqField & ",-1) FROM RM_DRAWER WHERE DRAWER_NO = " & CStr(aiDrawer)
            Try
                ' liSeq is a Short, so a stored value outside -32768 to 32767 raises an overflow
                ' that is caught here and leaves 0.
                liSeq = sql.ExecuteScalar
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            sql.Dispose()
        End If
        sqlConect.Close()
        sqlConect.Dispose()
        GetNewFileSeq = liSeq
    End Function
    ''' <summary>
    ''' Builds the batch file name from "B", the number left-padded with zeros to ten digits, and
    ''' ".txt". For example, 123 has Len 3, gets seven zeros and becomes "B0000000123.txt". A
    ''' non-negative Integer has at most ten digits, so the zero count from StrDup is never
    ''' negative.
    ''' </summary>
    Public Function GetFileName(ByVal aiFileNum As Integer) As String
        Dim liLen As Integer
        Dim lsString As String
        Dim lsZeros As String
        liLen = Len(CStr(aiFileNum))
        lsZeros = StrDup(10 - liLen, "0")
        lsString = "B" & lsZeros & CStr(aiFileNum) & ".txt"
        GetFileName = lsString
    End Function
    ' **************************************
    '     Módulo      : GetTabChars
    '     Descripción : Devuelve el largo de una hilera desde aiStart hasta la primer vez que aparece un tabulador en esa hilera
    '     Retorno     : Entero
    ' *************************************
    Private Function IsPlainFileName(ByVal asFileName As String) As Boolean
        ' Accepts only a bare file name. Nothing, empty, "." and ".." are refused, and the last
        ' test refuses anything Path.GetFileName would shorten, such as "sub\x.txt", whose file
        ' part "x.txt" differs. The file routines call it before joining the name onto a directory
        ' by plain concatenation.
        If asFileName Is Nothing OrElse asFileName.Length = 0 Then
            Return False
        End If
        If asFileName = "." Or asFileName = ".." Then
            Return False
        End If
        Return Path.GetFileName(asFileName) = asFileName
    End Function
    ''' <summary>
    ''' Finds the first tab at or after the 1-based position aiStart, stores its position in
    ''' aiTabPos and returns the number of characters from aiStart up to the tab. Example: "ab"
    ''' &amp; tab &amp; "cd" from 1 gives aiTabPos 3 and a length of 2. With no further tab, or a
    ''' start past the end, InStr yields 0: aiTabPos becomes 0 and the result is -aiStart, which the
    ''' caller treats as the last field.
    ''' </summary>
    Public Function GetTabChars(ByVal asString As String, ByVal aiStart As Integer, ByRef aiTabPos As Integer) As Integer
        Dim lsTabCharacter As String
        lsTabCharacter = vbTab
        aiTabPos = InStr(aiStart, asString, lsTabCharacter, CompareMethod.Text)
        GetTabChars = aiTabPos - aiStart
    End Function
    ''' <summary>
    ''' Writes aiSequence into one sequence column of the RM_DRAWER row that matches both branch and
    ''' drawer: R sets FILESEQ, P sets PAYSEQ and V sets VOIDSEQ. Any other type releases the
    ''' command and connection and returns False without touching the database. The result is True
    ''' only when at least one row changed. Zero rows, -1 or an exception shown by MsgBox leave the
    ''' default False.
    ''' </summary>
    Public Function UpdateFileSequence(ByVal aiBranchNo As Integer, ByVal aiDrawer As Integer, ByVal asType As String, ByVal aiSequence As Short) As Boolean
        Dim sqlConect As SqlConnection
        Dim sSeqField As String
        sqlConect = GetConnection()
        sql = New SqlCommand()
        sql.Connection = sqlConect
        Select Case asType
            Case "R"
                sSeqField = "SET FILESEQ = " & CStr(aiSequence)
            Case "P"
                sSeqField = "SET PAYSEQ = " & CStr(aiSequence)
            Case "V"
                sSeqField = "SET VOIDSEQ = " & CStr(aiSequence)
            Case Else
                sql.Dispose()
                sqlConect.Close()
                sqlConect.Dispose()
                Return False
        End Select
        ' Values are inserted as text through CStr. For example, branch 3, drawer 7, type P and
        ' value 12 give "UPDATE RM_DRAWER SET PAYSEQ = 12 WHERE BRANCH_NO = 3 AND DRAWER_NO = 7".
        sql.CommandText = "UPDATE RM_DRAWER " & _
                          sSeqField & " WHERE BRANCH_NO = " & CStr(aiBranchNo) _
                          & " AND DRAWER_NO = " & CStr(aiDrawer)
        Dim liCount As Integer
        Dim lbError As Boolean
        Try
            liCount = sql.ExecuteNonQuery()
            Select Case liCount
                Case Is > 0
                    UpdateFileSequence = True
                Case Is = 0
                    UpdateFileSequence = False
                Case -1
                    UpdateFileSequence = False
            End Select
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' The Finally releases the command and connection on every path through the Try,
            ' including a failed update.
            sql.Dispose()
            sqlConect.Close()
            sqlConect.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Imports one tab-separated remittance file and returns how many insert calls came back with
    ''' 0. Input is read from asInputFilePath &amp; asFileName, and a confirmation file of the same
    ''' name is written under asOutputFilePath, so both paths must end with a directory separator.
    ''' The two Boolean flags decide whether existing customers and beneficiaries are looked up
    ''' before choosing insert or update mode. Each input line processed without an exception
    ''' produces one confirmation line.
    ''' </summary>
    Public Function ProcessFileProntoEnvios(ByVal asFileName As String, ByVal asInputFilePath As String, ByVal asOutputFilePath As String, ByVal abCheckcustomer As Boolean, ByVal abCheckBeneficiary As Boolean) As Integer
        Dim Invalidos As Integer
        Dim liColumnCount As Integer
        Dim liTabpos As Integer
        Dim liAuxpos As Integer
        Dim liTabLen As Integer
        Dim liFile As Integer
        Dim lsInputLine As String
        Dim gasInputLine() As String
        Dim liCustIDExt As Integer
        Dim lsRemitID As String
        Dim loline As String
        Dim loFileStream As StreamWriter
        Dim liStatus As Short
        Dim liNewStatus As Short
        Dim liCurrency As Short
        Dim lsModo As String
        Dim liCustID As Integer
        Dim lsFirstName As String
        Dim lsLastName As String
        Dim liUpdateCustStatus As Integer
        Dim lbExistCustomer As Boolean
        Dim liCountryId As Short
        Dim lsAddress As String
        Dim lsCity As String
        Dim lsState As String
        Dim lsZip As String
        Dim liBenefID As Integer
        Dim lbExist As Boolean
        Dim lsMunicipio As String
        Dim lsRemitidExT As String
        Dim lsResultLine As String
        Dim lsMessage As String
        Dim lsAux As String
        Dim lsErrMsg As String
        Dim lsError As String = ""
        Dim HostStatus As String
        Dim lsOferta1 As String
        Dim lsOferta2 As String
        Dim lsOferta3 As String
        Dim linumbenadd As Integer

        liColumnCount = 0
        Invalidos = 0

        ' The name is checked before any file is opened, so an invalid name throws
        ' ArgumentException and creates nothing.
        If Not IsPlainFileName(asFileName) Then
            Throw New ArgumentException("Nombre de archivo invalido", "asFileName")
        End If

        ' FreeFile supplies an unused VB file number. OpenShare.LockRead stops other processes
        ' from reading the input while this run has it open.
        liFile = FreeFile()
        FileOpen(liFile, asInputFilePath & asFileName, OpenMode.Input, OpenAccess.Read, OpenShare.LockRead)
        Try
        ' A StreamWriter built from a path alone overwrites any existing file of that name.
        loFileStream = New StreamWriter(asOutputFilePath & asFileName)

        Do While Not EOF(liFile) 'Recorre el inputfile hasta el EOF
            lsMessage = ""
            ' LineInput returns one line without its line terminator.
            lsInputLine = LineInput(liFile)
            liColumnCount = 0
            liTabpos = 0
            ' Splits the line on tabs into gasInputLine, adding one slot per field. Trace for "A",
            ' tab, "B", tab, "C": starts 1 and 3 find tabs at 2 and 4 and store "A" and "B". Start
            ' 5 finds none, stores "" and ends the loop, and the fix-up after the loop then stores
            ' "C". Two adjacent tabs give an empty field, because the length between them is 0.
            Do
                ' ReDim Preserve keeps the fields already split on this line. Since liColumnCount
                ' restarts at 0, the first ReDim of each line shrinks the array to one slot, so
                ' fields from a longer earlier line do not survive.
                ReDim Preserve gasInputLine(liColumnCount)
                ' liAuxpos keeps the previous tab position, 0 at the start of the line, because
                ' the call below overwrites liTabpos with the next one.
                liAuxpos = liTabpos
                ' liTabpos is passed ByRef, so it moves to the next tab, or to 0 when there is
                ' none, and that ends the Do loop.
                liTabLen = GetTabChars(lsInputLine, liTabpos + 1, liTabpos)

                If liTabLen > 0 Then
                    gasInputLine(liColumnCount) = Mid(lsInputLine, liAuxpos + 1, liTabLen)
                Else
                    gasInputLine(liColumnCount) = ""
                End If
                liColumnCount = liColumnCount + 1
            Loop While liTabpos > 0
            ' The last field has no closing tab, so the loop stored "" for it; any text after the
            ' last tab is copied here. A line ending in a tab leaves liAuxpos equal to its length
            ' and keeps the empty last field.
            If liAuxpos < Len(lsInputLine) Then
                gasInputLine(liColumnCount - 1) = Mid(lsInputLine, liAuxpos + 1)
            End If

            '*** chequea envios existentes ***
            lsRemitidExT = Trim(gasInputLine(1)) + CStr(Int(Trim(gasInputLine(2))))

            'si envio ya existe
            'primero chequea que si no sea cancelacion
            'chequea la moneda
            If Trim(gasInputLine(5)) <> "M" Then
                ' Reached when trimmed field 5 is not "M"; the line is rejected as CPO without any
                ' database lookup. The external ID used below is trimmed field 1 followed by field
                ' 2 converted to a whole number, e.g. "ABC" and "00123" give "ABC123". A
                ' non-numeric field 2 throws and aborts the run.
                lsMessage = "SOLO SE PERMITE MONEDA LOCAL"
                HostStatus = "CPO"
            ElseIf CheckExternalRemitance(lsRemitidExT, 12, lsRemitID) Then
                If Trim(gasInputLine(10)) = "CAN" Then 'Si es cancelado
                    ' Cancels through UpdateRemitance in mode 1, with constant values for the
                    ' user, payment and beneficiary fields. The current time is sent as the void
                    ' date and the input file name as the void file name. A True result marks the
                    ' line CAN.
                    If UpdateRemitance(lsRemitID, 1, 1201, 1201, 0, 12, _
                                       CStr(1), CStr(1), CStr(1), CStr(1), 1, CStr(1), CStr(1), Now(), CStr(1), 1, CStr(1), 1, asFileName) Then
                        HostStatus = "CAN"
                    Else
                        lsMessage = "NO SE PUEDE CANCELAR ENVIO"
                        HostStatus = "CPO"
                    End If
                Else
                    lsMessage = "ENVIO YA EXISTE EN EL SISTEMA"
                    HostStatus = "CPO"
                End If
            Else
                ' A cancellation for an ID that is not found is rejected as CPO without touching
                ' the database.
                If Trim(gasInputLine(10)) = "CAN" Then 'Si es cancelado
                    lsMessage = "ENVIO NO EXISTE EN EL SISTEMA"
                    HostStatus = "CPO"
                Else
                    ' PEN is set before the upserts and the insert and is written to the
                    ' confirmation file whatever they return; only the Invalidos count reflects an
                    ' insert result of 0.
                    HostStatus = "PEN"
                    lsModo = "I"
                    If abCheckcustomer Then
                        If CheckExternalCustomer(CStr(CLng(gasInputLine(0))), liCustID) Then
                            lsModo = "U"
                        End If
                    End If

                    ' The customer's first name comes from field 35 and the last name from fields
                    ' 31 and 32 joined by a space. Each new-remittance line therefore needs at
                    ' least 36 fields, or the index throws and ends the whole run.
                    lsFirstName = Trim(gasInputLine(35))
                    lsLastName = Trim(gasInputLine(31)) + " " + Trim(gasInputLine(32))
                    ' Field 0 is passed untrimmed as the alias and field 32 as the state. The
                    ' still-empty lsError fills the phone, address, city, ZIP, ID, email and
                    ' gender slots. liCustID takes UpdateCustomer's integer result and is passed
                    ' on to the insert below.
                    liCustID = UpdateCustomer(liCustID, 12, lsFirstName, " ", lsLastName, lsError, lsError, _
                                                lsError, lsError, gasInputLine(32), lsError, 95, lsError, 0, liUpdateCustStatus, _
                                                gasInputLine(0), lsError, lsModo, 0, lsError, Now(), lsMessage)
                    ' Reset so the beneficiary always starts in insert mode, whatever happened
                    ' with the customer.
                    lsModo = "I"

                    If abCheckBeneficiary Then
                        ' The beneficiary lookup uses the same field 0 alias as the customer
                        ' lookup.
                        If CheckExternalBeneficiary(CStr(CLng(gasInputLine(0))), liBenefID) Then
                            lsModo = "U"
                        End If
                    End If
                    ' The beneficiary's first name is field 34, which UpdateBeneficiary trims, and
                    ' the last name is fields 29 and 30. The outer Trim drops the joining space
                    ' when field 30 is empty.
                    lsFirstName = gasInputLine(34)
                    lsLastName = Trim(Trim(gasInputLine(29)) + " " + Trim(gasInputLine(30)))
                    ' Field 13 fills the address, 16 the home phone, 22 the office phone, 14 the
                    ' city, municipality and department alike, and 15 the country. liBenefID is
                    ' passed both as the ID and as the banker-client argument.
                    liBenefID = UpdateBeneficiary(liBenefID, 12, _
                          lsFirstName, lsLastName, gasInputLine(13), gasInputLine(16), _
                          gasInputLine(22), gasInputLine(14), gasInputLine(14), gasInputLine(14), _
                          gasInputLine(15), 2, 0, lsError, liBenefID, gasInputLine(0), 95, lsModo, 0)
                    liNewStatus = 1
                    If gasInputLine(5) = "M" Then
                        liCurrency = 2
                    Else
                        liCurrency = 1
                    End If
                    ' Field 6 goes in as both the amount and the total, with a zero charge. Field
                    ' 7 is the exchange rate, field 8 the paid amount and field 9 the message, and
                    ' field 0 becomes the second external ID. CDec throws on non-numeric text and
                    ' ends the run.
                    If InsertNewRemitance(lsRemitID, liCustID, liBenefID, 95, _
                                         12, 1201, 1, 2, CDec(gasInputLine(6)), 0, CDec(gasInputLine(6)), CDec(gasInputLine(7)), _
                                         CDec(gasInputLine(8)), "N", "", "", "", lsRemitidExT, gasInputLine(9), asFileName, 0, 0, 2, 1, gasInputLine(0)) = 0 Then

                        ' A 0 result also comes back when the insert throws or its connection did
                        ' not open, so those lines count as invalid too.
                        Invalidos = Invalidos + 1
                    End If
                End If
            End If

            '*** escribe output file
            ConfirmationFileProntoEnvios(loFileStream, HostStatus, "", gasInputLine(2), gasInputLine(1), Now, Now, gasInputLine(12), Now, Now, lsMessage, "", "", gasInputLine(0), "Guatemala")
        Loop
        Finally
        ' The Finally closes the input file number and the output writer even when a line throws,
        ' so the confirmation lines already written are flushed and kept before the exception
        ' reaches the caller.
        FileClose(liFile)
        If loFileStream IsNot Nothing Then loFileStream.Close()
        End Try
        loFileStream = Nothing
        ' Only insert calls that returned 0 are counted; lines rejected as CPO or cancelled are
        ' not.
        ProcessFileProntoEnvios = Invalidos
    End Function
    ''' <summary>
    ''' Writes the paid and voided remittances of one branch and day to asOutputFilePath &amp;
    ''' asOutpuFile in the 21-column confirmation layout and returns the number of lines written.
    ''' The file is created before the query runs, so a failed query still leaves an empty file and
    ''' returns 0.
    ''' </summary>
    Public Function PayFileProntoEnvios(ByVal asOutputFilePath As String, ByVal asOutpuFile As String, ByVal adDate As Date, ByVal aiBranchNo As Short) As Integer
        Dim sqlConect As SqlConnection
        Dim reader As SqlDataReader
        Dim loFileStream As StreamWriter
        ' li is an Object that starts as Nothing. The first li += 1 treats Nothing as 0, and with
        ' no rows it stays Nothing, which the Integer return converts to 0.
        Dim li As Object
        Dim lsConfirmaLine As String
        If Not IsPlainFileName(asOutpuFile) Then
            Throw New ArgumentException("Nombre de archivo invalido", "asOutpuFile")
        End If
        ' Created before the Try, so if this constructor throws, no connection has been opened
        ' yet.
        loFileStream = New StreamWriter(asOutputFilePath & asOutpuFile)
        sqlConect = GetConnection()
        Try
        sql = New SqlCommand()
        sql.Connection = sqlConect
        ' Columns by ordinal: 0 external ID, 1 paid ID, 2 paid date, 3 paid-to name, 4 receipt
        ' branch as three characters (16 when NULL), 5 creation date, 6 second external ID, 7 paid
        ' time, 8 creation time, 9 status, 10 void date, 11 void time. Style 101 gives mm/dd/yyyy
        ' and style 108 gives hh:mm:ss.
        sql.CommandText = "SELECT REMITIDEXT, " & _
       "       PAIDID, " & _
       "       convert(char(10),PAIDDATE,101) AS PAIDDATE, " & _
       "       PAIDTO, " & _
       "       CONVERT(CHAR(3),ISNULL(RECEIPTBRANCH,16)) AS RECEIPTBRANCH, " & _
       "       convert(char(10),CREATEDT,101) AS CREATEDDT, " & _
       "       REMITIDEXT2, " & _
       "       convert(char(08),PAIDDATE,108) AS PAIDTIME, " & _
       "       convert(char(08),DATETIME,108) AS CREATEDTIME, " & _
       "       STATUS, " & _
       "       convert(char(10),VOIDDATE,101) AS VOIDDATE, " & _
       "       convert(char(08),VOIDDATE,108) AS VOIDTIME " & _
       "FROM  RM_REMITANCES  " & _
       "WHERE BRANCHNO = " & CStr(aiBranchNo) & _
       "       AND STATUS IN ('R','V') " & _
       "       AND ( CONVERT(CHAR(10),PAIDDATE,103) = '" & adDate & _
                    "' or " & _
             "             CONVERT(CHAR(10),VOIDDATE,103) = '" & adDate & "')"

        ' A row matches when its paid or void date, formatted with style 103 as dd/mm/yyyy, equals
        ' adDate converted to text by VB's culture-dependent conversion, so matches need a culture
        ' that prints dates that way. The query may run for up to 25 seconds.
        sql.CommandTimeout = 25
        Try
            reader = sql.ExecuteReader()
        Catch ex As Exception
            MsgBox(ex.Message)
            ' Returning inside the Try still runs the Finally, which closes the writer, command
            ' and connection.
            Return 0
        End Try

        ' Rows with status R are written as paid, with their paid ID, date, time, name and branch.
        ' Any other status, which the query limits to V, gets the void date and time and blanks in
        ' the paid-only columns.
        Do While reader.Read()
            lsConfirmaLine = ""
            'codigo del banco
            If reader.GetString(9) = "R" Then
                lsConfirmaLine = lsConfirmaLine & padr("PAGADO", " ", 30)
            Else
                lsConfirmaLine = lsConfirmaLine & padr("CANCELADO", " ", 30)
            End If

            'id transaccion
            If reader.GetString(9) = "R" Then
                ' PadRight neither trims nor cuts, so a paid ID longer than 25 characters widens
                ' this column; the tabs still keep column order.
                lsConfirmaLine = lsConfirmaLine & vbTab & reader.GetString(1).PadRight(25, " ")
            Else
                lsConfirmaLine = lsConfirmaLine & vbTab & Space(25)
            End If
            'numero de envio
            lsConfirmaLine = lsConfirmaLine & vbTab & padr(Mid(reader.GetString(0), 6), " ", 10)
            ' The stored external ID is split back into two parts: from character 6 on as the
            ' number and its first five characters as the office, e.g. "AB123456" gives "456" and
            ' "AB123". This matches the import's office-then-number ID when the office part is
            ' five characters long.
            lsConfirmaLine = lsConfirmaLine & vbTab & padr(Mid(reader.GetString(0), 1, 5), " ", 5)
            'Fecha de entrega
            If reader.GetString(9) = "R" Then
                ' These dates are already text in mm/dd/yyyy from style 101, while
                ' ConfirmationFileProntoEnvios formats its dates as dd/MM/yyyy.
                lsConfirmaLine = lsConfirmaLine & vbTab & reader.GetString(2)
            Else
                lsConfirmaLine = lsConfirmaLine & vbTab & reader.GetString(10)
            End If
            'hora de pago
            If reader.GetString(9) = "R" Then
                lsConfirmaLine = lsConfirmaLine & vbTab & reader.GetString(7)
            Else
                lsConfirmaLine = lsConfirmaLine & vbTab & reader.GetString(11)
            End If
            'Nombre de persona que retira
            If reader.GetString(9) = "R" Then
                lsConfirmaLine = lsConfirmaLine & vbTab & reader.GetString(3).PadRight(50, " ")
            Else
                lsConfirmaLine = lsConfirmaLine & vbTab & Space(50)
            End If

            'Estado
            If reader.GetString(9) = "R" Then
                ' ENT and CPO are the same three-letter codes the import's confirmation lines
                ' carry in this column.
                lsConfirmaLine = lsConfirmaLine & vbTab & "ENT"
            Else
                lsConfirmaLine = lsConfirmaLine & vbTab & "CPO"
            End If

            'numero de control de pago
            lsConfirmaLine = lsConfirmaLine & vbTab & reader.GetString(5).PadRight(10, " ")
            'hora de digitación
            lsConfirmaLine = lsConfirmaLine & vbTab & reader.GetString(8).PadRight(8, " ")
            'notas de confirmación
            lsConfirmaLine = lsConfirmaLine & vbTab & Space(50)
            ' Columns 11 to 13 are three blank 50-character note fields. The operation code,
            ' channel and flag that follow are constants.
            lsConfirmaLine = lsConfirmaLine & vbTab & Space(50)
            lsConfirmaLine = lsConfirmaLine & vbTab & Space(50)
            'codigo de operacion
            lsConfirmaLine = lsConfirmaLine & vbTab & Space(4)
            'canal
            lsConfirmaLine = lsConfirmaLine & vbTab & "0420"
            'flag
            lsConfirmaLine = lsConfirmaLine & vbTab & "N"
            'nombre del banco
            lsConfirmaLine = lsConfirmaLine & vbTab & padr("BANCO DALDEVIO", " ", 30)
            'numero de control
            lsConfirmaLine = lsConfirmaLine & vbTab & reader.GetString(6).PadLeft(10, " ")
            'oficina de pago
            If reader.GetString(9) = "R" Then
                ' The receipt branch is right-aligned in three characters; the query already puts
                ' 16 in place of NULL.
                lsConfirmaLine = lsConfirmaLine & vbTab & reader.GetString(4).PadLeft(3, " ")
            Else
                lsConfirmaLine = lsConfirmaLine & vbTab & Space(3)
            End If

            'numero de identificación
            lsConfirmaLine = lsConfirmaLine & vbTab & Space(20)
            'ciudad de pago
            lsConfirmaLine = lsConfirmaLine & vbTab & padr("GUATEMALA", " ", 30)

            ' One output line per row; li counts them for the return value.
            loFileStream.WriteLine(lsConfirmaLine)
            li += 1
        Loop
        ' reader is set to Nothing after closing, so the Finally does not close it a second time.
        reader.Close()
        reader = Nothing
        Finally
        ' Closes the reader only when an exception stopped the read loop, because the normal path
        ' has already cleared it.
        If reader IsNot Nothing Then reader.Close()
        loFileStream.Close()
        sql.Dispose()
        sqlConect.Close()
        sqlConect.Dispose()
        End Try
        loFileStream = Nothing
        Return li
    End Function
    ''' <summary>
    ''' Formats one confirmation line of 21 tab-separated columns and writes it to asOutputFile.
    ''' asTipoConfirm must be ENT, PEN, CAN or CPO. The code selects the 30-character status word in
    ''' column 1, and its first three letters form column 8. Any other code leaves lsTipoConfirm
    ''' Nothing, and its PadRight call throws.
    ''' </summary>
    Function ConfirmationFileProntoEnvios(ByRef asOutputFile As StreamWriter, ByVal asTipoConfirm As String, ByVal asCedula As String, ByVal asEnvio As String, ByVal asOficina As String, _
                                     ByVal asFechaEntrega As Date, ByVal asHoraEntrega As Date, ByVal asNombreBenef As String, _
                                     ByVal asFechaDigi As Date, ByVal asHoraDigi As Date, ByVal asNota1 As String, _
                                     ByVal asNota2 As String, ByVal asNota3 As String, ByVal asNoCtrlPago As String, _
                                     ByVal asCiudadPago As String) As Boolean
        Dim lbOk As Boolean
        Dim lsTipoConfirm As String
        Dim lsConfirmaLine As String
        Select Case asTipoConfirm
            Case "ENT"
                lsTipoConfirm = "PAGADO"
            Case "PEN"
                lsTipoConfirm = "PENDIENTE"
            Case "CAN"
                lsTipoConfirm = "CANCELADO"
            Case "CPO"
                lsTipoConfirm = "CON PROBLEMAS"
        End Select
        lsConfirmaLine = ""
        ' String.PadRight pads without trimming or truncating, so a value longer than its width
        ' shifts later text; the tab separators still keep column order.
        lsConfirmaLine = lsConfirmaLine & lsTipoConfirm.PadRight(30, " ") '1
        lsConfirmaLine = lsConfirmaLine & vbTab & asCedula.PadRight(25, " ")
        lsConfirmaLine = lsConfirmaLine & vbTab & asEnvio.PadRight(10, " ")
        lsConfirmaLine = lsConfirmaLine & vbTab & asOficina.PadRight(5, " ")
        ' The format string fixes day-first order with two-digit day and month; the separator
        ' printed for each "/" comes from the current culture.
        lsConfirmaLine = lsConfirmaLine & vbTab & asFechaEntrega.ToString("dd/MM/yyyy") ' 5
        ' HH is a 24-hour clock, so 14:05:09 prints as 14:05:09.
        lsConfirmaLine = lsConfirmaLine & vbTab & asHoraEntrega.ToString("HH:mm:ss")
        lsConfirmaLine = lsConfirmaLine & vbTab & asNombreBenef.PadRight(50, " ") ' 7
        ' Mid takes up to three characters, so each of the four accepted codes appears unchanged.
        lsConfirmaLine = lsConfirmaLine & vbTab & Mid(asTipoConfirm, 1, 3) ' 8
        lsConfirmaLine = lsConfirmaLine & vbTab & asFechaDigi.ToString("dd/MM/yyyy") ' 9
        lsConfirmaLine = lsConfirmaLine & vbTab & asHoraDigi.ToString("HH:mm:ss") ' 10
        lsConfirmaLine = lsConfirmaLine & vbTab & asNota1.PadRight(50, " ") ' 11
        lsConfirmaLine = lsConfirmaLine & vbTab & asNota2.PadRight(50, " ") ' 12
        lsConfirmaLine = lsConfirmaLine & vbTab & asNota3.PadRight(50, " ") ' 13
        'codigo de operaciòn
        lsConfirmaLine = lsConfirmaLine & vbTab & Space(4) ' 14
        'canal
        lsConfirmaLine = lsConfirmaLine & vbTab & "0420" ' 15
        'flag
        lsConfirmaLine = lsConfirmaLine & vbTab & "N" ' 16
        'nombre del banco
        lsConfirmaLine = lsConfirmaLine & vbTab & padr("BANCO DALDEVIO", " ", 30) ' 17
        'numero control pago
        lsConfirmaLine = lsConfirmaLine & vbTab & asNoCtrlPago.PadRight(10, " ") ' 18
        'oficina que pago
        lsConfirmaLine = lsConfirmaLine & vbTab & Space(3) ' 19
        'numero de identificación
        lsConfirmaLine = lsConfirmaLine & vbTab & Space(20) ' 20
        'ciudad de pago
        lsConfirmaLine = lsConfirmaLine & vbTab & asCiudadPago.PadRight(30, " ") ' 21

        ' The writer is left open; the caller closes it after the last line.
        asOutputFile.WriteLine(lsConfirmaLine)

        Return lbOk
    End Function
    '**********************************************************************
    'NOMBRE DE LA FUNCION     : CheckExternalRemitance
    'DESCRIPCION              : Checa si un envio existe
    'FECHA DE CREACION        : 04/05/2009
    '*********************************************************************
    Public Function CheckExternalRemitance(ByVal asRemitIDExt As String, ByVal aiBranchNo As Short, ByRef asRemitID As String) As Boolean
        ' Looks up the internal REMITID for an external ID within a branch, returns it through
        ' asRemitID and reports whether one was found. With no row ExecuteScalar gives Nothing,
        ' and Trim(Nothing) is "" in VB, so the result is False. A closed connection skips the
        ' query and gives the same result.
        Dim sqlConect As SqlConnection
        Dim lsRemitID As String
        sqlConect = GetConnection()
        sql = New SqlCommand()
        sql.Connection = sqlConect

        ' The external ID is bound as a parameter, while the numeric branch is joined into the
        ' text.
        sql.CommandText = "SELECT REMITID FROM RM_REMITANCES WHERE BRANCHNO = " & CStr(aiBranchNo) & " AND REMITIDEXT = @remitidext"
        ' Appending "" turns a Nothing argument into an empty string, so the parameter always
        ' carries a value.
        sql.Parameters.Add("@remitidext", SqlDbType.VarChar).Value = asRemitIDExt & ""
        If sqlConect.State = ConnectionState.Open Then
            Try
                lsRemitID = sql.ExecuteScalar
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
        sql.Dispose()
        sqlConect.Close()
        sqlConect.Dispose()
        asRemitID = lsRemitID
        If Trim(lsRemitID) = "" Then
            CheckExternalRemitance = False
        Else
            CheckExternalRemitance = True
        End If
    End Function
    '**********************************************************************
    'NOMBRE DE LA FUNCION     : CheckExternalCustomer
    'DESCRIPCION              : Verifica si un cliente existe en la tabla
    '                           de clientes de remesas
    'FECHA DE CREACION        : 2/11/02
    'FECHA DE MOFICACION      : 10/11/02
    '                         : 31/03/08
    '*********************************************************************
    Public Function CheckExternalCustomer(ByVal asExternalCustid As String, ByRef aiCustID As Integer) As Boolean
        ' Reports whether RM_CUSTOMERS has a row whose ALIASCUSTID equals the given text; only a
        ' CUSTID above 0 counts as found. A missing row gives Nothing, which converts to 0, so it
        ' returns False, as do a query failure and a closed connection.
        Dim sqlConect As SqlConnection
        Dim liCustID As Integer
        sqlConect = GetConnection()
        If sqlConect.State = ConnectionState.Open Then
            sql = New SqlCommand()
            sql.Connection = sqlConect
            sql.CommandText = "SELECT CUSTID FROM RM_CUSTOMERS WHERE ALIASCUSTID = @aliascustid"
            sql.Parameters.Add("@aliascustid", SqlDbType.VarChar).Value = asExternalCustid & ""
            Try
                liCustID = sql.ExecuteScalar
            Catch ex As Exception
                MsgBox(ex.Message)
                liCustID = 0
            End Try
            sql.Dispose()
        End If
        sqlConect.Close()
        sqlConect.Dispose()
        If liCustID > 0 Then
            CheckExternalCustomer = True
        Else
            CheckExternalCustomer = False
        End If
    End Function
    '**********************************************************************
    'NOMBRE DE LA FUNCION     : CheckExternalBeneficiary
    'DESCRIPCION              : Verifica si un Benef existe en la tabla
    '                           de Benef de remesas con el codigo del cliente 
    '                           de banco
    'FECHA DE CREACION        : 16/03/03
    'FECHA DE MOFICACION      : 31/03/08
    '*********************************************************************
    Public Function CheckExternalBeneficiary(ByVal asExternalBenefId As String, ByRef aiBenefID As Integer) As Boolean
        ' Uses the same lookup pattern for RM_BENEFICIARIES by ALIASBENEFID. ISNULL turns a NULL
        ' BENEFID into 0, and a missing row gives Nothing, converted to 0, so both report False;
        ' only an ID above 0 returns True.
        Dim sqlConect As SqlConnection
        sqlConect = GetConnection()
        Dim li As Integer = 0
        If sqlConect.State = ConnectionState.Open Then
            sql = New SqlCommand()
            sql.Connection = sqlConect
            sql.CommandText = "SELECT ISNULL(BENEFID,0)  FROM RM_BENEFICIARIES WHERE ALIASBENEFID = @aliasbenefid"
            sql.Parameters.Add("@aliasbenefid", SqlDbType.VarChar).Value = asExternalBenefId & ""
            Try
                li = sql.ExecuteScalar
            Catch ex As Exception
                MsgBox(ex.Message)
                li = 0
            End Try
            ' The connection is closed here and again after the If; closing an already closed
            ' SqlConnection has no effect.
            sqlConect.Close()
            sql.Dispose()
        End If
        sqlConect.Close()
        sqlConect.Dispose()
        If li > 0 Then
            CheckExternalBeneficiary = True
        Else
            CheckExternalBeneficiary = False
        End If
    End Function
    '*****************************************************
    '     Módulo      : Update Customer
    '     Descripción : Funcion para actualizar datos de personas.
    '     Argumentos  : Todos los datos de una persona
    '     Retorno     : Entero con cero si es OK
    ' *****************************************************
    Public Function UpdateCustomer(ByRef aiCustId As Integer, ByVal aiBranchNo As Integer, ByVal asFirstName As String, ByVal asMiddleName As String, ByVal asLastName As String, _
                                   ByVal asHomePhone As String, ByVal asWorkPhone As String, ByVal asAddress As String, _
                                   ByVal asCity As String, ByVal asState As String, ByVal asZIP As String, _
                                   ByVal aiUserId As Integer, ByVal asID As String, ByVal asIDType As Integer, _
                                   ByVal aiLastBenef As Integer, ByVal asAliasCustID As String, ByVal asEmail As String, ByVal asOpcion As String, ByVal aiModo As Short, _
                                   ByVal asGender As String, ByVal adtBirthDay As Date, ByRef asErrMsg As String) As Integer
        Dim liError As Integer
        Dim lsConnectionType As Integer
        Dim lsOpenType As String
        Dim lsUserName As String
        Dim liReturn As Integer
        Dim sqlConect As SqlConnection
        Dim lsSpName As String
        Dim liPhoneLen As Integer
        Dim liCont As Integer
        Dim liExistCust As Integer = 0
        Dim strConnString As String
        Dim aiMode As Integer = 0
        Dim aiBInfo As Integer = 0

        'aiModo = modo habilitado

        liError = 0
        If Trim(asMiddleName) = "" Then
            asMiddleName = " "
        End If

        'Abrir conexion
        sqlConect = GetConnection()

        'Si la conexion es exitosa
        If sqlConect.State = ConnectionState.Open Then
            sql = New SqlCommand()
            sql.CommandText = "sp_rm_customers"
            sql.CommandType = CommandType.StoredProcedure
            sql.Connection = sqlConect

            'Parametro de retorno
            sql.Parameters.Add("@returnvalue", DbType.Int16)
            ' ReturnValue direction makes this parameter receive the procedure's RETURN code after
            ' ExecuteNonQuery.
            sql.Parameters("@returnvalue").Direction = ParameterDirection.ReturnValue
            'Parametros de entrada
            sql.Parameters.Add("@i_custid", DbType.Int32)
            sql.Parameters.Add("@i_branchno", DbType.Int16)

            sql.Parameters.Add("@i_firstname", DbType.String)
            sql.Parameters.Add("@i_middlename", DbType.String)
            sql.Parameters.Add("@i_lastname", DbType.String)
            sql.Parameters.Add("@i_homephone", DbType.String)
            sql.Parameters.Add("@i_workphone", DbType.String)
            sql.Parameters.Add("@i_address", DbType.String)
            sql.Parameters.Add("@i_city", DbType.String)
            sql.Parameters.Add("@i_state", DbType.String)
            sql.Parameters.Add("@i_zip", DbType.String)
            sql.Parameters.Add("@i_userid", DbType.Int16)
            sql.Parameters.Add("@i_id", DbType.String)
            sql.Parameters.Add("@i_idtype", DbType.Int16)
            sql.Parameters.Add("@i_lastbenef", DbType.Int16)
            ' Declared input-output and sent as 0; the value coming back is not read here.
            sql.Parameters("@i_lastbenef").Direction = ParameterDirection.InputOutput

            sql.Parameters.Add("@i_aliascustid", DbType.String)
            sql.Parameters.Add("@i_email", DbType.String)
            sql.Parameters.Add("@i_opcion", DbType.String)
            sql.Parameters.Add("@i_modo", DbType.Int16)
            sql.Parameters.Add("@i_gender", DbType.String)
            sql.Parameters.Add("@i_birthday", DbType.DateTime)

            'Parametros de entrada
            If asOpcion = "U" Then
                ' Only an update sends the customer ID; for any other option this parameter is
                ' left without a value.
                sql.Parameters("@i_custid").Value = aiCustId
            End If
            sql.Parameters("@i_branchno").Value = aiBranchNo


            sql.Parameters("@i_firstname").Value = Trim(asFirstName)
            sql.Parameters("@i_middlename").Value = Trim(asMiddleName)
            sql.Parameters("@i_lastname").Value = Trim(asLastName)
            sql.Parameters("@i_homephone").Value = Trim(asHomePhone)
            sql.Parameters("@i_workphone").Value = Trim(asWorkPhone)
            sql.Parameters("@i_address").Value = Trim(asAddress)
            sql.Parameters("@i_city").Value = Trim(asCity)
            sql.Parameters("@i_state").Value = Trim(asState)
            sql.Parameters("@i_zip").Value = Trim(asZIP)
            sql.Parameters("@i_userid").Value = aiUserId
            sql.Parameters("@i_id").Value = Trim(asID)
            sql.Parameters("@i_idtype").Value = asIDType
            sql.Parameters("@i_lastbenef").Value = 0

            sql.Parameters("@i_aliascustid").Value = asAliasCustID
            sql.Parameters("@i_email").Value = Trim(asEmail)
            sql.Parameters("@i_opcion").Value = Trim(asOpcion)
            ' @i_modo is sent as 0, whatever aiModo holds.
            sql.Parameters("@i_modo").Value = 0

            sql.Parameters("@i_gender").Value = Trim(asGender)
            sql.Parameters("@i_birthday").Value = adtBirthDay

            'Ejecuta store procedure
            Try
                sql.ExecuteNonQuery()
                ' The return code is read only after a successful execute; on an exception the
                ' Catch sets -1 instead.
                liError = sql.Parameters("@returnvalue").Value

            Catch ex As Exception
                MsgBox(ex.Message)
                liError = -1
            End Try

            sql.Dispose()
            sqlConect.Close()
        End If
        sqlConect.Dispose()
        Return liError
    End Function
    '******************************************************
    '     Módulo      : Update Beneficiary
    '     Descripción : Funcion para actualizar datos de personas.
    '     Argumentos  : Todos los datos de una persona
    '     Retorno     : Entero con cero si es OK
    '******************************************************
    Public Function UpdateBeneficiary(ByRef aiBenefId As Integer, ByVal aiBranchNo As Integer, ByVal asNombres As String, _
                                   ByVal asApellidos As String, ByVal asDireccion As String, ByVal asTelCasa As String, _
                                   ByVal asTelOficina As String, ByVal asCiudad As String, ByVal asMunicipio As String, _
                                   ByVal asDepartamento As String, ByVal asPais As String, ByVal aiIdPais As Integer, _
                                   ByVal aiZona As Short, ByVal asZIP As String, ByVal aiClienteBanker As Integer, _
                                   ByVal asAliasBenefID As String, ByVal aiUserId As Integer, ByVal asOpcion As String, ByVal aiModo As Short) As Integer
        ' Runs sp_rm_beneficiaries with the beneficiary data and returns the procedure's return
        ' value: -1 when the call throws and 0 when the connection did not open. Text values are
        ' trimmed before binding, except the alias, which is sent as given.
        Dim liError As Integer
        Dim lsConnectionType As Integer
        Dim lsOpenType As String
        Dim lsUserName As String
        Dim liReturn As Integer
        Dim sqlConect As SqlConnection
        Dim lsSpName As String
        Dim liExistCust As Integer
        Dim liPhoneLen As Integer
        Dim liCont As Integer

        'Abrir conexion
        sqlConect = GetConnection()

        'Si la conexion es exitosa
        If sqlConect.State = ConnectionState.Open Then
            sql = New SqlCommand()

            ' Parametros del store procedure
            sql.CommandText = "sp_rm_beneficiaries"
            sql.CommandType = CommandType.StoredProcedure
            sql.Connection = sqlConect

            'Parametro de retorno
            sql.Parameters.Add("@returnvalue", DbType.Int16)
            sql.Parameters("@returnvalue").Direction = ParameterDirection.ReturnValue


            'Parametros de entrada
            sql.Parameters.Add("@i_benefid", DbType.Int32)
            sql.Parameters("@i_benefid").Direction = ParameterDirection.InputOutput
            sql.Parameters.Add("@i_branchno", DbType.Int16)
            sql.Parameters.Add("@i_nombres", DbType.String)
            sql.Parameters.Add("@i_apellidos", DbType.String)
            sql.Parameters.Add("@i_direccion", DbType.String)
            sql.Parameters.Add("@i_telcasa", DbType.String)
            sql.Parameters.Add("@i_teloficina", DbType.String)
            sql.Parameters.Add("@i_ciudad", DbType.String)
            sql.Parameters.Add("@i_municipio", DbType.String)
            sql.Parameters.Add("@i_departamento", DbType.String)
            sql.Parameters.Add("@i_pais", DbType.String)
            sql.Parameters.Add("@i_id_pais", DbType.Int16)
            sql.Parameters.Add("@i_zona", DbType.Int16)
            sql.Parameters.Add("@i_codigopostal", DbType.String)
            sql.Parameters.Add("@i_clientebanker", DbType.Int32)
            sql.Parameters.Add("@i_aliasbenefid", DbType.String)
            sql.Parameters.Add("@i_userid", DbType.Int16)
            sql.Parameters.Add("@i_opcion", DbType.String)
            sql.Parameters.Add("@i_modo", DbType.Int16)

            'Parametros de entrada

            sql.Parameters("@i_branchno").Value = aiBranchNo
            sql.Parameters("@i_nombres").Value = Trim(asNombres)
            sql.Parameters("@i_apellidos").Value = Trim(asApellidos)
            sql.Parameters("@i_direccion").Value = Trim(asDireccion)
            sql.Parameters("@i_telcasa").Value = Trim(asTelCasa)
            sql.Parameters("@i_teloficina").Value = Trim(asTelOficina)
            sql.Parameters("@i_ciudad").Value = Trim(asCiudad)
            sql.Parameters("@i_municipio").Value = Trim(asMunicipio)
            sql.Parameters("@i_departamento").Value = Trim(asDepartamento)
            sql.Parameters("@i_pais").Value = Trim(asPais)
            sql.Parameters("@i_zona").Value = aiZona
            sql.Parameters("@i_codigopostal").Value = Trim(asZIP)
            sql.Parameters("@i_clientebanker").Value = aiClienteBanker
            sql.Parameters("@i_aliasbenefid").Value = asAliasBenefID

            sql.Parameters("@i_userid").Value = aiUserId
            sql.Parameters("@i_opcion").Value = Trim(asOpcion)
            ' As in UpdateCustomer, @i_modo is sent as 0, whatever aiModo holds.
            sql.Parameters("@i_modo").Value = 0


            'Ejecuta store procedure
            Try
                sql.ExecuteNonQuery()
                liError = sql.Parameters("@returnvalue").Value

            Catch ex As Exception
                MsgBox(ex.Message)
                liError = -1
            End Try
            sql.Dispose()
            sqlConect.Close()
        End If
        sqlConect.Dispose()
        Return liError
    End Function
    ''' <summary>
    ''' Inserts a remittance through sp_insert_rm_remitances and returns the procedure's return
    ''' value. The result is never assigned when the execute throws, which only writes to Debug
    ''' output, or when the connection did not open. Both cases therefore return 0, which the import
    ''' routine counts as invalid.
    ''' </summary>
    Public Function InsertNewRemitance(ByRef asRemitid As String, ByVal aiCustId As Integer, ByVal aiBenefId As Integer, ByVal aiUserId As Short, ByVal aiBranchNo As Short, _
                          ByVal aiDrawerNo As Short, ByVal aiOricurrId As Short, ByVal aiDestCurrId As Short, ByVal anAmount As Decimal, ByVal anChargeAmount As Decimal, _
                          ByVal anTotalAmount As Decimal, ByVal anExchangeRate As Decimal, ByVal anPaidAmount As Decimal, ByVal asCharge As String, ByVal asTransferAcctNo As String, _
                          ByVal asTransferAcctType As String, ByVal asRateType As String, ByVal asRemitidExt As String, ByVal asMessage As String, ByVal asOriginFileName As String, _
                          ByVal anCashRecived As Decimal, ByVal anChange As Decimal, ByVal aiCountry As Short, ByVal aiAgent As Short, ByVal asRemitIDExt2 As String) As Integer
        Dim lsConnectionType As Integer
        Dim lsOpenType As String
        Dim lsUserName As String
        Dim liReturn As Integer
        Dim sqlConect As SqlConnection
        Dim lsSpName As String
        Dim strConnString As String
        Dim liPhoneLen As Integer
        Dim liCont As Integer


        'Abrir conexion
        sqlConect = GetConnection()

        'Si la conexion es exitosa
        If sqlConect.State = ConnectionState.Open Then
            sql = New SqlCommand()

            sql.Connection = sqlConect

            sql.CommandText = "sp_insert_rm_remitances"
            sql.CommandType = CommandType.StoredProcedure

            'Parametro de retorno
            sql.Parameters.Add("returnvalue", DbType.Int16)
            sql.Parameters("returnvalue").Direction = ParameterDirection.[ReturnValue]

            'Parametro de salida
            sql.Parameters.Add("@o_remitid", DbType.String)
            sql.Parameters("@o_remitid").Direction = ParameterDirection.Output

            'Parametros de entrada
            sql.Parameters.Add("@i_custid", DbType.Int32)
            sql.Parameters.Add("@i_benefid", DbType.Int32)
            sql.Parameters.Add("@i_userid", DbType.Int16)
            sql.Parameters.Add("@i_branchno", DbType.Int16)
            sql.Parameters.Add("@i_drawerno", DbType.Int16)
            sql.Parameters.Add("@i_origcurrid", DbType.Int16)
            sql.Parameters.Add("@i_destcurrid", DbType.Int16)
            sql.Parameters.Add("@i_amount", DbType.Currency)
            sql.Parameters.Add("@i_chargeamt", DbType.Currency)
            sql.Parameters.Add("@i_totalamount", DbType.Currency)
            sql.Parameters.Add("@i_rateexchange", DbType.Currency)
            sql.Parameters.Add("@i_paidamount", DbType.Currency)
            sql.Parameters.Add("@i_charge", DbType.String)
            sql.Parameters.Add("@i_transferacctno", DbType.String)
            sql.Parameters.Add("@i_transferaccttype", DbType.String)
            sql.Parameters.Add("@i_ratetype", DbType.String)
            sql.Parameters.Add("@i_remitidext", DbType.String)
            sql.Parameters.Add("@i_message", DbType.String)
            sql.Parameters.Add("@i_originfilename", DbType.String)
            sql.Parameters.Add("@i_cash_received", DbType.Currency)
            sql.Parameters.Add("@i_change", DbType.Currency)
            sql.Parameters.Add("@i_country", DbType.Int16)
            sql.Parameters.Add("@i_agent", DbType.Int16)
            sql.Parameters.Add("@i_officerid", DbType.Int16)
            sql.Parameters.Add("@i_check_received", DbType.Currency)

            sql.Parameters.Add("@i_remitidext2", DbType.String)

            sql.Parameters("@i_custid").Value = aiCustId
            sql.Parameters("@i_benefid").Value = aiBenefId
            sql.Parameters("@i_userid").Value = aiUserId
            sql.Parameters("@i_branchno").Value = aiBranchNo
            sql.Parameters("@i_drawerno").Value = aiDrawerNo
            sql.Parameters("@i_origcurrid").Value = aiOricurrId
            sql.Parameters("@i_destcurrid").Value = aiDestCurrId
            sql.Parameters("@i_amount").Value = anAmount
            sql.Parameters("@i_chargeamt").Value = anChargeAmount
            sql.Parameters("@i_totalamount").Value = anTotalAmount
            sql.Parameters("@i_rateexchange").Value = anExchangeRate
            sql.Parameters("@i_paidamount").Value = anPaidAmount
            sql.Parameters("@i_charge").Value = Trim(asCharge)
            sql.Parameters("@i_transferacctno").Value = Trim(asTransferAcctNo)
            sql.Parameters("@i_transferaccttype").Value = Trim(asTransferAcctType)
            sql.Parameters("@i_ratetype").Value = Trim(asRateType)
            sql.Parameters("@i_remitidext").Value = Trim(asRemitidExt)

            sql.Parameters("@i_remitidext2").Value = Trim(asRemitIDExt2)

            sql.Parameters("@i_message").Value = Trim(asMessage)
            sql.Parameters("@i_originfilename").Value = Trim(asOriginFileName)
            sql.Parameters("@i_cash_received").Value = anCashRecived
            sql.Parameters("@i_change").Value = anChange
            sql.Parameters("@i_country").Value = aiCountry
            sql.Parameters("@i_agent").Value = aiAgent

            'revisar supervisor
            sql.Parameters("@i_officerid").Value = 1
            'revisar supervisor
            sql.Parameters("@i_check_received").Value = 0


            'Ejecuta store procedure
            Try
                sql.ExecuteNonQuery()
                ' This assignment is skipped when the execute throws, leaving the default result
                ' of 0.
                InsertNewRemitance = sql.Parameters("returnvalue").Value
            Catch ex As Exception
                Debug.WriteLine(ex.Message)
            End Try
            sqlConect.Close()
            sql.Dispose()
        End If
        sqlConect.Dispose()
    End Function
    '**********************************************************************
    'NOMBRE DE LA FUNCION     : UpdateRemitance
    'DESCRIPCION              : pago / cancelacion del envio
    'FECHA DE CREACION        : 01/05/2009 
    '**********************************************************************
    Public Function UpdateRemitance(ByVal asRemitId As String, ByVal aiModo As Short, ByVal aiUserId As Short, ByVal aiSupervisorId As Short, ByVal aiTerminalID As Short, _
                          ByVal aiBranchNo As Short, ByVal asBoleta As String, ByVal asRecibo As String, _
                          ByVal asBenefName As String, ByVal asID As String, ByVal anValor As Decimal, ByVal asCausa As String, _
                          ByVal asCorr As String, ByVal adtFileVoidDate As Date, ByVal asNumeroCuenta As String, ByVal aiBenefID As Integer, ByVal asMensaje As String, _
                          ByVal aiMoneda As Short, ByVal asVoidFileName As String) As Boolean
        ' Calls sp_update_rm_remitances and returns True when the call succeeds and liReturn is 0.
        Dim lbOk As Boolean
        Dim lsConnectionType As Integer
        Dim lsOpenType As String
        Dim lsUserName As String
        Dim liReturn As Integer
        Dim sqlConect As SqlConnection
        Dim lsSpName As String
        Dim liExistCust As Integer
        Dim liPhoneLen As Integer
        Dim liCont As Integer

        'Abrir conexion
        sqlConect = GetConnection()

        'Si la conexion es exitosa
        If sqlConect.State = ConnectionState.Open Then
            sql = New SqlCommand()

            ' Parametros del store procedure
            sql.CommandText = "sp_update_rm_remitances"
            sql.CommandType = CommandType.StoredProcedure


            'Parametro de retorno
            sql.Parameters.Add("returnvalue", DbType.Int16)
            sql.Parameters("returnvalue").Direction = ParameterDirection.[ReturnValue]

            'Parametros de entrada
            sql.Parameters.Add("@i_modo", DbType.String)
            sql.Parameters.Add("@i_remitid", DbType.String)

            'Parametros de entrada
            sql.Parameters.Add("@i_userid", DbType.Int16)
            sql.Parameters.Add("@i_supervisorid", DbType.Int16)
            sql.Parameters.Add("@i_terminalid", DbType.Int16)
            sql.Parameters.Add("@i_branchno", DbType.Int16)
            sql.Parameters.Add("@i_boleta", DbType.String)
            sql.Parameters.Add("@i_recibo", DbType.String)
            sql.Parameters.Add("@i_benefnombre", DbType.String)
            sql.Parameters.Add("@i_identificacion", DbType.String)
            sql.Parameters.Add("@i_valor", ADODB.DataTypeEnum.adDecimal)
            sql.Parameters.Add("@i_causa", DbType.String)
            sql.Parameters.Add("@t_corr", DbType.String)
            sql.Parameters.Add("@i_filevoiddt", DbType.DateTime)
            sql.Parameters.Add("@i_numerocuenta", DbType.String)
            sql.Parameters.Add("@i_benefid", DbType.Int16)
            sql.Parameters.Add("@i_mensaje", DbType.String)
            sql.Parameters.Add("@i_moneda", DbType.Int16)
            sql.Parameters.Add("@i_voidfilename", DbType.String)

            sql.Parameters("@i_modo").Value = aiModo
            sql.Parameters("@i_remitid").Value = asRemitId

            sql.Parameters("@i_userid").Value = aiUserId
            sql.Parameters("@i_supervisorid").Value = aiSupervisorId
            sql.Parameters("@i_terminalId").Value = aiTerminalID

            sql.Parameters("@i_branchno").Value = aiBranchNo
            sql.Parameters("@i_boleta").Value = asBoleta
            sql.Parameters("@i_recibo").Value = asRecibo
            sql.Parameters("@i_benefnombre").Value = asBenefName
            sql.Parameters("@i_identificacion").Value = asID
            sql.Parameters("@i_valor").Value = anValor
            sql.Parameters("@i_causa").Value = asCausa
            sql.Parameters("@t_corr").Value = asCorr

            sql.Parameters("@i_filevoiddt").Value = adtFileVoidDate
            sql.Parameters("@i_numerocuenta").Value = Trim(asNumeroCuenta)
            sql.Parameters("@i_benefid").Value = aiBenefID
            sql.Parameters("@i_mensaje").Value = asMensaje
            sql.Parameters("@i_moneda").Value = aiMoneda
            sql.Parameters("@i_voidfilename").Value = asVoidFileName

            'Ejecuta store procedure
            Try
                ' The connection is bound inside the Try, just before the execute, after every
                ' parameter has been set.
                sql.Connection = sqlConect
                sql.ExecuteNonQuery()
                lbOk = True
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            ' Read outside the Try, so it also runs after a failed execute; a missing value
            ' converts to 0 here.
            liReturn = sql.Parameters("returnvalue").Value
            sql = Nothing
            sqlConect.Close()
        End If
        sqlConect.Dispose()
        Return lbOk AndAlso liReturn = 0
    End Function
End Class
