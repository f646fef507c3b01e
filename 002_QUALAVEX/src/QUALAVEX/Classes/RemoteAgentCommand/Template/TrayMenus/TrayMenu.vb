Namespace QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus
    Public Class TrayMenu
        ''' <summary>
        ''' All fields are read-only and set only in the constructor.
        ''' </summary>
        Public ReadOnly Name, Parent As String
        Public ReadOnly Order, Console As Integer
        Public ReadOnly Description, ImageURL, Text As String
        Public ReadOnly Action As RemoteAgentCommand.Template.TrayMenus.Interfaces.ITrayMenuAction

        ''' <summary>
        ''' Simple constructor; all variables are passed and saved.
        ''' </summary>
        Public Sub New(ByVal name As String, _
                       ByVal parent As String, _
                       ByVal order As Integer, _
                       ByVal console As Integer, _
                       ByVal description As String, _
                       ByVal imageURL As String, _
                       ByVal text As String, _
                       ByVal action As RemoteAgentCommand.Template.TrayMenus.Interfaces.ITrayMenuAction)
            Me.Name = name
            Me.Parent = parent
            Me.Order = order
            Me.Console = console
            Me.Description = description
            Me.ImageURL = imageURL
            Me.Text = text
            Me.Action = action
        End Sub

        ''' <summary>
        ''' Not particularly proud of this function, but this'll do.
        ''' </summary>
        ''' <returns>A dictionary of the console, description, image URL and text values.</returns>
        Public Function GetPropertiesCollection() As IDictionary(Of String, String)
            ' Only Console, Description, ImageURL and Text are included; Name, Parent, Order and
            ' Action are left out. Console is a string, e.g. 3 becomes "3".
            Return New Dictionary(Of String, String) From {
                {"Console", CStr(Console)},
                {"Description", Description},
                {"ImageURL", ImageURL},
                {"Text", Text}
            }
        End Function
    End Class
End Namespace
