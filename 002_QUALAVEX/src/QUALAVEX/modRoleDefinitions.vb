' Detects which server roles apply to this machine by checking role definitions against expanded
' environment values, and formats the matches for sending. DetectRoles turns the loaded
' definitions into RoleDefinition objects. FindRoles first walks the tree from the root
' definitions (empty parent GUID), then from each role GUID the server reports through
' GetServerDetectedRoles. For each definition, AttemptRoleDetect filters by process bitness and
' expands the detection string, and IsRoleActive applies the comparison. DetectedRolesToString
' joins the resulting DetectedRole records into one delimited string.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Namespace QUALAVEX
Module modRoleDefinitions
    Public Const ROLE_DEF_REGISTRY_KEY_NAME As String = "RoleDefinitions"
    ''' <summary>
    ''' One detection rule: DetectionString is expanded and compared with Result using the operator,
    ''' and the keys are expanded only when the rule matches. ParentGUID links the rule to the role
    ''' whose detection enables it.
    ''' </summary>
    Public Class RoleDefinition
        Public Property Id() As Integer
        Public Property Name() As String
        Public Property DetectionString() As String
        Public Property ComparisonOperator() As String
        Public Property Result() As String
        Public Property SerialKey() As String
        Public Property ProductKey() As String
        Public Property GUID As String = "" 'guid for this role definition
        Public Property ParentGUID As String = "" 'guid for parent of this definition used in auto-discovery
        Public Property OsType As Integer
        ''' <summary>
        ''' Maps the operator text by its first two letters, case-insensitively, so "Equal" and "eq"
        ''' both give Equals. Any unlisted prefix gives AnyThing, and text shorter than two
        ''' characters makes Substring throw.
        ''' </summary>
        Public ReadOnly Property Comparor() As modEnums.Comparors
            'Equal|NotEqual|GreaterThan|LessThan|Contains|AnyThing
            Get
                Select Case ComparisonOperator.Substring(0, 2).ToLower()
                    Case "eq"
                        Return modEnums.Comparors.Equals
                    Case "ne"
                        Return modEnums.Comparors.NotEquals
                    Case "gt"
                        Return modEnums.Comparors.GreaterThan
                    Case "lt"
                        Return modEnums.Comparors.LessThan
                    Case "ct"
                        Return modEnums.Comparors.Contains
                    Case "at"
                        Return modEnums.Comparors.AnyThing
                    Case "in"
                        Return modEnums.Comparors.InSet
                    Case "bt"
                        Return modEnums.Comparors.Between
                    Case "nc"
                        Return modEnums.Comparors.NotContains
                    Case "nr"
                        Return modEnums.Comparors.NotRegexLike
                    Case "rl"
                        Return modEnums.Comparors.RegexLike
                    Case "mi"
                        Return modEnums.Comparors.Missing
                    Case Else
                        Return modEnums.Comparors.AnyThing
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Reads fields by child position, not by element name, so the row's children must come in
        ''' exactly this order.
        ''' </summary>
        Sub New(ByVal rowElement As XmlNode)
            Me.Id = CInt(rowElement.ChildNodes(0).InnerText)
            Me.Name = rowElement.ChildNodes(1).InnerText
            Me.DetectionString = rowElement.ChildNodes(2).InnerText
            Me.ComparisonOperator = rowElement.ChildNodes(3).InnerText
            Me.Result = rowElement.ChildNodes(4).InnerText
            Me.SerialKey = rowElement.ChildNodes(5).InnerText
            Me.ProductKey = rowElement.ChildNodes(6).InnerText
            Me.ParentGUID = rowElement.ChildNodes(7).InnerText
            Me.GUID = rowElement.ChildNodes(8).InnerText
            ' The tenth column is optional; if it is absent or not numeric, OsType stays 0, which
            ' AttemptRoleDetect treats as valid on any bitness.
            Try
                Me.OsType = CInt(rowElement.ChildNodes(9).InnerText)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The parameters follow the same order as the XML columns: parent GUID comes before the
        ''' definition's own GUID.
        ''' </summary>
        Sub New(ByVal dId As Integer, ByVal dName As String, ByVal detString As String, ByVal compOperator As String, ByVal res As String, ByVal sKey As String, ByVal pKey As String, ByVal pGuid As String, ByVal mGuid As String, ByVal ot As Integer)
            Me.Id = dId
            Me.Name = dName
            Me.DetectionString = detString
            Me.ComparisonOperator = compOperator
            Me.Result = res
            Me.SerialKey = sKey
            Me.ProductKey = pKey
            Me.ParentGUID = pGuid
            Me.GUID = mGuid
            Me.OsType = ot
        End Sub
    End Class
    ''' <summary>
    ''' The defaults of -1 and "-1" mark a record whose fields were never set.
    ''' </summary>
    Public Class DetectedRole
        Public Property RoleDefId() As Integer = -1
        Public Property SerialKey() As String = "-1"
        Public Property ProductKey() As String = "-1"
        Public Overrides Function ToString() As String
            ' The format is "id|serial|product", with both keys passed through
            ' EvvaLinStringEncode. An unset role gives id -1 and keys "-1".
            Return String.Format("{0}|{1}|{2}", RoleDefId, StringUtilities.EvvaLinStringEncode(SerialKey), StringUtilities.EvvaLinStringEncode(ProductKey))
        End Function
    End Class

    ''' <summary>
    ''' Returns an empty list, never Nothing, whether definitions are missing or an exception is
    ''' thrown.
    ''' </summary>
    Friend Function DetectRoles() As ArrayList
        ModCompatiblity.DisableWOW()
        Try
            Dim FoundRoles As New ArrayList
            If Not Settings.GlobalSettings.ContainsKey(GSettings.RoleDefinitionPaths) OrElse Settings.GlobalSettings.Item(GSettings.RoleDefinitionPaths) Is Nothing Then
                LogError.LogAgentEvent(LTErrorLoggingOptions.lnErrors1, LogType.NETWORK, "No Role Definitions found in settings")
                Return New ArrayList
            End If
            ' The settings loaders keep the definitions as RoleDefinitionLoader's records.
            Dim GlobalRoles As New ArrayList
            ' The settings entry must hold an ArrayList of loader records; anything else throws
            ' here and lands in the Catch.
            For Each loaded As RoleDefinitionLoader.RoleDefinition In DirectCast(Settings.GlobalSettings.Item(GSettings.RoleDefinitionPaths), ArrayList)
                GlobalRoles.Add(New RoleDefinition(loaded.Id, loaded.Name, loaded.FieldName, loaded.ComparisonText, loaded.Result, loaded.ValueTemplate, loaded.AlternateValue, loaded.MatchKey, loaded.ParentId, loaded.ElementKind))
            Next
            ' Root pass: only definitions with an empty ParentGUID are tried here, and their
            ' detected children follow recursively.
            FoundRoles.AddRange(FindRoles(GlobalRoles))
            Dim serverSideDetectedRoles As String() = GetServerDetectedRoles()
            ' Each server-reported GUID is used as a parent, so child definitions run even when
            ' their parent was not detected locally.
            For Each sRole As String In serverSideDetectedRoles
                FoundRoles.AddRange(FindRoles(GlobalRoles, sRole))
            Next
            Return FoundRoles
        Catch ex As Exception
            LogError.LogAgentEvent(LTErrorLoggingOptions.lnErrors1, LogType.ERRORS, "Error detecting roles: " & ex.Message)
        End Try
Quit:
        Return New ArrayList
    End Function
    ''' <summary>
    ''' Takes the text before the first "|||" in the server reply and splits it on "|". For example,
    ''' "g1|g2|||extra" gives {"g1","g2"}, and an empty first section gives an empty array.
    ''' </summary>
    Private Function GetServerDetectedRoles() As String()
        traceSvc.WriteTrace("Entering modRoleDefinitions - GetServerDetectedRoles")
        Dim args As New Specialized.NameValueCollection()
        args.Clear()
        args.Add("nocommands", "true")
        LogError.LogAgentEvent(LTErrorLoggingOptions.lnErrors1, LogType.NETWORK, "Getting Server detected Roles")
        Dim res As String = AgentCommunications.SendInfo(AgentCommunications.InfoType.GETDETECTEDROLES, args, "")
        Dim Entries() As String = Split(res, "|||")
        traceSvc.WriteTrace("List of server-side detected role GUIDs: {0}", Entries(0))
        LogError.LogAgentEvent(LTErrorLoggingOptions.lnErrors1, LogType.NETWORK, String.Format("Server Detected Role GUIDS: {0}", Entries(0)))
        If Entries(0).Length > 0 Then
            Return Split(Entries(0), "|")
        Else
            Return New String() {}
        End If
    End Function
    ''' <summary>
    ''' Depth-first: each detected definition is followed straight away by whatever its children
    ''' detect. A definition whose own GUID equals the parent GUID being searched is not searched
    ''' again under itself.
    ''' </summary>
    Private Function FindRoles(ByRef roles As ArrayList, Optional ByVal ParentGUID As String = "") As ArrayList
        Dim returnList As New ArrayList
        For Each def As modRoleDefinitions.RoleDefinition In roles
            If def.ParentGUID = ParentGUID Then
                Dim res As modRoleDefinitions.DetectedRole = AttemptRoleDetect(def)
                If Not res Is Nothing Then
                    returnList.Add(res)
                    If def.GUID <> ParentGUID Then returnList.AddRange(FindRoles(roles, def.GUID))
                End If
            End If
        Next
        Return returnList
    End Function
    Private Function AttemptRoleDetect(ByVal def As modRoleDefinitions.RoleDefinition) As modRoleDefinitions.DetectedRole
        ' Code 4 runs only in a 32-bit process and 5 only in a 64-bit one, judged by pointer size;
        ' codes 0 and 1 always run, and any other code skips the definition.
        Select Case def.OsType
            Case 4 '32bit
                If IntPtr.Size = 4 Then GoTo DetectRole
            Case 5 '64bit
                If IntPtr.Size = 8 Then GoTo DetectRole
            Case 0, 1
                GoTo DetectRole
        End Select
        Return Nothing
