' Lists two values, Parcial (0) and Total (1); XML serialization writes the member name, so
' renaming a member changes the exchanged text.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsAdmEXVC

    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tc.banco.example/extras")> _
    Public Enum TipoPagoExtra

        Parcial

        Total
    End Enum

End Namespace
