Imports System.Xml
Imports System.Text
Imports System.IO
Imports CommunicationLibrary

Namespace Scripting
Public Class ScriptInstance : Implements IScriptInstance

#Region "Clas Members"

   ''' <summary>
   ''' States are saved as integers in "css", so renumbering them breaks saved instances. IsFinished
   ''' tests exactly the two negative values.
   ''' </summary>
   Public Enum ScriptStates
      FinishedSucceeded = -2
      FinishedFailed = -1
      NewStep = 0
      StillProcessing = 1
      WaitingForDownload = 2
      WaitingForCommmand = 3
      WaitingForDatabase = 4
      ProcessingList = 5
      FrozenUntilRestart = 6
   End Enum

   Public Enum ScriptLoggingState
      NotSet = 0
      LoggingOn = 1
      LoggingOff = 2
   End Enum

#End Region

#Region "Internal Members"
   ' Script Variables

   Private myInternalVariables As Dictionary(Of String, Object)
   ''' <summary>
   ''' Keys in both dictionaries are always lowercase through the setters. Access is guarded by
   ''' myVariableSyncLock, except in the Has checks.
   ''' </summary>
   Private myScriptVariables As Dictionary(Of String, Object)

   ' SyncLock Variable
   Private myVariableSyncLock As New Object

   Private myScriptLog As New StringBuilder
   Private isMarkedLicensed As Boolean = False

   ''' <summary>
   ''' Saved per caller in "sci" when a subscript is called.
   ''' </summary>
   Private myScriptCallStepIndex As New List(Of Integer)
   Private myScriptDepth As Integer
   Private myScriptStepCounter As Integer = 0
   Private myScriptGuid As Guid
   Private myCurrentStepIndex As Integer
   Private myScriptThreadId As Integer
   Private myScriptId As Integer
   Private myCurrentToken As String = String.Empty

   ''' <summary>
   ''' Steps of CurrentFunctionType in CurrentScript. This is Nothing until LoadBodySteps or a
   ''' restore sets it.
   ''' </summary>
   Private myBodySteps As List(Of PackedScript.ScriptStep)

   Protected myCurrentOperatingSystem As String
   Protected myCurrentComputerPassword As String

   Private Sub InternalSetNewInstance()
      Me.ScriptStack = New ScriptStack

      CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck
      CurrentScriptState = ScriptStates.NewStep

      myScriptGuid = CurrentScriptGuid

      myInternalVariables = New Dictionary(Of String, Object)
      myScriptVariables = New Dictionary(Of String, Object)

      ScriptStartTime = DateTime.UtcNow


      ShutdownInEffect = False

      CurrentScriptDepth = 1
      ScriptStepCounter = 0

      SetInternalVariableValue("ScriptInstanceCount", "")
   End Sub

#End Region

#Region "Instance State Properties"

   Public Property MasterScriptId As Integer

   Public Property ScriptStack As ScriptStack

   Public Property CurrentFunctionType As PackedScript.FunctionTypes Implements IScriptInstance.CurrentFunctionType

   Public Property CurrentStepIndex() As Integer Implements IScriptInstance.CurrentStepIndex
      Get
         Return myCurrentStepIndex
      End Get
      Set(ByVal value As Integer)
         myCurrentStepIndex = value
         ' Mirrored into "%stepindex%" so scripts can read it through DoVariableReplacements.
         ' Depth and step counter are mirrored the same way.
         SetInternalVariableValue("%stepindex%", value)
      End Set
   End Property

   Public Property CurrentStepInformation As PackedScript.ScriptStep

   Public Property CurrentToken() As String Implements IScriptInstance.CurrentToken
      Get
         Return myCurrentToken
      End Get
      Set(ByVal value As String)
         myCurrentToken = value
      End Set
   End Property

   Public Property CurrentScriptState As ScriptStates

   Public Property CurrentScriptGuid As Guid Implements IScriptInstance.CurrentScriptGuid

   Public Property ProcessingUnit As ScriptProcessingUnit

   Public Property AsyncScriptStepResult As ScriptFunctionResult = Nothing

   Public Property TimeRecorder As ITimeRecorder Implements IScriptInstance.TimeRecorder

   Public Property ScriptStartTime As DateTime

   Public Property LoggedStepContinuation As Boolean = False

   Public Property KillInstance As Boolean = False

   Public Property LastRUnningScriptsUpdate As DateTime = DateTime.Now.AddSeconds(-100)

   Public Property CurrentScriptLoggingState As Integer

   Public Property CurrentScriptStateMessage As String

   Private _scripts As New Dictionary(Of Guid, PackedScript)

   Public ReadOnly Property MasterScriptGuid() As Guid Implements IScriptInstance.MasterScriptGuid
      Get
         Return myScriptGuid
      End Get
   End Property

   ''' <summary>
   ''' Throws KeyNotFoundException if CurrentScriptGuid was never added through SafeAddScript.
   ''' </summary>
   Public ReadOnly Property CurrentScript() As PackedScript
      Get
         Return _scripts(CurrentScriptGuid)
      End Get
   End Property

   Public ReadOnly Property IsFinished() As Boolean
      Get
         Return CurrentScriptState = ScriptStates.FinishedFailed OrElse CurrentScriptState = ScriptStates.FinishedSucceeded
      End Get
   End Property

   Public ReadOnly Property ScriptLog() As String
      Get
         Return myScriptLog.ToString()
      End Get
   End Property

   Public Property IsLicensed() As Boolean Implements IScriptInstance.IsLicensed
      Get
         Return isMarkedLicensed
      End Get
      Set(ByVal value As Boolean)
         isMarkedLicensed = value
      End Set
   End Property

   ''' <summary>
   ''' A pending async result always allows a resume. Otherwise only StillProcessing blocks it, and
   ''' finished states return True.
   ''' </summary>
   Public ReadOnly Property CanBeResumed() As Boolean Implements IScriptInstance.CanBeResumed
      Get
         Dim result As Boolean
         If AsyncScriptStepResult IsNot Nothing Then
            result = True
         ElseIf CurrentScriptState = ScriptStates.StillProcessing Then
            result = False
         Else
            result = True
         End If
         Return result
      End Get
   End Property

   Public Property ShutdownInEffect As Boolean Implements IScriptInstance.ShutdownInEffect

   Public Property ScriptTheadId() As Integer Implements IScriptInstance.ScriptTheadId
      Get
         Return myScriptThreadId
      End Get
      Set(ByVal value As Integer)
         myScriptThreadId = value
      End Set
   End Property

   Public Property NextStepIndex As Integer Implements IScriptInstance.NextStepIndex

   Public ReadOnly Property IsTargetOs64Bit() As Boolean Implements IScriptInstance.IsTargetOs64Bit
      Get
         ' True when TargetOs contains "64" anywhere, e.g. "Windows 7 x64". TargetOs must be set
         ' first, or IndexOf throws.
         Return Not (TargetOs.IndexOf("64") = -1)
      End Get
   End Property

   ''' <summary>
   ''' A script variable overrides the internal value. With neither present, the getter's empty
   ''' string is returned.
   ''' </summary>
   Public ReadOnly Property TargetClientId() As String Implements IScriptInstance.TargetClientId
      Get
         Dim result As String
         If myScriptVariables.ContainsKey("targetclientid") Then
            result = GetScriptVariableValue("targetclientid").ToString()
         Else
            result = GetInternalVariableValue("%clientid%").ToString()
         End If
         Return result
      End Get
   End Property

   Public ReadOnly Property TargetComputerId() As String Implements IScriptInstance.TargetComputerId
      Get
         Dim result As String
         If myScriptVariables.ContainsKey("targetcomputerid") Then
            result = GetScriptVariableValue("targetcomputerid").ToString()
         ElseIf myInternalVariables.ContainsKey("%nodeid%") Then
            result = GetInternalVariableValue("%nodeid%").ToString()
         Else
            result = ""
         End If
         Return result
      End Get
   End Property

   Public ReadOnly Property TargetLocationId() As String Implements IScriptInstance.TargetLocationId
      Get
         Dim result As String
         If myScriptVariables.ContainsKey("targetlocationid") Then
            result = GetScriptVariableValue("targetlocationid").ToString()
         Else
            result = GetInternalVariableValue("%locationid%").ToString()
         End If
         Return result
      End Get
   End Property

   ''' <summary>
   ''' Requires CurrentStepInformation to be loaded first.
   ''' </summary>
   Public ReadOnly Property CurrentFunctionId() As Integer Implements IScriptInstance.CurrentFunctionId
      Get
         Return CurrentStepInformation.FunctionId
      End Get
   End Property

   Public Property TargetOs() As String Implements IScriptInstance.TargetOs
      Get
         Return myCurrentOperatingSystem
      End Get
      Set(ByVal value As String)
         myCurrentOperatingSystem = value
      End Set
   End Property

   Public ReadOnly Property CurrentScriptId() As Integer Implements IScriptInstance.CurrentScriptId
      Get
         Return myScriptId
      End Get
   End Property

   Public Property IsComputerScript As Boolean Implements IScriptInstance.IsComputerScript

   Public ReadOnly Property LoggingScriptId() As Integer Implements IScriptInstance.LoggingScriptId
      Get
         Return MasterScriptId
      End Get
   End Property

   Public ReadOnly Property TargetComputerPassword() As String Implements IScriptInstance.TargetComputerPassword
      Get
         Return myCurrentComputerPassword
      End Get
   End Property

   Public Property CurrentScriptDepth() As Integer
      Get
         Return myScriptDepth
      End Get
      Set(ByVal value As Integer)
         myScriptDepth = value
         SetInternalVariableValue("%scriptdepth%", myScriptDepth)
      End Set
   End Property

   Public Property ScriptStepCounter() As Integer
      Get
         Return myScriptStepCounter
      End Get
      Set(ByVal value As Integer)
         myScriptStepCounter = value
         SetInternalVariableValue("%stepcounter%", myScriptStepCounter)
      End Set
   End Property

#End Region

#Region "Constructor"

   ''' <summary>
   ''' Creates a new Script Instance using the PackedScript 
   ''' </summary>
   ''' <param name="ps">PackedScript to be initialized with the default parameters</param>
   ''' <remarks></remarks>
   Sub New(ByVal ps As PackedScript)
      ' SafeAddScript runs before CurrentScriptGuid is set, so CurrentScript can resolve the
      ' master script as soon as the GUID is assigned.
      MyBase.New()

      InternalSetNewInstance()

      ' Initial Setup of Script Values

      ' Set Master Script Id
      MasterScriptId = ps.ScriptId

      ' Populate Scripts with MasterScript
      SafeAddScript(ps)

      ' MasterScriptGuid and CurrentScriptGuid both start as the master's GUID. Only
      ' CurrentScriptGuid changes on subscript calls.
      CurrentScriptGuid = New Guid(ps.ScriptGuid)
      myScriptGuid = CurrentScriptGuid
      myScriptId = ps.ScriptId
   End Sub

   ''' <summary>
   ''' Creates a new script instance and initializes variables from the serialized information.
   ''' </summary>
   ''' <param name="searlizedInstance">Serialized instance information, same as calling SerializeInstanceInformation</param>
   ''' <remarks></remarks>
   Sub New(ByVal searlizedInstance As String)
      MyBase.New()

      InternalSetNewInstance()

      ' Deserialize Instance State
      PipeDeserializeInstanceInformation(searlizedInstance)

      ' Check to see if we have saved an instance count and increment it
      Try
         Dim instanceCount As Integer
         ' Each rehydration increments a numeric count, e.g. "3" becomes "4". The empty value
         ' stored by a fresh instance fails TryParse and is left alone, and any error here is
         ' discarded.
         If Me.HasInternalVariable("ScriptInstanceCount") AndAlso Integer.TryParse(Me.GetInternalVariableValue("ScriptInstanceCount").ToString, instanceCount) Then
            Me.SetInternalVariableValue("ScriptInstanceCount", (instanceCount + 1).ToString)
         End If

      Catch ex As Exception

      End Try
   End Sub


   ''' <summary>
   ''' Clears only the variables, log, scripts, async result and time recorder. Step indexes, depth,
   ''' token, state and ScriptStack keep their values.
   ''' </summary>
   Public Sub ResetInstance()
      myInternalVariables.Clear()
      myScriptVariables.Clear()
      myScriptLog = New StringBuilder
      _scripts.Clear()
      AsyncScriptStepResult = Nothing
      TimeRecorder = Nothing
   End Sub

#End Region

   ''' <summary>
   ''' Updates CurrentScriptLoggingState
   ''' </summary>
   ''' <param name="value"> 0 - notset 1 - on 2 - off</param>
   ''' <remarks></remarks>
   Public Sub SetLoggingEnum(ByVal value As Integer)
      ' NotSet (0) and any value outside 0 to 2 leave CurrentScriptLoggingState unchanged.
      Select Case value
         Case ScriptLoggingState.NotSet
         Case ScriptLoggingState.LoggingOn
            CurrentScriptLoggingState = ScriptLoggingState.LoggingOn
         Case ScriptLoggingState.LoggingOff
            CurrentScriptLoggingState = ScriptLoggingState.LoggingOff
         Case Else ' if none of the three and somehow an invalid value slips through
            Exit Sub
      End Select
   End Sub

