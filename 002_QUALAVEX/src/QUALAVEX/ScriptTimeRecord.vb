' Holds one time entry as four string fields, set together by the four-argument constructor or one
' by one after the empty constructor.
Namespace QUALAVEX
Public Class ScriptTimeRecord
    Implements ITimeRecord
#Region " Properties "

    Public Property Description As String Implements ITimeRecord.Description
    ''' <summary>
    ''' Minutes is kept as text, so nothing here checks that it is numeric.
    ''' </summary>
    Public Property Minutes As String Implements ITimeRecord.Minutes
    Public Property Category As String Implements ITimeRecord.Category
    Public Property Owner As String Implements ITimeRecord.Owner

#End Region

#Region " Constructors "
    Public Sub New(d As String, m As String, c As String, o As String)
        Me.Description = d
        Me.Minutes = m
        Me.Category = c
        Me.Owner = o
    End Sub
    Public Sub New()

    End Sub
#End Region
End Class
End Namespace
