Imports MeldeLix.Scripting
Imports System.Text
Imports System.Threading
Imports System.IO

Namespace Scripting
''' <summary>
''' Runs queued script instances on one background thread. Each turn executes one step of the
''' instance at the head of the queue, and the instance is requeued only while it has more immediate
''' work.
''' </summary>
Public Class ScriptProcessingUnit
    Inherits TrackableThread


    ''' <summary>
    ''' Shared, so handler registration is serialized across every processing unit in the process,
    ''' not just this one.
    ''' </summary>
    Private Shared _functionGatherLockObject As New Object

    Private Sub InitMe()
        SyncLock _functionGatherLockObject
            'is this the first time in, then gather available function handlers
            'we ONLY do this for the first processing unit
            'and we ONLY do this for the object derived from scriptfunctionbase
            If ScriptFunctionBase.NumberFunctions = 0 Then
                Dim baseType As Type = GetType(ScriptFunctionBase)
                'first pass, look for other types in our own assembly
                Dim ourAssembly As System.Reflection.Assembly = Me.GetType.Assembly
                For Each t As Type In ourAssembly.GetTypes()
                    ' Activator.CreateInstance needs a public parameterless constructor. A
                    ' matching type without one throws here and aborts construction of this unit.
                    If t.IsClass AndAlso t.IsPublic AndAlso Not t.IsAbstract AndAlso t.IsSubclassOf(baseType) Then
                        Dim scriptfunctionbaseinstance As ScriptFunctionBase = CType(System.Activator.CreateInstance(t), ScriptFunctionBase)
                        ScriptFunctionBase.RegisterScriptFunctionInstance(scriptfunctionbaseinstance)
                    End If
                Next
                'second pass, look in entry assembly if it differs from ourassembly
                Dim entryAssemly As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly
                ' Skipped when the entry assembly is our own, so no type is registered twice.
                ' GetEntryAssembly returns Nothing when the process was started from unmanaged
                ' code.
                If Not ourAssembly Is entryAssemly AndAlso Not entryAssemly Is Nothing Then
                    For Each t As Type In entryAssemly.GetTypes()
                        If t.IsClass AndAlso t.IsPublic AndAlso Not t.IsAbstract AndAlso t.IsSubclassOf(baseType) Then
                            Dim scriptfunctionbaseinstance As ScriptFunctionBase = CType(System.Activator.CreateInstance(t), ScriptFunctionBase)
                            ScriptFunctionBase.RegisterScriptFunctionInstance(scriptfunctionbaseinstance)
                        End If
                    Next
                End If
            End If
        End SyncLock

        ' The collections must exist before the thread starts, because the loop touches them
        ' immediately.
        _newInstances = New List(Of ScriptInstance)
        _allRunningInstances = New List(Of ScriptInstance)
        _currentlyActiveInstances = New Queue(Of ScriptInstance)
        _finishedInstances = New List(Of ScriptInstance)

        myThread = New System.Threading.Thread(AddressOf BackgroundThreadLoop)
        myThread.Priority = System.Threading.ThreadPriority.Normal
        ' A background thread does not keep the process alive on exit.
        myThread.IsBackground = True
        myThread.Start()

    End Sub

    Public Sub New(ByVal host As IScriptProcessingUnitHost)
        MyBase.New("Script Processing Unit")
        _myHost = host
        InitMe()

    End Sub

#Region "Properties and Fields"

    Private _newInstances As List(Of ScriptInstance)
    Private _newInstanceLockObject As New Object

    Private _allRunningInstances As List(Of ScriptInstance)
    Private _allRunningInstanceLockObject As New Object


    ''' <summary>
    ''' Each Set wakes the loop once. The loop also wakes on its own every 1500 ms.
    ''' </summary>
    Private _eventStartTask As New System.Threading.AutoResetEvent(False)

    Private _myHost As IScriptProcessingUnitHost

    Public ReadOnly Property Host() As IScriptProcessingUnitHost
        Get
            Return _myHost
        End Get
    End Property

    Public ReadOnly Property RunningInstanceCount() As Integer
        Get
            ' Read without the lock, so the value can be momentarily stale.
            Return _allRunningInstances.Count
        End Get
    End Property

    Private _currentlyActiveInstances As Queue(Of ScriptInstance)
    Private _currentlyActiveLockObject As New Object

    Private _finishedInstances As List(Of ScriptInstance)
    Private _finishedInstancesLockObject As New Object


    Private _isPaused As Boolean

    Private _ShuttingDown As Boolean
    Public Property ShuttingDown() As Boolean
        Get
            Return _ShuttingDown
        End Get
        Set(ByVal value As Boolean)
            _ShuttingDown = value
        End Set
    End Property

