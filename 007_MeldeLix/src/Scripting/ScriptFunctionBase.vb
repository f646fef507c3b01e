Imports QUALAVEX

Namespace Scripting
<CLSCompliant(True)> Public MustInherit Class ScriptFunctionBase

  ' Give each script function a unique identifier
  Private myFunctionId As Integer

  ''' <summary>
  ''' Subclasses must set this before registration. It is read only when the Id is already taken.
  ''' </summary>
  Protected myOverrideFunction As Boolean = False

  ' Keep a dictionary of all the functions, keyed by function Id
  Private Shared myFunctions As New Dictionary(Of Integer, ScriptFunctionBase)

  ' Provide a constructor for classes inheriting from this base class
  Public Sub New(ByVal functionIdentifier As Integer)
    MyBase.New()
    Me.myFunctionId = functionIdentifier
  End Sub

  ''' <summary>
  ''' Get the unique identied for this function.
  ''' </summary>
  Public ReadOnly Property FunctionIdentifier() As Integer
    Get
      Return Me.myFunctionId
    End Get
  End Property

  Public ReadOnly Property IsOverrideFunction() As Boolean
    Get
      Return Me.myOverrideFunction
    End Get
  End Property

  ''' <summary>
  ''' Register a new script function with the system.
  ''' </summary>
  ''' <param name="sfb">The script function to register.</param>
  Public Shared Sub RegisterScriptFunctionInstance(ByVal sfb As ScriptFunctionBase)
    ' Add the new function to the master list of functions.
    If myFunctions.ContainsKey(sfb.FunctionIdentifier) Then
      If sfb.IsOverrideFunction Then
        myFunctions.Remove(sfb.FunctionIdentifier)
      Else
        Throw New Exception("Duplicate Function Id.")
      End If
    End If
    ' This is only reached when the Id is now free, so Add cannot throw for a duplicate.
    myFunctions.Add(sfb.FunctionIdentifier, sfb)
  End Sub

  ''' <summary>
  ''' Get a registered script function
  ''' </summary>
  ''' <param name="functionId">The identifier of the function to retrieve.</param>
  Public Shared Function GetScriptFunction(ByVal functionId As Integer) As ScriptFunctionBase
    ' An unknown Id gives Nothing rather than an exception, so callers must check.
    If myFunctions.ContainsKey(functionId) Then
      Return myFunctions(functionId)
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Get the number of Script Functions (count actual functions, not aliases).
  ''' </summary>
  Public Shared ReadOnly Property NumberFunctions() As Integer
    Get
      Return myFunctions.Count
    End Get
  End Property

  ''' <summary>
  ''' Execute this function.
  ''' </summary>
  ''' <returns>An instance of ScriptFunctionResult.  If ResultCodes.StepProcessing
  ''' is returned, a Token that is passed back to resume processing.</returns>
  Public MustOverride Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters, ByVal token As String) As ScriptFunctionResult

  ''' <summary>
  ''' Return a string to display for this script function when the Script parameters
  ''' are listed in the main console list of scripts and do not overflow from 
  ''' to a new line.  The string returned should utilize as much of the screen
  ''' real estate as possible, but, importantly, return something sensible which
  ''' can tell the end user something about what the function does without
  ''' being overwhelmingly verbose so as to take up more space than is
  ''' necessary.  In the Grouped Task List it is desired that each task is
  ''' to be summarized in two lines, this information is intended to
  ''' provide the description of what the Script Parameters contain.  Many
  ''' script functions do not use the ability to have information and display
  ''' it on the scheduled task list, and in that case, simply returning a
  ''' description of the script function such as "Message Box Display" would
  ''' suffice.
  ''' </summary>
  ''' <param name="scriptParameters">The parameters which are to be displayed.</param>
  ''' <returns>A string to display on the scheduled task list for the script parameters.</returns>
  Public MustOverride Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters) As String

  ''' <summary>
  ''' This function can be over ridden by particular script functions who
  ''' might override the default behavior of standard conversion methodologies.
  ''' <seealso cref="ScriptParameters.DoStandardConversion"></seealso> 
  ''' </summary>
  ''' <param name="host">The script processing unit hosting this script function.</param>
  ''' <param name="scriptInstance">The script instance which contains the parameters
  ''' to process.</param>
  ''' <param name="scriptParameters">The parameters to potentially process.</param>
  Public Overridable Sub ProcessScriptParameters(ByVal host As IScriptProcessingUnitHost, ByVal scriptInstance As IScriptInstance, ByVal scriptParameters As ScriptParameters)
    ' just do standard conversion
    scriptParameters.DoStandardConversion(scriptInstance, StandardConversionOperations.All)
  End Sub

  Public Function LimitDescriptionText(ByVal originalString As String, Optional ByVal lengthMultiplier As Integer = 1) As String
    ' Multipliers from 2 to 5 scale the 30-character base. Zero, negative values, 1 and anything
    ' above 5 all keep 30.
    Dim cutoff As Integer = 30
    If lengthMultiplier > 1 AndAlso lengthMultiplier <= 5 Then
      cutoff = cutoff * lengthMultiplier
    End If
    ' A string up to the cutoff is returned unchanged. A longer one is cut and gets "...", e.g.
    ' multiplier 3 turns a 95-character string into 90 characters plus "...". A Nothing string
    ' throws here.
    If (originalString.Length < cutoff + 1) Then
      Return originalString
    End If
    Return String.Format("{0}...", originalString.Substring(0, cutoff))
  End Function

  ''' <summary>
  ''' A handy routine to assist with the describing of parameters.
  ''' </summary>
  ''' <param name="sp">The current Script Parameters</param>
  ''' <param name="ParameterNames">An array of strings representing the names of the parameters</param>
  ''' <returns>A formatted string</returns>
  Public Function StandardDescribeParameters(ByVal sp As ScriptParameters, ByVal ParamArray ParameterNames() As String) As String
    Dim result As New System.Text.StringBuilder
    Dim index = 1
    Dim displayLength As Integer = 1
    ' Fewer names leave more room per value: one name allows 90 characters, two allow 60 each,
    ' three or more allow 30 each.
    Select Case ParameterNames.Length
      Case 1
        displayLength = 3
      Case 2
        displayLength = 2
    End Select
    For Each parameterName As String In ParameterNames
      ' Empty names are skipped, but the index still advances, so the number shown stays the
      ' parameter's position.
      If (parameterName.Length > 0) Then
        If (index > 1) Then
          result.Append(", ")
        End If
        ' ProcessedParameters is zero-based while the shown number starts at 1.
        result.Append(String.Format("{0}({1}): {2}", parameterName, index, LimitDescriptionText(sp.ProcessedParameters(index - 1), displayLength)))
      End If
      index = index + 1
    Next
    Return result.ToString()
  End Function

