' Lists two values, Quetzales (0) and Dolares (1), serialized to XML by member name in the
' namespace given by the attribute.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsAdmEXVC

    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tc.banco.example/extras")> _
    Public Enum Monedas

        Quetzales

        Dolares
    End Enum

End Namespace
