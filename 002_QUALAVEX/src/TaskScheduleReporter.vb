Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Reads a Task Scheduler 2.0 trigger for TaskScheduleReader: whether it repeats, and on which
''' days of the week it runs.
''' </summary>
Module TaskScheduleReporter
    ''' <summary>
    ''' The status of a repeating trigger (daily, weekly, monthly, or one with a repetition
    ''' interval) is the 37753 text that TaskScheduleReader counts as repeating; a trigger that runs
    ''' once gives its type number.
    ''' </summary>
    Friend Function GetTaskStatus(ByVal trigger As Object) As String
        Dim triggerType As Integer = CInt(NewLateBinding.LateGet(trigger, Nothing, "Type", New Object() {}, Nothing, Nothing, Nothing))
        Dim interval As String = CStr(NewLateBinding.LateGet(NewLateBinding.LateGet(trigger, Nothing, "Repetition", New Object() {}, Nothing, Nothing, Nothing), Nothing, "Interval", New Object() {}, Nothing, Nothing, Nothing))
        If triggerType >= 2 AndAlso triggerType <= 5 OrElse Not String.IsNullOrEmpty(interval) Then Return StringTable.fmf(37753)
        Return CStr(triggerType)
    End Function

    ''' <summary>
    ''' The days as a mask, Sunday 1 to Saturday 64: a weekly trigger's own days, all seven for a
    ''' daily one, and otherwise the day of the next run.
    ''' </summary>
    Friend Function GetTriggerMask(ByVal trigger As Object, ByVal nextRunTime As String) As Integer
        Select Case CInt(NewLateBinding.LateGet(trigger, Nothing, "Type", New Object() {}, Nothing, Nothing, Nothing))
            Case 2
                Return 127
            Case 3
                Return CInt(NewLateBinding.LateGet(trigger, Nothing, "DaysOfWeek", New Object() {}, Nothing, Nothing, Nothing))
        End Select
        Return 1 << Date.Parse(nextRunTime).DayOfWeek
    End Function
End Module
