' Holds the schedule fields shared by policy classes, such as RebootPolicy: day, start time,
' duration, dates, occurrence settings and the next maintenance window. Most properties simply
' store values. The exception is NextWindowStartTime, whose setter also computes NextWindowEndTime
' by treating Duration as an index into DurationOptions. Duration must therefore be set before the
' start time, because a later change to Duration does not update the end time.
Namespace QUALAVEX
Public Class SchedulePolicyBase
    Private _day As Integer
    Private _startTime As Integer
    Private _duration As Integer
    Private _customAction As Integer
    Private _dates As Integer
    Private _monthlyOccurrence As Integer
    Private _lastDay As Boolean
    Private _occurrence As Integer
    Private _customDays As Integer
    Private _daysAfter As Integer
    ''' <summary>
    ''' Window lengths in hours, indexed by Duration: 29 entries, so valid indexes run from 0 to 28.
    ''' Index 0 gives 1 hour, index 2 gives 1.5 hours, and index 9 gives 4 hours.
    ''' </summary>
    Public Shared ReadOnly DurationOptions As List(Of Double) = New List(Of Double)(New Double() {1, 1.25, 1.5, 1.75, 2, 2.25, 2.5, 2.75, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23})
    Private _nextWindowStartTime As Date
    Private _nextWindowEndTime As Date

    Public Property Day() As Integer
        Get
            Return _day
        End Get
        Set(value As Integer)
            _day = value
        End Set
    End Property
    Public Property StartTime() As Integer
        Get
            Return _startTime
        End Get
        Set(value As Integer)
            _startTime = value
        End Set
    End Property
    Public Property Duration() As Integer
        Get
            Return _duration
        End Get
        Set(value As Integer)
            _duration = value
        End Set
    End Property
    Public Property CustomAction() As Integer
        Get
            Return _customAction
        End Get
        Set(value As Integer)
            _customAction = value
        End Set
    End Property
    Public Property Dates() As Integer
        Get
            Return _dates
        End Get
        Set(value As Integer)
            _dates = value
        End Set
    End Property
    Public Property MonthlyOccurrence() As Integer
        Get
            Return _monthlyOccurrence
        End Get
        Set(value As Integer)
            _monthlyOccurrence = value
        End Set
    End Property
    Public Property LastDay() As Boolean
        Get
            Return _lastDay
        End Get
        Set(value As Boolean)
            _lastDay = value
        End Set
    End Property
    Public Property Occurrence() As Integer
        Get
            Return _occurrence
        End Get
        Set(value As Integer)
            _occurrence = value
        End Set
    End Property
    Public Property CustomDays() As Integer
        Get
            Return _customDays
        End Get
        Set(value As Integer)
            _customDays = value
        End Set
    End Property
    Public Property DaysAfter() As Integer
        Get
            Return _daysAfter
        End Get
        Set(value As Integer)
            _daysAfter = value
        End Set
    End Property
    Public Property NextWindowStartTime() As Date
        Get
            Return _nextWindowStartTime
        End Get
        Set(ByVal value As Date)
            _nextWindowStartTime = value
            ' Nothing for a Date is DateTime.MinValue, so assigning MinValue clears the start time
            ' and leaves the end time unchanged. Otherwise the end time becomes start plus
            ' DurationOptions(Duration) hours; for example, 22:00 with Duration = 2 gives 23:30. A
            ' Duration outside 0 to 28 throws ArgumentOutOfRangeException, after the start time
            ' has already been stored.
            If value <> Nothing Then _
            NextWindowEndTime = value.AddHours(DurationOptions.Item(Duration))
        End Set
    End Property
    ''' <summary>
    ''' Setting this directly overrides the computed end time until NextWindowStartTime is assigned
    ''' again.
    ''' </summary>
    Public Property NextWindowEndTime() As Date
        Get
            Return _nextWindowEndTime
        End Get
        Set(ByVal value As Date)
            _nextWindowEndTime = value
        End Set
    End Property

End Class
End Namespace
