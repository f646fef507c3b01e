Namespace QUALAVEX
    ''' <summary>
    ''' The agent's logs (module LogError) as an object that can be handed to the classes that log.
    ''' </summary>
    Public Interface ILogErrorModuleWrapper
        Sub LogEvent(message As String, Optional isError As Boolean = False, Optional isPlugin As Boolean = False)
        Sub LogAgentEvent(section As Integer, level As Integer, message As String)
    End Interface

    Public Class LogErrorModuleWrapper
        Implements ILogErrorModuleWrapper

        Public Sub LogEvent(message As String, Optional isError As Boolean = False, Optional isPlugin As Boolean = False) Implements ILogErrorModuleWrapper.LogEvent
            LogError.LogEvent(message, isError, isPlugin)
        End Sub

        Public Sub LogAgentEvent(section As Integer, level As Integer, message As String) Implements ILogErrorModuleWrapper.LogAgentEvent
            LogError.LogAgentEvent(section, level, message)
        End Sub
    End Class
End Namespace