DetectRole:
        Dim value As String = SystemCmds.ExpandEnvironment(def.DetectionString)
        ' If expansion leaves the string unchanged, or the result is still wrapped in "{%" and
        ' "%}", the value could not be resolved, so the definition is treated as not present
        ' rather than being compared.
        If value = def.DetectionString OrElse (value.StartsWith("{%") AndAlso value.EndsWith("%}")) Then
            LogError.LogAgentEvent(LTErrorLoggingOptions.lnErrors1, LogType.NETWORK, String.Format("Role Definition detection failed. RoleDefinitionId: {0} Results: {1}", def.Id, value))
            Return Nothing
        End If
        ' The expected result is expanded too, so the comparison can be made against another local
        ' value.
        If IsRoleActive(value, def.Comparor, SystemCmds.ExpandEnvironment(def.Result)) Then
            LogError.LogAgentEvent(LTErrorLoggingOptions.lnErrors1, LogType.NETWORK, "Role Definition Detected -  " & def.Id)
            ' Serial and product keys are expanded only for a matched definition, so their values
            ' are read only when needed.
            Return New DetectedRole() With {.RoleDefId = def.Id, .ProductKey = SystemCmds.ExpandEnvironment(def.ProductKey), .SerialKey = SystemCmds.ExpandEnvironment(def.SerialKey)}
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Only six operators are handled. Any other operator, such as GreaterThan or InSet, falls
    ''' through and returns False, and an exception such as a bad regex pattern is logged and also
    ''' returns False.
    ''' </summary>
    Private Function IsRoleActive(ByVal argDetectionValue As String, ByVal argComparor As modEnums.Comparors, ByVal argExpectedResult As String) As Boolean
        Try
            Select Case argComparor
                'Equal|NotEqual|GreaterThan|LessThan|Contains|AnyThing
                Case modEnums.Comparors.Equals
                    ' Equals is a prefix test on the trimmed strings: detected " 6.1.7601 "
                    ' against expected "6.1" gives True.
                    Return argDetectionValue.Trim().StartsWith(argExpectedResult.Trim())
                Case modEnums.Comparors.NotEquals
                    Return Not argDetectionValue.Trim().StartsWith(argExpectedResult.Trim())
                Case modEnums.Comparors.RegexLike
                    Return Regex.IsMatch(argDetectionValue, argExpectedResult, RegexOptions.IgnoreCase)
                Case modEnums.Comparors.Contains
                    ' Case-insensitive substring test; only the expected text is trimmed, so its
                    ' inner spaces still count.
                    Return argDetectionValue.ToLower().IndexOf(argExpectedResult.ToLower().Trim()) > -1
                Case modEnums.Comparors.AnyThing
                    Return argDetectionValue <> ""
                Case modEnums.Comparors.Missing
                    ' Missing is only True for an empty expanded value, because an unchanged
                    ' detection string is rejected before this call.
                    Return argDetectionValue.Length = 0
            End Select
        Catch ex As Exception
            LogError.LogAgentEvent(LTErrorLoggingOptions.lnErrors1, LogType.ERRORS, String.Format("Error comparing role value: {0} {1}", argDetectionValue, argExpectedResult))
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Joins the records with "||". For example, roles 3 and 7 give "3|a|b||7|c|d", and a null or
    ''' empty list gives "||".
    ''' </summary>
    Public Function DetectedRolesToString(ByVal argRoles As ArrayList) As String
        If argRoles Is Nothing OrElse argRoles.Count = 0 Then Return "||"
        Dim returnStr As New StringBuilder()
        For Each dr As DetectedRole In argRoles
            returnStr.Append(dr.ToString()).Append("||")
        Next
        ' Removes the final "||" added by the loop.
        Return If(returnStr.Length > 0, returnStr.Remove(returnStr.Length - 2, 2).ToString(), "")
    End Function

End Module
End Namespace
