' Shared helpers for jTeller XML messages. addJTellerNodes completes a response document in place
' by appending result elements to its second top-level node, setting its validation content and
' stamping a time attribute before logging the whole document. The two plate functions translate
' between numeric plate types 1 to 14 and their letter codes, passing any other value through
' unchanged.
Imports Microsoft.VisualBasic
Imports System.Xml

' This class holds methods that are used by various servers
' to reduce coding effort and avoid coding errors.

Public Class jTellerCommon

   ''' <summary>
   ''' The target node must already hold a VALIDACION element and a time-senwsbco attribute; if
   ''' either is missing the lookup returns Nothing and the exception reaches the caller after the
   ''' three elements were appended. validacion is set as InnerXml, so markup in it becomes child
   ''' nodes, while the other values are stored as plain text.
   ''' </summary>
   Public Shared Sub addJTellerNodes(ByRef xD As XmlDocument, ByVal retorno As String, ByVal textoError As String, ByVal validacion As String, Optional ByVal Dialogo As String = "")

        Dim xE As XmlElement
        xE = xD.CreateElement("retorno")
        xE.InnerText = retorno
        xD.ChildNodes(1).AppendChild(xE)

        xE = xD.CreateElement("texto_error")
        xE.InnerText = textoError
        xD.ChildNodes(1).AppendChild(xE)

        xE = xD.CreateElement("Dialogo")
        xE.InnerText = Dialogo
        xD.ChildNodes(1).AppendChild(xE)

        Dim xN As XmlNode
        xN = xD.ChildNodes.Item(1)

        xN.Item("VALIDACION").InnerXml = validacion

        xD.ChildNodes(1).Attributes("time-senwsbco").InnerText = Now.ToString & " :: " & (Date.Now.Millisecond.ToString)

        common.writeToLog("Respuesta Talletra: " & xD.InnerXml)

        xN = Nothing

    End Sub

    '//  Se utiliza para convertir desde el tipo de placa jTeller
    '/// al tipo de placa utilizadas por este servicio.
    Public Shared Function plateNameFromType(ByVal typ As String) As String

        ' The guard keeps the numeric Case comparisons from failing on text; numeric text such as
        ' "01" matches Case 1 and returns "P", while "15" comes back as "15".
        If Not IsNumeric(typ) Then Return typ
        Select Case typ
            Case 1 : Return "P"
            Case 2 : Return "C"
            Case 3 : Return "TC"
            Case 4 : Return "TRC"
            Case 5 : Return "U"
            Case 6 : Return "CD"
            Case 7 : Return "O"
            Case 8 : Return "CC"
            Case 9 : Return "A"
            Case 10 : Return "MI"
            Case 11 : Return "M"
            Case 12 : Return "OSS"
            Case 13 : Return "MO"
            Case 14 : Return "DIS"
            Case Else : Return typ
        End Select

    End Function

    Public Shared Function plateTypeFromName(ByVal typ As String) As String


        Select Case typ
            Case "P" : Return "1"
            Case "C" : Return "2"
            Case "TC" : Return "3"
            Case "TRC" : Return "4"
            Case "U" : Return "5"
            Case "CD" : Return "6"
            Case "O" : Return "7"
            Case "CC" : Return "8"
            Case "A" : Return "9"
            Case "MI" : Return "10"
            ' The integer 11 is converted to the string "11" on return.
            Case "M" : Return 11
            Case "OSS" : Return "12"
            Case "MO" : Return "13"
            Case "DIS" : Return "14"

            Case Else : Return typ
        End Select

    End Function

End Class
