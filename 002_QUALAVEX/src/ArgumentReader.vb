Option Explicit On
Imports System.Text
Imports System.IO

Friend Module ArgumentReader

    ''' <summary>
    ''' Simple dump of an array's members to a string, elements separated by the given separator. Null elements can be distinguished from empty elements.
    ''' </summary>
    ''' <param name="array">The array to dump (one-dimensional)</param>
    ''' <param name="distinguish_null">If true, elements with null values are represented by a marker (thereby distinguishing them from empty elements (""))</param>
    ''' <param name="separator">The text placed between elements, default ", "</param>
    ''' <returns>A human-readable representation of the given array</returns>
    Public Function JoinArray(array As Array, Optional distinguish_null As Boolean = False, Optional separator As String = ", ") As String
        Dim sb As New System.Text.StringBuilder

        For idx As Integer = 0 To array.Length - 1
            If array(idx) IsNot Nothing Then
                sb.Append(array(idx).ToString())
            Else
                If distinguish_null Then
                    sb.Append(StringTable.GetString(97565))
                Else
                    sb.Append(StringTable.GetString(97538))
                End If
            End If
            sb.Append(separator)
        Next
        ' Every element is followed by the separator, so the trailing one is cut off. For example,
        ' {1, 2} becomes "1, 2, " and then "1, 2". An empty array gives an empty string.
        If array.Length > 0 Then sb.Remove(sb.Length - Len(separator), Len(separator))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Test if a file exists in the base path, or in the path relative to the assembly if base path not provided
    ''' </summary>
    ''' <param name="Filename">The filename and extension</param>
    ''' <param name="PathRelativeToBase">An optional parameter for a path relative to the basepath (without a slash at the beginning)</param>
    ''' <returns>True if file exists or a matching settings key exists, false if not</returns>
    Public Function ConfigFileExists(Filename As String, Optional PathRelativeToBase As String = "") As Boolean
        Dim rp As String = String.Empty

        If Filename.ToUpperInvariant.StartsWith(StringTable.GetString(97594)) Then
            ' The matched prefix is removed by a fixed length of three characters, so both the
            ' path and the settings key use the rest of the name.
            Filename = Filename.Substring(3)
        End If

        Dim BasePath As String = QUALAVEX.Settings.BasePath.Trim
        If String.IsNullOrEmpty(BasePath) Then
            ' An empty configured base path falls back to the folder of the running assembly.
            BasePath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        End If

        'create our filename 
        rp = SystemTasks.ExpandEvvaLinPath(String.Format(StringTable.GetString(97598), BasePath, Filename, PathRelativeToBase))
        ' A matching settings key counts as existing even when no file is on disk. The key is
        ' built from the lower-case file name.
        If Diagnostics2.CustomSettings.SafeCheckKey(String.Format(StringTable.GetString(97589), Filename.ToLowerInvariant)) Then Return True

        Return File.Exists(rp)
    End Function

    ''' <summary>
    ''' Read first line of text file
    ''' </summary>
    ''' <param name="Filename">The filename and extension</param>
    ''' <param name="PathRelativeToBase">An optional parameter for a path relative to the basepath (without a slash at the beginning)</param>
    ''' <param name="isSetting">True to fall back to the settings when the text file exists but its first line is empty</param>
    ''' <param name="checkCaseSettings">True by default, meaning to look for the key with the same case in the settings; False to look up the lower-case key without regard to case</param>
    ''' <param name="manageError">True by default, meaning a settings read exception is logged and passed on. False to log it and continue.</param>
    ''' <returns>First line of text file, else the settings value when the file doesn't exist.</returns>
    Public Function ReadConfigValue(Filename As String, Optional PathRelativeToBase As String = "", Optional isSetting As Boolean = False, Optional checkCaseSettings As Boolean = True, Optional manageError As Boolean = True) As String
        Dim rp As String = String.Empty

        Dim relFile As String = String.Empty

        If Filename.ToUpperInvariant.StartsWith(StringTable.GetString(97580)) Then
            Filename = Filename.Substring(3)
        End If

        Dim BasePath As String = QUALAVEX.Settings.BasePath.Trim
        If String.IsNullOrEmpty(BasePath) Then
            BasePath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        End If

        'create our filename 
        relFile = SystemTasks.ExpandEvvaLinPath(String.Format(StringTable.GetString(97598), BasePath, Filename, PathRelativeToBase))
        Dim rFileExists As Boolean = File.Exists(relFile)
        If rFileExists Then
            Try
                Using fsr As System.IO.StreamReader = File.OpenText(relFile)
                    rp = fsr.ReadLine()
                    fsr.Close()
                End Using
            Catch ex As Exception
                ' A failed read is traced and leaves rp empty, which the checks below treat like a
                ' blank first line.
                Diagnostics2.Tracer.WriteTraceException(ex, StringTable.GetString(97568), New Object() {Filename})
            End Try
        End If

        ' A non-blank first line always wins. A blank or missing line falls through to settings
        ' only when isSetting is true.
        If rFileExists AndAlso Not String.IsNullOrWhiteSpace(rp) Then GoTo bail
        If rFileExists AndAlso Not isSetting Then GoTo bail

        Try
            If checkCaseSettings Then
                rp = Diagnostics2.CustomSettings.SafeGetValue(String.Format(StringTable.GetString(97589), Filename))
            Else
                ' This lookup ignores case, so the key is built from the lower-case file name.
                rp = Diagnostics2.CustomSettings.SafeGetValueNoCase(String.Format(StringTable.GetString(97589), Filename.ToLowerInvariant))
            End If
        Catch ex As Exception
            Diagnostics2.Tracer.WriteTraceException(ex, StringTable.GetString(97664), New Object() {Filename})
            ' Only with manageError is the exception raised again. Otherwise rp keeps the value it
            ' held before the lookup.
            If manageError Then
                Throw ex
            End If
        End Try

bail:
        Return rp
    End Function

End Module
