Namespace QUALAVEX.BranoViaLibrary
    ''' <summary>
    ''' The network probe's state. Item holds the log level of each ProbeLogSection; a section with
    ''' no level set logs errors only.
    ''' </summary>
    Public Class BranoViaSystem
        Private ReadOnly logLevels(ProbeConstants.ProbeLogSection.Count - 1) As Integer

        Public Sub New()
            For i As Integer = 0 To logLevels.Length - 1
                logLevels(i) = AgentConstants.LogLevel.Errors
            Next
        End Sub

        ''' <summary>
        ''' Seconds an SNMP request to a device waits for its answer.
        ''' </summary>
        Public Property SnmpTimeout As Integer = 15

        Default Public Property Item(ByVal section As Integer) As Integer
            Get
                Return logLevels(section)
            End Get
            Set(ByVal value As Integer)
                logLevels(section) = value
            End Set
        End Property

        ''' <summary>
        ''' True when level is within the level set for the section.
        ''' </summary>
        Public Function ShouldLog(ByVal section As Integer, ByVal level As Integer) As Boolean
            Return level <= Item(section)
        End Function
    End Class
End Namespace