#Region "Script Calls"

   ''' <summary>
   ''' Depth is limited to 15 levels
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function CanSubscriptBeCalled() As Boolean Implements IScriptInstance.CanSubscriptBeCalled
      ' The master script runs at depth 1 and a call is allowed while depth < 15. Scripts can
      ' therefore nest down to depth 15, which is 14 levels below the master. A script variable
      ' named "_files__" lifts the limit.
      Dim result As Boolean = True
      ' if the variable _files__ is in the running scripts dictioanry, it means we are calling this
      ' script from a subscript, so it is okay to call other scripts so we don't care
      ' about the script call depth
      If HasScriptVariable("_files__") Then
         result = True
      Else
         If CurrentScriptDepth < 15 Then
            result = True
         Else
            result = False
         End If
      End If

      Return result
   End Function

#End Region

#Region "Script Variable Methods"

   ''' <summary>
   ''' Read all the initial values from a script's variable list, they should be in the form:  name = value | name2 = value2, where the special characters = and | in the name or the value are encoded.
   ''' </summary>
   ''' <param name="ps"></param>
   ''' <remarks></remarks>
   Private Sub InitializeVariablesFromMasterScript(ByVal ps As PackedScript)
      Try

         ' apply defaults for the master script parameters
         For Each s As String In ps.ScriptGlobals.Replace("||", "|@@|").Split("|"c)
            If s.Length > 0 Then
               Dim splitstr As String() = s.Split("="c)
               If splitstr.Length > 1 Then
                  Try
                     Dim sName As String = ScriptUtilities.ConvertToScriptVariableName(splitstr(0).ToLower().Trim)
                     If Not HasScriptVariable(sName) Then
                        ' Values are URL-unescaped after splitting, so an encoded "=" or "|"
                        ' inside a value comes through intact. An existing variable is never
                        ' overwritten, so the first definition of a name wins.
                        SetScriptVariableValue(sName, System.Uri.UnescapeDataString(splitstr(1).Trim), Nothing)
                     End If
                  Catch ex As Exception
                     ProcessingUnit.Host.LogErrorMessage("Error parsing script parameter: " & ex.Message)
                  End Try
               End If
            End If
         Next
      Catch ex As Exception
         ProcessingUnit.Host.LogErrorMessage("Error parsing script parameters, there must be an error with the global script parameter definition.")
      End Try
   End Sub

   ''' <summary>
   ''' Add script if not already added
   ''' </summary>
   ''' <param name="ps"></param>
   ''' <remarks></remarks>
   Sub SafeAddScript(ByVal ps As PackedScript)
      ' The GUID parsed from the script is the dictionary key. A second script with the same GUID
      ' is ignored and its globals are not applied.
      Dim scriptGuid As New Guid(ps.ScriptGuid)
      SyncLock myVariableSyncLock
         If Not _scripts.ContainsKey(scriptGuid) Then
            _scripts.Add(scriptGuid, ps)

            ' read the variables from the master script and add them to the script instance dictionary
            InitializeVariablesFromMasterScript(ps)
         End If
      End SyncLock
   End Sub

   ''' <summary>
   ''' Appends a message to the script log
   ''' </summary>
   ''' <param name="message"></param>
   ''' <remarks></remarks>
   Public Sub AddScriptLogMessage(ByVal message As String) Implements IScriptInstance.AddScriptLogMessage
      ' The log is not guarded by myVariableSyncLock.
      myScriptLog.AppendLine(message)
   End Sub

   ''' <summary>
   ''' Set Values in Dictionary from Script's Variables
   ''' </summary>
   ''' <param name="varList">parsed variable data from Actuate function</param>
   ''' <remarks>If a key is '%%Message%%' Use InternalVariables over ScriptVar</remarks>
   Public Sub SetVariables(ByVal varList As Dictionary(Of String, String))
      For Each aKey As String In varList.Keys
         ' Keys starting with "%%" go to the internal variables, and all others go to the script
         ' variables.
         If aKey.StartsWith("%%") Then
            SetInternalVariableValue(aKey, varList.Item(aKey))
         Else
            SetScriptVariableValue(aKey, varList.Item(aKey), Nothing)
         End If
      Next
   End Sub

   ''' <summary>
   ''' Ensure Call is Thread  Safe , Gets a Value from the internal varialbles.
   ''' </summary>
   ''' <param name="variableKey">The key of the value to be returned</param>
   ''' <returns>Variable Stored Value</returns>
   ''' <remarks></remarks>
   Public Function GetInternalVariableValue(ByVal variableKey As String) As Object Implements IScriptInstance.GetInternalVariableValue
      ' Lookup ignores case because all keys are stored lowercased. A missing key gives "" rather
      ' than Nothing, which callers rely on when they call ToString.
      variableKey = variableKey.ToLower
      Dim itemToReturn As Object
      SyncLock myVariableSyncLock
         If myInternalVariables.ContainsKey(variableKey.ToLower) Then
            itemToReturn = myInternalVariables(variableKey.ToLower)
         Else
            itemToReturn = ""
         End If
      End SyncLock

      Return itemToReturn
   End Function

   ''' <summary>
   ''' Keys are copied under the lock so callers can enumerate without holding it. The stored
   ''' objects are the same references.
   ''' </summary>
   Public Function GetInternalVariablesAsHashtable() As Hashtable Implements IScriptInstance.GetInternalVariablesAsHashtable
      Dim itemToReturn As New Hashtable
      SyncLock myVariableSyncLock
         For Each aKey As String In myInternalVariables.Keys
            itemToReturn.Add(aKey, myInternalVariables(aKey))
         Next
      End SyncLock
      Return itemToReturn
   End Function

   Public Function GetScriptVariablesAsHashtable() As Hashtable Implements IScriptInstance.GetScriptVariablesAsHashtable
      Dim itemToReturn As New Hashtable
      SyncLock myVariableSyncLock
         For Each aKey As String In myScriptVariables.Keys
            itemToReturn.Add(aKey, myScriptVariables(aKey))
         Next
      End SyncLock
      Return itemToReturn
   End Function

   Public Sub ImportInternalVariables(h As Hashtable) Implements IScriptInstance.ImportInternalVariables
      For Each k As String In h.Keys
         SetInternalVariableValue(k, h(k))
      Next
   End Sub

   ''' <summary>
   ''' Goes through SetScriptVariableValue, so keys are lowercased and a changed targetcomputerid
   ''' notifies the host.
   ''' </summary>
   Public Sub ImportScriptVariables(h As Hashtable, host As IScriptProcessingUnitHost) Implements IScriptInstance.ImportScriptVariables
      For Each k As String In h.Keys
         SetScriptVariableValue(k, h(k), host)
      Next
   End Sub

   ''' <summary>
   ''' Ensure Call is Thread  Safe , Gets a Value from the script varialbles.
   ''' </summary>
   ''' <param name="variableKey">The key of the value to be returned</param>
   ''' <returns>Variable Stored Value</returns>
   ''' <remarks></remarks>
   Public Function GetScriptVariableValue(ByVal variableKey As String) As Object Implements IScriptInstance.GetScriptVariableValue
      variableKey = variableKey.ToLower
      ' Create Value Which we will return
      Dim itemToReturn As Object

      ' Lock to prevent Asynchronous Updates
      SyncLock myVariableSyncLock

         ' Is the value in our list ??
         If myScriptVariables.ContainsKey(variableKey.ToLower) Then
            ' Yes It is Lets return it
            itemToReturn = myScriptVariables(variableKey.ToLower)
         Else
            itemToReturn = ""
         End If
      End SyncLock

      ' return the value
      Return itemToReturn

   End Function

   ''' <summary>
   ''' Ensure Call is Thread  Safe , Sets an item in our list of variables
   ''' </summary>
   ''' <param name="variableKey">The current Key Value of the Variable</param>
   ''' <param name="variableValue">The new Value of the Variable</param>
   ''' <remarks></remarks>
   Public Sub SetInternalVariableValue(ByVal variableKey As String, ByVal variableValue As Object) Implements IScriptInstance.SetInternalVariableValue
      variableKey = variableKey.ToLower
      SyncLock myVariableSyncLock
         If myInternalVariables.ContainsKey(variableKey.ToLower) Then
            myInternalVariables(variableKey.ToLower) = variableValue
         Else
            myInternalVariables.Add(variableKey.ToLower, variableValue)
         End If
      End SyncLock
   End Sub

   ''' <summary>
   ''' Blank keys and the key "%%" are ignored, and a Nothing key throws on Trim. Keys are stored
   ''' lowercased.
   ''' </summary>
   Public Sub SetScriptVariableValue(ByVal variableKey As String, ByVal variableValue As Object, ByVal host As IScriptProcessingUnitHost) Implements IScriptInstance.SetScriptVariableValue
      If String.IsNullOrEmpty(variableKey.Trim()) Then
         Return
      End If
      If variableKey = "%%" Then
         Return
      End If

      ' The old target computer id is read before the write so a change can be detected. It stays
      ' empty when the variable did not exist yet, so the first non-empty value also counts as a
      ' change.
      Dim oldComputerId As String = String.Empty

      variableKey = variableKey.ToLower

      ' Is this the target computer id
      If host IsNot Nothing AndAlso variableKey = "targetcomputerid" AndAlso HasScriptVariable("targetcomputerid") Then
         oldComputerId = GetScriptVariableValue("targetcomputerid").ToString
      End If

      SyncLock myVariableSyncLock
         If myScriptVariables.ContainsKey(variableKey.ToLower) Then
            myScriptVariables(variableKey.ToLower) = variableValue
         Else
            myScriptVariables.Add(variableKey.ToLower, variableValue)
         End If
      End SyncLock

      ' Was the value changed?
      If host IsNot Nothing AndAlso variableKey = "targetcomputerid" AndAlso HasScriptVariable("targetcomputerid") Then
         Dim newComputerId As String = GetScriptVariableValue("targetcomputerid").ToString
         ' A change is reported only when a host is given and the string value differs. Setting
         ' "42" twice notifies once.
         If oldComputerId <> newComputerId Then
            ' Try to convert and notify
            Try
               ' The new id must convert with CInt. A value such as "abc" is logged through the
               ' host and never raises out of this method.
               Dim tcId As Integer = CInt(newComputerId)
               ' Yes it was changed
               OnTargetComputerChanged(host, tcId)
            Catch ex As Exception
               host.LogErrorMessage("Could not convert targetcomputerid to a number " + ex.Message)
            End Try
         End If
      End If
   End Sub

