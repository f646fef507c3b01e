Namespace QUALAVEX.Repositories.InventoryRepo.Interfaces
''' <summary>
''' The agent's local store of inventory uploads.
''' </summary>
Public Interface IInventoryRepository
    ReadOnly Property EventsRepository As IEventsRepository
End Interface

''' <summary>
''' The Windows Update ETL files the event upload has sent, one row (FileName, IsUploaded) each.
''' </summary>
Public Interface IEventsRepository
    Function GetWUETLFileHistory() As DataSet
    Sub DeleteETLFile(fileName As String)
    Sub RecordETLFile(fileName As String)
End Interface
End Namespace
