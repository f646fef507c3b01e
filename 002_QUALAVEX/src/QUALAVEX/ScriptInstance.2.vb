' Runs script instances step by step on a background worker thread, and prepares each step's
' parameters before its function runs. New instances go into a locked pending list. The worker
' moves them into a running list and a work queue, then runs one step per dequeue. An instance
' that should continue is queued again at the back, so instances take turns. Each step looks up
' its function in a registry that is filled once per process by reflection, expands its five
' parameters through ScriptParameters, logs according to the instance's logging state, executes
' and branches on the result code. Finished instances move to a completed list that callers drain,
' and pause, shutdown and archiving act on the running list under its own lock.
Imports System.Text
Imports System.Collections
Imports System.IO
Imports System.Threading
Imports System.Reflection
Imports System.Web.HttpUtility


Namespace QUALAVEX
''' <summary>
''' A script parameters instance. It handles the original parameters from the task definition,
''' and the processed parameters which come back as results of the registered functions.
''' </summary>
Public Class ScriptParameters
    ''' <summary>
    ''' Raw step parameters in positional order; ActuateScriptInstance fills it with the current
    ''' step's five parameters.
    ''' </summary>
    Public Property OriginalParameters As List(Of String)
    ''' <summary>
    ''' Parameters after variable replacement, filled by a function's own processing or by
    ''' DoStandardConversion; index i matches OriginalParameters(i) only when filling started from
    ''' an empty list.
    ''' </summary>
    Public Property ProcessedParameters As List(Of String)

    Sub New()
        OriginalParameters = New List(Of String)
        ProcessedParameters = New List(Of String)
    End Sub

    ''' <summary>
    ''' Expands the first numberOfParameters original parameters, running DoVariableReplacements
    ''' twice in a row on each, and appends the results. Indices beyond OriginalParameters are
    ''' skipped, so with three originals and numberOfParameters 5 only three values are appended.
    ''' The list is not cleared first, so a second call appends again.
    ''' </summary>
    Public Sub DoStandardConversion(si As IScriptInstance, numberOfParameters As Integer)

        For i = 0 To numberOfParameters - 1
            If i < OriginalParameters.Count Then
                Dim convertedParameter As String = si.DoVariableReplacements(OriginalParameters(i))
                ProcessedParameters.Add(si.DoVariableReplacements(convertedParameter))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads a processed parameter without throwing on short lists: a stored processed value wins,
    ''' an original past the processed count is expanded on demand with a single replacement pass,
    ''' and anything else is empty. With two processed and five original parameters, index 1 returns
    ''' the stored value, index 3 expands original 3, and index 7 returns an empty string.
    ''' </summary>
    Public Function SafeGetProcessedParameter(si As IScriptInstance, index As Integer) As String
        Dim result As String
        If index >= ProcessedParameters.Count Then
            If (index < OriginalParameters.Count) Then
                result = si.DoVariableReplacements(OriginalParameters(index))
            Else
                result = ""
            End If
        Else
            result = ProcessedParameters(index)
        End If

        Return result
    End Function

End Class

''' <summary>
''' The Script processing unit. It takes a script instance and runs it until completion. Each processing
''' unit is a background worker thread that handles running a set of scripts.
''' </summary>
Public Class ScriptProcessingUnit
    Inherits TrackableThread

    ''' <summary>
    ''' New script instances waiting to be handed to the processor. Must be locked before accessing.
    ''' </summary>
    Private m_ActiveScripts As List(Of ScriptInstance)
    ''' <summary>
    ''' Guards m_ActiveScripts, which other threads append to while the worker loop copies and
    ''' clears it.
    ''' </summary>
    Private ReadOnly m_ActiveScriptLock As New Object

    ''' <summary>
    ''' The list of active script instances for this unit. Must be locked before accessing.
    ''' </summary>
    Private m_ActiveScriptInstances As List(Of ScriptInstance)
    ''' <summary>
    ''' The object that we will use to lock access to the list of active collection scripts
    ''' </summary>
    Private ReadOnly m_ActiveInstancesLock As New Object

    ''' <summary>
    ''' Wakes the worker loop; an AutoResetEvent releases one wait per Set and resets itself, and
    ''' the loop also times out after 1.5 seconds, so work is noticed even without a signal.
    ''' </summary>
    Private m_ActiveInstanceSignaller As New AutoResetEvent(False)
    ''' <summary>
    ''' The host for the unit. It is a message processing object.
    ''' </summary>
    Private m_ScriptProcessingUnitHost As IScriptProcessingUnitHost

    ''' <summary>
    ''' Running instances waiting for their next step, in order; the worker dequeues one, runs a
    ''' step and may enqueue it again at the back.
    ''' </summary>
    Private m_ActiveSIQueue As Queue(Of ScriptInstance)
    Private ReadOnly m_ActiveSIQueueLock As New Object

    ''' <summary>
    ''' Finished instances held until GetAndRemoveFinishedInstances hands them out.
    ''' </summary>
    Private m_CompletedScriptInstances As List(Of ScriptInstance)
    Private ReadOnly m_CompletedInstanceLock As New Object

    ''' <summary>
    ''' Shared by every unit, so function registration in GlobalInitialization runs under one lock
    ''' for the whole process.
    ''' </summary>
    Private Shared ReadOnly InitializationLock As New Object

    ''' <summary>
    ''' When set, the worker stops taking work after its current step and sleeps a second per pass
    ''' until UnPauseScriptMachine clears it.
    ''' </summary>
    Private m_MachinePauseFlag As Boolean

    ''' <summary>
    ''' When set, instances that ask to run again are not queued again, so they stay in the running
    ''' list without further steps.
    ''' </summary>
    Private m_ShuttingDown As Boolean


    ''' <summary>
    ''' Fills the process-wide function registry on first use, then builds this unit's collections
    ''' and starts its worker thread. Registration scans the assembly of this unit's runtime type
    ''' and, when it differs and exists, the entry assembly. It creates one instance of each public
    ''' concrete subclass of ScriptFunctionBase. Activator.CreateInstance needs a public
    ''' parameterless constructor, so a subclass without one makes this constructor throw. Because
    ''' NumberFunctions is checked inside the lock, later units skip the scan once any function is
    ''' registered.
    ''' </summary>
    Private Sub GlobalInitialization()


        'Look up the registered script functions and then enter a critical section until such time the function registration
        'collection is built. We only want to do this once per application execution, and once it is done, we 
        'can bypass locking and reflection for the remainder of the life of the application.
        SyncLock (InitializationLock)
            If ScriptFunctionBase.NumberFunctions = 0 Then
                Dim myType = GetType(ScriptFunctionBase)
                Dim baseAssembly As Assembly
                Dim newAssembly As Assembly
                baseAssembly = Me.GetType.Assembly
                For Each tt In baseAssembly.GetTypes()
                    If tt.IsClass AndAlso tt.IsPublic AndAlso Not tt.IsAbstract AndAlso tt.IsSubclassOf(myType) Then
                        ScriptFunctionBase.RegisterScriptFunctionInstance(Activator.CreateInstance(tt))
                    End If
                Next

                ' GetEntryAssembly returns Nothing when there is no managed entry point, so that
                ' case is skipped.
                newAssembly = Assembly.GetEntryAssembly
                If (Not newAssembly Is baseAssembly) AndAlso (Not newAssembly Is Nothing) Then
                    For Each tt In newAssembly.GetTypes()
                        If tt.IsClass AndAlso tt.IsPublic AndAlso Not tt.IsAbstract AndAlso tt.IsSubclassOf(myType) Then
                            ScriptFunctionBase.RegisterScriptFunctionInstance(Activator.CreateInstance(tt))
                        End If
                    Next
                End If

            End If

        End SyncLock

        'now, we're ready to go. Set up what we need for the long haul.
        m_ActiveScripts = New List(Of ScriptInstance)
        m_ActiveScriptInstances = New List(Of ScriptInstance)
        m_ActiveSIQueue = New Queue(Of ScriptInstance)
        m_CompletedScriptInstances = New List(Of ScriptInstance)

        ' Every collection exists before the thread starts, because BackgroundThreadLoop uses them
        ' from its first pass.
        myThread = New Thread(AddressOf Me.BackgroundThreadLoop)
        myThread.Priority = ThreadPriority.Normal
        ' A background thread does not keep the process alive at exit.
        myThread.IsBackground = True

        myThread.Start()


    End Sub

    Public Sub New(host As IScriptProcessingUnitHost)
        MyBase.New(ThreadTaskCStrings.CSTRING_TYPE_SCRIPT_PROCESSING_UNIT)
        ' The host is stored before GlobalInitialization because the started loop can call the
        ' host at once through UpdateActiveScripts and ActuateScriptInstance.
        m_ScriptProcessingUnitHost = host

        GlobalInitialization()
    End Sub

    ReadOnly Property Host As IScriptProcessingUnitHost
        Get
            Return m_ScriptProcessingUnitHost
        End Get
    End Property

    ReadOnly Property RunningInstanceCount As Integer
        Get
            Return m_ActiveScriptInstances.Count
        End Get
    End Property

    Public Property ShuttingDown As Boolean
        Get
            Return m_ShuttingDown
        End Get
        Set(value As Boolean)
            m_ShuttingDown = value
        End Set
    End Property

    ''' <summary>
    ''' Logs the script id and start date and time, then adds the instance to the pending list. No
    ''' signal is raised, so the instance is picked up on the loop's next outer pass, after a signal
    ''' or the 1.5 second wait.
    ''' </summary>
    Private Sub AddActiveScript(newInstance As ScriptInstance)
        newInstance.AddScriptLogMessage(String.Format(ScriptInstance.CurrentScriptInstanceString,
                                          newInstance.CurrentScript.ScriptId,
                                          DateTime.Now.ToLongDateString,
                                          DateTime.Now.ToLongTimeString))
        SyncLock m_ActiveScriptLock
            m_ActiveScripts.Add(newInstance)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Moves pending instances into the running list and the work queue. The pending list is copied
    ''' and cleared under its lock, and the host calls below run outside that lock, so callers
    ''' adding scripts are not held up. The unlocked count check only saves taking the lock when
    ''' nothing is pending.
    ''' </summary>
    Private Sub UpdateActiveScripts()

        If Not m_ActiveScripts.Count = 0 Then
            Dim copyOfActiveList As New List(Of ScriptInstance)

            SyncLock (m_ActiveScriptLock)
                For Each scriptInstance In m_ActiveScripts
                    copyOfActiveList.Add(scriptInstance)
                Next
                m_ActiveScripts.Clear()

            End SyncLock

            For Each si In copyOfActiveList
                ' The time recorder is fetched only while the instance has none, keyed by its
                ' master script GUID string; when the host returns Nothing, the job name, category
                ' and requestor variables are left unset.
                If si.TimeRecorder Is Nothing Then
                    si.TimeRecorder = m_ScriptProcessingUnitHost.GetScriptTimeRecorder(si.MasterScriptGuid.ToString)
                    If (Not si.TimeRecorder Is Nothing) Then

                        ' Set some variables that reflect the objects' values
                        si.SetInternalVariableValue(ScriptEnvironment.CSTRING_EVNAME_JOBNAME, si.TimeRecorder.Subject)
                        si.SetInternalVariableValue(ScriptEnvironment.CSTRING_EVNAME_CAT, si.TimeRecorder.Category)
                        si.SetInternalVariableValue(ScriptEnvironment.CSTRING_EVNAME_REQUESTOR, si.TimeRecorder.Requestor)

                    End If
                End If

                SyncLock (m_ActiveInstancesLock)
                    m_ActiveScriptInstances.Add(si)
                End SyncLock

                ' Enqueues with a signal, so the loop's next WaitOne returns at once.
                EnqueueInstance(si)
            Next
        End If

    End Sub

    ' Add a single script to the
    ' pending list
    Public Sub EnqueueInstance(si As ScriptInstance, Optional ByVal signalProcessor As Boolean = True)
        SyncLock (m_ActiveSIQueueLock)
            m_ActiveSIQueue.Enqueue(si)
        End SyncLock

        ' The worker passes False when queuing again from inside its drain loop, since that loop
        ' dequeues the instance itself and a signal would only end the next wait early.
        If (signalProcessor) Then
            m_ActiveInstanceSignaller.Set()
        End If
    End Sub

    Public Function DequeueActiveInstance() As ScriptInstance
        Dim result As ScriptInstance
        ' The unlocked count check is a fast path for an empty queue; the count is checked again
        ' under the lock, so Dequeue is never called on an empty queue.
        If (m_ActiveSIQueue.Count = 0) Then
            result = Nothing
        Else
            SyncLock (m_ActiveSIQueueLock)
                If (m_ActiveSIQueue.Count > 0) Then

                    result = m_ActiveSIQueue.Dequeue

                Else
                    result = Nothing
                End If
            End SyncLock
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns 0 for null, empty or non-numeric text, so "42" gives 42 and "4x" gives 0; a caller
    ''' cannot tell a real 0 from a parse failure.
    ''' </summary>
    Private Shared Function ParseForThreadId(s As String) As Integer
        Dim result As Integer
        If String.IsNullOrEmpty(s) Then
            result = 0
        Else
            Dim valueResult As Integer
            If Integer.TryParse(s, valueResult) Then
                result = valueResult
            Else
                result = 0
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Sets ShutdownInEffect on running instances only; pending and completed ones are not touched.
    ''' </summary>
    Public Sub TellInstancesToShutdown()
        SyncLock (m_ActiveInstancesLock)
            For Each si In m_ActiveScriptInstances
                si.ShutdownInEffect = True
            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Counts running instances whose CanBeResumed is False, read under the running-list lock.
    ''' </summary>
    Public Function UnresumableIntanceCount() As Integer
        Dim result As Integer = 0
        SyncLock (m_ActiveInstancesLock)
            For Each si In m_ActiveScriptInstances
                If Not si.CanBeResumed Then
                    result += 1
                End If
            Next
        End SyncLock

        Return result

    End Function


    ''' <summary>
    ''' Linear search of the running list for the first matching thread id; returning from inside
    ''' SyncLock still releases the lock. Returns Nothing when no running instance matches, which
    ''' includes finished ones already moved to the completed list.
    ''' </summary>
    Public Function FindInstanceByThreadId(ByVal threadId As Integer) As ScriptInstance
        SyncLock (m_ActiveInstancesLock)
            For Each ii In m_ActiveScriptInstances
                If ii.ScriptTheadId = threadId Then
                    Return ii
                End If
            Next
        End SyncLock

        Return Nothing

    End Function

    ''' <summary>
    ''' Writes each running instance's serialized state to a path built from the save-path resource
    ''' and its thread id, with environment variables expanded, overwriting any existing file. A
    ''' failure for one instance is logged through the host and the others are still written. The
    ''' running-list lock is held for all the writes, so the worker cannot retire a finished
    ''' instance until they end.
    ''' </summary>
    Public Sub ArchiveInstancesToDisk()


        SyncLock (m_ActiveInstancesLock)
            For Each si In m_ActiveScriptInstances
                Try
                    Dim scriptPath As String
                    scriptPath = String.Format(My.Resources.SCRIPT_SAVE_PATH, si.ScriptTheadId)
                    scriptPath = System.Environment.ExpandEnvironmentVariables(scriptPath)
                    Using sw As New StreamWriter(System.Environment.ExpandEnvironmentVariables(scriptPath), False)
                        sw.WriteLine(si.SerializeInstanceInformation)
                        sw.Close()

                    End Using
                Catch ex As Exception
                    Host.LogErrorMessage(String.Format(My.Resources.SCRIPT_DATA_SAVE_FAILED, si.ScriptTheadId, ex.Message))
                End Try
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a snapshot copy so callers can iterate without holding the lock while the worker
    ''' changes the list.
    ''' </summary>
    Public Function ListOfAllRunningInstances() As List(Of ScriptInstance)
        Dim result As New List(Of ScriptInstance)
        SyncLock (m_ActiveInstancesLock)
            For Each instance In m_ActiveScriptInstances
                result.Add(instance)
            Next
        End SyncLock

        Return result
    End Function

    ''' <summary>
    ''' Drains the completed list: each finished instance is returned once and has its
    ''' ProcessingUnit link cleared.
    ''' </summary>
    Public Function GetAndRemoveFinishedInstances() As List(Of ScriptInstance)
        Dim result As New List(Of ScriptInstance)
        SyncLock (m_CompletedInstanceLock)
            For Each instance In m_CompletedScriptInstances
                instance.ProcessingUnit = Nothing
                result.Add(instance)
            Next
            m_CompletedScriptInstances.Clear()
        End SyncLock

        Return result
    End Function


    ''' <summary>
    ''' Appends to myList each running instance whose last running-scripts update is more than 120
    ''' seconds old. With a last update at 10:00:00, the instance is added at 10:02:01 but not at
    ''' 10:02:00 or 10:01:59, because the comparison is strict.
    ''' </summary>
    Public Sub AddInstancesThatNeedRunningScriptsUpdate(myList As List(Of ScriptInstance))

        Dim myTimeStamp As New DateTime
        myTimeStamp = DateTime.Now()
        SyncLock (m_ActiveInstancesLock)
            For Each instance In m_ActiveScriptInstances
                If (instance.LastRUnningScriptsUpdate.AddSeconds(120.0) < myTimeStamp) Then
                    myList.Add(instance)
                End If
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Wraps a packed script in a new instance bound to this unit and puts it in the pending list.
    ''' </summary>
    Public Function CreateRunningScript(ps As PackedScript) As ScriptInstance

        Dim si As New ScriptInstance(ps)
        With si
            .ProcessingUnit = Me
            AddActiveScript(si)
        End With


        Return si
    End Function

    ''' <summary>
    ''' Binds an existing instance to this unit and puts it in the pending list.
    ''' </summary>
    Public Sub AddScriptInstance(si As ScriptInstance)
        si.ProcessingUnit = Me
        AddActiveScript(si)

    End Sub


    ''' <summary>
    ''' Takes effect between steps: the drain loop checks the flag after each step, and the outer
    ''' loop then sleeps instead of working.
    ''' </summary>
    Public Sub PauseScriptMachine()
        m_MachinePauseFlag = True
    End Sub

    Public Sub UnPauseScriptMachine()
        m_MachinePauseFlag = False
        ' Setting the event wakes the loop at once rather than after its timeout.
        m_ActiveInstanceSignaller.Set()
    End Sub

    ''' <summary>
    ''' Writes a step log line when the instance's logging variable allows it, and tracks logging
    ''' being switched on and off. The first step settles Enabled or Disabled, and a later change
    ''' writes an enabled or disabled notice. A step that runs again after its first run is logged
    ''' only once more, through LoggedStepContinuation. The line holds the block or initial-check
    ''' marker, the function id, the parameter description, any token and the seconds since the
    ''' script started.
    ''' </summary>
    Private Sub PerformStandardScriptStepLogic(si As ScriptInstance, unitHost As IScriptProcessingUnitHost, sp As ScriptParameters, sfb As ScriptFunctionBase, swlToken As String)

        Dim debugLogging As Boolean = False

        Try
            If (si.HasScriptVariable(ScriptEnvironment.CSTRING_EV_LOGGING_VARIABLE_NAME)) Then
                ' The variable's value is converted implicitly to Boolean; a value that cannot
                ' convert throws, and the Catch treats it as False.
                debugLogging = si.GetScriptVariableValue(ScriptEnvironment.CSTRING_EV_LOGGING_VARIABLE_NAME)
            End If
        Catch
            debugLogging = False
        End Try

        ' If This is the first time we logged this script, don't bother with the screwy
        ' logic. Just log if we have the variable and it's true.

        If si.CurrentScriptLoggingState = ScriptInstance.ScriptLoggingEnum.LoggingUndetermined Then
            ' From Undetermined, a disabled outcome writes one notice and no step line.
            If (debugLogging) Then
                si.SetLoggingEnum(ScriptInstance.ScriptLoggingEnum.LoggingEnabled)
            Else
                si.SetLoggingEnum(ScriptInstance.ScriptLoggingEnum.LoggingDisabled)
                si.AddScriptLogMessage(My.Resources.SCRIPT_LOGGING_DISABELD_MESSAGE)
                Exit Sub

            End If


            ' Look for the case where we previously had no logging, 
            ' but we're now set to log. 
        ElseIf si.CurrentScriptLoggingState = ScriptInstance.ScriptLoggingEnum.LoggingDisabled Then
            ' Disabled stays silent unless the variable has turned true.
            If (debugLogging) Then
                si.SetLoggingEnum(ScriptInstance.ScriptLoggingEnum.LoggingEnabled)
                si.AddScriptLogMessage(My.Resources.SCRIPT_LOGGING_ENABLED_MESSAGE)
            Else
                Exit Sub
            End If
        ElseIf (si.CurrentScriptLoggingState = ScriptInstance.ScriptLoggingEnum.LoggingEnabled AndAlso Not debugLogging) Then
            ' Enabled switching off writes a notice and skips this step's line.
            si.SetLoggingEnum(ScriptInstance.ScriptLoggingEnum.LoggingDisabled)
            si.AddScriptLogMessage(My.Resources.SCRIPT_LOGGING_DISABELD_MESSAGE)
            Exit Sub

        End If


        ' Initial checks and first runs reset the continuation flag, while other runs log once and
        ' then stay quiet. For a step run three times, the first run logs, the second logs and
        ' sets the flag, and the third logs nothing.
        If Not si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck AndAlso Not si.CurrentScriptState = ScriptInstance.ScriptStateEnum.FirstRunOfThisStep Then
            ' We don't want to keep repeating the same line. Only log at the start of the "repeat"
            If (si.LoggedStepContinuation) Then
                Exit Sub
            Else
                si.LoggedStepContinuation = True

            End If
        Else
            si.LoggedStepContinuation = False

        End If

        Dim sb As New StringBuilder

        ' Now, we're good to log.


        If si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck Then
            sb.Append(My.Resources.SCRIPT_LOGGING_ENCODE_INITIAL_CHECK)
        Else
            ' Step indices are zero-based, so index 0 is shown as block 1.
            sb.Append(String.Format(My.Resources.SCRIPT_LOGGING_ENCODE_CODE_BLOCOK, si.CurrentStepIndex + 1))
        End If

        sb.Append(String.Format(My.Resources.SCRIPT_LOGGING_ENCODE_FUNCTION, si.CurrentFunctionId))
        sb.Append(sfb.DescribeScriptParameters(unitHost, si, sp))

        If Not String.IsNullOrEmpty(swlToken) Then
            sb.Append(String.Format(My.Resources.SCRIPT_LOGGING_ENCODE_TOKEN, swlToken))

        End If

        ' Also dump how long the script has been running, to measure how external things
        ' can affect the performance of the script machine.
        sb.Append(My.Resources.SCRIPT_LOGGIN_ENCDOE_START_MEASUREMENT)

        ' ScriptStartTime is subtracted from UtcNow, so the duration is right only when the start
        ' time was recorded in UTC.
        Dim elapsedTime As TimeSpan = DateTime.UtcNow() - si.ScriptStartTime
        sb.Append(String.Format(My.Resources.SCRIPT_LOGGING_ENCODE_DURATION, elapsedTime.TotalSeconds))

        si.AddScriptLogMessage(sb.ToString)

    End Sub


    ''' <summary>
    ''' Executes the current step on a script at instance level.
    ''' </summary>
    ''' <returns>Boolean value that indicates whether or not the instance should be processed again right away.</returns>
    Public Function ActuateScriptInstance(si As ScriptInstance) As Boolean

        ' Runs one step of the instance and maps its result to the next position. A pending
        ' asynchronous result takes the place of execution. Otherwise a first run loads the step
        ' and checks kill, override and OS filter, then the function is resolved and run with the
        ' step's five parameters. True asks the caller to queue the instance again; False covers
        ' finished, failed, waiting, override and unknown result codes.
        Dim scriptResult As ScriptFunctionResult
        Dim preProcessSWL As String = String.Empty
        Dim processedParameters As New List(Of String)

        ThreadTask = My.Resources.SCRIPT_SUBTASK_EXECUTE

        ' An asynchronous result is consumed once and cleared, so the next call runs the step
        ' normally.
        If (Not si.AsyncScriptStepResult Is Nothing) Then
            'If the script was waiting for something asynchronously, take that result and signal no longer waiting for it.
            scriptResult = si.AsyncScriptStepResult
            si.AsyncScriptStepResult = Nothing
        Else

            ThreadSubTask = My.Resources.SCRIPT_SUBTASK_GETTINGNEWSTEP
            ' Only a step's first run loads it and checks kill and the OS filter; later runs reuse
            ' the token the instance already holds.
            If si.CurrentScriptState = ScriptInstance.ScriptStateEnum.FirstRunOfThisStep Then
                If (si.KillInstance) Then
                    si.FailScript()
                    si.CurrentScriptStateMessage = My.Resources.SCRIPT_SHUTTINGDOWN_STATUS
                    Return False
                End If

                If (si.OnActuateLoadNewStep(m_ScriptProcessingUnitHost)) Then

                    'if the script actuate needs to do something special at the beginning, when the script actuation starts do it now.
                    Return si.ActuateNewStepOverrideResult
                End If

                ' The token is cleared before loading so preProcessSWL holds only what
                ' LoadCurrentStep sets for this step.
                si.CurrentToken = String.Empty
                si.LoadCurrentStep()
                preProcessSWL = si.CurrentToken

                If (si.IsFinished) Then
                    Return False
                ElseIf Not si.CurrentFunctionType = QUALAVEX.PackedScript.FunctionTypes.InitialCheck Then

                    ' Initial checks are exempt; a body step whose OS limit does not match is
                    ' skipped, and True lets the next step run right away.
                    If Not ScriptUtilities.TestOperatingSystemFilter(si.CurrentStepInformation.OsLimit, si) Then

                        'we don't operate on this operating system, move to the next script step.
                        si.MoveToNextStep()
                        Return True
                    End If

                End If
            Else
                preProcessSWL = si.CurrentToken
            End If

            ' OK, we have a script to run. It is not done. The current step has a function to perform. 
            ' Carry that function out. We are all set to roll. 

            AddEvent(TrackableThread.ThreadEventLevels.Normal, String.Format(My.Resources.SCRIPT_SUBTASK_EXECUTE_FUNCTION_ID, si.CurrentStepInformation.FunctionId))
            Dim sb As ScriptFunctionBase = ScriptFunctionBase.GetScriptFunction(si.CurrentStepInformation.FunctionId)
            ' An unknown function id fails the whole script.
            If (sb Is Nothing) Then

                si.FailScript()
                Return False

            End If

            Dim sp As New ScriptParameters

            ' Now, for this line, we need to look at the current step, and see what function 
            ' we have to perform. 

            sp.OriginalParameters.Add(si.CurrentStepInformation.ParamOne)
            sp.OriginalParameters.Add(si.CurrentStepInformation.ParamTwo)
            sp.OriginalParameters.Add(si.CurrentStepInformation.ParamThree)
            sp.OriginalParameters.Add(si.CurrentStepInformation.ParamFour)
            sp.OriginalParameters.Add(si.CurrentStepInformation.ParamFive)

            'execute the function, with a try just in case a function fails in ways that we cannot account for.
            Try
                ' The function fills the processed parameters first, so both logging and execution
                ' see them.
                sb.ProcessScriptParameters(m_ScriptProcessingUnitHost, si, sp)

                PerformStandardScriptStepLogic(si, m_ScriptProcessingUnitHost, sp, sb, preProcessSWL)

                ' Any exception from processing, logging or execution becomes an ordinary failure
                ' result carrying the exception message.
                scriptResult = sb.ExecuteScriptFunction(m_ScriptProcessingUnitHost, si, sp, preProcessSWL)

                ' Only a success records the function id and step description as variables.
                If (scriptResult.ResultCode = ScriptFunctionResult.ResultCodes.StepSucceeded) Then
                    si.SetInternalVariableValue(ScriptEnvironment.CSTRING_EVNAME_STEP_FUNCTION_ID, sb.FunctionIdentifier.ToString())
                    si.SetInternalVariableValue(ScriptEnvironment.CSTRING_EVNAME_STEPNAME, sb.DescribeScriptParameters(m_ScriptProcessingUnitHost, si, sp))
                End If
            Catch ex As Exception
                scriptResult = ScriptFunctionResult.CreateFailureResult(ex.Message)
            End Try


            ' A function may finish the script itself, and then its result is not processed
            ' further.
            If (si.IsFinished) Then
                Return False
            End If
        End If

        ' Sets the status variable for every result, including a consumed asynchronous one; any
        ' code other than success counts as Failed.
        If (scriptResult.ResultCode = ScriptFunctionResult.ResultCodes.StepSucceeded) Then
            si.SetInternalVariableValue(ScriptEnvironment.CSTRING_EV_SCRIPTSTATUS, "Succeeded")
        Else
            si.SetInternalVariableValue(ScriptEnvironment.CSTRING_EV_SCRIPTSTATUS, "Failed")
        End If

        ThreadSubTask = My.Resources.SCRIPT_SUBTASK_PROCESSINGACTUATERESULT
        AddEvent(TrackableThread.ThreadEventLevels.Normal,
             String.Format(My.Resources.SCRIPT_EVENT_RESULTCODE,
                           scriptResult.ResultCode,
                           si.ScriptTheadId,
                           si.CurrentScriptId,
                           si.CurrentFunctionId))

        Dim resultScript As PackedScript

        Select Case scriptResult.ResultCode

            Case ScriptFunctionResult.ResultCodes.StepProcessing

                ' ResultData is handed to RegisterStepWait, and False keeps the worker from
                ' queuing the instance again.
                si.RegisterStepWait(scriptResult.ResultData)
                Return False

            Case ScriptFunctionResult.ResultCodes.StepSucceeded

                ' A passing initial check loads the Then section; body steps advance only when the
                ' result asks, so a successful step may run again.
                If (si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck) Then

                    si.LoadBodySteps(PackedScript.FunctionTypes.ThenSection)
                    Return True

                Else

                    If (scriptResult.AdvanceScript) Then

                        si.MoveToNextStep()
                    End If
                    Return Not si.IsFinished
                End If

            Case ScriptFunctionResult.ResultCodes.StepFailed

                ' A failing initial check is not an error: it loads the Else section instead.
                If (si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck) Then
                    si.LoadBodySteps(PackedScript.FunctionTypes.ElseSection)
                    Return True

                Else

                    ' ContinueOnFailure moves on; otherwise the failure message becomes the state
                    ' message, and FailScript's own return value decides whether the instance is
                    ' queued again.
                    If (si.CurrentStepInformation.ContinueOnFailure) Then
                        si.MoveToNextStep()
                        Return Not si.IsFinished
                    Else
                        si.CurrentScriptStateMessage = scriptResult.ResultData
                        Return si.FailScript

                    End If
                End If
            Case ScriptFunctionResult.ResultCodes.StepCallingScript

                ' The called script is looked up by identifier through the host; if it is missing,
                ' FailStepOnProblem chooses between failing the script and skipping the step.
                resultScript = m_ScriptProcessingUnitHost.LoadScript(scriptResult.ResultIdentier)
                If (resultScript Is Nothing) Then
                    If (scriptResult.FailStepOnProblem) Then


                        si.FailScript()
                        Return False
                    Else


                        si.MoveToNextStep()
                        Return Not si.IsFinished
                    End If
                Else

                    ' ResultData is stored as the current token before the subscript is entered,
                    ' and True lets it run right away.
                    si.CurrentToken = scriptResult.ResultData

                    si.OnCallSubscript(resultScript)

                    Return True
                End If
            Case Else
                ' Any other result code stops processing without queuing the instance again.
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Worker loop for the unit. Each outer pass waits up to 1.5 seconds for a signal. Unless
    ''' paused, it then takes one queued instance, moves pending scripts into the queue and drains
    ''' the queue one step per instance. An instance that asks to continue goes to the back, so
    ''' instances take turns step by step. The loop ends once KeepRunning turns False.
    ''' </summary>
    Public Sub BackgroundThreadLoop()

        Dim mySi As ScriptInstance = Nothing
        Dim reset As Boolean

        Do Until Not Me.KeepRunning

            reset = m_ActiveInstanceSignaller.WaitOne(1500)

            If (m_MachinePauseFlag) Then
                Thread.Sleep(1000)
            Else
                ' The first instance is dequeued before pending scripts are moved in, so newly
                ' added ones are reached later in the same drain.
                mySi = DequeueActiveInstance()
                UpdateActiveScripts()

                Do While (mySi IsNot Nothing) AndAlso Me.KeepRunning
                    If Not mySi.IsFinished Then

                        If ActuateScriptInstance(mySi) Then
                            If (Not ShuttingDown) Then
                                ' No signal, because this drain loop dequeues it again; during
                                ' shutdown it is left in the running list and not queued.
                                EnqueueInstance(mySi, False)
                            End If
                        End If
                    End If

                    ThreadTask = My.Resources.SCRIPT_TASK_IDLE


                    'if the script is finished, then add it to the completed list. 
                    If (mySi.IsFinished) Then
                        ' A finished instance moves from the running to the completed list under
                        ' each list's own lock, taken one after the other.
                        SyncLock (m_ActiveInstancesLock)
                            m_ActiveScriptInstances.Remove(mySi)
                        End SyncLock
                        SyncLock (m_CompletedInstanceLock)
                            m_CompletedScriptInstances.Add(mySi)
                        End SyncLock
                    End If

                    ' Pausing stops the drain after the current step and leaves the rest of the
                    ' queue in place.
                    If (m_MachinePauseFlag) Then
                        Exit Do
                    End If

                    mySi = DequeueActiveInstance()
                Loop
            End If

        Loop

        OnThreadExit(True)

    End Sub

    ''' <summary>
    ''' Blocks the caller, polling every 50 ms, until the running list is empty; it keeps waiting
    ''' for as long as any instance stays running.
    ''' </summary>
    Public Sub FinishAllScripts()


        Dim running As Boolean

        Do
            Thread.Sleep(50)
            running = m_ActiveScriptInstances.Count > 0

        Loop Until Not running

    End Sub

    Public Overrides Sub DumpCustomInformationToStringBuilder(sb As StringBuilder)


        ' Adds the host's events to this thread's diagnostic dump only when a host is set.
        If (m_ScriptProcessingUnitHost IsNot Nothing) Then
            m_ScriptProcessingUnitHost.DumpEventsToStringBuilder(sb)
        End If

    End Sub

End Class

End Namespace
