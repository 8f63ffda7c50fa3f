' Stand-in for the ADODB interop assembly (COM, which this platform lacks): the one enum value
' the program uses, with ADO's own number.
Public Enum DataTypeEnum
    adDecimal = 14
End Enum
