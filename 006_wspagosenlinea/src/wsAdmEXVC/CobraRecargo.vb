' Two-valued flag, SI (0) or NO (1), serialized to XML as the member name inside the namespace set
' by the attribute.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsAdmEXVC

    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tc.banco.example/extras")> _
    Public Enum CobraRecargo

        SI

        NO
    End Enum

End Namespace
