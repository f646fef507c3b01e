Namespace QUALAVEX
    ''' <summary>
    ''' Holds the event records the settings load and save.
    ''' </summary>
    Public Class RecordStore
        ''' <summary>
        ''' One event record, stored as one registry subkey. Every value but Id is text.
        ''' </summary>
        Public Class ExtendedRecord
            Public Property Id As Integer
            Public Property ClearResults As String
            Public Property LastModified As String
            Public Property ClearDeviceSoftware As String
            Public Property Config As String
            Public Property DeviceId As String
            Public Property Parameters As String
            Public Property Result As String
            Public Property RegenSoftware As String
            Public Property RunAgent As String

            Public Sub New(ByVal recordId As Integer, ByVal clearResultsValue As String, ByVal lastModifiedValue As String, ByVal clearDeviceSoftwareValue As String, ByVal configValue As String, ByVal deviceIdValue As String, ByVal parametersValue As String, ByVal resultValue As String, ByVal regenSoftwareValue As String, ByVal runAgentValue As String)
                Id = recordId
                ClearResults = clearResultsValue
                LastModified = lastModifiedValue
                ClearDeviceSoftware = clearDeviceSoftwareValue
                Config = configValue
                DeviceId = deviceIdValue
                Parameters = parametersValue
                Result = resultValue
                RegenSoftware = regenSoftwareValue
                RunAgent = runAgentValue
            End Sub
        End Class
    End Class
End Namespace
