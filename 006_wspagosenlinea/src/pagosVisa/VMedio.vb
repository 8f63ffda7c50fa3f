' Lists two values, Cajas (0) and ViaNet (1), which XML serialization writes and reads by member
' name within the attribute's namespace.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace pagosVisa

    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tempuri.org/vianet_visa/WS_T_Visa")> _
    Public Enum VMedio

        Cajas

        ViaNet
    End Enum

End Namespace
