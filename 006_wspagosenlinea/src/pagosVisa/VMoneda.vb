' Lists two values, Quetzales (0) and Dolares (1); serialized XML carries the member name, so
' renaming a member changes the exchanged text.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace pagosVisa

    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tempuri.org/vianet_visa/WS_T_Visa")> _
    Public Enum VMoneda

        Quetzales

        Dolares
    End Enum

End Namespace
