Imports EvvaLin.Interfaces.Classes.Metrics
Imports EvvaLin.Interfaces.Consumers.Metrics

Namespace QUALAVEX.Common.Metrics
    ''' <summary>
    ''' The records and object model values of one template, in memory. Records are kept by record
    ''' key, the newest MaxRecordsPerKey of each; a record gets its collection time when it is added.
    ''' Safe to read from other threads while the engine adds.
    ''' </summary>
    Public Class MetricDataStore
        Implements IMetricDataStore

        ''' <summary>
        ''' The most records a template reads back for one key (its history charts).
        ''' </summary>
        Public Const MaxRecordsPerKey As Integer = 500

        Private ReadOnly _lock As New Object()
        Private ReadOnly _records As New Dictionary(Of String, List(Of IMetricVirtualRecord))()
        Private ReadOnly _objectModel As New Dictionary(Of String, IMetricObjectModelValue)()

        Public Sub AddVirtualRecord(record As IMetricVirtualRecord) Implements IMetricDataStore.AddVirtualRecord
            Dim stamped As MetricVirtualRecord = TryCast(record, MetricVirtualRecord)
            If stamped IsNot Nothing AndAlso stamped.CollectionUnixTime = 0 Then stamped.CollectionUnixTime = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
            SyncLock _lock
                Dim list As List(Of IMetricVirtualRecord) = Nothing
                If Not _records.TryGetValue(record.RecordKey, list) Then
                    list = New List(Of IMetricVirtualRecord)()
                    _records.Add(record.RecordKey, list)
                End If
                list.Add(record)
                If list.Count > MaxRecordsPerKey Then list.RemoveAt(0)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Up to count records of the key, the newest first; an empty list for an unknown key.
        ''' </summary>
        Public Function GetRecentRecords(recordKey As String, count As Integer) As List(Of IMetricVirtualRecord) Implements IMetricDataStore.GetRecentRecords
            SyncLock _lock
                Dim list As List(Of IMetricVirtualRecord) = Nothing
                If recordKey Is Nothing OrElse Not _records.TryGetValue(recordKey, list) Then Return New List(Of IMetricVirtualRecord)()
                Return Enumerable.Reverse(list).Take(count).ToList()
            End SyncLock
        End Function

        ''' <summary>
        ''' The newest record of each key.
        ''' </summary>
        Public Function GetMostRecentVirtualRecords() As List(Of IMetricVirtualRecord) Implements IMetricDataStore.GetMostRecentVirtualRecords
            SyncLock _lock
                Return _records.Values.Select(Function(list) list(list.Count - 1)).ToList()
            End SyncLock
        End Function

        Public Sub UpdateObjectModelValue(value As IMetricObjectModelValue) Implements IMetricDataStore.UpdateObjectModelValue
            SyncLock _lock
                _objectModel(value.ObjectModelKey) = value
            End SyncLock
        End Sub

        Public Function GetAllObjectModels() As List(Of IMetricObjectModelValue) Implements IMetricDataStore.GetAllObjectModels
            SyncLock _lock
                Return _objectModel.Values.ToList()
            End SyncLock
        End Function

        Public Function GetLocalTimeFromUnixTimeStamp(unixTimeStamp As Long) As Date Implements IMetricDataStore.GetLocalTimeFromUnixTimeStamp
            Return DateTimeOffset.FromUnixTimeSeconds(unixTimeStamp).LocalDateTime
        End Function
    End Class
End Namespace
