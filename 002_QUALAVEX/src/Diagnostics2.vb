Imports MeldeLix.Constants

''' <summary>
''' The agent's shared diagnostics: its product name, its event-log logger and its trace writers.
''' </summary>
Public Module Diagnostics2
    Public duv As String = LTServiceName

    Public dtf As New MiriTix.Logging.clsLogger(LTServiceName)

    Public Tracer As New ServiceTrace(AgentConstants.LogSection.MainThread)
    Public Log As ServiceTrace = Tracer
    Public dvw As ServiceTrace = Tracer
    Public Debug As ServiceTrace = Tracer
    Public TraceLog As ServiceTrace = Tracer
    Public TraceService As ServiceTrace = Tracer
    Public TraceWriter As ServiceTrace = Tracer

    ''' <summary>
    ''' The agent's key-value settings, kept in RegistrySafe.ini under the base path; CustomSettings
    ''' and dvg are the same store.
    ''' </summary>
    Public KeyValStorage As New QUALAVEX.ManagedDictionary
    Public KeyValStorageLock As New Object
    Public CustomSettings As QUALAVEX.ManagedDictionary = KeyValStorage
    Public dvg As QUALAVEX.ManagedDictionary = KeyValStorage
End Module
