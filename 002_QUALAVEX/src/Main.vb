Imports System.ServiceProcess

''' <summary>
''' The agent service's main module: its entry point, its names, and the state that its parts
''' share.
''' </summary>
Public Module Main
    Public LTServiceName As String = "LTService"

    Public LTServiceMonName As String = "EvteNo"

    Public RemotingEnabled As Boolean

    Public SyncLockAlertObject As New Object

    Public ScanNumber As Integer

    ''' <summary>
    ''' The agent's properties, such as lt_noshadow or galrizo_con2: the same store as
    ''' Diagnostics2.KeyValStorage, kept in RegistrySafe.ini.
    ''' </summary>
    Public ReadOnly Property ManagedDictionaryTemplateProperties As QUALAVEX.ManagedDictionary
        Get
            Return Diagnostics2.KeyValStorage
        End Get
    End Property

    Public Sub Main()
        ServiceBase.Run(New QUALAVEX.AgentService())
    End Sub

    ''' <summary>
    ''' The MD5 hash of a file as upper-case hex, the form the server sends in MD5Hash.
    ''' </summary>
    Public Function EvvaLinHashFile(ByVal path As String) As String
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create(), file As IO.FileStream = IO.File.OpenRead(path)
            Return BitConverter.ToString(md5.ComputeHash(file)).Replace("-", "")
        End Using
    End Function
End Module

''' <summary>
''' Expands the agent's paths.
''' </summary>
Public NotInheritable Class SystemTasks
    Public Shared Function ExpandEvvaLinPath(ByVal path As String) As String
        Return Environment.ExpandEnvironmentVariables(path)
    End Function
End Class
