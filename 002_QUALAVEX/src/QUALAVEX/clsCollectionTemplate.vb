Namespace QUALAVEX
    ''' <summary>
    ''' A collection template of the network probe: how and where to collect, and its rules.
    ''' </summary>
    Public Class clsCollectionTemplate
        Public ReadOnly Property TemplateId As Integer
        Public Property TemplateName As String
        Public Property IsLevelStop As Boolean
        Public Property IsSubLevel As Boolean
        Public Property RetrieveMethod As Integer
        Public Property CustomTableName As String
        Public Property Indexes As String
        Public Property CollectionGuid As String
        Public Property DeviceGuid As String
        ''' <summary>
        ''' Cleared and set again by each sync; templates left False are removed.
        ''' </summary>
        Public Property TemplateValid As Boolean
        Public Property ListRules As New List(Of clsCollectionTemplateRule)

        Public Sub New(ByVal templateIdValue As Integer)
            TemplateId = templateIdValue
        End Sub

        ''' <summary>
        ''' A new list holding the same rule objects, for readers that walk it while a sync may
        ''' replace the list.
        ''' </summary>
        Public Function CreateCloneRuleList() As List(Of clsCollectionTemplateRule)
            Return New List(Of clsCollectionTemplateRule)(ListRules)
        End Function

        ''' <summary>
        ''' Replaces the rule list with the one given.
        ''' </summary>
        Public Sub SynchornizeTemplateRequirementList(ByVal newList As List(Of clsCollectionTemplateRule))
            ListRules = newList
        End Sub
    End Class
End Namespace
