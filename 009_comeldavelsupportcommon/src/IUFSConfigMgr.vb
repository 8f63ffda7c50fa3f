' Looks up a configuration value by property name and returns it as a string.
Option Explicit On
Option Strict On

Public Interface IUFSConfigMgr
    Function getProperty(ByVal _propertyName As String) As String
End Interface
