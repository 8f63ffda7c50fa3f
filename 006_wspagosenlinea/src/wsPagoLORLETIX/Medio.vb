' Lists three values, Cajas, DrameRix and TALLETRACel, exchanged by name under its own XML
' namespace, distinct from the wsAdmEXVC Medio enum.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsPagoLORLETIX

    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tempuri.org/")> _
    Public Enum Medio

        Cajas

        DrameRix

        TALLETRACel
    End Enum

End Namespace
