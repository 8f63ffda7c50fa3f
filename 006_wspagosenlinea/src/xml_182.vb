''' <summary>
''' Declares an empty class with no members.
''' </summary>
Public Class xml_182

End Class
