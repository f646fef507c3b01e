' Describes a tray-menu entry that shows a message, holding a title, body text, a size and an
' image address. It flattens them into a string dictionary tagged with the Message action type,
' and each call yields all six keys.
Imports MeldeLix.Constants
Imports QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus.Interfaces

Namespace QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus

Public Class MessageTrayMenuAction
    Implements ITrayMenuAction

    Private Const TrayMenuActionType As modEnums.TrayMenuActionType = modEnums.TrayMenuActionType.Message

    Public Property Title As String
    Public Property Body As String
    Public Property Height As Integer
    Public Property Width As Integer
    Public Property ImageURL As String

#Region "Constructors and Destructor"

    ''' <summary>
    ''' The size defaults to 0 by 0 and the text fields to empty strings, so a dictionary built from
    ''' this constructor holds no Nothing values.
    ''' </summary>
    Public Sub New()
        Me.Title = String.Empty
        Me.Body = String.Empty
        Me.Height = 0
        Me.Width = 0
        Me.ImageURL = String.Empty
    End Sub

    ''' <summary>
    ''' No range checks apply: negative sizes and Nothing strings are stored and serialized as
    ''' given.
    ''' </summary>
    Public Sub New(ByVal title As String, ByVal body As String, ByVal height As Integer, ByVal width As Integer, ByVal imageURL As String)
        Me.Title = title
        Me.Body = body
        Me.Height = height
        Me.Width = width
        Me.ImageURL = imageURL
    End Sub

#End Region

#Region "Interface specific methods"

    Public Function GetActionType() As modEnums.TrayMenuActionType Implements ITrayMenuAction.GetActionType
        Return TrayMenuActionType.Message
    End Function

    Public Function GetPropertiesCollection() As IDictionary(Of String, String) Implements ITrayMenuAction.GetPropertiesCollection
        ' Integers become decimal strings, so a Height of 240 gives "240". Values are read at call
        ' time, so later property changes show up in the next dictionary.
        Return New Dictionary(Of String, String)() From {
            {"Action", System.Enum.GetName(GetType(modEnums.TrayMenuActionType), modEnums.TrayMenuActionType.Message)},
            {"Title", Me.Title},
            {"Body", Me.Body},
            {"Height", Me.Height.ToString()},
            {"Width", Me.Width.ToString()},
            {"ImageURL", Me.ImageURL}
        }
    End Function

#End Region

End Class

End Namespace