End Class

Public Class ScriptFunctionResult

  ''' <summary>
  ''' These integer values are written into serialized text, so renumbering them changes what stored
  ''' or sent results mean.
  ''' </summary>
  Public Enum ResultCodes
    StepFailed = 0
    StepSucceeded = 1
    StepProcessing = 2
    StepCallingScript = 3
    StillProcessingAsync = 4
  End Enum

  Public Property ResultCode() As ResultCodes
  Public Property ResultData() As String
  Public Property ResultIdentier() As String
  Public Property FailStepOnProblem() As Boolean
  Public Property AdvanceScript() As Boolean

  ''' <summary>
  ''' Failure and still-processing results leave AdvanceScript False. Only this factory sets it,
  ''' defaulting to True.
  ''' </summary>
  Public Shared Function CreateSuccessResult(Optional ByVal doAdvance As Boolean = True) As ScriptFunctionResult
    Return New ScriptFunctionResult With {.ResultCode = ScriptFunctionResult.ResultCodes.StepSucceeded,
                                          .AdvanceScript = doAdvance}
  End Function

  Public Shared Function CreateFailureResult(ByVal reason As String) As ScriptFunctionResult
    Return New ScriptFunctionResult With {.ResultCode = ScriptFunctionResult.ResultCodes.StepFailed,
                                          .ResultData = reason}
  End Function

  Public Shared Function CreateStillProcessingResult(ByVal token As String) As ScriptFunctionResult
    Return New ScriptFunctionResult With {.ResultCode = ScriptFunctionResult.ResultCodes.StepProcessing,
                                          .ResultData = token}
  End Function

  ''' <summary>
  ''' The token defaults to an empty string, not Nothing, when the called script needs no resume
  ''' data.
  ''' </summary>
  Public Shared Function CreateCallScriptResult(ByVal scriptId As String, Optional ByVal token As String = "", Optional ByVal failStepOnFailedLoad As Boolean = False) As ScriptFunctionResult
    Return New ScriptFunctionResult With {.ResultCode = ScriptFunctionResult.ResultCodes.StepCallingScript,
                                          .ResultIdentier = scriptId,
                                          .ResultData = token,
                                          .FailStepOnProblem = failStepOnFailedLoad}
  End Function

  Public Function PipeSerialize() As String
    ' Fields are joined in this order: the literal "ScriptFunctionResult" that PipeDeserialize
    ' checks, code as integer, identifier, data, the two flags. The Booleans are written as "True"
    ' or "False", which CBool reads back.
    Return String.Format("ScriptFunctionResult|{0}|{1}|{2}|{3}|{4}", CType(Me.ResultCode, Integer), StringUtilities.EvvaLinStringEncode(Me.ResultIdentier), StringUtilities.EvvaLinStringEncode(Me.ResultData), Me.FailStepOnProblem, Me.AdvanceScript)
  End Function

  Public Sub PipeDeserialize(ByVal serializedString As String)
    Dim splitString() As String = serializedString.Split("|"c)
    ' Fields are read only when the first field is the literal "ScriptFunctionResult" and there
    ' are at least five fields. Any other input leaves the object unchanged, with no error.
    Select Case splitString(0)
      Case "ScriptFunctionResult"
        If splitString.Length >= 5 Then
          Me.ResultCode = CType(CInt(splitString(1)), ScriptFunctionResult.ResultCodes)
          Me.ResultIdentier = StringUtilities.EvvaLinStringDecode(splitString(2))
          Me.ResultData = StringUtilities.EvvaLinStringDecode(splitString(3))
          Me.FailStepOnProblem = CBool(splitString(4))
          If splitString.Length >= 6 Then
            Me.AdvanceScript = CBool(splitString(5))
          End If
        End If
    End Select
  End Sub

End Class
End Namespace
