Namespace QUALAVEX
''' <summary>
''' The probe log: an entry goes to the agent log when its level is within the level set for its
''' section (BranoViaSystem.Item); the probe's files pass the section and level as the enums below,
''' ProbeConstants' values or plain numbers.
''' </summary>
Module modLogProbeError
    Public Sub LogProbeEvent(ByVal section As Integer, ByVal level As Integer, ByVal text As String)
        If section < 0 OrElse section >= ProbeConstants.ProbeLogSection.Count Then section = ProbeConstants.ProbeLogSection.Generic
        LogService.LogIfEnabled(section, level, text)
    End Sub
End Module

''' <summary>
''' The supervisor's events, logged under its section.
''' </summary>
Public Enum ProbeEventId
    InitiationWarning = ProbeConstants.ProbeLogSection.Supervisor
    TftpFailure = ProbeConstants.ProbeLogSection.Supervisor
    AutomationLoopStuck = ProbeConstants.ProbeLogSection.Supervisor
End Enum

''' <summary>
''' The section the syslog filters log under.
''' </summary>
Public Enum LogProbeEvents
    ALERTABLE = ProbeConstants.ProbeLogSection.Syslogs
End Enum

''' <summary>
''' The section agent pushes log under.
''' </summary>
Public Class LogVerbosity
    Public Enum EnumLogVerbosity
        Debug = ProbeConstants.ProbeLogSection.Push
    End Enum
End Class
End Namespace
