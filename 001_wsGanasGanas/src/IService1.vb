Imports System.ServiceModel
' NOTA: puede usar el comando "Cambiar nombre" del menú "Refactorizar" para cambiar el nombre de la interfaz "IService1" en el código y en el archivo de configuración a la vez.
<ServiceContract()>
Public Interface IService1

    ''' <summary>
    ''' XML arrives as a plain string; the reply is text, not a typed message.
    ''' </summary>
    <OperationContract()>
    Function Registra_Participante(ByVal xml_request As String) As String

End Interface