#End Region



#Region "Script Instance Management"

    Private Sub AddNewScriptInstance(ByVal newInstance As ScriptInstance)
        newInstance.AddScriptLogMessage(String.Format("Script: S{0} - Starting at Server Time: {1} {2}", newInstance.CurrentScript.ScriptId, Date.Now.ToLongDateString, Date.Now.ToLongTimeString))
        SyncLock _newInstanceLockObject
            _newInstances.Add(newInstance)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The unlocked count check is only a shortcut. An instance added just after it is picked up on
    ''' the next pass. The list is copied under the lock so host calls below do not hold it.
    ''' </summary>
    Private Sub ProcessNewInstances()
        If _newInstances.Count = 0 Then Exit Sub
        Dim myList As New List(Of ScriptInstance)
        SyncLock _newInstanceLockObject
            For Each sc As ScriptInstance In _newInstances
                myList.Add(sc)
            Next
            _newInstances.Clear()
        End SyncLock

        For Each sc As ScriptInstance In myList
            If sc.TimeRecorder Is Nothing Then
                sc.TimeRecorder = _myHost.GetScriptTimeRecorder(sc.MasterScriptGuid.ToString)
                If Not sc.TimeRecorder Is Nothing Then
                    sc.SetInternalVariableValue("%scriptticketsubject%", sc.TimeRecorder.Subject)
                    sc.SetInternalVariableValue("%scriptticketcategory%", sc.TimeRecorder.Category)
                    sc.SetInternalVariableValue("%scriptticketemail%", sc.TimeRecorder.Requestor)
                End If
            End If

            ' Added to the running list before it is queued, so shutdown, archive and lookup calls
            ' already see it.
            SyncLock _allRunningInstanceLockObject
                _allRunningInstances.Add(sc)
            End SyncLock
            EnqueueInstance(sc)
        Next

    End Sub

    'public for testing purposes
    Public Sub EnqueueInstance(ByVal si As ScriptInstance, Optional ByVal signalProcessor As Boolean = True)
        SyncLock _currentlyActiveLockObject
            _currentlyActiveInstances.Enqueue(si)
        End SyncLock
        If signalProcessor = True Then
            _eventStartTask.Set()
        End If
    End Sub
    Public Function DequeueActiveInstance() As ScriptInstance
        ' Unlocked shortcut. The count is rechecked under the lock because another thread may have
        ' emptied the queue.
        If _currentlyActiveInstances.Count = 0 Then Return Nothing

        SyncLock _currentlyActiveLockObject
            If (_currentlyActiveInstances.Count > 0) Then
                Return _currentlyActiveInstances.Dequeue
            End If
        End SyncLock
        Return Nothing

    End Function

    ''' <summary>
    ''' Null, empty and non-numeric input all return 0, so they cannot be told apart from a real 0.
    ''' </summary>
    Private Shared Function SafeConvertParamToNumber(ByVal param As String) As Integer
        If String.IsNullOrEmpty(param) Then Return 0

        Dim result As Integer
        If Integer.TryParse(param, result) Then
            Return result
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Only sets a flag on each instance. Any stopping is up to the instances.
    ''' </summary>
    Public Sub TellInstancesToShutdown()
        SyncLock _allRunningInstanceLockObject
            'create a list of all instances we're going to process steps on
            'we do this in a sync lock so the instancelist doesnt change beneath us
            For Each sc As ScriptInstance In _allRunningInstances
                sc.ShutdownInEffect = True
            Next
        End SyncLock
    End Sub


    Public Function UnresumableIntanceCount() As Integer
        Dim count As Integer = 0
        SyncLock _allRunningInstanceLockObject
            'create a list of all instances we're going to process steps on
            'we do this in a sync lock so the instancelist doesnt change beneath us
            For Each sc As ScriptInstance In _allRunningInstances
                If Not sc.CanBeResumed Then
                    count += 1
                End If
            Next
        End SyncLock
        Return count
    End Function
    Public Function FindInstanceByThreadId(ByVal threadId As Integer) As ScriptInstance

        SyncLock _allRunningInstanceLockObject
            'create a list of all instances we're going to process steps on
            'we do this in a sync lock so the instancelist doesnt change beneath us
            For Each sc As ScriptInstance In _allRunningInstances
                If sc.ScriptTheadId = threadId Then
                    Return sc
                End If
            Next
        End SyncLock
        Return Nothing

    End Function

    Public Sub ArchiveInstancesToDisk()

        SyncLock _allRunningInstanceLockObject
            'create a list of all instances we're going to process steps on
            'we do this in a sync lock so the instancelist doesnt change beneath us
            For Each sc As ScriptInstance In _allRunningInstances
                Try
                    ' One file per thread id, overwritten each time. A failure on one instance is
                    ' logged and the rest are still written.
                    Dim filename As String = String.Format("%temp%\ScriptInstance_{0}.xml", sc.ScriptTheadId)
                    filename = System.Environment.ExpandEnvironmentVariables(filename)
                    Using sw As New StreamWriter(System.Environment.ExpandEnvironmentVariables(filename), False)
                        sw.WriteLine(sc.SerializeInstanceInformation)
                        sw.Close()
                    End Using

                Catch ex As Exception
                    Host.LogErrorMessage(String.Format("Script Engine: Error archiving {0} - {1}", sc.ScriptTheadId, ex.Message))
                End Try
            Next
        End SyncLock

    End Sub

    Public Function ListOfAllRunningInstances() As List(Of ScriptInstance)
        Dim rValue As New List(Of ScriptInstance)
        SyncLock _allRunningInstanceLockObject
            'create a list of all instances we're going to process steps on
            'we do this in a sync lock so the instancelist doesnt change beneath us
            For Each sc As ScriptInstance In _allRunningInstances
                rValue.Add(sc)
            Next
        End SyncLock
        Return rValue
    End Function

    Public Function GetAndRemoveFinishedInstances() As List(Of ScriptInstance)
        Dim myList As New List(Of ScriptInstance)
        SyncLock _finishedInstancesLockObject
            For Each sc As ScriptInstance In _finishedInstances
                ' Cleared so returned instances no longer point back to this unit.
                sc.ProcessingUnit = Nothing
                myList.Add(sc)
            Next
            _finishedInstances.Clear()
        End SyncLock

        Return myList
    End Function

    Public Sub AddInstancesThatNeedRunningScriptsUpdate(ByVal myList As List(Of ScriptInstance))
        Dim timeToCheck As DateTime = DateTime.Now
        SyncLock _allRunningInstanceLockObject
            'create a list of all instances we're going to process steps on
            'we do this in a sync lock so the instancelist doesnt change beneath us
            For Each sc As ScriptInstance In _allRunningInstances
                ' Instances are selected when their last update is over 120 seconds old. For
                ' example, an update 130 s ago qualifies and one 90 s ago does not. Matches are
                ' appended to the caller's list.
                If sc.LastRUnningScriptsUpdate.AddSeconds(120) < timeToCheck Then
                    myList.Add(sc)
                End If
            Next
        End SyncLock

    End Sub

    Public Function CreateRunningScript(ByVal ps As MeldeLix.Scripting.PackedScript) As ScriptInstance
        Dim rValue As New ScriptInstance(ps)
        rValue.ProcessingUnit = Me
        AddNewScriptInstance(rValue)
        Return rValue
    End Function

    Public Sub AddScriptInstance(ByVal si As ScriptInstance)
        si.ProcessingUnit = Me
        AddNewScriptInstance(si)
    End Sub