#Region "Commonly Called Functions"

   ''' <summary>
   ''' These checks do not take myVariableSyncLock.
   ''' </summary>
   Public Function HasInternalVariable(ByVal variableName As String) As Boolean Implements IScriptInstance.HasInternalVariable
      Return myInternalVariables.ContainsKey(variableName.ToLower)
   End Function
   Public Function HasScriptVariable(ByVal variableName As String) As Boolean Implements IScriptInstance.HasScriptVariable
      Return myScriptVariables.ContainsKey(variableName.ToLower)
   End Function

#End Region


   Public Function DoVariableReplacements(ByVal originalString As String) As String Implements IScriptInstance.DoVariableReplacements
      If String.IsNullOrEmpty(originalString) Then
         Return ""
      End If

      ' Presence is tested against this lowercased copy of the input, taken once. A variable name
      ' that only appears through an earlier substitution is therefore not expanded.
      Dim lowStr As String = originalString.ToLower()

      ' Replace Internal Variables
      ' Variables should be in sorted order on replaceing
      ' IE %SCRIPTNAME% before %SCRIPT%
      SyncLock myVariableSyncLock
         ' Internal variables are replaced before script variables. Keys are visited in dictionary
         ' order, so when one name contains another, such as %script% inside %scriptname%,
         ' whichever is visited first is replaced first.
         For Each aKey As String In myInternalVariables.Keys
            ' See if the key is found
            If lowStr.Contains(aKey) Then
               ' Replace all the occurances of the key with the value
               Try
                  ' The key is matched as literal text, ignoring case.
                  originalString = System.Text.RegularExpressions.Regex.Replace(originalString, System.Text.RegularExpressions.Regex.Escape(aKey), myInternalVariables(aKey).ToString().Replace("$", "$$"), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
               Catch ex As Exception
                  ' Probably trying to replace %nodename% with information in the actuate XML
               End Try
            End If
         Next

         ' Replace ScriptVariables
         ' Variables should be in sorted order on replaceing
         ' IE %SCRIPT_NAME% before %SCRIPTNAME% before %SCRIPT%
         For Each aKey As String In myScriptVariables.Keys
            ' See if the key is found
            If lowStr.Contains(aKey) Then
               ' Replace all the occurances of the key with the value
               Try
                  originalString = System.Text.RegularExpressions.Regex.Replace(originalString, System.Text.RegularExpressions.Regex.Escape(aKey), myScriptVariables(aKey).ToString().Replace("$", "$$"), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
               Catch ex As Exception

               End Try
            End If
         Next
      End SyncLock

      Return originalString
   End Function

   Public Function GetAllInternalVariableNames() As List(Of String) Implements IScriptInstance.GetAllInternalVariableNames
      Dim tmp As New List(Of String)

      SyncLock myVariableSyncLock
         For Each aKey As String In myInternalVariables.Keys
            tmp.Add(aKey)
         Next
      End SyncLock

      Return tmp
   End Function

   Public Function GetAllScriptVariableNames() As List(Of String) Implements IScriptInstance.GetAllScriptVariableNames
      Dim tmp As New List(Of String)

      SyncLock myVariableSyncLock
         For Each aKey As String In myScriptVariables.Keys
            tmp.Add(aKey)
         Next
      End SyncLock

      Return tmp
   End Function

#End Region

#Region "Script Flow Control Functions"

   ''' <summary>
   ''' Retrieve the current step information for the current step, and loads the current function information.
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub LoadCurrentStep()
      ' InitialCheck always uses the first step of its list and ignores CurrentStepIndex, so an
      ' empty InitialCheck list throws. For other function types, NextStepIndex defaults to
      ' current + 1, and JumpToLabel may change it before MoveToNextStep.
      Select Case CurrentFunctionType
         Case PackedScript.FunctionTypes.InitialCheck
            ' the next function to be processed is the initialcheck
            Dim stepList As List(Of PackedScript.ScriptStep) = Me.CurrentScript.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.InitialCheck)
            CurrentStepInformation = stepList(0)
         Case Else
            ' Get a pointer to the current step information
            If myBodySteps Is Nothing Then
               MarkScriptAsFinished()
            ElseIf CurrentStepIndex >= myBodySteps.Count Then
               ' If we are trying to go past the last step, end the script
               MarkScriptAsFinished()
            Else
               CurrentStepInformation = myBodySteps.Item(CurrentStepIndex)
               Me.NextStepIndex = CurrentStepIndex + 1
            End If
      End Select

      ' The counter is incremented even when the step load just marked the script finished.
      Me.ScriptStepCounter += 1
   End Sub

   ''' <summary>
   ''' Unlike LoadCurrentStep, this requires myBodySteps to be loaded.
   ''' </summary>
   Public Sub MoveToNextStep()
      CurrentStepIndex = Me.NextStepIndex
      If CurrentStepIndex >= myBodySteps.Count Then
         ' If we are trying to go past the last step, end the script
         MarkScriptAsFinished()
      Else
         ' Moving to the next step is part of the continuation state of the current step
         CurrentScriptState = ScriptStates.NewStep
      End If
   End Sub

   ''' <summary>
   ''' Mark step as waiting for the given token. 
   ''' </summary>
   ''' <remarks>Change From/To FrozenUntilRestart if system Is shutting down</remarks>
   Public Sub RegisterStepWait(ByVal token As String)
      If ShutdownInEffect Then
         CurrentScriptState = ScriptStates.FrozenUntilRestart
      Else
         CurrentScriptState = ScriptStates.StillProcessing
      End If
      CurrentToken = token
   End Sub

   ''' <summary>
   ''' Change the current step execution lists 
   ''' </summary>
   ''' <param name="ft"></param>
   ''' <remarks></remarks>
   Public Sub LoadBodySteps(ByVal ft As PackedScript.FunctionTypes)
      ' Remember which step set is being currently used
      myBodySteps = Me.CurrentScript.GetScriptStepsForFunctionType(ft)
      ' Indicate the new current function type
      CurrentFunctionType = ft
      ' reset the current step index, it starts at zero for each function type
      CurrentStepIndex = 0
      ' Set the current script state to a new step
      CurrentScriptState = ScriptStates.NewStep
   End Sub

   ''' <summary>
   ''' Pops 1 Call from the Stack and restores the calling script
   ''' </summary>
   ''' <returns>True if the parent script was restored, false otherwise</returns>
   ''' <remarks></remarks>
   Public Function RestoreParentScript() As Boolean
      ' Returns to the calling script only when the top of ScriptStack is
      ' CallingScriptInformation. Any other object leaves the stack untouched and the result is
      ' False. Any non-zero stack count passes the first test.
      Dim result As Boolean = False
      If ScriptStack.StackCount Then
         AddScriptLogMessage(String.Format("Script {0} finished", myScriptId))

         ' top of the stack after a function step should always be a function information
         ' a non function information object in the stack indicate a design - programming error
         Dim top As ScriptStackObject = ScriptStack.Peek()
         ' The caller's state is restored first: step index, next index, function type, token,
         ' script GUID, script id and body steps. Only then is the depth lowered and the caller
         ' advanced. The step index now points at the caller's call step.
         If top.ObjectType = ScriptStackObject.StackObjectTypes.CallingScriptInformation Then
            ' When a function finishes execution remove it from the stack
            top = ScriptStack.Pop()

            ' Turn top's Object Data into a PackedScriptCallingFunctionInformation Object
            If RestoreSerializedCallingFunctionInformation(top.ObjectData) Then

               ' Decrement our script depth
               CurrentScriptDepth = CurrentScriptDepth - 1

               ' Trims the last dotted segment that OnCallSubscript appended, e.g. "1.5.9" becomes
               ' "1.5".
               If DebuggingInformation IsNot Nothing Then
                  Dim i As Integer = DebuggingInformation.ScriptDepth.LastIndexOf(".")
                  If i > -1 Then
                     DebuggingInformation.ScriptDepth = DebuggingInformation.ScriptDepth.Substring(0, i)
                  End If
                  DebuggingInformation.CurrentScript = Me.CurrentScriptId
               End If

               ' A restored non-empty token means the caller's call step is itself waiting. It
               ' then stays on that step as StillProcessing instead of advancing.
               If String.IsNullOrEmpty(CurrentToken) Then
                  ' Only Move to next step if we are not Waiting for something else
                  Me.MoveToNextStep()
               Else
                  ' Allow this step to finish
                  CurrentScriptState = ScriptStates.StillProcessing
               End If

               ' if the body step list is still being used, load the current step
               ' from that list. Moving to the next step could have triggered the next
               ' step to be the beginning of another subscriptcall down the hierarchy
               ' from the current one
               If CurrentStepIndex < myBodySteps.Count Then
                  ' MoveToNextStep can mark the caller finished, and that can unwind further
                  ' through MarkScriptAsFinished and RestoreParentScript, so the index is checked
                  ' against the count before it is used.
                  CurrentStepInformation = myBodySteps.Item(CurrentStepIndex)
               End If
               ' Indicate success
               result = True
            End If
         End If
      End If

      Return result
   End Function

   ''' <summary>
   ''' Stop The Script
   ''' </summary>
   ''' <remarks></remarks>
   Public Function FailScript() As Boolean Implements IScriptInstance.FailScript
      ' A failing subscript returns to its caller, which continues unless KillInstance is set.
      ' Only a failure at depth 1 ends the instance as FinishedFailed. If the parent cannot be
      ' restored, the result is False and the state is left unchanged.
      Dim result As Boolean = False
      Dim stackCount As Integer = Me.CurrentScriptDepth
      Dim topOfStack As Integer = 1
      If stackCount > topOfStack Then
         If RestoreParentScript() Then
            If KillInstance Then
               ' the instance is being killed, mark it as failed
               CurrentScriptState = ScriptStates.FinishedFailed
            End If
            result = True
         End If
      Else
         CurrentScriptState = ScriptStates.FinishedFailed
         result = False
      End If
      Return result
   End Function

   ''' <summary>
   ''' Mark Script As Finished
   ''' </summary>
   ''' <remarks></remarks>
   Public Function MarkScriptAsFinished() As Boolean Implements IScriptInstance.MarkScriptAsFinished
      ' When this is a subscript, time is recorded before RestoreParentScript, while the instance
      ' still describes the finishing script. Returns True only when control went back to a
      ' caller. The master script finishing sets FinishedSucceeded and returns False.
      Dim result As Boolean = False
      Dim stackCount As Integer = Me.CurrentScriptDepth
      Dim topOfStack As Integer = 1
      If stackCount > topOfStack Then
         Me.ProcessingUnit.Host.RecordScriptTime(Me)

         If RestoreParentScript() Then
            result = True
         End If
      Else
         ' Mark the script as finished if we don't have any more parent scripts to return to
         Me.CurrentScriptState = ScriptStates.FinishedSucceeded
         result = False
      End If
      Return result
   End Function

   ''' <summary>
   ''' Searches only the body steps of the current function type and returns the first match, or -1.
   ''' The label text must include its leading ":" and is compared without regard to case.
   ''' </summary>
   Public Function FindLabelIndex(label As String) As Integer Implements IScriptInstance.FindLabelIndex
      ' Search for the target step in the body
      For i As Integer = 0 To Me.myBodySteps.Count - 1
         ' Only ScriptNote steps whose first parameter starts with ":" count as labels.
         If myBodySteps(i).FunctionId = PackedScript.FunctionIdentifiers.ScriptNote AndAlso myBodySteps(i).ParamOne.StartsWith(":") Then
            If myBodySteps(i).ParamOne.ToLower = label.ToLower Then
               Return i
            End If
         End If
      Next
      Return -1
   End Function

   ''' <summary>
   ''' Use key "targetcomputerid" to find the current target computer id.
   ''' </summary>
   ''' <param name="checkInternalVariables">Set to false to not use the internal variables to answer the question (defaults to true)</param>
   ''' <param name="computerIdOnError">The computer id to be returned if we can't find an answer to the question (defaults to -9999)</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Function GetCurrentTargetComputerId(Optional ByVal checkInternalVariables As Boolean = True, Optional ByVal computerIdOnError As Integer = -9999) As Integer
      ' A script variable takes precedence over %nodeid%. Text that does not parse, or no value
      ' when internal variables are excluded, gives computerIdOnError.
      Dim computerId As Integer = computerIdOnError

      If myScriptVariables.ContainsKey("targetcomputerid") Then
         If Not Integer.TryParse(myScriptVariables.Item("targetcomputerid").ToString, computerId) Then
            Return computerIdOnError
         End If
      ElseIf myInternalVariables.ContainsKey("%nodeid%") AndAlso checkInternalVariables Then
         If Not Integer.TryParse(myInternalVariables.Item("%nodeid%").ToString, computerId) Then
            Return computerIdOnError
         End If
      End If
      Return computerId
   End Function

   ''' <summary>
   ''' Reads the key exactly as written and clamps the value to 0 to 2, so 5 gives 2 and -1 gives 0.
   ''' Text that does not parse gives 0.
   ''' </summary>
   Function GetScriptVerbosity() As Integer
      Dim verbosity As Integer = 0
      If myInternalVariables.ContainsKey("%verbosity") Then
         If Not Integer.TryParse(myInternalVariables.Item("%verbosity").ToString, verbosity) Then
            Return 0
         End If
         If verbosity < 0 Then
            verbosity = 0
         End If
         If verbosity > 2 Then
            verbosity = 2
         End If
      End If
      Return verbosity
   End Function

   ''' <summary>
   ''' An empty argument finishes the current script and returns False. A number moves relative to
   ''' NextStepIndex, and any other text is treated as a label.
   ''' </summary>
   Protected Function JumpToLabel(ByVal jumpInformation As String) As Boolean Implements IScriptInstance.JumpToLabel
      Dim result As Boolean = True
      Select Case jumpInformation
         Case String.Empty, ""
            ' Mark the script as finished if we have reached the end of the body
            Me.MarkScriptAsFinished()
            result = False
         Case Else
            Dim numberOfSteps As Integer
            ' NextStepIndex is already current + 1, so from step 5 an argument of "2" continues at
            ' 8, "0" continues normally and "-1" repeats step 5. A numeric argument is never read
            ' as an absolute index.
            If Integer.TryParse(jumpInformation, numberOfSteps) Then
               ' a numeric argument to goto will set the next step index relative to the
               ' current one, that makes the NextStepIndex to be current index + 1
               Me.NextStepIndex += numberOfSteps
            Else
               ' a label should be a first or a second parameter of a goto step information
               Dim gotoStepIndex As Integer = FindLabelIndex(jumpInformation)

               ' Verify whether we found the label or not, if not throw an exception
               If gotoStepIndex < 0 Then
                  ' On a match, execution resumes at the label step itself, not the step after it.
                  Throw New Exception("Label not found: " + jumpInformation)
               Else
                  ' adjust the next step index to the index of the label
                  Me.NextStepIndex = gotoStepIndex
               End If
            End If
      End Select

      Return result
   End Function

   ''' <summary>
   ''' Called from the processing unit when an asynchronous script step is finished
   ''' </summary>
   ''' <remarks>
   ''' because this function enqueues the instance to the processing unit queue of instances it needs
   ''' to be thread safe
   ''' </remarks>
   Public Sub IndicateLongProcessFinished() Implements IScriptInstance.IndicateLongProcessFinished
      If Me.ProcessingUnit IsNot Nothing Then
         Me.ProcessingUnit.EnqueueInstance(Me, True)
      End If
   End Sub

   ''' <summary>
   ''' The result is stored before enqueueing, so the instance carries it when it is picked up on
   ''' another thread. With no ProcessingUnit the result is dropped.
   ''' </summary>
   Public Sub IndicateAynchronousStepFinished(ByVal result As ScriptFunctionResult) Implements IScriptInstance.IndicateAynchronousStepFinished
      If Me.ProcessingUnit IsNot Nothing Then
         Me.AsyncScriptStepResult = result
         Me.ProcessingUnit.EnqueueInstance(Me, True)
      End If
   End Sub

   ''' <summary>
   ''' Returns -1 when the list is empty.
   ''' </summary>
   Public Function PopScriptCallStepIndex() As Integer Implements IScriptInstance.PopScriptCallStepIndex
      Dim result As Integer = -1
      If myScriptCallStepIndex.Count > 0 Then
         result = myScriptCallStepIndex(myScriptCallStepIndex.Count - 1)
         myScriptCallStepIndex.RemoveAt(myScriptCallStepIndex.Count - 1)
      End If
      Return result
   End Function

   Public Sub PushScriptCallStepIndex(ByVal stepIndex As Integer) Implements IScriptInstance.PushScriptCallStepIndex
      myScriptCallStepIndex.Add(stepIndex)
   End Sub

#End Region

#Region "Script Call Serialize/Deserialize"

   ''' <summary>
   ''' Switches execution to a subscript. The script is added before CurrentScriptGuid changes so
   ''' that CurrentScript can find it. Its globals only fill script variables that do not exist yet,
   ''' and caller and callee share one script variable dictionary.
   ''' </summary>
   Public Sub OnCallSubscript(ByVal ps As PackedScript)

      ' Populate Scripts with the called script
      SafeAddScript(ps)

      ' The caller's state must be serialized before any of the fields below change.
      ' RestoreParentScript depends on this snapshot.
      ScriptStack.PushCurrentScriptInformation(CreateSerializedCallingFunctionInformation())

      ' Depth starts at 1 for the master script, so the first subscript runs at depth 2.
      CurrentScriptDepth = CurrentScriptDepth + 1

      CurrentScriptGuid = New Guid(ps.ScriptGuid)

      CurrentToken = ""
      ' myBodySteps still holds the caller's steps here. With InitialCheck set, the next
      ' LoadCurrentStep takes the first InitialCheck step of the new script and ignores the body
      ' list.
      CurrentFunctionType = PackedScript.FunctionTypes.InitialCheck
      CurrentScriptState = ScriptStates.NewStep

      myScriptId = ps.ScriptId

      AddScriptLogMessage(String.Format("Script {0} called", myScriptId))

      ' Extends the dotted call path, e.g. "1" with script 7 becomes "1.7".
      If DebuggingInformation IsNot Nothing Then
         DebuggingInformation.ScriptDepth = String.Format("{0}.{1}", DebuggingInformation.ScriptDepth, ps.ScriptId)
         DebuggingInformation.CurrentScript = ps.ScriptId
      End If

   End Sub


