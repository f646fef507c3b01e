' Holds the state used to debug running scripts. This covers breakpoints and command overrides for
' each step, keyed by script, section and step. It also holds control flags for single-stepping,
' running to the next breakpoint, finishing or killing, plus snapshots of internal and script
' variables. Two pairs of methods turn this state into XML strings and back, one pair for step
' settings and one for runtime status and variables. Each loader clears its part first and
' rebuilds it through the same setters other callers use. A pending-change queue collects variable
' edits until GetVariableChanges drains it, and shared helpers pack script start fields into a
' "|"-separated string.
Imports System.Xml
Namespace Scripting
Public Class ScriptDebuggingInformation
    ''' <summary>
    ''' Element names shared by the step-settings writer and reader. Both sides must use the same
    ''' constants, so renaming one changes the stored format, and strings saved earlier would no
    ''' longer match on load.
    ''' </summary>
    Public Const DebuggingRootNode As String = "DebuggingInformation"
    Public Const DebuggingScriptsNode As String = "Scripts"
    Public Const DebuggingScriptNode As String = "Script"
    Public Const DebuggingScriptIdNode As String = "ScriptId"
    Public Const DebuggingStepsNode As String = "Steps"
    Public Const DebuggingStepNode As String = "Step"
    Public Const DebuggingStepNodeSection As String = "Section"
    Public Const DebuggingStepNodeNumber As String = "Number"
    Public Const DebuggingStepNodeBreakPoint As String = "BreakPoint"
    Public Const DebuggingStepNodeCommandOverride As String = "CommandOverride"
    Public Const DebuggingStepNodeCommandOutput As String = "CommandOutput"

    ''' <summary>
    ''' Element names for the runtime XML. Status children are matched by these names when loading,
    ''' but variable children are read back by position (name, value, can-change), not by name.
    ''' </summary>
    Public Const RuntimeRootNode As String = "RuntimeInformation"
    Public Const RuntimeStatusNode As String = "Status"
    Public Const RuntimeCurrentStateNode As String = "CurrentState"
    Public Const RuntimeThreadIdNode As String = "ThreadId"
    Public Const RuntimeCurrentScript As String = "CurrentScript"
    Public Const RuntimeCurrentSection As String = "CurrentSection"
    Public Const RuntimeCurrentStep As String = "CurrentStep"
    Public Const RuntimeInternalVariablesNode As String = "InternalVariables"
    Public Const RuntimeScriptVariablesNode As String = "ScriptVariables"
    Public Const RuntimeVariableNode As String = "Variable"
    Public Const RuntimeVariableNameNode As String = "VariableName"
    Public Const RuntimeVariableValueNode As String = "VariableName"
    Public Const RuntimeVarableValueCanChange As String = "CanChange"
    Public Const RuntimeScriptDepth As String = "ScriptDepth"
    Public Const RuntimeLastDebugInforCounter As String = "LastDebugCounter"

    ''' <summary>
    ''' The state is stored as its member name via ToString and read back with Enum.Parse, so
    ''' renaming a member makes previously stored text fail to parse.
    ''' </summary>
    Public Enum CurrentDebuggingState
        Unknown = 0
        WaitingOnTrigger = 1
        DoNextStep = 2
        GoToNextBreakPoint = 3
        FinishingScript = 4
        KillingScript = 5
        FinishedNormally = 6
        FinishedOnError = 7
    End Enum

    ''' <summary>
    ''' Stored form of one variable in the snapshots. CanChange is True by default and is set False
    ''' only for DataSet inputs in GetVariableValue or by an explicit constructor argument.
    ''' </summary>
    Public Class ScriptVariableValue
        Public Property VariableValue As String
        Public Property CanChange As Boolean = True

        Public Sub New()

        End Sub

        Public Sub New(v As String, cc As Boolean)
            VariableValue = v
            CanChange = cc
        End Sub

        ''' <summary>
        ''' Returns the stored text, which is Nothing if VariableValue was never assigned.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return VariableValue
        End Function
    End Class

    ''' <summary>
    ''' Settings for one step. A step with no stored entry gets a default instance with no
    ''' breakpoint and code 0, which IsCommandOverride reports as no override.
    ''' </summary>
    Public Class StepDebuggingInformation
        Public Property IsBreakPoint As Boolean = False
        Public Property CommandOverrideCode As Integer = 0
        Public Property CommandOverrideOutput As String

        Public ReadOnly Property IsCommandOverride As Boolean
            Get
                Return (CommandOverrideCode <> 0)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Step settings for one script, keyed by the (section, step) pair. KeyValuePair compares by
    ''' its field values, so two pairs with the same section and step find the same entry.
    ''' </summary>
    Private Class ScriptStepDebuggingInformation
        Public Property StepLevelDebugInfo As Dictionary(Of KeyValuePair(Of Integer, Integer), StepDebuggingInformation) = New Dictionary(Of KeyValuePair(Of Integer, Integer), StepDebuggingInformation)
        Public Property ScriptId As Integer
    End Class

    ''' <summary>
    ''' Fields carried by the encoded start string; GroupId and Parameters default to 0 and empty
    ''' text when an instance is built directly.
    ''' </summary>
    Public Class ScriptStartInformation
        Public Property ScriptId As Integer
        Public Property UserId As Integer
        Public Property TargetType As Integer
        Public Property TargetId As Integer
        Public Property GroupId As Integer = 0
        Public Property Parameters As String = ""
    End Class

    Public Property ScriptId As Integer
    Public Property UserId As Integer
    ''' <summary>
    ''' ThreadId and the three Current* positions are saved and restored by the runtime XML methods;
    ''' ScriptId and UserId are not part of either XML string.
    ''' </summary>
    Public Property ThreadId As Integer
    Public Property CurrentScript As Integer
    Public Property CurrentSection As Integer
    Public Property CurrentStep As Integer

    ''' <summary>
    ''' Script id to its step settings. Filled by SetStepDebuggingInformation and emptied by
    ''' ClearDebugInfo or by reloading from XML.
    ''' </summary>
    Private _scripts As Dictionary(Of Integer, ScriptStepDebuggingInformation)
    ''' <summary>
    ''' The property setters below keep DoNextStep and DoNextBreakpoint from both being True, and a
    ''' kill request clears the other three flags.
    ''' </summary>
    Private _doNextStep As Boolean = False
    Private _doNextBreakpoint As Boolean = False
    Private _doFinishScript As Boolean = False
    Private _doKillScript As Boolean = False

    ''' <summary>
    ''' Each table maps a variable name to a ScriptVariableValue and is locked on itself while
    ''' changed or serialized. The InternalVariables and ScriptVariables properties return these
    ''' same tables, so a caller enumerating them while another thread sets a variable needs the
    ''' same lock.
    ''' </summary>
    Private _variableValues As Hashtable = New Hashtable
    Private _scriptVariableValues As Hashtable = New Hashtable

    ''' <summary>
    ''' Queued edits by name, holding the raw value without conversion; a later request for the same
    ''' name replaces the earlier one.
    ''' </summary>
    Private _pendingVariableChanges As Hashtable = New Hashtable

    ''' <summary>
    ''' Only _scripts is created here because the other tables are initialized at their
    ''' declarations.
    ''' </summary>
    Public Sub New()
        _scripts = New Dictionary(Of Integer, ScriptStepDebuggingInformation)
    End Sub


    Public Property DoNextStep() As Boolean
        Get
            Return _doNextStep
        End Get
        Set(ByVal value As Boolean)
            ' Setting True is ignored while DoNextBreakpoint is True, so a run-to-breakpoint
            ' request wins over a single step. For example, with DoNextBreakpoint True, assigning
            ' DoNextStep = True leaves it False. Assigning False always takes effect.
            If (value = False) OrElse (DoNextBreakpoint = False) Then
                _doNextStep = value
            End If
        End Set
    End Property

    Public Property DoKillScript() As Boolean
        Get
            Return _doKillScript
        End Get
        Set(value As Boolean)
            _doKillScript = value
            ' A kill clears stepping, breakpoint running and finishing so no other request remains
            ' pending. Setting the flag back to False clears only the kill flag itself.
            If value = True Then
                DoNextBreakpoint = False
                DoNextStep = False
                DoFinishScript = False
            End If
        End Set
    End Property

    Public Property DoNextBreakpoint() As Boolean
        Get
            Return _doNextBreakpoint
        End Get
        Set(ByVal value As Boolean)
            _doNextBreakpoint = value
            ' Turning breakpoint running on clears DoNextStep, and that assignment always passes
            ' the DoNextStep guard because the value is False. Turning it off leaves DoNextStep
            ' unchanged.
            If _doNextBreakpoint = True Then
                DoNextStep = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Independent of the other flags except that a kill request clears it.
    ''' </summary>
    Public Property DoFinishScript() As Boolean
        Get
            Return _doFinishScript
        End Get
        Set(ByVal value As Boolean)
            _doFinishScript = value
        End Set
    End Property

    ''' <summary>
    ''' Converts a raw value to its stored form. An existing ScriptVariableValue is used as the same
    ''' object, a DataSet becomes the text "&lt;dataset&gt;" with CanChange False, and anything else
    ''' is stored as its ToString text with CanChange True. inputValue must not be Nothing, since
    ''' the last branch calls ToString on it.
    ''' </summary>
    Private Function GetVariableValue(ByVal inputValue As Object) As ScriptVariableValue
        Dim retVal As ScriptVariableValue

        If TypeOf inputValue Is ScriptVariableValue Then
            retVal = DirectCast(inputValue, ScriptVariableValue)
        Else
            retVal = New ScriptVariableValue()
            Dim varDataSet As DataSet = TryCast(inputValue, DataSet)
            If varDataSet IsNot Nothing Then
                retVal.VariableValue = "<dataset>"
                retVal.CanChange = False
            Else
                retVal.VariableValue = inputValue.ToString()
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Conversion and the add-or-replace both happen under the table lock, so a concurrent
    ''' serialization never sees a half-written entry.
    ''' </summary>
    Public Sub SetInternalVariable(ByVal variableName As String, ByVal variableValue As Object)
        SyncLock _variableValues
            Dim varValue As ScriptVariableValue = GetVariableValue(variableValue)
            If _variableValues.ContainsKey(variableName) Then
                _variableValues(variableName) = varValue
            Else
                _variableValues.Add(variableName, varValue)
            End If
        End SyncLock
    End Sub

    Public Sub SetScriptVariable(ByVal variableName As String, ByVal variableValue As Object)
        SyncLock _scriptVariableValues
            Dim varValue As ScriptVariableValue = GetVariableValue(variableValue)
            If _scriptVariableValues.ContainsKey(variableName) Then
                _scriptVariableValues(variableName) = varValue
            Else
                _scriptVariableValues.Add(variableName, varValue)
            End If
        End SyncLock
    End Sub

    Public Sub ClearInternalVariables()
        SyncLock _variableValues
            _variableValues.Clear()
        End SyncLock
    End Sub

    Public Sub ClearScriptVariables()
        SyncLock _scriptVariableValues
            _scriptVariableValues.Clear()
        End SyncLock
    End Sub

    Public Sub ClearDebugInfo()
        SyncLock _scripts
            _scripts.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each entry goes through SetInternalVariable, taking the lock once per entry. Names already
    ''' stored but absent from ht are kept, and a Nothing table does nothing. Every key must be a
    ''' String, or the For Each conversion fails.
    ''' </summary>
    Public Sub FillInternalVariables(ByVal ht As Hashtable)
        If ht IsNot Nothing Then
            For Each keyValue As String In ht.Keys
                SetInternalVariable(keyValue, ht.Item(keyValue))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same merge behaviour as FillInternalVariables, applied to the script variable table.
    ''' </summary>
    Public Sub FillScriptVariables(ByVal ht As Hashtable)
        If ht IsNot Nothing Then
            For Each keyValue As String In ht.Keys
                SetScriptVariable(keyValue, ht.Item(keyValue))
            Next
        End If
    End Sub

    Public Property DebuggingState As CurrentDebuggingState

    Public ReadOnly Property InternalVariables As Hashtable
        Get
            Return _variableValues
        End Get
    End Property

    Public ReadOnly Property ScriptVariables As Hashtable
        Get
            Return _scriptVariableValues
        End Get
    End Property

    ''' <summary>
    ''' Must be set before GetRuntimeInformationForDatabase runs, because that method calls ToString
    ''' on it.
    ''' </summary>
    Public Property ScriptDepth As String

    Public Property LastDebugCounter As Integer = 0

    ''' <summary>
    ''' Creates the script entry and the step entry as needed, then overwrites all three settings.
    ''' Calling without the optional arguments therefore resets any earlier override to code 0 and
    ''' empty text. In section 1 the step number is forced to 1, so (7, 1, 5) is stored under key
    ''' (1, 1) and every step of section 1 shares one entry.
    ''' </summary>
    Public Sub SetStepDebuggingInformation(ByVal scriptId As Integer, ByVal scriptSection As Integer, ByVal scriptStep As Integer, ByVal isBreakPoint As Boolean, Optional commandOverride As Integer = 0, Optional commandText As String = "")
        If scriptSection = 1 Then
            scriptStep = 1
        End If
        If _scripts.ContainsKey(scriptId) = False Then
            _scripts.Add(scriptId, New ScriptStepDebuggingInformation())
            _scripts(scriptId).ScriptId = scriptId
        End If
        Dim keyValue As New KeyValuePair(Of Integer, Integer)(scriptSection, scriptStep)
        If _scripts(scriptId).StepLevelDebugInfo.ContainsKey(keyValue) = False Then
            Dim info As New StepDebuggingInformation()
            _scripts(scriptId).StepLevelDebugInfo.Add(keyValue, info)
        End If
        _scripts(scriptId).StepLevelDebugInfo(keyValue).IsBreakPoint = isBreakPoint
        _scripts(scriptId).StepLevelDebugInfo(keyValue).CommandOverrideCode = commandOverride
        _scripts(scriptId).StepLevelDebugInfo(keyValue).CommandOverrideOutput = commandText
    End Sub

    ''' <summary>
    ''' When found, returns the stored object itself, so changing its properties changes the stored
    ''' settings. Otherwise it returns a fresh default that is not stored. No section-1 remapping is
    ''' applied here, so section 1 lookups must pass step 1 to match what
    ''' SetStepDebuggingInformation stored.
    ''' </summary>
    Public Function GetStepDebuggingInformation(ByVal scriptId As Integer, ByVal scriptSection As Integer, ByVal scriptStep As Integer) As StepDebuggingInformation
        Dim keyValue As New KeyValuePair(Of Integer, Integer)(scriptSection, scriptStep)
        Dim debugInfo As New StepDebuggingInformation()

        If _scripts.ContainsKey(scriptId) Then
            If _scripts(scriptId).StepLevelDebugInfo.ContainsKey(keyValue) Then
                debugInfo = _scripts(scriptId).StepLevelDebugInfo(keyValue)
            End If
        End If

        Return debugInfo
    End Function

    ''' <summary>
    ''' Writes the DebuggingInformation root with one Scripts element, holding one Script per stored
    ''' script with its ScriptId followed by its Steps. Booleans are written as their ToString text,
    ''' which CBool reads back when loading.
    ''' </summary>
    Public Function GetDebuggingInformationStringForDatabase() As String
        Dim document As New XmlDocument

        Dim debuggingInfo As XmlElement = document.CreateElement(DebuggingRootNode)
        document.AppendChild(debuggingInfo)

        Dim scriptsElement As XmlElement = document.CreateElement(DebuggingScriptsNode)
        debuggingInfo.AppendChild(scriptsElement)
        For Each scriptId As Integer In _scripts.Keys
            Dim scriptElement As XmlElement = document.CreateElement(DebuggingScriptNode)
            scriptsElement.AppendChild(scriptElement)

            Dim scriptIdElement As XmlElement = document.CreateElement(DebuggingScriptIdNode)
            scriptIdElement.InnerText = scriptId.ToString()
            scriptElement.AppendChild(scriptIdElement)

            ' Steps appear in dictionary enumeration order. For example, a breakpoint at section 2
            ' step 4 with no override gives Section 2, Number 4, BreakPoint True and
            ' CommandOverride 0 inside one Step element.
            For Each keyValue As KeyValuePair(Of Integer, Integer) In _scripts(scriptId).StepLevelDebugInfo.Keys
                Dim stepElement As XmlElement = document.CreateElement(DebuggingStepNode)
                scriptElement.AppendChild(stepElement)

                Dim stepElementValue As XmlElement = document.CreateElement(DebuggingStepNodeSection)
                stepElementValue.InnerText = keyValue.Key.ToString()
                stepElement.AppendChild(stepElementValue)
                stepElementValue = document.CreateElement(DebuggingStepNodeNumber)
                stepElementValue.InnerText = keyValue.Value.ToString()
                stepElement.AppendChild(stepElementValue)
                stepElementValue = document.CreateElement(DebuggingStepNodeBreakPoint)
                stepElementValue.InnerText = _scripts(scriptId).StepLevelDebugInfo(keyValue).IsBreakPoint.ToString()
                stepElement.AppendChild(stepElementValue)
                stepElementValue = document.CreateElement(DebuggingStepNodeCommandOverride)
                stepElementValue.InnerText = _scripts(scriptId).StepLevelDebugInfo(keyValue).CommandOverrideCode.ToString()
                stepElement.AppendChild(stepElementValue)
                stepElementValue = document.CreateElement(DebuggingStepNodeCommandOutput)
                stepElementValue.InnerText = _scripts(scriptId).StepLevelDebugInfo(keyValue).CommandOverrideOutput
                stepElement.AppendChild(stepElementValue)
            Next
        Next

        Return document.OuterXml
    End Function

    ''' <summary>
    ''' Replaces all step settings. The table is cleared before parsing, so a parse failure leaves
    ''' it empty. The root's name is not checked, and only its Scripts children are processed. Each
    ''' Step is stored under the most recently read ScriptId, so ScriptId must come before its
    ''' steps. scriptId also carries over to a following Script element that lacks one.
    ''' </summary>
    Public Sub SetDebuggingInformationFromDatabase(debuggingInfo As String)
        Dim document As New XmlDocument()
        ' With no resolver, LoadXml does not fetch external resources such as DTDs referenced in
        ' the text.
        document.XmlResolver = Nothing

        Dim scriptId As Integer = 0

        _scripts.Clear()

        document.LoadXml(debuggingInfo)

        Dim scriptsElement As XmlNode = document.DocumentElement.FirstChild
        Do While scriptsElement IsNot Nothing
            Select Case scriptsElement.Name
                Case DebuggingScriptsNode
                    Dim scriptElement As XmlNode = scriptsElement.FirstChild
                    Do While scriptElement IsNot Nothing
                        Dim stepElement As XmlNode = scriptElement.FirstChild
                        Do While stepElement IsNot Nothing
                            Select Case stepElement.Name
                                Case DebuggingScriptIdNode
                                    scriptId = CInt(stepElement.InnerText)
                                Case DebuggingStepNode
                                    ' Subelements missing from a Step fall back to section 0, step
                                    ' 0, no breakpoint, override code 0 and empty output.
                                    Dim scriptSection As Integer = 0
                                    Dim scriptStep As Integer = 0
                                    Dim overrideCode As Integer
                                    Dim isBreakPoint As Boolean = False
                                    Dim overrideOutput As String = ""

                                    Dim stepSubElement As XmlNode = stepElement.FirstChild
                                    Do While stepSubElement IsNot Nothing
                                        Select Case stepSubElement.Name
                                            Case DebuggingStepNodeSection
                                                scriptSection = CInt(stepSubElement.InnerText)
                                            Case DebuggingStepNodeNumber
                                                scriptStep = CInt(stepSubElement.InnerText)
                                            Case DebuggingStepNodeBreakPoint
                                                isBreakPoint = CBool(stepSubElement.InnerText)
                                            Case DebuggingStepNodeCommandOverride
                                                overrideCode = CInt(stepSubElement.InnerText)
                                            Case DebuggingStepNodeCommandOutput
                                                overrideOutput = stepSubElement.InnerText
                                        End Select
                                        stepSubElement = stepSubElement.NextSibling
                                    Loop
                                    ' Going through the setter reapplies the section-1 rule, so
                                    ' loaded entries use the same keys as entries set directly.
                                    SetStepDebuggingInformation(scriptId, scriptSection, scriptStep, isBreakPoint, overrideCode, overrideOutput)
                            End Select
                            stepElement = stepElement.NextSibling
                        Loop
                        scriptElement = scriptElement.NextSibling
                    Loop
            End Select
            scriptsElement = scriptsElement.NextSibling
        Loop
    End Sub

    ''' <summary>
    ''' Writes the RuntimeInformation root with a Status element, then InternalVariables and
    ''' ScriptVariables. Each Variable holds three children in the order name, value, can-change,
    ''' which is the layout the loader reads by position. Each table is locked only while its own
    ''' section is written, so the two lists may reflect slightly different moments.
    ''' </summary>
    Public Function GetRuntimeInformationForDatabase() As String
        Dim document As New XmlDocument

        Dim debuggingInfo As XmlElement = document.CreateElement(RuntimeRootNode)
        document.AppendChild(debuggingInfo)

        Dim statusElement As XmlElement = document.CreateElement(RuntimeStatusNode)
        debuggingInfo.AppendChild(statusElement)

        Dim elementValue As XmlElement = document.CreateElement(RuntimeCurrentStateNode)
        elementValue.InnerText = Me.DebuggingState.ToString()
        statusElement.AppendChild(elementValue)

        elementValue = document.CreateElement(RuntimeScriptDepth)
        elementValue.InnerText = Me.ScriptDepth.ToString()
        statusElement.AppendChild(elementValue)
        elementValue = document.CreateElement(RuntimeLastDebugInforCounter)
        elementValue.InnerText = Me.LastDebugCounter.ToString()
        statusElement.AppendChild(elementValue)

        elementValue = document.CreateElement(RuntimeThreadIdNode)
        elementValue.InnerText = Me.ThreadId.ToString()
        statusElement.AppendChild(elementValue)
        elementValue = document.CreateElement(RuntimeCurrentScript)
        elementValue.InnerText = Me.CurrentScript.ToString()
        statusElement.AppendChild(elementValue)
        elementValue = document.CreateElement(RuntimeCurrentSection)
        elementValue.InnerText = Me.CurrentSection.ToString()
        statusElement.AppendChild(elementValue)
        elementValue = document.CreateElement(RuntimeCurrentStep)
        elementValue.InnerText = Me.CurrentStep.ToString()
        statusElement.AppendChild(elementValue)

        Dim internalElement As XmlElement = document.CreateElement(RuntimeInternalVariablesNode)
        debuggingInfo.AppendChild(internalElement)

        ' The lock keeps Set and Clear calls on other threads from changing the table during
        ' enumeration, which would make the loop throw.
        SyncLock _variableValues
            For Each key As String In _variableValues.Keys
                Dim v As ScriptVariableValue = DirectCast(_variableValues(key), ScriptVariableValue)
                Dim variableElement As XmlElement = document.CreateElement(RuntimeVariableNode)
                internalElement.AppendChild(variableElement)

                Dim variableValueElement As XmlElement = document.CreateElement(RuntimeVariableNameNode)
                variableValueElement.InnerText = key
                variableElement.AppendChild(variableValueElement)
                variableValueElement = document.CreateElement(RuntimeVariableValueNode)
                variableValueElement.InnerText = v.VariableValue
                variableElement.AppendChild(variableValueElement)

                variableValueElement = document.CreateElement(RuntimeVarableValueCanChange)
                variableValueElement.InnerText = v.CanChange.ToString()
                variableElement.AppendChild(variableValueElement)
            Next
        End SyncLock

        Dim scriptElement As XmlElement = document.CreateElement(RuntimeScriptVariablesNode)
        debuggingInfo.AppendChild(scriptElement)

        SyncLock _scriptVariableValues
            For Each key As String In _scriptVariableValues.Keys
                Dim v As ScriptVariableValue = DirectCast(_scriptVariableValues(key), ScriptVariableValue)
                Dim variableElement As XmlElement = document.CreateElement(RuntimeVariableNode)
                scriptElement.AppendChild(variableElement)

                Dim variableValueElement As XmlElement = document.CreateElement(RuntimeVariableNameNode)
                variableValueElement.InnerText = key
                variableElement.AppendChild(variableValueElement)
                variableValueElement = document.CreateElement(RuntimeVariableValueNode)
                variableValueElement.InnerText = v.VariableValue
                variableElement.AppendChild(variableValueElement)

                variableValueElement = document.CreateElement(RuntimeVarableValueCanChange)
                variableValueElement.InnerText = v.CanChange.ToString()
                variableElement.AppendChild(variableValueElement)
            Next
        End SyncLock


        Return document.OuterXml
    End Function

    ''' <summary>
    ''' Both variable tables are cleared before parsing, so a parse failure leaves them empty.
    ''' Status properties whose elements are absent keep their earlier values. Status children are
    ''' matched by name in any order, and unknown elements at either level are skipped.
    ''' </summary>
    Public Sub SetRuntimeInformationFromDatabase(runtimeInfo As String)
        Dim document As New XmlDocument()
        document.XmlResolver = Nothing

        ClearInternalVariables()
        ClearScriptVariables()

        document.LoadXml(runtimeInfo)

        Dim debuggingInfo As XmlNode = document.DocumentElement.FirstChild
        Do While debuggingInfo IsNot Nothing
            Select Case debuggingInfo.Name
                Case RuntimeStatusNode
                    Dim statusElement As XmlNode = debuggingInfo.FirstChild
                    Do While statusElement IsNot Nothing
                        Select Case statusElement.Name
                            Case RuntimeCurrentStateNode
                                ' Enum.Parse accepts the member name written by ToString and also
                                ' numeric text; any other text throws.
                                Me.DebuggingState = DirectCast([Enum].Parse(GetType(CurrentDebuggingState), statusElement.InnerText), CurrentDebuggingState)
                            Case RuntimeThreadIdNode
                                Me.ThreadId = CInt(statusElement.InnerText)
                            Case RuntimeCurrentScript
                                Me.CurrentScript = CInt(statusElement.InnerText)
                            Case RuntimeCurrentSection
                                Me.CurrentSection = CInt(statusElement.InnerText)
                            Case RuntimeCurrentStep
                                Me.CurrentStep = CInt(statusElement.InnerText)
                            Case RuntimeScriptDepth
                                Me.ScriptDepth = statusElement.InnerText
                            Case RuntimeLastDebugInforCounter
                                Me.LastDebugCounter = CInt(statusElement.InnerText)
                        End Select
                        statusElement = statusElement.NextSibling
                    Loop
                Case RuntimeInternalVariablesNode
                    Dim variableElement As XmlNode = debuggingInfo.FirstChild
                    Do While variableElement IsNot Nothing
                        ' Reads by position: child 0 is the name, child 1 the value, child 2 the
                        ' CanChange text. Elements with fewer than three children are skipped. The
                        ' new ScriptVariableValue passes through GetVariableValue unchanged.
                        If variableElement.ChildNodes.Count > 2 Then
                            SetInternalVariable(variableElement.ChildNodes(0).InnerText, New ScriptVariableValue(variableElement.ChildNodes(1).InnerText, CBool(variableElement.ChildNodes(2).InnerText)))
                        End If
                        variableElement = variableElement.NextSibling
                    Loop
                Case RuntimeScriptVariablesNode
                    Dim variableElement As XmlNode = debuggingInfo.FirstChild
                    Do While variableElement IsNot Nothing
                        If variableElement.ChildNodes.Count > 1 Then
                            ' Uses the same positional layout as the internal variables: name,
                            ' value, can-change.
                            SetScriptVariable(variableElement.ChildNodes(0).InnerText, New ScriptVariableValue(variableElement.ChildNodes(1).InnerText, CBool(variableElement.ChildNodes(2).InnerText)))
                        End If
                        variableElement = variableElement.NextSibling
                    Loop
            End Select
            debuggingInfo = debuggingInfo.NextSibling
        Loop
    End Sub

    ''' <summary>
    ''' Fields are joined with "|", after the format number 1 that DecodeScriptStartInformation
    ''' reads first. Integers cannot contain "|", so only the parameter text is passed through the
    ''' encoder. For example, (12, 3, 1, 40, 0, p) gives "1|12|3|1|40|0|" followed by the encoded p.
    ''' </summary>
    Public Shared Function EncodeScriptStartInformation(scriptId As Integer, userId As Integer, targetType As Integer, targetId As Integer, groupId As Integer, parameters As String) As String
        Return String.Format("1|{0}|{1}|{2}|{3}|{4}|{5}", scriptId, userId, targetType, targetId, groupId, StringUtilities.EvvaLinStringEncode(parameters))
    End Function

    ''' <summary>
    ''' Splits on "|" and reads the format number first; only format 1 is accepted and any other
    ''' number throws. Fields are converted with CInt, so non-numeric text throws. For example,
    ''' "1|12|3|1|40|0|" plus encoded parameters gives ScriptId 12, UserId 3, TargetType 1, TargetId
    ''' 40 and GroupId 0. The split depends on the seventh field containing no "|".
    ''' </summary>
    Public Shared Function DecodeScriptStartInformation(encodedString As String) As ScriptStartInformation
        Dim parts As String() = encodedString.Split("|"c)
        Dim result As New ScriptStartInformation()

        If parts.Length < 5 Then
            Throw New Exception("Invalid parameters passed to script control server")
        End If

        Dim version As Integer = CInt(parts(0))
        Select Case version
            Case 1
                result.ScriptId = CInt(parts(1))
                result.UserId = CInt(parts(2))
                result.TargetType = CInt(parts(3))
                result.TargetId = CInt(parts(4))
                result.GroupId = CInt(parts(5))
                result.Parameters = StringUtilities.EvvaLinStringDecode(parts(6))
            Case Else
                Throw New Exception("Unsupported script start information version")
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Stores the raw object without conversion; the last request for a name wins.
    ''' </summary>
    Public Sub AddVariableToChange(varName As String, varValue As Object)
        SyncLock _pendingVariableChanges
            If _pendingVariableChanges.ContainsKey(varName) Then
                _pendingVariableChanges(varName) = varValue
            Else
                _pendingVariableChanges.Add(varName, varValue)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' A quick check; the snapshot and the clear happen together under the lock in
    ''' GetVariableChanges.
    ''' </summary>
    Public Function HavePendingVariables() As Boolean
        Return _pendingVariableChanges.Count > 0
    End Function

    ''' <summary>
    ''' Copying and clearing within one lock hold means a change queued by another thread lands
    ''' either in this batch or the next, and is not lost between the copy and the clear. Returns an
    ''' empty dictionary when nothing is queued.
    ''' </summary>
    Public Function GetVariableChanges() As Dictionary(Of String, Object)
        Dim results As New Dictionary(Of String, Object)
        SyncLock _pendingVariableChanges
            For Each varName As String In _pendingVariableChanges.Keys
                results.Add(varName, _pendingVariableChanges(varName))
            Next
            _pendingVariableChanges.Clear()
        End SyncLock
        Return results
    End Function
End Class
End Namespace
