Namespace QUALAVEX
''' <summary>
''' The page parts the diagnostic pages are built of. The pieces of the class name them three
''' ways; DiagWebService.ProbePages.vb's AppendPageHead, FormatHeading, AppendPageFoot, FormatLineBreaks, FormatPropertyLine and FormatMessageLine are the same parts as
''' createContentHead, PageStub, createContentFoot, GetLineBreak, GetPropertyLine and GetMessageLine.
''' </summary>
Partial Public Class DiagWebService
    ''' <summary>
    ''' A report section is a list: it opens under a line and closes with the list.
    ''' </summary>
    Private Const HTML_HORZLINE As String = "<hr /><ul>"
    Private Const HTML_LISTCLOSE As String = "</ul>"

    Private Enum FormatTimeFlags
        None = 0
        IncludeSeconds = 1
    End Enum

    ''' <summary>
    ''' Opens the page, titled with the current page's name; with autoRefresh it reloads every
    ''' 30 seconds.
    ''' </summary>
    Private Sub createContentHead(ByVal sb As Text.StringBuilder, ByVal autoRefresh As Boolean)
        sb.AppendFormat("<html><head><title>{0}</title>{1}</head><body>", If(navigationhome, pagetitle), If(autoRefresh, "<meta http-equiv=""refresh"" content=""30"" />", "")).AppendLine()
    End Sub

    Private Sub createContentFoot(ByVal sb As Text.StringBuilder)
        sb.AppendLine("</body></html>")
    End Sub

    ''' <summary>
    ''' A heading of the given level (1 the path, 2 the page, 3 a section, 4 a notice).
    ''' </summary>
    Private Function PageStub(ByVal text As String, ByVal level As Integer) As String
        Return String.Format("<h{0}>{1}</h{0}>", level, text)
    End Function

    Private Function GetHeaderLine(ByVal text As String, ByVal level As Integer) As String
        Return PageStub(text, level + 2)
    End Function

    Private Function CreateLink(ByVal text As String, ByVal url As String) As String
        Return String.Format("<a href=""{0}"">{1}</a>", url, text)
    End Function

    ''' <summary>
    ''' A table row of a name and its value; boldName makes the name a header cell, preformatted
    ''' keeps the value's own line breaks.
    ''' </summary>
    Private Function TableStubFormatted(ByVal name As String, ByVal value As String, ByVal boldName As Boolean, ByVal preformatted As Boolean) As String
        Return String.Format("<tr><{0}>{1}</{0}><td>{2}</td></tr>", If(boldName, "th", "td"), name, If(preformatted, "<pre>" & value & "</pre>", value))
    End Function

    ''' <summary>
    ''' A list item of a name and its value, as TableStubFormatted's row in a report section.
    ''' </summary>
    Private Function GetPropertyLine(ByVal name As String, ByVal value As String, ByVal boldName As Boolean, ByVal preformatted As Boolean) As String
        Return String.Format("<li>{0}: {1}</li>", If(boldName, "<b>" & name & "</b>", name), If(preformatted, "<pre>" & value & "</pre>", value))
    End Function

    Private Function GetMessageLine(ByVal text As String, ByVal isError As Boolean) As String
        Return String.Format("<p{0}>{1}</p>", If(isError, " style=""color:red""", ""), text)
    End Function

    Private Function GetItemNotActivatedLine(ByVal item As String, ByVal isError As Boolean) As String
        Return GetMessageLine("The " & item & " report is not activated.", isError)
    End Function

    Private Function GetLineBreak(ByVal count As Integer) As String
        Return String.Concat(Enumerable.Repeat("<br />", count))
    End Function

    Private Function HasValue(ByVal value As String) As Boolean
        Return Not String.IsNullOrEmpty(value)
    End Function

    ''' <summary>
    ''' A byte count in the largest unit that keeps it at 1 or more: 1536 gives "1.5 KB".
    ''' </summary>
    Private Function FormatBytes(ByVal bytes As Long) As String
        Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim size As Double = bytes
        Dim unit As Integer = 0
        While size >= 1024 AndAlso unit < units.Length - 1
            size /= 1024
            unit += 1
        End While
        Return size.ToString("0.#") & " " & units(unit)
    End Function

    Private Function FormatTraffic(ByVal traffic As Dictionary(Of Integer, Long), ByVal kind As Integer) As String
        Return FormatBytes(If(traffic IsNot Nothing AndAlso traffic.ContainsKey(kind), traffic(kind), 0))
    End Function

    Private Function FormatTime(ByVal span As TimeSpan, ByVal flags As FormatTimeFlags) As String
        Dim text As String = String.Format("{0} days {1} hours {2} minutes", span.Days, span.Hours, span.Minutes)
        Return If((flags And FormatTimeFlags.IncludeSeconds) <> 0, text & String.Format(" {0} seconds", span.Seconds), text)
    End Function

    Private Sub AppendPageHead(ByVal sb As Text.StringBuilder, ByVal autoRefresh As Boolean)
        createContentHead(sb, autoRefresh)
    End Sub

    Private Sub AppendPageFoot(ByVal sb As Text.StringBuilder)
        createContentFoot(sb)
    End Sub

    Private Function FormatHeading(ByVal text As String, ByVal level As Integer) As String
        Return PageStub(text, level)
    End Function

    Private Function FormatLineBreaks(ByVal count As Integer) As String
        Return GetLineBreak(count)
    End Function

    Private Function FormatPropertyLine(ByVal name As String, ByVal value As String, ByVal boldName As Boolean, ByVal preformatted As Boolean) As String
        Return GetPropertyLine(name, value, boldName, preformatted)
    End Function

    Private Function FormatMessageLine(ByVal text As String, ByVal isError As Boolean) As String
        Return GetMessageLine(text, isError)
    End Function
End Class
End Namespace
