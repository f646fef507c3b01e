Imports EvvaLin.Interfaces.Consumers.Metrics.Data

Namespace QUALAVEX
''' <summary>
''' Something collected from a device, stamped with the time it was collected. The kinds of data
''' (a group of values for the server, a NetFlow record, an SNMP value) derive from it.
''' </summary>
Public Class clsCollectedData
    Protected dateCollectionDateTime As DateTime = DateTime.Now

    ''' <summary>
    ''' Stamps the data as collected now.
    ''' </summary>
    Public Sub MarkCollectionTime()
        dateCollectionDateTime = DateTime.Now
    End Sub
End Class

''' <summary>
''' One SNMP variable read from a device: its OID, its SNMP type (the manager's SNMPObjectTypes),
''' its value as text and its raw bytes. The metric templates read the value as IMetricDataSnmp.
''' </summary>
Public Class clsCollectedDataSnmp
    Inherits clsCollectedData
    Implements IMetricDataSnmp

    Public Property OidValue As String
    Public Property ValueType As Integer
    Public Property RawData As Byte()

    ''' <summary>
    ''' Nothing until SetDataValue gives the value.
    ''' </summary>
    Public ReadOnly Property DataValue As Object Implements IMetricDataSnmp.DataValue

    Public Sub SetDataValue(ByVal value As String)
        _DataValue = value
    End Sub

    ''' <summary>
    ''' The value's text, as the templates that read a collected value with ToString expect.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return CStr(DataValue)
    End Function
End Class
End Namespace
