Namespace Contracts
''' <summary>
''' One process's figures as ProcessInformationGatherer reads them: the first group from
''' Win32_Process, the second from the formatted performance data.
''' </summary>
Public Class ProcessPerformanceStats
    Public Property ExecutionState As String
    Public Property Status As String
    Public Property HandleCount As Long
    Public Property PageFaults As Long
    Public Property PageFileUsage As Long
    Public Property PeakPageFileUsage As Long
    Public Property PeakVirtualSize As Long
    Public Property PeakWorkingSetSize As Long
    Public Property PrivatePageCount As Long
    Public Property QuotaNonPagedPoolUsage As Long
    Public Property QuotaPagedPoolUsage As Long
    Public Property QuotaPeakNonPagedPoolUsage As Long
    Public Property QuotaPeakPagedPoolUsage As Long
    Public Property ReadOperationCount As Long
    Public Property ReadTransferCount As Long
    Public Property VirtualSize As Long
    Public Property UserModeTime As Long
    Public Property WorkingSetSize As Long
    Public Property WriteOperationCount As Long
    Public Property WriteTransferCount As Long

    Public Property ElapsedTime As Long
    Public Property PageFileBytes As Long
    Public Property PageFileBytesPeak As Long
    Public Property PercentPrivilegedTime As Long
    Public Property PercentProcessorTime As Long
    Public Property PercentUserTime As Long
    Public Property PoolNonpagedBytes As Long
    Public Property PriorityBase As Long
    Public Property PrivateBytes As Long
    Public Property ThreadCount As Long
    Public Property VirtualBytes As Long
    Public Property VirtualBytesPeak As Long
    Public Property WorkingSet As Long
    Public Property WorkingSetPeak As Long
    Public Property WorkingSetPrivate As Long
End Class
End Namespace
