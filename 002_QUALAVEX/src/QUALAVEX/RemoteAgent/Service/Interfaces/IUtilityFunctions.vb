Namespace QUALAVEX.RemoteAgent.Service.Interfaces
    ''' <summary>
    ''' Facts about the machine that the settings cryptor factory chooses by.
    ''' </summary>
    Public Interface IUtilityFunctions
        Function GetOSVersion() As Version
    End Interface
End Namespace
