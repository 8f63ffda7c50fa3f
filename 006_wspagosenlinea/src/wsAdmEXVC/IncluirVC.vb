' Two-valued flag, SI (0) or NO (1), exchanged in XML by name; the numeric values never appear in
' the serialized text.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsAdmEXVC

    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tc.banco.example/extras")> _
    Public Enum IncluirVC

        SI

        NO
    End Enum

End Namespace
