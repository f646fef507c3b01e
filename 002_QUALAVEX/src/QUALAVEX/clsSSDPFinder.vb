Namespace QUALAVEX
''' <summary>
''' The SSDP discovery thread whose found hosts the web server's SSDP page lists. SSDP answers
''' come by multicast from the whole network, and nothing here starts one, so the page finds none.
''' </summary>
Public Class clsSSDPFinder
    Inherits clsThreadBase

    Private ReadOnly foundHosts As New List(Of clsSSDPHost)

    Public Sub New()
        MyBase.New("SSDP Finder")
    End Sub

    Public Function SafeGetCurrentFoundHosts() As List(Of clsSSDPHost)
        SyncLock foundHosts
            Return New List(Of clsSSDPHost)(foundHosts)
        End SyncLock
    End Function
End Class

''' <summary>
''' A host that answered SSDP: its address, its description's fields and the message it sent.
''' </summary>
Public Class clsSSDPHost
    Public DeviceIpAddress As String
    Public manufacturer As String
    Public modelName As String
    Public serialNumber As String
    Public modelNumber As String
    Public modelDescription As String
    Public Location As String
    Public MessageTime As Date
    Public RawMessage As String
End Class
End Namespace
