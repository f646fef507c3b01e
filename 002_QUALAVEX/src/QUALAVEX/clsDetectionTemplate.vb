Namespace QUALAVEX
    ''' <summary>
    ''' A detection template of the network probe: the requirements a device must meet, and what
    ''' the device then becomes.
    ''' </summary>
    Public Class clsDetectionTemplate
        Public ReadOnly Property TemplateId As Integer
        Public Property TemplateGuid As String
        Public Property TemplateName As String
        Public Property AppliesToGuid As String
        Public Property ResultsInGuid As String
        Public Property ProtocolType As Integer
        Public Property DeviceType As Integer
        Public Property NewManufacturer As String
        Public Property NewModel As String
        ''' <summary>
        ''' Cleared and set again by each sync; templates left False are removed.
        ''' </summary>
        Public Property TemplateValid As Boolean
        Public Property ListRequirements As New List(Of clsDetectionTemplateRequirement)

        Public Sub New(ByVal templateIdValue As Integer)
            TemplateId = templateIdValue
        End Sub

        ''' <summary>
        ''' A new list holding the same requirement objects, for readers that walk it while a sync
        ''' may replace the list.
        ''' </summary>
        Public Function CreateCloneTemplateList() As List(Of clsDetectionTemplateRequirement)
            Return New List(Of clsDetectionTemplateRequirement)(ListRequirements)
        End Function

        ''' <summary>
        ''' Replaces the requirement list with the one given.
        ''' </summary>
        Public Sub SynchornizeTemplateRequirementList(ByVal newList As List(Of clsDetectionTemplateRequirement))
            ListRequirements = newList
        End Sub
    End Class
End Namespace
