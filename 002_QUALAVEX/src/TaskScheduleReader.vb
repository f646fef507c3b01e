Imports Microsoft.VisualBasic.CompilerServices
Imports QUALAVEX.Classes.Models.Inventory

''' <summary>
''' Fills the caller's collection; existing entries are kept and found tasks are appended.
''' </summary>
Module TaskScheduleReader
    Friend Sub LoadScheduledTasks(ByRef tasks As ICollection(Of ScheduledTask))
        ' Everything goes through late binding, so member names resolve only at run time and a
        ' wrong name fails there, not at compile time.
        Dim scheduler As Object = Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid(StringTable.fmf(71534))))
        ' This call must come before the folder lookup on the next line.
        NewLateBinding.LateCall(scheduler, Nothing, StringTable.fmf(71427), New Object() {}, Nothing, Nothing, Nothing, True)
        Dim rootFolder As Object = NewLateBinding.LateGet(scheduler, Nothing, StringTable.fmf(71483), New Object() {StringTable.fmf(37746)}, Nothing, Nothing, Nothing)
        ReadFolder(tasks, rootFolder)
    End Sub

    ''' <summary>
    ''' Recursive and depth first: a folder's own tasks are added before those of its subfolders.
    ''' </summary>
    Private Sub ReadFolder(ByRef tasks As ICollection(Of ScheduledTask), ByVal folder As Object)
        Dim taskCollection As Object = NewLateBinding.LateGet(folder, Nothing, StringTable.fmf(71473), New Object() {1}, Nothing, Nothing, Nothing)
        Dim taskCount As Integer = CInt(NewLateBinding.LateGet(taskCollection, Nothing, StringTable.fmf(71470), New Object() {}, Nothing, Nothing, Nothing))
        ' These COM collections are 1-based, so every loop runs from 1 to Count.
        For taskIndex As Integer = 1 To taskCount
            Dim execAction As Object = Nothing
            Dim command As String = String.Empty
            Dim taskName As String = CStr(NewLateBinding.LateGet(NewLateBinding.LateGet(taskCollection, Nothing, StringTable.fmf(71456), New Object() {taskIndex}, Nothing, Nothing, Nothing), Nothing, StringTable.fmf(71461), New Object() {}, Nothing, Nothing, Nothing))

            Dim actions As Object = NewLateBinding.LateGet(NewLateBinding.LateGet(NewLateBinding.LateGet(taskCollection, Nothing, StringTable.fmf(71456), New Object() {taskIndex}, Nothing, Nothing, Nothing), Nothing, StringTable.fmf(71646), New Object() {}, Nothing, Nothing, Nothing), Nothing, StringTable.fmf(71637), New Object() {}, Nothing, Nothing, Nothing)
            Dim actionCount As Integer = CInt(NewLateBinding.LateGet(actions, Nothing, StringTable.fmf(71470), New Object() {}, Nothing, Nothing, Nothing))
            ' If several actions match, each overwrites the previous one, so only the last
            ' matching action's command is kept.
            For actionIndex As Integer = 1 To actionCount
                Dim action As Object = NewLateBinding.LateGet(actions, Nothing, StringTable.fmf(71456), New Object() {actionIndex}, Nothing, Nothing, Nothing)
                If NewLateBinding.LateGet(action, Nothing, StringTable.fmf(71629), New Object() {}, Nothing, Nothing, Nothing) = 0 Then
                    execAction = NewLateBinding.LateGet(actions, Nothing, StringTable.fmf(71456), New Object() {actionIndex}, Nothing, Nothing, Nothing)
                    command = CStr(NewLateBinding.LateGet(execAction, Nothing, StringTable.fmf(71461), New Object() {}, Nothing, Nothing, Nothing) & StringTable.fmf(40955) & NewLateBinding.LateGet(execAction, Nothing, StringTable.fmf(71622), New Object() {}, Nothing, Nothing, Nothing))
                End If
            Next

            Dim daysOfWeek As Integer = 0
            Dim status As String = String.Empty
            Dim nextRunTime As String = CStr(NewLateBinding.LateGet(NewLateBinding.LateGet(taskCollection, Nothing, StringTable.fmf(71456), New Object() {taskIndex}, Nothing, Nothing, Nothing), Nothing, StringTable.fmf(71676), New Object() {}, Nothing, Nothing, Nothing))

            Dim triggers As Object = NewLateBinding.LateGet(NewLateBinding.LateGet(NewLateBinding.LateGet(taskCollection, Nothing, StringTable.fmf(71456), New Object() {taskIndex}, Nothing, Nothing, Nothing), Nothing, StringTable.fmf(71646), New Object() {}, Nothing, Nothing, Nothing), Nothing, StringTable.fmf(71656), New Object() {}, Nothing, Nothing, Nothing)
            Dim triggerCount As Integer = CInt(NewLateBinding.LateGet(triggers, Nothing, StringTable.fmf(71470), New Object() {}, Nothing, Nothing, Nothing))
            ' Each enabled trigger overwrites the status and mask, so the last enabled trigger
            ' wins.
            For triggerIndex As Integer = 1 To triggerCount
                Dim trigger As Object = NewLateBinding.LateGet(triggers, Nothing, StringTable.fmf(71456), New Object() {triggerIndex}, Nothing, Nothing, Nothing)
                If CBool(NewLateBinding.LateGet(trigger, Nothing, StringTable.fmf(71649), New Object() {}, Nothing, Nothing, Nothing)) Then
                    status = TaskScheduleReporter.GetTaskStatus(trigger)
                    daysOfWeek = TaskScheduleReporter.GetTriggerMask(trigger, nextRunTime)
                End If
            Next

            ' Status stays empty unless an enabled trigger was seen, so this also drops tasks
            ' without one. AndAlso short-circuits, so the late-bound enabled check on the task
            ' runs only after the earlier tests pass.
            If Date.Parse(nextRunTime) < Now.AddDays(7) AndAlso execAction IsNot Nothing AndAlso Not String.IsNullOrEmpty(status) AndAlso CBool(NewLateBinding.LateGet(NewLateBinding.LateGet(taskCollection, Nothing, StringTable.fmf(71456), New Object() {taskIndex}, Nothing, Nothing, Nothing), Nothing, StringTable.fmf(71649), New Object() {}, Nothing, Nothing, Nothing)) AndAlso daysOfWeek > 0 Then
                Dim task As New ScheduledTask With {
                    .JobId = 0,
                    .Command = command.Trim(),
                    .RunRepeatedly = If(status = StringTable.fmf(37753), 1, 0),
                    .DaysOfWeek = daysOfWeek,
                    .Interactive = 0,
                    .TaskName = taskName
                }
                ' If the next run time cannot be parsed, the current time is stored instead.
                Try
                    task.StartTime = Date.Parse(nextRunTime).ToString(StringTable.fmf(19135))
                Catch ex As Exception
                    task.StartTime = Now.ToString(StringTable.fmf(19135))
                End Try
                tasks.Add(task)
            End If
        Next

        Dim subFolders As Object = NewLateBinding.LateGet(folder, Nothing, StringTable.fmf(71577), New Object() {0}, Nothing, Nothing, Nothing)
        Dim folderCount As Integer = CInt(NewLateBinding.LateGet(subFolders, Nothing, StringTable.fmf(71470), New Object() {}, Nothing, Nothing, Nothing))
        For folderIndex As Integer = 1 To folderCount
            Dim subFolder As Object = NewLateBinding.LateGet(subFolders, Nothing, StringTable.fmf(71456), New Object() {folderIndex}, Nothing, Nothing, Nothing)
            ReadFolder(tasks, subFolder)
        Next
    End Sub
End Module
