Namespace Utilities
''' <summary>
''' A software version as a definition states it ("1.0.0"); it keeps the text it was given.
''' Versions compare part by part, the parts separated by dots: numbers as numbers, other parts as
''' text, a missing part as 0, so "1.10" is above "1.9" and "2.0" equals "2".
''' </summary>
Public Class SuperVersion
    Implements IComparable(Of SuperVersion)

    Private ReadOnly _versionText As String

    Public Sub New(ByVal versionText As String)
        _versionText = versionText
    End Sub

    Public Overrides Function ToString() As String
        Return _versionText
    End Function

    Private Function Parts() As String()
        Return If(_versionText, "").Trim().Split("."c)
    End Function

    ''' <summary>
    ''' The version with each number part without leading zeros and at least four parts: "1.02"
    ''' gives "1.2.0.0".
    ''' </summary>
    Public Function ToStandardizedString() As String
        Dim standard As New List(Of String)
        For Each part As String In Parts()
            Dim number As Long
            standard.Add(If(Long.TryParse(part, number), number.ToString(), part))
        Next
        While standard.Count < 4
            standard.Add("0")
        End While
        Return String.Join(".", standard)
    End Function

    Public Function CompareTo(ByVal other As SuperVersion) As Integer Implements IComparable(Of SuperVersion).CompareTo
        Dim mine() As String = Parts()
        Dim theirs() As String = other.Parts()
        For i As Integer = 0 To Math.Max(mine.Length, theirs.Length) - 1
            Dim a As String = If(i < mine.Length AndAlso mine(i) <> "", mine(i), "0")
            Dim b As String = If(i < theirs.Length AndAlso theirs(i) <> "", theirs(i), "0")
            Dim numberA, numberB As Long
            Dim result As Integer
            If Long.TryParse(a, numberA) AndAlso Long.TryParse(b, numberB) Then
                result = numberA.CompareTo(numberB)
            Else
                result = String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
            End If
            If result <> 0 Then Return Math.Sign(result)
        Next
        Return 0
    End Function

    Public Shared Operator >=(ByVal left As SuperVersion, ByVal right As SuperVersion) As Boolean
        Return left.CompareTo(right) >= 0
    End Operator

    Public Shared Operator <=(ByVal left As SuperVersion, ByVal right As SuperVersion) As Boolean
        Return left.CompareTo(right) <= 0
    End Operator
End Class
End Namespace
