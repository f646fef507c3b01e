' Reads or writes one INI value from a pipe-delimited parameter string laid out as
' file|section|key, plus value for writes, after expanding environment variables in the path. Each
' call brackets its work with ModCompatiblity.DisableWOW and EnableWOW, and logs any exception.
Imports System.IO

Namespace QUALAVEX
Module modINI
    ''' <summary>
    ''' Returns "OK" even when the file is absent and nothing is written; too few fields raise an
    ''' index error, which yields "ERR".
    ''' </summary>
    Friend Function iniWrite(Parameters As String, Optional ByRef ErrorLevel As Int32 = 0) As String
        ModCompatiblity.DisableWOW()
        Try
            Dim Split = Parameters.Split("|"c)
            Dim INIFile = SystemCmds.ExpandEnvironment(Split(0))
            If File.Exists(INIFile) Then
                Dim Ini6 As New IniFile(INIFile)
                Ini6.WriteString(Split(1), Split(2), Settings.EvvaLinReplacements(Split(3)))
                ErrorLevel = 0
            End If
            iniWrite = "OK"
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "iniWRite Error: " & Parameters & " " & ex.Message)
            iniWrite = "ERR"
        End Try
        ' Placed after the Try block, so it runs on both the success and error paths.
        ModCompatiblity.EnableWOW()
    End Function

    Friend Function iniRead(Parameters As String, Optional ByRef ErrorLevel As Int32 = 0) As String
        ModCompatiblity.DisableWOW()
        Try
            Dim strResult As String = ""
            Dim Split = Parameters.Split("|"c)
            Dim INIFile = SystemCmds.ExpandEnvironment(Split(0))
            If File.Exists(INIFile) Then
                Dim Ini6 As New IniFile(INIFile)
                ' A missing key returns "NotFound"; an empty result means a missing file or an
                ' empty stored value.
                Dim strTemp As String = Ini6.GetString(Split(1), Split(2), "NotFound")
                If strTemp.Length() > 0 Then
                    strResult = strTemp
                    ErrorLevel = 0
                End If
            End If
            iniRead = strResult
        Catch ex As Exception
            LogError.LogAgentEvent(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "iniRead Error: " & Parameters & " " & ex.Message)
            iniRead = "URR"
        End Try
        ModCompatiblity.EnableWOW()
    End Function

End Module
End Namespace
