Namespace QUALAVEX
''' <summary>
''' The agent as host of the patching routines: the command lines they run.
''' </summary>
Public Class PatchingHost
    ''' <summary>
    ''' Runs the command with its arguments and returns what it wrote to standard error and output.
    ''' </summary>
    Public Function ExecuteCommandLine(ByVal command As String, ByVal arguments As String) As String
        Return Processes.RunProcess(command, arguments, 0, "", True)
    End Function
End Class
End Namespace
