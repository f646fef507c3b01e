' Implements a tray menu action that carries a URL and always reports the URL action type. The
' type is fixed in a read-only field, while the URL stays settable through its property.
' GetPropertiesCollection turns both into string pairs for the caller.
Namespace QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus
    Public Class URLTrayMenuAction
        Implements RemoteAgentCommand.Template.TrayMenus.Interfaces.ITrayMenuAction


        ''' <summary>
        ''' Read-only and set at declaration, so every instance reports URL from GetActionType and
        ''' in the Action entry.
        ''' </summary>
        Private ReadOnly _actionType As MeldeLix.Constants.modEnums.TrayMenuActionType = MeldeLix.Constants.modEnums.TrayMenuActionType.URL
        Private _url As String

        ''' <summary>
        ''' Constructor -- blank
        ''' </summary>
        Public Sub New()
            ' Goes through the property so the URL starts as an empty string rather than Nothing.
            Me.URL = String.Empty
        End Sub

        ''' <summary>
        ''' Constructor -- with url
        ''' </summary>
        ''' <param name="url">The URL.</param>
        Public Sub New(ByVal url As String)
            Me.URL = url
        End Sub

        ''' <summary>
        ''' Returns _url.
        ''' </summary>
        Public Property URL() As String
            Get
                Return _url
            End Get
            Set(ByVal value As String)
                _url = value
            End Set
        End Property

        ''' <summary>
        ''' Returns MeldeLix.Constants.modEnums.TrayMenuActionType.URL
        ''' </summary>
        Public Function GetActionType() As MeldeLix.Constants.modEnums.TrayMenuActionType Implements RemoteAgentCommand.Template.TrayMenus.Interfaces.ITrayMenuAction.GetActionType
            Return Me._actionType
        End Function

        ''' <summary>
        ''' Returns a dictionary containing variable and property names.
        ''' </summary>
        Public Function GetPropertiesCollection() As System.Collections.Generic.IDictionary(Of String, String) Implements RemoteAgentCommand.Template.TrayMenus.Interfaces.ITrayMenuAction.GetPropertiesCollection
            ' The Action value is the enum member's name from Enum.GetName, not its numeric value.
            Return New Dictionary(Of String, String) From {
                {"Action", [Enum].GetName(GetType(MeldeLix.Constants.modEnums.TrayMenuActionType), _actionType)},
                {"URL", URL}
            }
        End Function
    End Class
End Namespace