#Region "Script Calls XML Helper Functions"

   Private Sub AppendScriptInformation(ByVal doc As XmlDocument, ByVal parentNode As XmlElement, ByVal ElementName As String, ByVal ElementValue As String)
      Dim element As XmlElement = doc.CreateElement(ElementName)
      element.InnerText = ElementValue
      parentNode.AppendChild(element)
   End Sub

#End Region

   ''' <summary>
   ''' Save the calling script state so it can be restored when the called script finishes
   ''' </summary>
   ''' <remarks></remarks>
   Private Function CreateSerializedCallingFunctionInformation() As String


      Dim doc As New XmlDocument()


      ' Create The Serialized Calling Function Information Element
      Dim node As XmlElement = doc.CreateElement("psci")


      ' append the serialized calling function information
      ' to the node returned by this function
      Dim element As XmlNode = doc.AppendChild(node)

      '' Script Variables and Call Variables
      '' Current Calling Variables
      ''' DO NOT CHANGE THE ORDER OF APPEND SERIALIZATION

      AppendScriptInformation(doc, node, "nsi", CurrentStepIndex.ToString) ' Current script step on return
      AppendScriptInformation(doc, node, "nnsi", NextStepIndex.ToString) ' Next script step on return
      ' FunctionTypes is saved as an integer, so its numbering must stay stable across saves.
      AppendScriptInformation(doc, node, "ft", CInt(CurrentFunctionType).ToString) ' Serialized Integer
      ' Always written, with empty text when there is no token, and restored as an empty string.
      Dim element3 As XmlElement = doc.CreateElement("ct") ' String ! May be empty in function ! that is why psci.ct uneeded in old vbs code
      If Not String.IsNullOrEmpty(Me.CurrentToken) Then
         element3.InnerText = Me.CurrentToken
      End If
      node.AppendChild(element3)
      AppendScriptInformation(doc, node, "cs", CurrentScriptGuid.ToString) ' Current Script : GUID
      AppendScriptInformation(doc, node, "css", CInt(CurrentScriptState).ToString) ' Current Script State : ENUM
      AppendScriptInformation(doc, node, "csid", CurrentScriptId.ToString) ' Current Script Id : Integer

      If Me.myScriptCallStepIndex.Count > 0 Then
         AppendScriptInformation(doc, node, "sci", String.Join(",", Me.myScriptCallStepIndex.ConvertAll(Function(i) i.ToString()).ToArray()))
      End If

      Return doc.OuterXml
   End Function

   ''' <summary>
   ''' Restores a caller's state from a "psci" fragment written by
   ''' CreateSerializedCallingFunctionInformation. Elements are matched by name, so their order does
   ''' not matter and unknown names are ignored. A bad number or GUID throws part way through; the
   ''' error is logged and False is returned, and any fields already assigned keep their new values.
   ''' </summary>
   Private Function RestoreSerializedCallingFunctionInformation(ByVal InfoStr As String) As Boolean
      Dim result As Boolean
      Try
         Dim doc As New XmlDocument()
         ' With no resolver, no external resources referenced by the XML are fetched while it is
         ' parsed.
         doc.XmlResolver = Nothing

         doc.LoadXml(InfoStr)

         Dim element As XmlNode = doc.DocumentElement.FirstChild

         Do While Not element Is Nothing

            Dim varName As String = element.Name
            Select Case varName
               Case "nsi" ' Current script step on return
                  CurrentStepIndex = CInt((element.InnerText))
               Case "nnsi" ' Next script step on return
                  Me.NextStepIndex = CInt(element.InnerText)
               Case "ft" ' Serialized Integer
                  CurrentFunctionType = CType(CInt(element.InnerText), PackedScript.FunctionTypes)
               Case "ct" ' String ! May be empty in function ! that is why psci.ct uneeded in old vbs code
                  CurrentToken = element.InnerText
               Case "cs" ' Current Script : GUID
                  CurrentScriptGuid = New Guid(element.InnerText)
               Case "css" ' Current Script State : ENUM
                  ' The integer is converted straight to ScriptStates, so the saved numbers must
                  ' keep matching the enum values.
                  CurrentScriptState = CInt(element.InnerText)
               Case "csid" ' Current Script Id : Integer
                  myScriptId = CInt(element.InnerText)
               ' A caller with an empty call-step list writes no "sci" element, and in that case
               ' the current list is left as it is.
               Case "sci"
                  Dim items As String() = element.InnerText.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                  Me.myScriptCallStepIndex.Clear()
                  For Each item As String In items
                     Dim i As Integer = 0
                     If Integer.TryParse(item, i) Then
                        Me.myScriptCallStepIndex.Add(i)
                     End If
                  Next
            End Select


            element = element.NextSibling
         Loop

         ' After loading the current function information, change the
         ' body step collection to contain the steps of the function
         ' being executed now, this change was introduced because we are 
         ' allowing the dehydrated instance to be rehydratedinto a script
         ' instance object different from the one that dehydrated it.
         Me.myBodySteps = Me.CurrentScript.GetScriptStepsForFunctionType(Me.CurrentFunctionType)

         result = True
      Catch ex As Exception
         Me.ProcessingUnit.Host.LogErrorMessage("Error assigning values  Retrieved from XML Instance Information. " + ex.Message)
         result = False
      End Try

      Return result
   End Function

   ''' <summary>
   ''' load internal/script variables values from the xml stored in the serialized save.
   ''' </summary>
   ''' <param name="variables"></param>
   ''' <param name="setInternalVariables"></param>
   ''' <remarks></remarks>
   Private Sub InternalRestoreVariablesFromXml(ByVal variables As XmlNode, ByVal setInternalVariables As Boolean)
      ' The children of "iv" or "sv" come in pairs: a name element followed by its value element.
      ' A trailing name with no value is ignored. An exception stops the loop silently and keeps
      ' the variables read so far.
      Try
         Dim currentVariable As XmlNode = variables.FirstChild
         While Not currentVariable Is Nothing
            Dim varName As String = currentVariable.InnerText
            currentVariable = currentVariable.NextSibling
            If currentVariable IsNot Nothing Then
               Dim varValue As Object
               If currentVariable.Name = "dictionary_data_set" Then
                  Dim ds As New DataSet
                  Using tr As New StringReader(currentVariable.InnerText)
                     ds.ReadXml(tr)
                  End Using
                  varValue = ds
               Else
                  ' Everything except a DataSet comes back as a string, so an Integer 5 that was
                  ' saved is restored as "5".
                  varValue = currentVariable.InnerText
               End If
               If setInternalVariables Then
                  Me.SetInternalVariableValue(varName, varValue)
               Else
                  Me.SetScriptVariableValue(varName, varValue, Nothing)
               End If
               currentVariable = currentVariable.NextSibling
            End If
         End While
      Catch ex As Exception

      End Try
   End Sub

#End Region


#Region "Script Dehydrate Rehydrate"

   ''' <summary>
   ''' Rebuilds this instance from SerializeInstanceInformation output. ResetInstance runs only
   ''' after LoadXml succeeds. CurrentScript must be among the "sl" scripts, or the final body-step
   ''' lookup fails and False is returned.
   ''' </summary>
   Private Function PipeDeserializeInstanceInformation(ByVal InfoStr As String) As Boolean
      Dim result As Boolean
      Try
         Dim doc As New XmlDocument()
         doc.XmlResolver = Nothing

         doc.LoadXml(InfoStr)

         ' Reset instance
         ResetInstance()

         Dim element As XmlNode = doc.DocumentElement.FirstChild

         Do While Not element Is Nothing

            Dim varName As String = element.Name

            Select Case varName
               Case "nsi" ' Current script step on return
                  CurrentStepIndex = CInt(element.InnerText)
               Case "csi" ' Current script instance id
                  Me.ScriptInstanceID = CInt(element.InnerText)
               Case "nnsi" ' Next script step on return
                  Me.NextStepIndex = CInt(element.InnerText)
               Case "ft" ' Serialized Integer
                  CurrentFunctionType = CType(CInt(element.InnerText), PackedScript.FunctionTypes)
               Case "ct" ' String ! May be empty in function ! that is why psci.ct uneeded in old vbs code
                  CurrentToken = element.InnerText
               Case "css" ' Current Script State :  ENUM 
                  CurrentScriptState = CInt(element.InnerText)
               Case "cs" ' Current Script :  GUID 
                  CurrentScriptGuid = New Guid(element.InnerText)

               Case "isg" ' Instance Script Guid 
                  myScriptGuid = New Guid(element.InnerText)

               Case "cscid"
                  myScriptThreadId = CInt(element.InnerText)

               Case "csid" ' Current Script Id : Integer 
                  myScriptId = CInt(element.InnerText)

               Case "msid" ' MasterScript Id
                  MasterScriptId = CInt(element.InnerText)

               Case "scid"
                  Me.StartupComputerId = CInt(element.InnerText)

               Case "log"
                  myScriptLog.Append(element.InnerText)

               Case "csd" ' GetCurrentScriptDepth
                  CurrentScriptDepth = CInt(element.InnerText)

               Case "cfts"
                  ScriptStepCounter = CInt(element.InnerText)

               Case "iv"
                  ' Copy variables from internal varstring to real variables
                  InternalRestoreVariablesFromXml(element, True)

               Case "sv"
                  ' Copy variables from internal varstring to real variables
                  InternalRestoreVariablesFromXml(element, False)

               Case "astr"
                  AsyncScriptStepResult = New ScriptFunctionResult
                  AsyncScriptStepResult.PipeDeserialize(element.InnerText)

               Case "tr"
                  ' ResetInstance has already set TimeRecorder to Nothing, so a fresh recorder is
                  ' always created here.
                  If TimeRecorder Is Nothing Then
                     TimeRecorder = New ScriptTimeRecorder()
                  End If
                  TimeRecorder.PipeDeserialize(element.InnerText)

               Case "sl"
                  ' SafeAddScript applies script globals only to names that are still absent.
                  ' Saved "sv" values therefore win whichever element comes first.
                  CreateScriptsFromXml(element)
            End Select
            element = element.NextSibling
         Loop

         ' After loading the current function information, change the
         ' body step collection to contain the steps of the function
         ' being executed now, this change was introduced because we are 
         ' allowing the dehydrated instance to be rehydratedinto a script
         ' instance object different from the one that dehydrated it.
         Me.myBodySteps = Me.CurrentScript.GetScriptStepsForFunctionType(Me.CurrentFunctionType)

         result = True
      Catch ex As Exception
         If Me.ProcessingUnit IsNot Nothing Then Me.ProcessingUnit.Host.LogErrorMessage("Error assigning values  Retrieved from XML Instance Information. " + ex.Message)
         result = False
      End Try

      Return result
   End Function

   ''' <summary>
   ''' The name and value are written as sibling elements, matching the pairing read back by
   ''' InternalRestoreVariablesFromXml. A Nothing value throws on ToString.
   ''' </summary>
   Private Sub CreateDictionaryElement(ByVal doc As XmlDocument, ByVal parentNode As XmlElement, ByVal varName As String, ByVal valueObject As Object)
      Dim varNode As XmlElement = doc.CreateElement("dictionary_element")
      varNode.InnerText = varName
      parentNode.AppendChild(varNode)
      Dim valueNode As XmlElement
      ' WriteXml is called without a schema here, so column types are not saved. On restore they
      ' are inferred from the data.
      If TypeOf valueObject Is DataSet Then
         Dim valueDs As DataSet = DirectCast(valueObject, DataSet)
         valueNode = doc.CreateElement("dictionary_data_set")

         Using aWriter As New StringWriter
            valueDs.WriteXml(aWriter)
            aWriter.Flush()

            valueNode.InnerText = aWriter.ToString()
         End Using
      Else
         valueNode = doc.CreateElement("dictionary_element_string")
         valueNode.InnerText = valueObject.ToString
      End If
      parentNode.AppendChild(valueNode)

   End Sub

   ''' <summary>
   ''' ScriptStack, TargetOs, the logging state, KillInstance and ShutdownInEffect are not written.
   ''' "astr" and "tr" are written only when they are set. Each variable value is read under its own
   ''' lock call, not as one snapshot.
   ''' </summary>
   Public Function SerializeInstanceInformation() As String

      Dim doc As New XmlDocument()

      ' Create The Serialized Calling Function Information Element
      Dim node As XmlElement = doc.CreateElement("psci")

      ' append the serialized calling function information
      ' to the node returned by this function
      Dim element As XmlNode = doc.AppendChild(node)

      '' Script Variables and Call Variables
      '' Current Calling Variables
      ''' DO NOT CHANGE THE ORDER OF APPEND SERIALIZATION

      AppendScriptInformation(doc, node, "nsi", CurrentStepIndex.ToString) ' Current script step on return
      AppendScriptInformation(doc, node, "nnsi", Me.NextStepIndex.ToString) ' Next script step on return

      AppendScriptInformation(doc, node, "ft", CInt(CurrentFunctionType).ToString) ' Serialized Integer
      Dim element3 As XmlElement = doc.CreateElement("ct") ' String ! May be empty in function ! that is why psci.ct uneeded in old vbs code
      If Not String.IsNullOrEmpty(Me.CurrentToken) Then
         element3.InnerText = Me.CurrentToken
      End If
      node.AppendChild(element3)
      AppendScriptInformation(doc, node, "css", CInt(CurrentScriptState).ToString) ' Current Script State : ENUM 
      AppendScriptInformation(doc, node, "cs", CurrentScriptGuid.ToString) ' Current Script : GUID 

      AppendScriptInformation(doc, node, "isg", myScriptGuid.ToString) ' Instance Script Guid 
      AppendScriptInformation(doc, node, "cscid", myScriptThreadId.ToString) ' Script thread id
      AppendScriptInformation(doc, node, "csid", myScriptId.ToString) ' Current Script Id : Integer 
      AppendScriptInformation(doc, node, "msid", MasterScriptId.ToString) ' MasterScript Id
      AppendScriptInformation(doc, node, "scid", StartupComputerId.ToString)
      AppendScriptInformation(doc, node, "log", myScriptLog.ToString)
      AppendScriptInformation(doc, node, "csd", CurrentScriptDepth.ToString) ' GetCurrentScriptDepth
      AppendScriptInformation(doc, node, "cfts", ScriptStepCounter.ToString)
      AppendScriptInformation(doc, node, "csi", Me.ScriptInstanceID.ToString)

      ' Save the variables
      Dim elementIV As XmlElement = doc.CreateElement("iv")
      node.AppendChild(elementIV)
      For Each aVar As String In Me.GetAllInternalVariableNames()
         Me.CreateDictionaryElement(doc, elementIV, aVar, Me.GetInternalVariableValue(aVar))
      Next

      Dim elementSV As XmlElement = doc.CreateElement("sv")
      node.AppendChild(elementSV)
      For Each aVar As String In Me.GetAllScriptVariableNames()
         Me.CreateDictionaryElement(doc, elementSV, aVar, Me.GetScriptVariableValue(aVar))
      Next

      If Me.AsyncScriptStepResult IsNot Nothing Then
         ' Save async step result
         AppendScriptInformation(doc, node, "astr", Me.AsyncScriptStepResult.PipeSerialize())
      End If

      If Me.TimeRecorder IsNot Nothing Then
         ' Save Time Records
         AppendScriptInformation(doc, node, "tr", Me.TimeRecorder.PipeSerialize())
      End If

      ' Save Scripts

      Dim elementList As XmlElement = doc.CreateElement("sl")
      node.AppendChild(elementList)

      Dim elementListSL As XmlElement
      ' Every script ever added to the instance is saved, including subscripts that have finished,
      ' because _scripts is cleared only by ResetInstance.
      For Each aScriptGuid As Guid In Me._scripts.Keys
         elementListSL = doc.CreateElement("vbs")
         elementList.AppendChild(elementListSL)
         AppendScriptInformation(doc, elementListSL, "vg", aScriptGuid.ToString)
         AppendScriptInformation(doc, elementListSL, "vc", Me._scripts(aScriptGuid).ConvertToXml())
      Next

      Return doc.OuterXml

   End Function



