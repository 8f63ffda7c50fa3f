Option Strict On
Option Explicit On

''' <summary>
''' GlobalConstants for UFS
''' </summary>
''' <seealso></seealso>

Public NotInheritable Class GlobalConstants
    ''' <summary>
    ''' Holds shared message texts. UFSClientLogger appends a space and the key name to
    ''' MISSING_PARAM_MSG and INVALID_VALUE_MSG, e.g. "Missing config parameter MAIN_LOG_FILE".
    ''' These are Shared fields rather than constants, so an assignment changes them for every
    ''' caller.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <exclude></exclude>     
    ''' <remarks>Used to Display the WARN message when a config parameter is missing. 
    ''' The parameter name will be appended at runtime 
    ''' </remarks>
    Public Shared MISSING_PARAM_MSG As String = "Missing config parameter"

    ''' <exclude></exclude> 
    ''' <remarks>Used to Display the WARN message when a config parameter is invalid. 
    ''' The parameter name will be appended at runtime 
    ''' </remarks>
    Public Shared INVALID_VALUE_MSG As String = "Invalid value for config parameter"

    ''' <exclude></exclude> 
    ''' <remarks>Used to Display the message when an input value is null. 
    ''' </remarks>
    Public Shared NULL_INPUT_MSG As String = "Null value for input"

    ''' <exclude></exclude> 
    ''' <remarks>Used to Display the message when a thread times out. 
    ''' </remarks>
    Public Shared TIME_OUT As String = "Thread Timed Out"

    ''' <exclude></exclude> 
    ''' <remarks>An empty string. 
    ''' </remarks>
    Public Shared BLANK As String = String.Empty

End Class
