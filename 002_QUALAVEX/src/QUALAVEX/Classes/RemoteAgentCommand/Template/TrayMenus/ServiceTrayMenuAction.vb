' Models a tray menu action of kind SVCEXE that holds an executable path and argument text.
' Callers get the kind from GetActionType and all data as three string entries from
' GetPropertiesCollection.
Imports MeldeLix.Constants.modEnums
Imports QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus.Interfaces

Namespace QUALAVEX.Classes.RemoteAgentCommand.Template.TrayMenus
    Public Class ServiceTrayMenuAction
        Implements ITrayMenuAction

        Private Const _type As TrayMenuActionType = TrayMenuActionType.SVCEXE

        Public Property Executable As String
        Public Property Arguments As String

        ''' <summary>
        ''' Both properties start as empty text, so an unset instance yields empty strings in the
        ''' collection rather than Nothing.
        ''' </summary>
        Public Sub New()
            Executable = String.Empty
            Arguments = String.Empty
        End Sub

        ''' <summary>
        ''' Values are stored as given without checks; Nothing passes straight into the collection.
        ''' </summary>
        Public Sub New(executablePath As String, argumentText As String)
            Executable = executablePath
            Arguments = argumentText
        End Sub

        Public Function GetActionType() As TrayMenuActionType Implements ITrayMenuAction.GetActionType
            Return _type
        End Function

        Public Function GetPropertiesCollection() As IDictionary(Of String, String) Implements ITrayMenuAction.GetPropertiesCollection
            ' A fresh dictionary is built per call, and Add throws if two keys repeat.
            Dim result As New Dictionary(Of String, String)

            ' The type entry holds the enum member name as text, here "SVCEXE", so readers of the
            ' collection get the action kind without calling GetActionType.
            result.Add(ob.fui(11107), [Enum].GetName(GetType(TrayMenuActionType), _type))
            result.Add(ob.fui(11032), Executable)
            result.Add(ob.fui(11021), Arguments)

            Return result
        End Function
    End Class
End Namespace