#Region "Script Flow Control Functions"

   ''' <summary>
   ''' Retrieve Serialized Scripts Saved within Instance and load them for use
   ''' </summary>
   ''' <param name="scripts"></param>
   ''' <remarks></remarks>
   Private Sub CreateScriptsFromXml(ByVal scripts As XmlNode)
      ' Only the "vc" content of each entry is used. The stored "vg" GUID is ignored, and the key
      ' is taken again from the restored script, with duplicates dropped.
      Dim currentVariable As XmlNode = scripts.FirstChild
      Do While Not currentVariable Is Nothing
         Dim currentChild As XmlNode = currentVariable.FirstChild
         Do While Not currentChild Is Nothing
            Select Case currentChild.Name
               Case "vc"
                  Dim newScript As New PackedScript
                  newScript.RevertFromXmlString(currentChild.InnerText)
                  SafeAddScript(newScript)

               Case Else

            End Select
            currentChild = currentChild.NextSibling
         Loop
         currentVariable = currentVariable.NextSibling
      Loop
   End Sub

#End Region

   ''' <summary>
   ''' Only a StillProcessingAsync result is turned back into a waiting step: its data becomes the
   ''' token and the result is cleared. Any other result code stays in AsyncScriptStepResult.
   ''' </summary>
   Public Sub OnInstanceRestoreFromArchive()

      Me.myScriptLog.AppendLine("Executing step from rebooting restart")


      If AsyncScriptStepResult IsNot Nothing Then
         Select Case AsyncScriptStepResult.ResultCode
            Case ScriptFunctionResult.ResultCodes.StillProcessingAsync
               CurrentScriptState = ScriptStates.StillProcessing

               Me.CurrentToken = Me.AsyncScriptStepResult.ResultData

               ' Clear it, we are starting a new step
               AsyncScriptStepResult = Nothing
         End Select
      End If

      ' LoadCurrentStep also increments ScriptStepCounter, so each restart counts as a step.
      LoadCurrentStep()

   End Sub

#End Region


#Region "Virtual Methods"

   Public Overridable Sub OnBeforeInstanceStart(ByVal host As IScriptProcessingUnitHost)
      ' Doing Nothing
   End Sub

   ''' <summary>
   ''' Implement this when you want to know when the script moves a different computer id.
   ''' </summary>
   ''' <remarks></remarks>
   Public Overridable Sub OnTargetComputerChanged(ByVal host As IScriptProcessingUnitHost, ByVal computerId As Integer)
      ' Catch This Change as needed
   End Sub

   Public Overridable Sub OnScriptTrulyFinished(ByVal host As IScriptProcessingUnitHost)
   End Sub

#End Region

#Region "Properties"

   Public Overridable Function OnActuateLoadNewStep(ByVal host As IScriptProcessingUnitHost) As Boolean
      Return False
   End Function

   Private myActuateNewStepOverrideResult As Boolean
   Public Property ActuateNewStepOverrideResult() As Boolean
      Get
         Return Me.myActuateNewStepOverrideResult
      End Get
      Set(ByVal value As Boolean)
         Me.myActuateNewStepOverrideResult = value
      End Set
   End Property

   ' Startup Classes Setup once - These variables Should not be tampered with

   ''' <summary>
   ''' Client Id in which the script was started
   ''' </summary>
   ''' <remarks></remarks>
   Private _startupClientId As Int32
   Public Property StartupClientId() As Int32 Implements IScriptInstance.StartupClientId
      Get
         Return _startupClientId
      End Get
      Set(ByVal value As Int32)
         _startupClientId = value
      End Set
   End Property

   Private myInitialComputerId As Integer
   Public Property StartupComputerId() As Integer Implements IScriptInstance.StartupComputerId
      Get
         Return myInitialComputerId
      End Get
      Set(ByVal value As Integer)
         myInitialComputerId = value
      End Set
   End Property

   ''' <summary>
   ''' Is Script Run within Computer ?
   ''' </summary>
   ''' <remarks></remarks>
   Private _startupIsComputerScript As Int32
   Public Property StartupIsComputerScript() As Int32 Implements IScriptInstance.StartupIsComputerScript
      Get
         Return _startupIsComputerScript
      End Get
      Set(ByVal value As Int32)
         _startupIsComputerScript = value
      End Set
   End Property

   ''' <summary>
   '''  Is An Instance of a Script or a Script In General ??
   ''' </summary>
   ''' <remarks></remarks>
   Private _startupIsMasterScript As Int32
   Public Property StartupIsMasterScript() As Int32 Implements IScriptInstance.StartupIsMasterScript
      Get
         Return _startupIsMasterScript
      End Get
      Set(ByVal value As Int32)
         _startupIsMasterScript = value
      End Set
   End Property

   ''' <summary>
   ''' What Paramters were passed on startup
   ''' </summary>
   ''' <remarks></remarks>
   Private _startupParams As String
   Public Property StartupParams() As String Implements IScriptInstance.StartupParams
      Get
         Return _startupParams
      End Get
      Set(ByVal value As String)
         _startupParams = value
      End Set
   End Property

   ''' <summary>
   ''' Cheap way of finding out what script we are in
   ''' </summary>
   ''' <remarks></remarks>
   Private _startupPendingScriptId As Int32
   Public Property StartupPendingScriptId() As Int32 Implements IScriptInstance.StartupPendingScriptId
      Get
         Return _startupPendingScriptId
      End Get
      Set(ByVal value As Int32)
         _startupPendingScriptId = value
      End Set
   End Property

   Private mssIntScriptId As Int32
   Public Property StartupScriptId() As Int32 Implements IScriptInstance.StartupScriptId
      Get
         Return mssIntScriptId
      End Get
      Set(ByVal value As Int32)
         mssIntScriptId = value
      End Set
   End Property

   ''' <summary>
   ''' A cheap way to store instance dehydration state for quick processing
   ''' </summary>
   ''' <remarks></remarks>
   Private _lastSnapshot As String
   Public Property LastSnaphost() As String
      Get
         Return _lastSnapshot
      End Get
      Set(ByVal value As String)
         _lastSnapshot = value
      End Set
   End Property

   ''' <summary>
   ''' Store a snapshot of the instance (bascially, LastSnaphost = SerializeInstanceInformation)
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub TakeSnapshot() Implements IScriptInstance.TakeSnapshot
      LastSnaphost = SerializeInstanceInformation()
   End Sub

#End Region

   Private _debuggingInformation As ScriptDebuggingInformation
   Public Property DebuggingInformation() As ScriptDebuggingInformation Implements IScriptInstance.DebuggingInformation
      Get
         Return _debuggingInformation
      End Get
      Set(ByVal value As ScriptDebuggingInformation)
         _debuggingInformation = value
      End Set
   End Property

   Public Function PeekScriptStack() As ScriptStackObject Implements IScriptInstance.PeekScriptStack
      Return Me.ScriptStack.Peek()
   End Function

   Public Function PopScriptStack() As ScriptStackObject Implements IScriptInstance.PopScriptStack
      Return Me.ScriptStack.Pop()
   End Function

   Public Sub PushScriptStackObject(ByVal so As ScriptStackObject) Implements IScriptInstance.PushScriptStackObject
      Me.ScriptStack.PushScriptStackObject(so)
   End Sub

   Public ReadOnly Property ScriptStackCount As Integer Implements IScriptInstance.ScriptStackCount
      Get
         Return Me.ScriptStack.StackCount
      End Get
   End Property


   Private myInstanceID As Integer
   Public Property ScriptInstanceID As Integer Implements IScriptInstance.ScriptInstanceID
      Get
         Return myInstanceID
      End Get
      Set(ByVal value As Integer)
         myInstanceID = value
      End Set
   End Property
End Class
End Namespace
