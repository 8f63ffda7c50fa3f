' Two-valued flag, SI (0) or NO (1); XML serialization matches incoming text against these exact
' member names, so spelling matters.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsAdmEXVC

    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tc.banco.example/extras")> _
    Public Enum CorreFechas

        SI

        NO
    End Enum

End Namespace
