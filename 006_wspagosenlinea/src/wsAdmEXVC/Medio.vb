' Lists three values, Cajas (0), Vianet (1) and Bamcel (2); XML serialization writes each as its
' name, matched with exact casing.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsAdmEXVC

    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tc.banco.example/extras")> _
    Public Enum Medio

        Cajas

        Vianet

        Bamcel
    End Enum

End Namespace
