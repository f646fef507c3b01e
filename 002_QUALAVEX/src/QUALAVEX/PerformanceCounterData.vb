' Holds a performance counter category name with lists of counter and instance names, both created
' empty by the constructor.
Namespace QUALAVEX
    Public Class PerformanceCounterData
        Public Property CategoryName As String
        Property Counters As List(Of String)
        Property Instances As List(Of String)

        Sub New()
            Counters = New List(Of String)
            Instances = New List(Of String)
        End Sub
    End Class
End Namespace
