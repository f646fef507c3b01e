Imports System.Xml
Imports MiriTix.Utilities
Imports QUALAVEX.Enums

Namespace QUALAVEX
    ''' <summary>
    ''' Chooses the plugin hash list to approve plugin files by, and reads its override entry.
    ''' </summary>
    Public Interface IHashFileHelper
        Function GetPluginHashListToUse(computerPluginHashList As List(Of String), globalPluginHashList As List(Of String)) As List(Of String)
        Function GetOverrideValueFromHashList(pluginHashes As List(Of String)) As HashCheckOverride
    End Interface

    ''' <summary>
    ''' The operating system's version, as GetVersionEx and the framework report it.
    ''' </summary>
    Public Interface IOperatingSystemVersionHelper
        Function GetOsVersionInfo() As OSVERSIONINFOEX
        Function GetOperatingSystem() As OperatingSystem
    End Interface

    ''' <summary>
    ''' The address files are uploaded to, from a server's address.
    ''' </summary>
    Public Interface IUrlHelper
        Function GetFileUploadUrl(baseUrl As String) As String
    End Interface

    ''' <summary>
    ''' Creates web requests; IHttpWebRequest is the HTTP request it gives.
    ''' </summary>
    Public Interface IWebRequestWrapper
        Function Create(url As String) As IHttpWebRequest
    End Interface

    Public Interface IHttpWebRequest
    End Interface

    Public Class HttpWebRequestWrapper
        Implements IHttpWebRequest

        Public ReadOnly Request As Net.HttpWebRequest

        Public Sub New(request As Net.HttpWebRequest)
            Me.Request = request
        End Sub
    End Class
End Namespace

Namespace QUALAVEX.RemoteAgent.Service.Adapters.Interfaces
    ''' <summary>
    ''' Reads a settings document into a dictionary.
    ''' </summary>
    Public Interface IXmlAdapter
        Function ToDictionary(ByVal xmlDocument As XmlDocument) As Dictionary(Of String, String)
    End Interface
End Namespace

Namespace QUALAVEX.Enums
    ''' <summary>
    ''' What the first entry of a plugin hash list says about the check of plugin files.
    ''' </summary>
    Public Enum HashCheckOverride
        PerformCheck
        ApproveAll
        DenyAll
    End Enum

    ''' <summary>
    ''' The entries that, first in a plugin hash list, approve or deny every plugin file: hashes of
    ''' all ones and all zeros, which no file has.
    ''' </summary>
    Public Module HashOverrides
        Public Const AllApprovedHash As String = "ffffffffffffffffffffffffffffffff"
        Public Const AllDeniedHash As String = "00000000000000000000000000000000"
    End Module
End Namespace
