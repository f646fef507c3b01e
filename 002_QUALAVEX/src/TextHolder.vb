''' <summary>
''' Holds one settable string; NormalizeCode maps the codes 64, 65, 71, 73 and 74 to 8, 7, 6, 5 and
''' 12, and any other code to -1.
''' </summary>
Friend Class TextHolder
    Public Property Text As String


    Public Sub New(ByVal value As String)
        Text = value
    End Sub


    Friend Shared Function NormalizeCode(ByVal code As Int32) As Int32
        Select Case code
            Case 64
                Return 8

            Case 65
                Return 7

            Case 71
                Return 6

            Case 73
                Return 5

            Case 74
                Return 12

        End Select
        Return -1
    End Function
End Class
