Option Strict Off
Option Explicit On

Imports QUALAVEX.SoftwareDefinition.DefinitionBasics
Imports ScriptingEngineEnvironment
Imports System.IO
Imports System.Threading


Namespace QUALAVEX
Public Module PatchUtilities

	Public Const PATCHING_PUBLIC_KEY As String = "<RSAKeyValue><Modulus>zReGt/VEDTp7qCd+amFiLxSn5+H7dGjfWJcC5I/Abu+9HqwqoPlt/q2KxfY4W8Dzcv9noZBXphHHFsIJ6U7/9xmBkuvbW/nHcp0QZzY/xTNPTEsxRVzyjyPRNM2Jq4jMrCiZfp2Kj6vdSIRVjUro7+ibUyDfeZtR9lbQMzbuv0A2DolYGPu5NXK2UQIqD41aqja7aDpe4otw2I7ia2q22J8m/WOsjvG9VI130mn8T35VvI5CX93oAASlcMJo2f6kcvWT2HhAwdDGl3VF3j9K7htg+oaP2e7Da/P/+0gKuQjsWpuWpDWz8IoC8vuZ+brz4v8h14TWfs5Dsfk3XfyODQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
	Private WindowsVersion100 As New Version(10, 0)
	Private WindowsVersion63 As New Version(6, 3)
	Private WindowsVersion62 As New Version(6, 2)
	Private WindowsVersion61 As New Version(6, 1)
	Private WindowsVersion60 As New Version(6, 0)
	
	
	''' <summary>
	''' Handles translating the input search term such as Name into the corresponding property of the installed software
	''' such as DisplayName so the value can be compared within the searching algorithm.
	''' </summary>
	Private Function TranslateSingularToPlural(ByVal objectKey As String, ByVal softwareObject As IInstalledSoftware, ByVal patchingHost As IPatchingHost) As String
		' Unknown keys yield an empty string, which is still passed to the comparer rather than
		' rejected. Lower-casing uses the current culture.
		Dim keyInSmallLetters As String = objectKey.ToLower
		Select Case keyInSmallLetters
			Case "name"
				Return softwareObject.DisplayName
			Case "version"
				Return softwareObject.Version
			Case "installpath"
				Return softwareObject.InstallLocation
			Case Else
				Return String.Empty
		End Select
	End Function

	''' <summary>
	''' Takes a specific search node and recursively examines the contents of the node to see if the coresponding softwareObject matches the search values.
	''' </summary>
	''' <param name="searchNode">A search node that may either be a comparison test or a logical operator such as "and" or "or".</param>
	''' <param name="softwareObject">An installed software object to run the check values against.</param>
	Private Function CheckSoftwareAgainstSearchNode(ByVal searchNode As InstallSearch.AbstractSearchNode, ByVal softwareObject As IInstalledSoftware, ByVal patchingHost As IPatchingHost) As Boolean
		Try
			Select Case searchNode.NodeType
				Case InstallSearch.SearchType.AndNode
					' An And node with no children evaluates to True.
					For Each subSearchNode As InstallSearch.AbstractSearchNode In searchNode.ChildrenNodes
						If Not CheckSoftwareAgainstSearchNode(subSearchNode, softwareObject, patchingHost) Then
							Return False
						End If
					Next
					Return True
				Case InstallSearch.SearchType.OrNode
					' An Or node with no children evaluates to False.
					For Each subSearchNode As InstallSearch.AbstractSearchNode In searchNode.ChildrenNodes
						If CheckSoftwareAgainstSearchNode(subSearchNode, softwareObject, patchingHost) Then
							Return True
						End If
					Next
					Return False
				Case InstallSearch.SearchType.ComparisonNode
					Return EvvaLinComparer.DoComparison(TranslateSingularToPlural(searchNode.EvvaLinObjectKey, softwareObject, patchingHost), searchNode.ComparisonOperator, searchNode.DataKey, False, False)
			End Select

		Catch ex As Exception
			' An exception anywhere in this node is logged and the node counts as not matching.
			' Inside an And node, that makes the whole And fail.
			patchingHost.LogEvent("Error in checkSoft... " & ex.Message)
		End Try
		' Reached on exceptions and on any node type not handled above.
		Return False
	End Function

	''' <summary>
	''' This is used to check if the installed software is installed and returns the found software.  If nothing is found
	''' returns Nothing.
	''' </summary>
	''' <param name="installedSoftwareList">The current list of softwares to check.</param>
	''' <param name="searchToRun">The main search query to run.</param>
	''' <returns>if anything returns it else returns nothing.</returns>
	Public Function FindSoftwareThatMatchesSearch(ByVal installedSoftwareList As List(Of IInstalledSoftware), ByVal searchToRun As InstallSearch, ByVal remoteHost As IPatchingHost) As IInstalledSoftware
		Try
			' The first installed entry that satisfies the root node is returned, in list order.
			' An exception while iterating ends the search with Nothing.
			For Each curSoft As IInstalledSoftware In installedSoftwareList
				If (CheckSoftwareAgainstSearchNode(searchToRun.RootNode, curSoft, remoteHost)) Then
					Return curSoft
				End If
			Next
		Catch ex As Exception
			remoteHost.LogEvent("Exception in FindSoftMatch..." & ex.Message)
		End Try
		Return Nothing
	End Function


	''' <param name="varList">This is an OPTIONAL variable list that if present will be used to inject into the advanced instruction.</param>
	Public Function RunAdvancedInstruction(ByVal instructionToRun As AdvancedInstruction, ByVal patchingHost As IPatchingHost, ByVal remoteHost As IScriptProcessingUnitHost, ByVal progressLog As System.Text.StringBuilder, ByVal varList As Dictionary(Of String, String)) As Boolean
		Dim retCode As String
		Select Case instructionToRun.InstructionType

			Case AdvancedInstructionTypes.RunBatchFile
				retCode = patchingHost.ExcuteScriptFile(ScriptTypes.Batch, instructionToRun.InstructionSupport, "", 1)
				progressLog.Append(String.Format("SDB:Pre/Post Batch Files not supported at this time. RetCode={0}", retCode))
			Case AdvancedInstructionTypes.RunPowershell
				retCode = patchingHost.ExcuteScriptFile(ScriptTypes.Powershell, instructionToRun.InstructionSupport, "", 1)
				progressLog.Append(String.Format("SDB:Powershell Not Supported executed with this version. RetCode={0}", retCode))
			Case AdvancedInstructionTypes.RunPowershellBypass
				retCode = patchingHost.ExcuteScriptFile(ScriptTypes.PowershellBypass, instructionToRun.InstructionSupport, "", 1)
				progressLog.Append(String.Format("SDB:PowershellBypass command issued. RetCode={0}", retCode))
			Case AdvancedInstructionTypes.RunVBScript
				retCode = patchingHost.ExcuteScriptFile(ScriptTypes.VBScript, instructionToRun.InstructionSupport, "", 1)
				progressLog.Append(String.Format("SDB:VBScript command issued. RetCode={0}", retCode))
			Case AdvancedInstructionTypes.RunCustomScript
				' A new processing unit is created for each custom-script instruction, using the
				' host passed in as remoteHost.
				Dim spu As ScriptProcessingUnit = New ScriptProcessingUnit(remoteHost)

				Dim packedScript As PackedScript = New PackedScript()
				packedScript.RevertFromXmlString(instructionToRun.InstructionSupport)

				Dim si As ScriptInstance = New ScriptInstance(packedScript)
				' The instruction's own runtime variables are applied first and varList second.
				si.SetVariables(instructionToRun.RuntimeVariables)
				If varList IsNot Nothing Then
					si.SetVariables(varList)
				End If
				si.TargetOs = patchingHost.GetOperatingSystem

				spu.AddScriptInstance(si)

				' This blocks the calling thread, checking every 50 ms, until the script instance
				' reports it has finished.
				Do
					Thread.Sleep(50)
				Loop Until si.IsFinished

				progressLog.Append(si.ScriptLog)
				If si.CurrentScriptState = ScriptInstance.ScriptStates.FinishedFailed Then Return False
		End Select
		' A custom script that failed gives False above. The script files' outcomes appear only in
		' progressLog.
		Return True
	End Function
	''' <summary>
	''' Replaces Occurance of keys in the dictionary in the input string with the corresponding values from the dictionary.
	''' </summary>
	Private Function ApplyVariablesToString(ByVal inString As String, varList As Dictionary(Of String, String)) As String
		' With no variables, the input is returned unchanged.
		If varList Is Nothing OrElse varList.Count = 0 Then
			Return inString
		End If
		For Each curkey As String In varList.Keys
			If (inString.Contains(curkey)) Then
				' Keys are replaced in the dictionary's enumeration order, and each pass sees the
				' earlier results. For example, with "%A%" -> "x%B%" and "%B%" -> "y", "%A%"
				' becomes "xy" if "%A%" is visited first, but "x%B%" if it is visited last.
				' String.Replace is case-sensitive.
				inString = inString.Replace(curkey, varList.Item(curkey))
			End If
		Next
		Return inString
	End Function

	''' <summary>
	''' Checks if the current software definition is targeted to the local machine's operating system type.
	''' </summary>
	''' <param name="sd">The software definition to check against.</param>
	''' <returns>True if it is able to be installed under the current operating system.</returns>
	Public Function ValidateApplicableOperatingSystems(ByVal sd As SoftwareDefinition, ByVal patchingHost As IPatchingHost, ByVal progressLog As Text.StringBuilder) As Boolean

		' Checks run in the order bit size, then server or desktop, then version class. The first
		' disallowed one is logged and ends the check.
		progressLog.AppendLine(String.Format("SDB:Checking OS Installability."))


		'Check the Bit Size of the operating system first.
		Select Case patchingHost.GetOperatingSystemBitSize
			Case 32 'The OS is 32 bit.
				If Not sd.IsOsBitSizeAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemSide.OS32Bit) Then
					progressLog.AppendLine(String.Format("SDB:32bit OS Not Allowed."))
					Return False
				End If
			Case 64 'The OS is 64 bit.
				If Not sd.IsOsBitSizeAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemSide.OS64Bit) Then
					progressLog.AppendLine(String.Format("SDB:64bit OS Not Allowed."))
					Return False
				End If
		End Select

		' Server or desktop is decided only by the host's flag, independently of the version class
		' checked below.
		If patchingHost.IsOperatingSystemServer Then
			If Not sd.IsOsTypeAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemType.Server) Then
				progressLog.AppendLine(String.Format("SDB:Server OS Not Allowed."))
				Return False
			End If
		Else
			If Not sd.IsOsTypeAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemType.DesktopWorkstation) Then
				progressLog.AppendLine(String.Format("SDB:Desktop OS Not Allowed."))
				Return False
			End If
		End If

		Select Case patchingHost.GetOperatingSystemVersion
			' Cases are tested top to bottom and the first match wins, so versions must stay in
			' descending order. For example, 6.3 passes ">= 6.3" before reaching ">= 6.2". If ">=
			' 6.0" came first, every version from 6.0 upward, including 10.0, would be classed as
			' Vista/2008.
			Case Is >= WindowsVersion100
				If Not sd.IsOsClassAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemClass.Windows10) Then
					progressLog.AppendLine(String.Format("SDB:Windows10 OS Not Allowed."))
					Return False
				End If
			Case Is >= WindowsVersion63
				If Not sd.IsOsClassAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemClass.Windows8_1Or2012ServerR2) Then
					progressLog.AppendLine(String.Format("SDB:Windows81 OS Not Allowed."))
					Return False
				End If
			Case Is >= WindowsVersion62
				If Not sd.IsOsClassAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemClass.Windows8_0Or2012Server) Then
					progressLog.AppendLine(String.Format("SDB:Windows8 OS Not Allowed."))
					Return False
				End If
			Case Is >= WindowsVersion61
				If Not sd.IsOsClassAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemClass.Windows7Or2008ServerR2) Then
					progressLog.AppendLine(String.Format("SDB:Windows7/2008 r2 OS Not Allowed."))
					Return False
				End If
			Case Is >= WindowsVersion60
				If Not sd.IsOsClassAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemClass.WindowsVista_2008Server) Then
					progressLog.AppendLine(String.Format("SDB:WinVista/2008 OS Not Allowed."))
					Return False
				End If
			Case Else
				If Not sd.IsOsClassAllowed(SoftwareDefinition.DefinitionBasics.OperatingSystemClass.WindowsXPOrLower) Then
					progressLog.AppendLine(String.Format("SDB:WinXPOrLower OS Not Allowed."))
					Return False
				End If
		End Select
		progressLog.AppendLine("SDB:OS Check Complete: Passed.")
		Return True
	End Function


	''' <summary>
	''' This executes the installation command.
	''' </summary>
	''' <param name="definitionBasics">'The full software definition.</param>
	''' <param name="patchingHost">The patching host who can be used to control the machine.  Can not be null.</param>
	''' <returns>True if this completes all targets.</returns>
	''' <remarks>This does not verify the results.</remarks>
	Public Function RunSoftwareDefinitionBasics(ByVal definitionBasics As SoftwareDefinition.DefinitionBasics, ByVal patchingHost As IPatchingHost, ByVal spu As IScriptProcessingUnitHost, ByVal progressLog As Text.StringBuilder, Optional ByVal varList As Dictionary(Of String, String) = Nothing, Optional ByVal searchToRun As InstallSearch = Nothing) As Boolean


		'Download files and run pre-installs.

		'Keep track of the downloaded files as well as which downloads didn't complete to keep track of what needs to be moved back into place. 
		Dim downloadedFiles As New Hashtable
		Dim failedDownloads As New Hashtable

		progressLog.AppendLine(String.Format("SDB:Beginning download files step."))

		For Each dfi As DownloadFileInformation In definitionBasics.DownloadFiles

			Dim actualPath As String = ApplyVariablesToString(dfi.FileLocation, varList)

			' Entries are de-duplicated by resolved local path, not by URL. A second entry with
			' the same path but a different URL is not downloaded.
			If downloadedFiles.Contains(actualPath) Then
				'We've downloaded this already.
				progressLog.AppendLine(String.Format("SDB:Already downloaded file '{0}'", dfi.DownloadUrl))
			Else
				progressLog.AppendLine(String.Format("SDB:Beginning new download of '{0}'", dfi.DownloadUrl))
				'We have to download the file. Attempt that now.
				If (patchingHost.DownloadFile(dfi.DownloadUrl, actualPath)) Then
					progressLog.AppendLine(String.Format("SDB:...The file was downloaded successfully."))
					If Not downloadedFiles.ContainsKey(actualPath) Then
						downloadedFiles.Add(actualPath, dfi.DownloadUrl)
					End If
					' A later entry with the same path that succeeds clears an earlier failure for
					' that path. The install then proceeds as if nothing had failed.
					If failedDownloads.Contains(actualPath) Then
						failedDownloads.Remove(actualPath)
					End If

					' When varList is missing, a new one is created for an alias. The alias is
					' written into varList, the caller's dictionary when one was given, so later
					' downloads, the install command and both instructions see the local path.
					If (dfi.AliasName.Length > 0) Then 'We have an alias name that we have to add to the variable list.
						Dim aliasName As String = dfi.AliasNameAsVariable
						If varList Is Nothing Then
							varList = New Dictionary(Of String, String)
						End If
						If (varList.ContainsKey(aliasName)) Then
							varList.Item(aliasName) = actualPath
						Else
							varList.Add(aliasName, actualPath)
						End If
					End If
				Else
					progressLog.AppendLine(String.Format("SDB:...There was a failure in the file download and the installation will not continue."))
					If Not failedDownloads.Contains(actualPath) Then
						'Record download failure.
						failedDownloads.Add(actualPath, dfi.DownloadUrl)
					End If
				End If

			End If


		Next

		' Every download is attempted before the install aborts, so the log lists all failures,
		' not just the first.
		If (failedDownloads.Count > 0) Then
			progressLog.AppendLine(String.Format("SDB:There were failed downloads. Install will not continue."))
			Return False
		End If

		'Run preinstall if there is one.
		If definitionBasics.PreInstruction.InstructionType <> AdvancedInstructionTypes.DoNothing Then
			If (RunAdvancedInstruction(definitionBasics.PreInstruction, patchingHost, spu, progressLog, varList) = False) Then
				progressLog.AppendLine(String.Format("SDB:Preinstruction failed. Install will not continue it's not safe."))
				Return False
			End If
		End If

		'Run Install command line commands. 
		Dim installCommand As String = patchingHost.ExpandEnvironment(definitionBasics.ExecutionCommand)
		installCommand = ApplyVariablesToString(installCommand, varList)

		Dim installParameters As String = patchingHost.ExpandEnvironment(definitionBasics.ExecutionParameters)
		installParameters = ApplyVariablesToString(installParameters, varList)

		'pre-write log.

		progressLog.AppendLine(String.Concat("SDB:Running: ", installCommand))
		progressLog.AppendLine(String.Concat("SDB:        : ", installParameters))

		' The installer's output is logged but not inspected. Success is judged only by the search
		' and the post instruction.
		Dim installOutString As String = patchingHost.ExecuteCommandLine(installCommand, installParameters)

		progressLog.AppendLine(String.Concat("SDB:Done. Output of installer: ", installOutString))

		Dim foundSoftwareDuringSearch As IInstalledSoftware = Nothing

		' The search runs only after the installer. A missing match stops the run before the post
		' instruction, whatever the installer output was.
		If searchToRun IsNot Nothing Then
			foundSoftwareDuringSearch = FindSoftwareThatMatchesSearch(patchingHost.GetInstalledSoftware, searchToRun, patchingHost)
			If (foundSoftwareDuringSearch Is Nothing) Then
				progressLog.AppendLine("SDB:Install Succeeded But Search Failed: Post Instruction will not be run.")
				Return False 'the search failed.
			End If
		End If

		'Do post install.
		If definitionBasics.PostInstruction.InstructionType <> AdvancedInstructionTypes.DoNothing Then
			' RuntimeVariables lives on the definition object. Clearing it keeps an install
			' location from an earlier run from reaching this post instruction.
			definitionBasics.PostInstruction.RuntimeVariables.Clear()

			If (foundSoftwareDuringSearch IsNot Nothing) Then
				definitionBasics.PostInstruction.RuntimeVariables.Add(SoftwareDefinition.DefinitionBasics.CString.RunSearchSoftInstallLocation, foundSoftwareDuringSearch.InstallLocation)
			End If

			If (RunAdvancedInstruction(definitionBasics.PostInstruction, patchingHost, spu, progressLog, varList) = False) Then
				progressLog.AppendLine(String.Format("SDB:Post Instruction failed. but the package may be successfully installed."))
				Return False
			End If
		End If


		Return True
	End Function

	''' <summary>
	''' This creates a new list with a generic type T based off the type of object defined by unused. 
	''' This is used to work around the limitations of VB.net with recent versions of Visual Studio in declaring generic types in a method. 
	''' </summary>
	''' <typeparam name="T">Any type of object.</typeparam>
	''' <param name="unused">This is a variable of the default type you wish to create a list around.</param>
	''' <returns>a blank List(Of T)</returns>
	Public Function CreateListFromSingle(Of T)(ByVal unused As T) As List(Of T)
		' The argument only lets the compiler infer T. Its value is ignored.
		Return New List(Of T)
	End Function


	''' <summary>
	''' Maps stored integer codes 0 to 3 to display text. Any other value shows "Unknown".
	''' </summary>
	Public Function GetRebootAction(ByVal rebootAction As Integer) As String
		Select Case rebootAction
			Case 0
				Return "Prompt User To Reboot"
			Case 1
				Return "Do Not Prompt or Force Reboot"
			Case 2
				Return "Force Reboot"
			Case 3
				Return "Shutdown Application"
			Case Else
				Return "Unknown"
		End Select
	End Function


	''' <summary>
	''' Maps stored integer codes 0 to 4 to display text. Any other value shows "Unknown".
	''' </summary>
	Public Function GetRebootMode(ByVal rebootMode As Integer) As String
		Select Case rebootMode
			Case 0
				Return "Don't Do Anything"
			Case 1
				Return "Reboot Now"
			Case 2
				Return "Reboot in 1 Minute"
			Case 3
				Return "Reboot in 5 Minutes"
			Case 4
				Return "Reboot in 15 Minutes"
			Case Else
				Return "Unknown"
		End Select
	End Function

End Module
End Namespace
