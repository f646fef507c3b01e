' Part of the stand-in for the outside interfaces assembly (metrics data classes): declarations only.

Imports System.Collections.Generic
Imports System.Drawing
Imports EvvaLin.Interfaces.Consumers.Metrics

Namespace EvvaLin.Interfaces.Classes.Metrics

    ''' <summary>
    ''' One thing for the host to gather, as the templates build it.
    ''' </summary>
    Public Class DataGatherInstruction
        Implements IDataGatherInstruction

        ''' <summary>
        ''' Appended to a scalar object's OID to give the key its walk result is stored under.
        ''' </summary>
        Public Const ListSuffix As String = ".0"

        ''' <summary>
        ''' OID, then the row suffix: "{0}.{1}" of "1.3.6.1.2.1.43.11.1.1.3" and "1.2" is
        ''' "1.3.6.1.2.1.43.11.1.1.3.1.2".
        ''' </summary>
        Public Const KEY_FORMAT_OID_FRAGMENT_SUFFIX As String = "{0}.{1}"

        Public Property InstructionType As IDataGatherInstruction.InstructionTypes
        Public Property ResultKey As String
        Public Property CommandText As String

        ''' <summary>
        ''' Row limit of an SNMP walk; -1 for no limit.
        ''' </summary>
        Public Property MaxRows As Integer

        ''' <summary>
        ''' A walk of every OID under oid. Results are keyed by OID.
        ''' </summary>
        Public Shared Function CreateSnmpWalkInstruction(ByVal oid As String, ByVal maxRows As Integer) As DataGatherInstruction
            Return New DataGatherInstruction() With {
                .InstructionType = IDataGatherInstruction.InstructionTypes.SnmpWalk,
                .ResultKey = oid,
                .CommandText = oid,
                .MaxRows = maxRows
            }
        End Function

        ''' <summary>
        ''' A get of the one OID oid. The result is keyed by that OID.
        ''' </summary>
        Public Shared Function CreateSnmpGetInstruction(ByVal oid As String) As DataGatherInstruction
            Return New DataGatherInstruction() With {
                .InstructionType = IDataGatherInstruction.InstructionTypes.SnmpGet,
                .ResultKey = oid,
                .CommandText = oid
            }
        End Function
    End Class

    Public Class MetricVirtualRecord
        Implements IMetricVirtualRecord

        Public Property RecordKey As String Implements IMetricVirtualRecord.RecordKey
        Public ReadOnly Property DataValues As Dictionary(Of String, Object) = New Dictionary(Of String, Object)() Implements IMetricVirtualRecord.DataValues
        Public Property CollectionUnixTime As Long Implements IMetricVirtualRecord.CollectionUnixTime
    End Class

    Public Class MetricVirtualValue
        Implements IMetricVirtualValue

        Public Property ValueName As String
        Public Property ValueType As IMetricVirtualValue.ValueTypes
        Public Property ValueSize As Integer
        Public Property ValueDescription As String
        Public Property CondenseMethod As IMetricVirtualValue.CondenseMethods
        Public Property IsArchived As Boolean
    End Class

    Public Class MetricObjectModelValue
        Implements IMetricObjectModelValue

        Public Property ObjectModelKey As String Implements IMetricObjectModelValue.ObjectModelKey
        Public Property ValueType As IMetricObjectModelValue.ValueTypes Implements IMetricObjectModelValue.ValueType
        Public Property Value As Object Implements IMetricObjectModelValue.Value
    End Class

    Public Class MetricAvailableChart
        Implements IMetricAvailableChart

        Public Property ChartCategory As String
        Public Property ChartName As String
        Public Property IsDefault As Boolean
        Public Property ChartGroupName As String
        Public Property ChartKey As String
    End Class

    ''' <summary>
    ''' One point of a chart series. AddDataPoint fills the first three; a template may add the
    ''' secondary text and the colour.
    ''' </summary>
    Public Class MetricChartDataPoint
        Public Property Value As Double
        Public Property PointDate As DateTime
        Public Property Label As String
        Public Property SecondaryText As String
        Public Property Color As Color
    End Class

    ''' <summary>
    ''' A chart with numbered series of points.
    ''' </summary>
    Public Class MetricChartInformation
        Implements IMetricChartInformation

        Public Property ChartType As IMetricChartInformation.ChartTypes
        Public Property ChartTitle As String
        Public Property ChartXAxisTitle As String
        Public Property ChartYAxisTitle As String

        Private Class DataSeries
            Public Property SeriesName As String
            Public Property XAxisTitle As String
            Public Property YAxisTitle As String
            Public ReadOnly Property DataPoints As List(Of MetricChartDataPoint) = New List(Of MetricChartDataPoint)()
        End Class

        Private ReadOnly _series As New Dictionary(Of Integer, DataSeries)()

        Public Sub AddDataSeries(ByVal seriesId As Integer, ByVal seriesName As String, ByVal xAxisTitle As String, ByVal yAxisTitle As String)
            _series(seriesId) = New DataSeries() With {.SeriesName = seriesName, .XAxisTitle = xAxisTitle, .YAxisTitle = yAxisTitle}
        End Sub

        Public Function DoesContainSeries(ByVal seriesId As Integer) As Boolean
            Return _series.ContainsKey(seriesId)
        End Function

        ''' <summary>
        ''' Adds a point to a series added before; an unknown series id throws
        ''' KeyNotFoundException.
        ''' </summary>
        Public Function AddDataPoint(ByVal seriesId As Integer, ByVal value As Double, ByVal pointDate As DateTime, ByVal label As String) As MetricChartDataPoint
            Dim point As New MetricChartDataPoint() With {.Value = value, .PointDate = pointDate, .Label = label}
            _series(seriesId).DataPoints.Add(point)
            Return point
        End Function
    End Class

End Namespace