#End Region

#Region "Script Pause/UnPause"
    Public Sub PauseScriptMachine()
        ' The loop checks this only between steps, so a running step completes before the pause
        ' takes effect.
        _isPaused = True
    End Sub

    Public Sub UnPauseScriptMachine()
        _isPaused = False
        ' Wakes the loop at once instead of after up to 1500 ms.
        _eventStartTask.Set()
    End Sub
#End Region

#Region "Instance Processing"

    Private Sub LogCurrentStep(ByVal si As ScriptInstance, ByVal host As IScriptProcessingUnitHost, ByVal sp As ScriptParameters, ByVal sfb As ScriptFunctionBase, ByVal currentToken As String)
        Dim enableLogging As Boolean = False

        Try
            If si.HasScriptVariable("@scriptengineenablelogger@") = True Then
                enableLogging = CType(si.GetScriptVariableValue("@scriptengineenablelogger@"), Boolean)
            End If
        Catch ex As Exception
            ' A value that cannot convert to Boolean counts as logging off.
            enableLogging = False
        End Try

        'if we havent decided on logging, then based on enable logging above
        'enable or disable the logger on this script instance
        'otherwise we do nothing
        'this allows for the script command to either enablescriptlogging or disablescriptlogging
        'and have it stick for the duration of the script
        If (si.CurrentScriptLoggingState = PackedScript.LoggingStates.DecideOnLogging) Then
            If enableLogging = True Then
                si.SetLoggingEnum(PackedScript.LoggingStates.EnableLogging)
            Else
                si.SetLoggingEnum(PackedScript.LoggingStates.DisableLoggingWarningSent)
                si.AddScriptLogMessage("Script step logging has been disabled. Please set @ScriptEngineEnableLogger@ = True in your script to enable function logging.")
                Exit Sub
            End If
        ElseIf (si.CurrentScriptLoggingState = PackedScript.LoggingStates.DisableLoggingWarningSent) Then
            If enableLogging Then
                si.SetLoggingEnum(PackedScript.LoggingStates.EnableLogging)
                si.AddScriptLogMessage("Script logging has been enabled.")
                'continue on from here
            Else
                'do nothing cause we already sent the warning message
                Exit Sub
            End If
        ElseIf (si.CurrentScriptLoggingState = PackedScript.LoggingStates.EnableLogging) Then
            If enableLogging = False Then
                si.SetLoggingEnum(PackedScript.LoggingStates.DisableLoggingWarningSent)
                si.AddScriptLogMessage("Script step logging has been disabled. Please set @ScriptEngineEnableLogger@ = True in your script to enable function logging.")
                Exit Sub
            End If
        End If


        ' A step re-entered after waiting is logged only on its first re-entry. The flag resets on
        ' each new step or IF check.
        If (si.CurrentFunctionType <> PackedScript.FunctionTypes.InitialCheck AndAlso si.CurrentScriptState <> PackedScript.StepStates.StepNew) Then
            If si.LoggedStepContinuation = True Then Exit Sub
            si.LoggedStepContinuation = True
        Else
            si.LoggedStepContinuation = False
        End If

            Dim sb As New StringBuilder
            If si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck Then
                sb.Append("IF ")
            Else
                ' The step index is zero-based but logged one-based: index 0 appears as "L1".
                sb.Append(String.Format("L{0} ", si.CurrentStepIndex + 1))
            End If

            sb.Append(String.Format("F{0} ", si.CurrentFunctionId))
            sb.Append(sfb.DescribeScriptParameters(host, si, sp))
            If String.IsNullOrEmpty(currentToken) = False Then
                sb.Append(String.Format("   Token: {0}", currentToken))
            End If
            sb.Append(" ")
            ' Elapsed time uses UtcNow, so ScriptStartTime must hold a UTC time.
            Dim timespan As TimeSpan = Date.UtcNow() - si.ScriptStartTime
            sb.Append(String.Format("T: {0}", timespan.TotalSeconds))
            si.AddScriptLogMessage(sb.ToString)
    End Sub

    ''' <summary>
    ''' Returns True when the instance should be requeued for another step right away. Returns False
    ''' when it is finished, failed, or waiting for an asynchronous result.
    ''' </summary>
    Public Function ActuateScriptInstance(ByVal si As ScriptInstance) As Boolean
        Dim result As ScriptFunctionResult
        Dim thisStepToken As String = String.Empty
        Dim params As List(Of String) = New List(Of String)
        ThreadTask = "Call to ActuateScriptInstance"
        'first I want to look at the new step flag
        'if I'm new then its time to load new step
        If si.AsyncScriptStepResult Is Nothing Then
            ThreadSubTask = "Checking if NewStep"
            If (si.CurrentScriptState = PackedScript.StepStates.StepNew) Then
                'we need to make sure the kill flag hasn't been set
                If (si.KillInstance) Then
                    'OK we're done with this instance as we've been 
                    si.FailScript()
                    si.CurrentScriptStateMessage = "Kill command was issued."
                    Return False
                End If

                ' When this reports it handled the step, its override value becomes the return
                ' value and normal loading is skipped.
                If si.OnActuateLoadNewStep(_myHost) = True Then
                    Return si.ActuateNewStepOverrideResult
                End If

                'so if the previous step didnt explicitly change tokens
                'we create a brand new token for this step
                si.CurrentToken = String.Empty
                'so we've just instantiated a new script step
                si.LoadCurrentStep()
                thisStepToken = si.CurrentToken
                If si.IsFinished Then
                    'if the current step has been loaded AND we've reached the stop step
                    'then we can get out of here
                    Return False
                End If
                ' The OS filter never applies to IF checks. Steps that don't match are skipped as
                ' done, without running.
                If si.CurrentFunctionType <> PackedScript.FunctionTypes.InitialCheck AndAlso ScriptUtilities.TestOperatingSystemFilter(si.CurrentStepInformation.OsLimit, si) = False Then
                    'if the operating system flag does not match, then we simply mark the step as complete and return
                    si.MoveToNextStep()
                    Return True
                End If
            Else
                thisStepToken = si.CurrentToken
            End If

            AddEvent(TrackableThread.ThreadEventLevels.Normal, String.Format("Running Script Function: {0}", si.CurrentStepInformation.FunctionId))
            Dim scriptFunction As ScriptFunctionBase = ScriptFunctionBase.GetScriptFunction(si.CurrentStepInformation.FunctionId)
            If scriptFunction Is Nothing Then
                'OK we're done with this instance as the function couldnt be found
                si.FailScript()
                Return False
            End If

            ' Always five parameters, in this order, including empty ones. Functions index into
            ' this list.
            Dim sp As New ScriptParameters
            sp.OriginalParameters.Add(si.CurrentStepInformation.ParamOne)
            sp.OriginalParameters.Add(si.CurrentStepInformation.ParamTwo)
            sp.OriginalParameters.Add(si.CurrentStepInformation.ParamThree)
            sp.OriginalParameters.Add(si.CurrentStepInformation.ParamFour)
            sp.OriginalParameters.Add(si.CurrentStepInformation.ParamFive)
            Try
                scriptFunction.ProcessScriptParameters(_myHost, si, sp)
                ' Logged after processing so the log shows the processed parameter values.
                LogCurrentStep(si, Me._myHost, sp, scriptFunction, thisStepToken)
                'ok this is the longest possible time
                'consider this function call will be calling out to the host to perform some task
                'this call can take a long time. Until the host responds, this calling function will bash for brass unless release it
                result = scriptFunction.ExecuteScriptFunction(_myHost, si, sp, thisStepToken)
                If result.ResultCode = ScriptFunctionResult.ResultCodes.StepFailed Then
                    si.SetInternalVariableValue("%lastfailfunc%", scriptFunction.FunctionIdentifier.ToString)
                    si.SetInternalVariableValue("%lastfailparam%", scriptFunction.DescribeScriptParameters(_myHost, si, sp))
                End If
            Catch ex As Exception
                ' An exception becomes an ordinary failure result. It then follows the same path
                ' as a reported failure: else branch for an IF, ContinueOnFailure for a body step.
                result = ScriptFunctionResult.CreateFailureResult(ex.Message)
            End Try
            If si.IsFinished Then
                'so upon returning from execution if the script instance has been marked as finished
                'we can get out of here
                Return False
            End If
        Else
            result = si.AsyncScriptStepResult
            si.AsyncScriptStepResult = Nothing
        End If

        If result.ResultCode = ScriptFunctionResult.ResultCodes.StepFailed Then
            ' %errorlevel% is 1 only for StepFailed. Processing and sub-script results set it to
            ' 0.
            si.SetInternalVariableValue("%errorlevel%", "1")
        Else
            si.SetInternalVariableValue("%errorlevel%", "0")
        End If

        'so from here we go thru and look at the result flags
        'and then process accordingly
        ThreadSubTask = "Processing result"
        AddEvent(TrackableThread.ThreadEventLevels.Normal, String.Format("Processing step result code: {0}  ThreadID: {1}   Current ScriptId: {2} Current FunctionId:{3}", result.ResultCode, si.ScriptTheadId, si.CurrentScriptId, si.CurrentFunctionId))

        Select Case result.ResultCode
            'processing a step means we do nothing
            'the respective plugin / thread will tell us when its done
            Case ScriptFunctionResult.ResultCodes.StepProcessing

                'this is the case when the step needs to wait
                'raise an alarm and save the stepwaiting time
                'return false
                'we need to start tracking how long this script is waiting
                si.RegisterStepWait(result.ResultData)

                'we are skipping the end of script step processsing
            Case ScriptFunctionResult.ResultCodes.StepSucceeded
                ' A passing IF check loads the Then section, and a failing one (below) loads the
                ' Else section. Either way the instance is requeued.
                If si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck Then
                    si.LoadBodySteps(PackedScript.FunctionTypes.ThenSection)
                    Return True
                Else
                    ' With AdvanceScript False the step pointer stays on the current step.
                    If result.AdvanceScript = True Then
                        si.MoveToNextStep()
                    End If
                    Return Not si.IsFinished
                End If

            Case ScriptFunctionResult.ResultCodes.StepFailed
                If si.CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck Then
                    si.LoadBodySteps(PackedScript.FunctionTypes.ElseSection)
                    Return True
                Else
                    If si.CurrentStepInformation.ContinueOnFailure Then
                        si.MoveToNextStep()
                        Return Not si.IsFinished
                    End If
                    si.CurrentScriptStateMessage = result.ResultData
                    ' FailScript's return value decides whether the instance is requeued.
                    Return si.FailScript()
                End If

            Case ScriptFunctionResult.ResultCodes.StepCallingScript
                Dim targetScript As MeldeLix.Scripting.PackedScript = _myHost.LoadScript(result.ResultIdentier)
                If targetScript Is Nothing Then
                    If result.FailStepOnProblem Then
                        ' This path ignores FailScript's result and falls through to Return False.
                        si.FailScript()
                    Else
                        si.MoveToNextStep()
                        Return Not si.IsFinished
                    End If
                Else
                    ' ResultData becomes the token carried into the called script.
                    si.CurrentToken = result.ResultData
                    si.OnCallSubscript(targetScript)
                    Return True
                End If
        End Select
        Return False
    End Function

    Public Sub BackgroundThreadLoop()
        'spin until event and if stop is true
        Dim currentInstance As ScriptInstance

        While (MyBase.KeepRunning)
            ' Returns on a signal or after 1500 ms, so the queue is drained at least that often
            ' even if a signal is missed.
            _eventStartTask.WaitOne(1500)
            If (_isPaused = False) Then
                'now begin working our way thru the scriptinstances
                'ActuateScriptInstance for each instance
                currentInstance = DequeueActiveInstance()
                ProcessNewInstances()
                While Not currentInstance Is Nothing AndAlso MyBase.KeepRunning = True
                    If currentInstance.IsFinished = False Then
                        If ActuateScriptInstance(currentInstance) Then
                            ' During shutdown, instances needing more work are not requeued but
                            ' stay in the running list.
                            If ShuttingDown = False Then
                                EnqueueInstance(currentInstance, False)
                            End If
                        End If
                    End If

                    'check if the instance is now ready to be removed
                    ThreadTask = "Checking for finished instances"
                    ' Moved under two separate locks, so for a moment the instance is in neither
                    ' list.
                    If currentInstance.IsFinished = True Then
                        SyncLock _allRunningInstanceLockObject
                            _allRunningInstances.Remove(currentInstance)
                        End SyncLock
                        SyncLock _finishedInstancesLockObject
                            _finishedInstances.Add(currentInstance)
                        End SyncLock

                    End If

                    If (_isPaused = True) Then
                        ' The rest of the queue is kept and resumes after unpausing.
                        Exit While
                    End If

                    currentInstance = DequeueActiveInstance()

                End While
            Else
                ' Adds to the wait above, so a paused loop polls about every 2.5 s.
                Thread.Sleep(1000)
            End If
        End While
        OnThreadExit(True)
    End Sub
#End Region

    ''' <summary>
    ''' Blocks the caller, polling every 50 ms without the lock, until the loop has removed every
    ''' running instance. There is no timeout.
    ''' </summary>
    Public Sub FinishAllScripts()
        Do
            Thread.Sleep(50)
        Loop While _allRunningInstances.Count > 0
    End Sub

    Public Overrides Sub DumpCustomInformationToStringBuilder(ByVal sb As System.Text.StringBuilder)
        If Not Me._myHost Is Nothing Then
            Me._myHost.DumpEventsToStringBuilder(sb)
        End If
    End Sub


    

End Class
End Namespace
