''' <summary>
''' Checks that the System Up Time performance counter can be read, leaving a marker file under the
''' Windows qualavex folder only while that check runs.
''' </summary>
Module Module1

    Sub Main()

        Dim i As String = 0
        ' Create overwrites any existing marker and throws if the qualavex folder does not exist.
        Dim strFile As System.IO.FileStream = System.IO.File.Create(System.Environment.ExpandEnvironmentVariables("%windir%\qualavex\noperf"))
        strFile.WriteByte(&H59)
        strFile.Close()
        ' Checking the category and counter first lets the program skip the read instead of
        ' throwing when the counter is not registered.
        If System.Diagnostics.PerformanceCounterCategory.Exists("System") Then
            If System.Diagnostics.PerformanceCounterCategory.CounterExists("System Up Time", "System") Then
                Dim cp As System.Diagnostics.PerformanceCounter = New System.Diagnostics.PerformanceCounter("System", "System Up Time")
                ' The sampled value is discarded.
                cp.NextValue()
                cp.Close()
                cp.Dispose()
                cp = Nothing
            End If
        End If
        System.IO.File.Delete(System.Environment.ExpandEnvironmentVariables("%windir%\qualavex\noperf"))
    End Sub

End Module
