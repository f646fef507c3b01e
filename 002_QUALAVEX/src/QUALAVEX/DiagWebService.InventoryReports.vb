' Builds the HTML fragments that report the software, services, scan filter, devices and networks,
' and settings of a host, each as a standalone string. The collection-based builders ask a store
' to fill a NameValueCollection, while the software and services builders load model lists from a
' repository and serialize them to JSON. A successful section opens with HTML_HORZLINE, appends
' property lines through GetPropertyLine, and ends with HTML_LISTCLOSE. A failed lookup or an
' empty list produces only the GetItemNotActivatedLine output. Nothing is shared between calls:
' every builder owns its StringBuilder, and the Base64 flag switches each one to a raw or
' encrypted output path.
Imports GALRIZO.System.Wrappers
Imports System.Globalization
Imports System.Linq
Imports System.Web
Imports System.Web.Services
Imports QUALAVEX.Helpers
Imports QUALAVEX.Repositories.InventoryRepo

Namespace QUALAVEX
Partial Class DiagWebService

#Region "Software"

#Region "Subroutines"

    ''' <summary>
    ''' Builds the HTML report for a customized report of Installed Software on a hosts.
    ''' </summary>
    ''' <returns>
    ''' Value <c>string</c> containing the HTML formatted report.
    ''' </returns>
    Private Function GetSoftwareLtr(Optional ByVal Base64 As Boolean = False) As String
        ' The section is built in one pass: a separator, the lines chosen from the data, then a
        ' closing tag, or a single not-activated line when the store reports no data.
        Dim sb As New System.Text.StringBuilder
        Dim data As New Collections.Specialized.NameValueCollection
        ' GetReportData fills data and returns False when there is no report, and only then is the
        ' not-activated line used.
        Dim result As Boolean = DataStore.GetReportData("software", False, data)

        If result Then
            sb.AppendLine(HTML_HORZLINE)
            If Base64 Then
                ' With Base64 set, every key/value pair is written in collection order with only
                ' URL decoding, so the decryption and filtering in the other branch are skipped.
                For i As Integer = 0 To data.Count - 1
                    sb.AppendLine(
                        GetPropertyLine(data.Keys(i),
                            HttpUtility.UrlDecode(data.Item(i)), True, True))
                Next
            Else
                ' CInt throws on a non-numeric filesystype value; HasValue guards only against a
                ' missing value.
                If HasValue(data.Item("filesystype")) AndAlso CInt(data.Item("filesystype")) = 2 Then
                    ' add fields to output for wmi scanning
                    If HasValue(data.Item("wmis")) Then
                        sb.AppendLine(GetPropertyLine("WMIFilter", HttpUtility.HtmlEncode(Utilities.StringCipher.Decrypt(data.Item("wmis"))), True, True))
                    End If
                End If
                If HasValue(data.Item("scripttype")) AndAlso CInt(data.Item("scripttype")) = 2 Then
                    ' add fields to output for script scanning
                    If HasValue(data.Item("script")) AndAlso data.Item("script").Trim <> "" Then
                        ' The stored script is decrypted with StringCipher and then HTML-encoded
                        ' before display, in the same way as the WMI filter above.
                        sb.AppendLine(GetPropertyLine("Script", HttpUtility.HtmlEncode(Utilities.StringCipher.Decrypt(data.Item("script"))), True, True))
                    Else
                        ' A script value that is present but only whitespace falls here as well,
                        ' so the report shows "NA" rather than an empty property.
                        sb.AppendLine(GetPropertyLine("Script", "NA", True, False))
                    End If
                End If
            End If
            ' Close up the section
            sb.AppendLine(HTML_LISTCLOSE)
        Else
            ' Not activated
            sb.AppendLine(GetItemNotActivatedLine("software", True))
        End If

        Return sb.ToString
    End Function
    ''' <summary>
    ''' Builds the HTML report for the Services on a hosts.
    ''' </summary>
    ''' <returns>
    ''' Value <c>string</c> containing the HTML formatted report.
    ''' </returns>
    Private Function GetSoftwareSDS(Optional ByVal Base64 As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        ' Services come from the account info file instead of a collection store, so the
        ' not-activated fallback depends on the list being Nothing or empty.
        Dim softwareRepo As New ServicesRepository(DataFiles.AccountInfoFile)
        Dim softwares As IEnumerable(Of QUALAVEX.Classes.Models.Inventory.ServiceData) = softwareRepo.GetServices()

        If softwares IsNot Nothing AndAlso softwares.Any Then
            sb.AppendLine(HTML_HORZLINE)
            Dim json As New JsonSerializer
            ' Both branches serialize the whole service list to one JSON string. Base64 only
            ' decides whether that JSON is encrypted with StringCipher before HTML encoding.
            If Base64 Then
                ' return base64 encoded json
                sb.AppendLine(GetPropertyLine("Services", HttpUtility.HtmlEncode(QUALAVEX.Utilities.StringCipher.Encrypt(json.GetJson(softwares))), True, True))
            Else
                sb.AppendLine(GetPropertyLine("Services", HttpUtility.HtmlEncode(json.GetJson(softwares)), True, True))
            End If
            ' Close up the section
            sb.AppendLine(HTML_LISTCLOSE)
        Else
            ' Not activated
            sb.AppendLine(GetItemNotActivatedLine("software", True))
        End If

        Return sb.ToString
    End Function


#End Region

#End Region

    ''' <summary>
    ''' Builds the HTML report for the scan filter.
    ''' </summary>
    ''' <returns>
    ''' Value <c>string</c> containing the HTML formatted report.
    ''' </returns>
    Private Function GetScanFilterReport(Optional ByVal Base64 As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        Dim data As New Collections.Specialized.NameValueCollection
        ' The store is the only input, and a False result selects the "inventory" not-activated
        ' line below.
        Dim result As Boolean = ScanFilterStore.GetReportData(False, data)

        If result Then
            sb.AppendLine(HTML_HORZLINE)
            If Base64 Then
                For i As Integer = 0 To data.Count - 1
                    sb.AppendLine(
                        GetPropertyLine(data.Keys(i),
                            HttpUtility.UrlDecode(data.Item(i)), True, True))
                Next
            Else
                ' The decrypted scan filter is shown only when scantype parses to 2 and a filter
                ' is stored. Otherwise the section has the separator and closing tag with nothing
                ' between them.
                If HasValue(data.Item("scantype")) AndAlso CInt(data.Item("scantype")) = 2 Then
                    ' add the filter to output
                    If HasValue(data.Item("scanfilter")) Then
                        sb.AppendLine(GetPropertyLine("Scan Filter", HttpUtility.HtmlEncode(Utilities.StringCipher.Decrypt(data.Item("scanfilter"))), True, True))
                    End If
                End If
            End If
            ' Close up the section
            sb.AppendLine(HTML_LISTCLOSE)
        Else
            ' Not activated
            sb.AppendLine(GetItemNotActivatedLine("inventory", True))
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the HTML report for the devices and networks on a host.
    ''' </summary>
    ''' <returns>
    ''' Value <c>string</c> containing the HTML formatted report.
    ''' </returns>
    Private Function GetDevicesReport(Optional ByVal Base64 As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        Dim data As New Collections.Specialized.NameValueCollection
        ' GetDevicesReportData returns devices and networks in one flat collection, keyed by a
        ' name prefix plus a 1-based index.
        Dim result As Boolean = InventoryStore.GetDevicesReportData(False, data)

        If result Then
            sb.AppendLine(HTML_HORZLINE)
            If Base64 Then
                For i As Integer = 0 To data.Count - 1
                    sb.AppendLine(
                        GetPropertyLine(data.Keys(i),
                            HttpUtility.UrlDecode(data.Item(i)), True, True))
                Next
            Else
                ' Device keys are numbered from 1, so the loop reads devicename1, devicename2 and
                ' so on.
                Dim index As Integer = 1
                sb.AppendLine(GetHeaderLine("Devices", 2))
                ' The loop stops at the first missing index. With devicename1, devicename2 and
                ' devicename4 present, only the first two devices are listed.
                While HasValue(data.Item("devicename" & index))
                    sb.AppendLine(GetHeaderLine(HttpUtility.HtmlEncode(String.Format("{0}", data.Item("devicename" & index))), 2))
                    If HasValue(data.Item("devicetype" & index)) Then
                        sb.AppendLine(GetPropertyLine("Type", HttpUtility.HtmlEncode(data.Item("devicetype" & index)), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Type", "Unknown", True, False))
                    End If
                    If HasValue(data.Item("devicestate" & index)) Then
                        sb.AppendLine(GetPropertyLine("State", HttpUtility.HtmlEncode(data.Item("devicestate" & index)), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("State", "N/A", True, False))
                    End If
                    If HasValue(data.Item("deviceversion" & index)) Then
                        sb.AppendLine(GetPropertyLine("Version", HttpUtility.HtmlEncode(data.Item("deviceversion" & index)), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Version", "Unknown", True, False))
                    End If
                    Dim size As Long
                    ' size is reused for memory and disk. Each TryParse overwrites it, and a
                    ' failed parse takes the "Unknown" branch, so a stale value is never printed.
                    If HasValue(data.Item("devicememory" & index)) AndAlso Long.TryParse(data.Item("devicememory" & index), size) Then
                        ' The stored figure is scaled by 1048576 (1024 × 1024) before FormatBytes,
                        ' so a stored 512 is formatted from 536870912 bytes.
                        sb.AppendLine(GetPropertyLine("Memory", FormatBytes(size * 1048576L), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Memory", "Unknown", True, False))
                    End If
                    If HasValue(data.Item("devicedisk" & index)) AndAlso Long.TryParse(data.Item("devicedisk" & index), size) Then
                        sb.AppendLine(GetPropertyLine("Disk", FormatBytes(size * 1048576L), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Disk", "Unknown", True, False))
                    End If
                    If HasValue(data.Item("devicepath" & index)) Then
                        sb.AppendLine(GetPropertyLine("Path", HttpUtility.HtmlEncode(HttpUtility.UrlDecode(data.Item("devicepath" & index))), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Path", "N/A", True, False))
                    End If
                    If HasValue(data.Item("deviceid" & index)) Then
                        sb.AppendLine(GetPropertyLine("ID", HttpUtility.HtmlEncode(data.Item("deviceid" & index)), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("ID", "None", True, False))
                    End If
                    If HasValue(data.Item("deviceenabled" & index)) Then
                        ' CBool accepts "True"/"False" or numeric text and throws on anything
                        ' else. CStr then prints the result as "True" or "False".
                        sb.AppendLine(GetPropertyLine("Enabled", CStr(CBool(data.Item("deviceenabled" & index))), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Enabled", "None", True, False))
                    End If
                    If HasValue(data.Item("devicerunning" & index)) Then
                        sb.AppendLine(GetPropertyLine("Running", CStr(CBool(data.Item("devicerunning" & index))), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Running", "None", True, False))
                    End If
                    index += 1
                End While

                ' The index is reset because the network keys start again at 1, independently of
                ' how many devices were read.
                index = 1
                sb.AppendLine(GetHeaderLine("Networks", 2))
                ' The same stop-at-first-gap rule applies to networkname keys. Network type and
                ' address are URL-decoded before HTML encoding, unlike most device fields.
                While HasValue(data.Item("networkname" & index))
                    sb.AppendLine(GetHeaderLine(HttpUtility.HtmlEncode(String.Format("{0}", data.Item("networkname" & index))), 2))
                    If HasValue(data.Item("networktype" & index)) Then
                        sb.AppendLine(GetPropertyLine("Network Type", HttpUtility.HtmlEncode(HttpUtility.UrlDecode(data.Item("networktype" & index))), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Network Type", "Unknown", True, False))
                    End If
                    If HasValue(data.Item("networkaddress" & index)) Then
                        sb.AppendLine(GetPropertyLine("Address", HttpUtility.HtmlEncode(HttpUtility.UrlDecode(data.Item("networkaddress" & index))), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Address", "Unknown", True, False))
                    End If
                    index += 1
                End While
            End If
            ' Close up the section
            sb.AppendLine(HTML_LISTCLOSE)
        Else
            ' Not activated
            sb.AppendLine(GetItemNotActivatedLine("inventory", True))
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the data report for installed software.
    ''' </summary>
    ''' <returns>
    ''' Value <c>string</c> containing report data.
    ''' </returns>
    Private Function GetSoftwareTxt(Optional ByVal Base64 As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        ' The software list is read from three data files. The numeric argument is passed as it
        ' stands.
        Dim repository As New SoftwareRepository(DataFiles.AccountInfoFile, DataFiles.ComputerInfoFile, DataFiles.AppSettingsFile, 1)
        Dim capabilities As IEnumerable(Of QUALAVEX.Classes.Models.Inventory.SoftwareData) = repository.GetInstalledSoftware()

        ' Nothing or an empty list both produce the "software" not-activated line. JSON is only
        ' built when at least one item exists.
        If capabilities IsNot Nothing AndAlso capabilities.Any Then
            sb.AppendLine(HTML_HORZLINE)
            Dim json As New JsonSerializer
            ' The JSON path matches GetSoftwareSDS: Base64 encrypts the serialized list with
            ' StringCipher, and otherwise the plain JSON is HTML-encoded.
            If Base64 Then
                ' return base64 encoded json
                sb.AppendLine(GetPropertyLine("Installed Software", HttpUtility.HtmlEncode(QUALAVEX.Utilities.StringCipher.Encrypt(json.GetJson(capabilities))), True, True))
            Else
                sb.AppendLine(GetPropertyLine("Installed Software", HttpUtility.HtmlEncode(json.GetJson(capabilities)), True, True))
            End If
            ' Close up the section
            sb.AppendLine(HTML_LISTCLOSE)
        Else
            ' Not activated
            sb.AppendLine(GetItemNotActivatedLine("software", True))
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the HTML report for the settings of a host.
    ''' </summary>
    ''' <returns>
    ''' Value <c>string</c> containing the HTML formatted report.
    ''' </returns>
    Private Function GetSettingsReport(Optional ByVal Base64 As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        Dim data As New Collections.Specialized.NameValueCollection
        ' Settings use their own store call. A False result selects the "settings" not-activated
        ' line.
        Dim result As Boolean = InventoryStore.GetSettingsReportData(False, data)

        If result Then
            sb.AppendLine(HTML_HORZLINE)
            If Base64 Then
                For i As Integer = 0 To data.Count - 1
                    sb.AppendLine(
                        GetPropertyLine(data.Keys(i),
                            HttpUtility.UrlDecode(data.Item(i)), True, True))
                Next
            Else
                ' items is cleared before the drives block and again before the folders block, so
                ' one list serves both splits.
                Dim items As New List(Of String)
                If data.Item("notes") IsNot Nothing AndAlso HttpUtility.UrlDecode(data.Item("notes")).Trim <> "" Then
                    sb.AppendLine(GetPropertyLine("Notes", HttpUtility.HtmlEncode(HttpUtility.UrlDecode(data.Item("notes"))), True, False))
                End If
                ' Only an exact "0" gives "Default". Any other value, and a missing mode, is
                ' reported as "Custom".
                If HasValue(data.Item("mode")) AndAlso data.Item("mode") = "0" Then
                    sb.AppendLine(GetPropertyLine("Mode", "Default", True, False))
                Else
                    sb.AppendLine(GetPropertyLine("Mode", "Custom", True, False))
                End If
                If data.Item("drives") IsNot Nothing AndAlso HttpUtility.UrlDecode(data.Item("drives")).Trim <> "" Then
                    items.Clear()
                    ' Drive entries are colon-separated "letter,flag" pairs. For example,
                    ' "C,True:D,False:" trims to "C,True:D,False" and prints "C (selected)" then
                    ' "D".
                    If HttpUtility.UrlDecode(data.Item("drives")).Trim(":"c).Length > 0 Then
                        sb.Append("Drives: ")
                        items.AddRange(HttpUtility.UrlDecode(data.Item("drives")).Trim(":"c).Split(":"c))
                        For Each drive As String In items
                            ' Each entry must contain a comma and a CBool-convertible second part.
                            ' Otherwise the index or the conversion throws.
                            sb.AppendLine(String.Format("{0}{1}{2}", HttpUtility.HtmlEncode(drive.Split(","c)(0)), If(CBool(drive.Split(","c)(1)), " (selected)", ""), GetLineBreak(1)))
                        Next
                    End If
                End If
                If HasValue(data.Item("folders")) Then
                    items.Clear()
                    sb.Append("<p>Folders: ")
                    ' A folders value made only of colons trims to nothing and prints "(none)".
                    ' Otherwise each folder is HTML-encoded on its own line before the trailing
                    ' suffix is cut.
                    If HttpUtility.UrlDecode(data.Item("folders")).Trim(":"c).Length > 0 Then
                        items.AddRange(HttpUtility.UrlDecode(data.Item("folders")).Trim(":"c).Split(":"c))
                        For Each folder As String In items
                            sb.AppendLine(HttpUtility.HtmlEncode(folder) & GetLineBreak(1) & " ")
                        Next
                        ' The characters cut here must equal what the loop appends after the
                        ' last folder: the GetLineBreak(1) text, the trailing space and the
                        ' AppendLine newline. If that suffix changes, this count must change with
                        ' it.
                        Dim folderSuffixLength As Integer = GetLineBreak(1).Length + 1 + Environment.NewLine.Length
                        sb.Remove(sb.Length - folderSuffixLength, folderSuffixLength)
                    Else
                        sb.Append("(none)")
                    End If
                    sb.AppendLine("</p>")
                End If
                If HasValue(data.Item("level")) Then
                    ' A level of "-1" is shown as "Not set", and any other text is shown
                    ' HTML-encoded as it is.
                    sb.AppendLine(GetPropertyLine("Level", If(data.Item("level") = "-1", "Not set", HttpUtility.HtmlEncode(data.Item("level"))), True, False))
                End If
                If HasValue(data.Item("lastrun")) Then
                    ' A lastrun of "-1" prints "None". Any other value goes through
                    ' DateTime.Parse, which throws on unparsable text, unlike the TryParse used
                    ' for lastupdate.
                    sb.AppendLine(GetPropertyLine("Last Run", If(data.Item("lastrun") = "-1", "None", DateTime.Parse(data.Item("lastrun")).ToString()), True, False))
                End If
                If HasValue(data.Item("active")) Then
                    ' CInt must succeed here. Any positive number counts as active, and zero or a
                    ' negative number counts as inactive.
                    sb.AppendLine(GetPropertyLine("Status", If(CInt(data.Item("active")) > 0, "Active", "Inactive"), True, False))
                End If
                If HasValue(data.Item("lastupdate")) Then
                    Dim lastUpdate As DateTime
                    ' An unparsable lastupdate is shown as "Never" instead of throwing. A parsed
                    ' value uses the short "g" pattern of the current culture.
                    If DateTime.TryParse(HttpUtility.UrlDecode(data.Item("lastupdate")), lastUpdate) Then
                        sb.AppendLine(GetPropertyLine("Last Update", lastUpdate.ToString("g", CultureInfo.CurrentCulture), True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Last Update", "Never", True, False))
                    End If
                End If
                If HasValue(data.Item("includes")) Then
                    ' Edge commas are trimmed and the rest are spaced, so ",a,b," becomes "a, b".
                    ' A result that is only whitespace prints "None".
                    Dim includes As String = HttpUtility.UrlDecode(data.Item("includes")).Trim(","c).Replace(",", ", ")
                    sb.AppendLine(GetPropertyLine("Includes", If(includes.Trim <> "", HttpUtility.HtmlEncode(includes), "None"), True, True))
                End If
                If HasValue(data.Item("excludes")) Then
                    sb.AppendLine(GetPropertyLine("Excludes", HttpUtility.HtmlEncode(HttpUtility.UrlDecode(data.Item("excludes")).Trim(","c).Replace(",", ", ")), True, False))
                End If
                If data.Item("maxsize") IsNot Nothing AndAlso HttpUtility.UrlDecode(data.Item("maxsize")).Trim <> "" Then
                    ' The "0" check compares the raw value, not the URL-decoded one. Any other
                    ' value must convert with CLng before FormatBytes.
                    If data.Item("maxsize") = "0" Then
                        sb.AppendLine(GetPropertyLine("Maximum Size", "None", True, False))
                    Else
                        sb.AppendLine(GetPropertyLine("Maximum Size", FormatBytes(CLng(data.Item("maxsize"))), True, False))
                    End If
                End If
                If HasValue(data.Item("options")) Then
                    Dim options As New Dictionary(Of String, String)
                    ' Options are pipe-separated "key,value" pairs. For "a,x|b,y" the keys are a
                    ' and b, and only the values x and y are printed.
                    Dim pairs As String() = HttpUtility.UrlDecode(data.Item("options")).Split("|"c)
                    For Each pair As String In pairs
                        If pair.IndexOf(","c) > -1 Then
                            ' Only the first two comma parts are kept, so "a,x,z" stores key a
                            ' with value x. A repeated key makes Dictionary.Add throw.
                            options.Add(pair.Split(","c)(0), pair.Split(","c)(1))
                        End If
                    Next
                    sb.Append("<p>Options: ")
                    ' With no valid pairs, "<p>Options: " is left without its closing tag, and the
                    ' selected option is not looked up.
                    If options.Count > 0 Then
                        For Each value As String In options.Values
                            sb.AppendLine(HttpUtility.HtmlEncode(value) & GetLineBreak(1))
                        Next
                        ' The characters cut here are tied to the suffix the loop appends after
                        ' the last value, the GetLineBreak(1) text plus the AppendLine newline. If
                        ' either part changes, this count must change too.
                        Dim optionSuffixLength As Integer = GetLineBreak(1).Length + Environment.NewLine.Length
                        sb.Remove(sb.Length - optionSuffixLength, optionSuffixLength)
                        sb.AppendLine("</p>")
                        ' The selected option is matched against the keys after URL decoding, and
                        ' the report prints the mapped value rather than the key.
                        If HasValue(data.Item("selectedoption")) AndAlso options.ContainsKey(HttpUtility.UrlDecode(data.Item("selectedoption"))) Then
                            sb.AppendLine(GetPropertyLine("Selected Option", HttpUtility.HtmlEncode(options(HttpUtility.UrlDecode(data.Item("selectedoption")))), True, False))
                        End If
                    End If
                End If
                ' The schedule is printed only when all five parts are present. One missing part
                ' drops the whole line.
                If HasValue(data.Item("frequency")) AndAlso HasValue(data.Item("minute")) AndAlso HasValue(data.Item("second")) AndAlso HasValue(data.Item("hour")) AndAlso HasValue(data.Item("day")) Then
                    ' Format slot {1} comes first, so the output reads frequency, a line break,
                    ' then "day hour:minute:second". For example, "Daily", "Mon", 3, 0, 0 gives
                    ' Daily + break + "Mon 3:0:0".
                    Dim schedule As String = String.Format("{1}{0}{2} {3}:{4}:{5}", GetLineBreak(1), HttpUtility.HtmlEncode(data.Item("frequency")), HttpUtility.HtmlEncode(data.Item("day")), HttpUtility.HtmlEncode(data.Item("hour")), HttpUtility.HtmlEncode(data.Item("minute")), HttpUtility.HtmlEncode(data.Item("second")))
                    sb.AppendLine(GetPropertyLine("Schedule", schedule, True, False))
                End If
                If HasValue(data.Item("ignored")) Then
                    Dim ignored As String = HttpUtility.UrlDecode(data.Item("ignored")).Trim(","c).Replace(",", ", ")
                    sb.AppendLine(GetPropertyLine("Ignored", If(ignored.Trim <> "", HttpUtility.HtmlEncode(ignored), "Nothing ignored"), True, False))
                End If
                If HasValue(data.Item("flags")) Then
                    ' Each listed flag is a bitwise test. A value of 18 (16 + 2) marks "Flag 2"
                    ' and "Flag 16" with "[x] ".
                    Dim flags As Integer = CInt(data.Item("flags"))
                    sb.Append("<p>Flags: ")
                    ' Each flag line except the last ends with a line break, so the closing "</p>"
                    ' follows "Flag 64" directly.
                    sb.AppendFormat("{0}Flag 2{1}", If((flags And 2) <> 0, "[x] ", ""), GetLineBreak(1))
                    sb.AppendFormat("{0}Flag 4{1}", If((flags And 4) <> 0, "[x] ", ""), GetLineBreak(1))
                    sb.AppendFormat("{0}Flag 16{1}", If((flags And 16) <> 0, "[x] ", ""), GetLineBreak(1))
                    sb.AppendFormat("{0}Flag 32{1}", If((flags And 32) <> 0, "[x] ", ""), GetLineBreak(1))
                    sb.AppendFormat("{0}Flag 64", If((flags And 64) <> 0, "[x] ", ""))
                    sb.AppendLine("</p>")
                End If
                If HasValue(data.Item("timezone")) Then
                    ' The offset must convert with CDbl. Underscores in the returned name become
                    ' spaces, and the offset and name are HTML-encoded together.
                    sb.AppendLine(GetPropertyLine("Time Zone", HttpUtility.HtmlEncode(data.Item("timezone") & " " & MeldeLix.Constants.modEnums.TimeZones.GetTimezoneName(CDbl(data.Item("timezone"))).Replace("_", " ")), True, False))
                End If
                If HasValue(data.Item("server")) Then
                    ' A decoded value of exactly "default" is replaced by "Default Server", and
                    ' any other server is HTML-encoded.
                    sb.AppendLine(GetPropertyLine("Server", If(HttpUtility.UrlDecode(data.Item("server")) = "default", "Default Server", HttpUtility.HtmlEncode(HttpUtility.UrlDecode(data.Item("server")))), True, False))
                End If
            End If
            ' Close up the section
            sb.AppendLine(HTML_LISTCLOSE)
        Else
            ' Not activated
            sb.AppendLine(GetItemNotActivatedLine("settings", True))
        End If

        ' Every path returns a complete fragment, either the bracketed section or the single
        ' not-activated line.
        Return sb.ToString
    End Function
End Class
End Namespace
