' Pushes an agent install to a remote PC. clsProbePushWrapper bundles the target and credentials
' so that DoPush needs no arguments, and InstallEvvalin_VersionTwo adds settings and shared probe
' state before handing the work to the IAgentInstaller.
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Namespace QUALAVEX
Module modProbePush
    Public Class clsProbePushWrapper
        Public pcname As String
        Public user As String
        Public password As String
        Public agentInstaller As IAgentInstaller
        Public result As Integer = 0
        Public result_string As String = ""
        Public Sub DoPush()
            modLogProbeError.LogProbeEvent(LogVerbosity.EnumLogVerbosity.Debug, 2, "Attempting push to:" & Me.pcname & "   User name:" & Me.user)
            ' result is passed ByRef as errorlevel, so the installer's error level lands in this
            ' field while the returned text goes to result_string.
            result_string = InstallEvvalin_VersionTwo(pcname, user, password, result, agentInstaller)
            modLogProbeError.LogProbeEvent(LogVerbosity.EnumLogVerbosity.Debug, 2, "Result of push:" & result_string)
        End Sub
    End Class
    Friend Function InstallEvvalin_VersionTwo(PCName As String, User As String, Pass As String, ByRef errorlevel As Integer, ByVal agentInstaller As IAgentInstaller) As String
        ' DirectCast throws InvalidCastException if the stored setting is not exactly this type.
        Dim accounts As String() = DirectCast(Settings.GlobalSettings(GSettings.PushAccounts), String())
        Dim locID As Integer = DirectCast(Settings.GlobalSettings(GSettings.LocID), Integer)

        Return agentInstaller.InstallEvvalin(PCName, User, Pass, errorlevel, accounts, locID, Settings.BasePath, Settings.DefaultTempPath, modProbeVariables.listFoundDevices, modProbeVariables.refProbeSystem)
    End Function
End Module
End Namespace
