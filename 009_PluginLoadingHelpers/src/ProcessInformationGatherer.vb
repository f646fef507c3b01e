' Collects a snapshot of one process's resource figures from WMI into a ProcessPerformanceStats
' object. A first query against Win32_Process fills memory, handle, I/O and status fields and
' throws when the process is missing; a second query against the formatted performance counter
' class fills timing, processor and byte counters, but leaves those fields at their defaults if no
' row comes back. The two queries run separately, so the values are not taken at one instant.
Imports System.Management
Imports PluginLoadingHelpers.Contracts

Public Class ProcessInformationGatherer
    ''' <summary>
    ''' Set once by the constructor and placed into both WQL WHERE clauses.
    ''' </summary>
    Private _processId As Integer

    Public Sub New(processId As Integer)
        _processId = processId
    End Sub
    Public Function GatherStats() As ProcessPerformanceStats
        Dim RetStat As New ProcessPerformanceStats()

        ' The id is formatted straight into the query text; the searcher is disposed at the end of
        ' the Using block.
        Using query = New ManagementObjectSearcher("root\CIMV2", String.Format("SELECT * FROM Win32_Process WHERE ProcessId={0}", _processId))
            Dim list = query.Get()
            If list.Count > 0 Then
                Dim enumer = list.GetEnumerator()
                ' Only the first returned row is read; a process id matches at most one live
                ' process.
                enumer.MoveNext()
                If Not enumer.Current Is Nothing Then
                    With RetStat
                        ' Text fields fall back to an empty string when WMI reports no value,
                        ' instead of leaving Nothing.
                        If Not enumer.Current("ExecutionState") Is Nothing Then
                            .ExecutionState = enumer.Current("ExecutionState").ToString()
                        Else
                            .ExecutionState = String.Empty
                        End If
                        If Not enumer.Current("Status") Is Nothing Then
                            .Status = enumer.Current("Status").ToString()
                        Else
                            .Status = String.Empty
                        End If
                        ' CLng converts the boxed WMI values; a null property converts to 0 rather
                        ' than failing.
                        .HandleCount = CLng(enumer.Current("HandleCount"))
                        .PageFaults = CLng(enumer.Current("PageFaults"))
                        .PageFileUsage = CLng(enumer.Current("PageFileUsage"))
                        .PeakPageFileUsage = CLng(enumer.Current("PeakPageFileUsage"))
                        .PeakVirtualSize = CLng(enumer.Current("PeakVirtualSize"))
                        .PeakWorkingSetSize = CLng(enumer.Current("PeakWorkingSetSize"))
                        .PrivatePageCount = CLng(enumer.Current("PrivatePageCount"))
                        .QuotaNonPagedPoolUsage = CLng(enumer.Current("QuotaNonPagedPoolUsage"))
                        .QuotaPagedPoolUsage = CLng(enumer.Current("QuotaPagedPoolUsage"))
                        .QuotaPeakNonPagedPoolUsage = CLng(enumer.Current("QuotaPeakNonPagedPoolUsage"))
                        .QuotaPeakPagedPoolUsage = CLng(enumer.Current("QuotaPeakPagedPoolUsage"))
                        .ReadOperationCount = CLng(enumer.Current("ReadOperationCount"))
                        .ReadTransferCount = CLng(enumer.Current("ReadTransferCount"))
                        .VirtualSize = CLng(enumer.Current("VirtualSize"))
                        .UserModeTime = CLng(enumer.Current("UserModeTime"))
                        .WorkingSetSize = CLng(enumer.Current("WorkingSetSize"))
                        .WriteOperationCount = CLng(enumer.Current("WriteOperationCount"))
                        .WriteTransferCount = CLng(enumer.Current("WriteTransferCount"))
                    End With
                Else
                    Throw New NullReferenceException("Process row not found.")
                End If
            Else
                ' NullReferenceException is thrown for a missing process, so callers must catch
                ' that type to detect an exited or unknown id.
                Throw New NullReferenceException("Process not found.")
            End If
        End Using

        ' This class identifies processes by IDProcess rather than ProcessId.
        Using query = New ManagementObjectSearcher("root\CIMV2", String.Format("SELECT * FROM Win32_PerfFormattedData_PerfProc_Process WHERE IDProcess={0}", _processId))
            Dim list = query.Get()
            If list.Count > 0 Then
                Dim enumer = list.GetEnumerator()
                enumer.MoveNext()
                ' Unlike the first query, an empty or missing result here throws nothing, so those
                ' fields stay 0.
                If Not enumer.Current Is Nothing Then
                    With RetStat
                        .ElapsedTime = CLng(enumer.Current("ElapsedTime"))
                        .PageFileBytes = CLng(enumer.Current("PageFileBytes"))
                        .PageFileBytesPeak = CLng(enumer.Current("PageFileBytesPeak"))
                        .PercentPrivilegedTime = CLng(enumer.Current("PercentPrivilegedTime"))
                        .PercentProcessorTime = CLng(enumer.Current("PercentProcessorTime"))
                        .PercentUserTime = CLng(enumer.Current("PercentUserTime"))
                        .PoolNonpagedBytes = CLng(enumer.Current("PoolNonpagedBytes"))
                        .PriorityBase = CLng(enumer.Current("PriorityBase"))
                        .PrivateBytes = CLng(enumer.Current("PrivateBytes"))
                        .ThreadCount = CLng(enumer.Current("ThreadCount"))
                        .VirtualBytes = CLng(enumer.Current("VirtualBytes"))
                        .VirtualBytesPeak = CLng(enumer.Current("VirtualBytesPeak"))
                        .WorkingSet = CLng(enumer.Current("WorkingSet"))
                        .WorkingSetPeak = CLng(enumer.Current("WorkingSetPeak"))
                        .WorkingSetPrivate = CLng(enumer.Current("WorkingSetPrivate"))
                    End With
                End If
            End If
        End Using

        Return RetStat
    End Function
End Class
