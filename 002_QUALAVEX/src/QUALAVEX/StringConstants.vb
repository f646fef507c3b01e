Namespace QUALAVEX
''' <summary>
''' Fixed texts of the remote monitors. Closed and Loading_AdminPassword are the answers the port
''' probes give for a refused connection and for no reply; CompareResult tests a result against
''' them, so they are the same texts as LibStrings'.
''' </summary>
Public NotInheritable Class StringConstants
    Public Const Closed As String = LibStrings.Closed
    Public Const Loading_AdminPassword As String = LibStrings.Loading_AdminPassword

    Public Const EmptyString As String = ""
    ''' <summary>
    ''' The name of the invariant culture, which CultureInfo.CreateSpecificCulture turns into
    ''' CultureInfo.InvariantCulture.
    ''' </summary>
    Public Const Invariant_Culture As String = ""

    ''' <summary>
    ''' The line break a monitor's DataOut sends; EvvaLinStrings.UDPCRLFReplace stands for it in
    ''' the install string.
    ''' </summary>
    Public Const UDPCRLF As String = vbCrLf

    ''' <summary>
    ''' Marks packed DataIn. MonitorDef decodes the base64 from index 4, so the mark is four
    ''' characters long.
    ''' </summary>
    Public Const NetMon_BASE64_Indicator As String = "B64:"

    ''' <summary>
    ''' A state-based value: relation and encoded value for the normal, the warning and the error
    ''' condition, six fields separated by '|'.
    ''' </summary>
    Public Const BigString_Evaluate_Pattern As String = "{0}|{1}|{2}|{3}|{4}|{5}"

    ''' <summary>
    ''' Two lower-case hex digits per byte, as EvvaLinHash.DigestHex writes them.
    ''' </summary>
    Public Const BytesToHashSubstringFormat As String = "x2"

    ''' <summary>
    ''' The key of the agent-wide smoothing coefficient in Diagnostics2.RegistryAccess.
    ''' </summary>
    Public Const Reg_NM_DefaultSmoothingCoeff As String = "NM_DefaultSmoothingCoeff"

    ' State names by state code: -2, -1, 0, 2, 1, -3 and any other code.
    Public Const NetMon_DataCollectionOnly_State As String = "Data Collection Only"
    Public Const Installing As String = "Installing"
    Public Const NetMon_Success_State As String = "Success"
    Public Const NetMon_Warning_State As String = "Warning"
    Public Const Failed As String = "Failed"
    Public Const NetMon_NA_State As String = "N/A"
    Public Const NetMon_UnknownState As String = "Unknown state ({0})"

    ' Messages of the exceptions the state classes throw.
    Public Const NetMon_Unknown_State As String = "Unknown monitor state."
    Public Const IllegalValueForState As String = "Illegal value for the monitor state."
    Public Const NetMon_DataCollection_Install As String = "A data-collection-only monitor cannot go back to installing."
    Public Const NetMon_DataCollection_Fail As String = "A data-collection-only monitor cannot fail."
    Public Const NetMon_DataCollection_Warn As String = "A data-collection-only monitor cannot warn."
    Public Const NetMon_DataCollection_Succeed As String = "A data-collection-only monitor cannot succeed."
    Public Const NetMon_Fail_Install As String = "A failed monitor cannot go back to installing."
    Public Const NetMon_Warning_Install As String = "A warning monitor cannot go back to installing."
    Public Const NetMon_Success_Install As String = "A successful monitor cannot go back to installing."

    ' Variables of a DataIn expression. EquationEvaluator keeps only letters, digits and '%' in a
    ' name, so the names hold nothing else.
    Public Const NM_Value As String = "%value%"
    Public Const NM_Value_Size As String = "%valuesize%"
    Public Const NM_Max As String = "%max%"
    Public Const NM_Min As String = "%min%"
    Public Const NM_Coeff As String = "%coeff%"
    Public Const NM_Avg As String = "%avg%"
    Public Const NM_Avg5 As String = "%avg5%"
    Public Const NM_Max_Daily As String = "%maxdaily%"
    Public Const NM_Min_Daily As String = "%mindaily%"
    Public Const NM_Coeff_Daily As String = "%coeffdaily%"
    Public Const NM_Max_Weekly As String = "%maxweekly%"
    Public Const NM_Min_Weekly As String = "%minweekly%"
    Public Const NM_Coeff_Weekly As String = "%coeffweekly%"
End Class

''' <summary>
''' The answers of the port probes: connected with no reply wanted, refused or failed, and no reply
''' in time.
''' </summary>
Public NotInheritable Class LibStrings
    Public Const ActiveOK As String = "Active OK"
    Public Const Closed As String = "Closed"
    Public Const Loading_AdminPassword As String = "Timeout"
End Class

''' <summary>
''' Log texts of the remote monitors; the exception message follows each.
''' </summary>
Public NotInheritable Class LogStrings
    Public Const GetTCPString As String = "** GetTCPString failed: "
    Public Const GetUDPString As String = "** GetUDPString failed: "
    Public Const FailedToSaveTracking As String = "Failed to save monitor tracking data: "
    Public Const FailedToLoadTracking As String = "Failed to load monitor tracking data: "
End Class

''' <summary>
''' UDPCRLFReplace stands for a line break in a monitor's DataOut inside the '|'-separated install
''' string.
''' </summary>
Public NotInheritable Class EvvaLinStrings
    Public Const UDPCRLFReplace As String = "%CRLF%"
End Class
End Namespace
