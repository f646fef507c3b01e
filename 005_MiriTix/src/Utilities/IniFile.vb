Namespace Utilities
''' <summary>
''' Reads and writes one INI file. Section and key names match without regard to case. Each call
''' reads the file afresh, and each write saves it at once.
''' </summary>
Public Class IniFile
    Private ReadOnly _path As String

    Public Sub New(path As String)
        _path = path
    End Sub

    ''' <summary>
    ''' Returns defaultValue when the file, the section or the key is missing. The value is
    ''' everything after the first "=", trimmed.
    ''' </summary>
    Public Function GetString(section As String, key As String, defaultValue As String) As String
        Dim lines = ReadLines()
        Dim index = FindKey(lines, FindSection(lines, section), key)
        If index < 0 Then Return defaultValue
        Return lines(index).Substring(lines(index).IndexOf("="c) + 1).Trim()
    End Function

    ''' <summary>
    ''' Replaces the key's line, or adds it at the end of its section. A missing section is added
    ''' at the end of the file, and a missing file is created.
    ''' </summary>
    Public Sub WriteString(section As String, key As String, value As String)
        Dim lines = ReadLines()
        Dim sectionIndex = FindSection(lines, section)
        Dim entry = key & "=" & value
        If sectionIndex < 0 Then
            lines.Add("[" & section & "]")
            lines.Add(entry)
        Else
            Dim index = FindKey(lines, sectionIndex, key)
            If index >= 0 Then
                lines(index) = entry
            Else
                ' Goes after the section's last non-blank line, before any blank lines that end it.
                index = sectionIndex + 1
                While index < lines.Count AndAlso Not IsSection(lines(index))
                    index += 1
                End While
                While index > sectionIndex + 1 AndAlso lines(index - 1).Trim() = ""
                    index -= 1
                End While
                lines.Insert(index, entry)
            End If
        End If
        IO.File.WriteAllLines(_path, lines)
    End Sub

    Private Function ReadLines() As List(Of String)
        If Not IO.File.Exists(_path) Then Return New List(Of String)
        Return New List(Of String)(IO.File.ReadAllLines(_path))
    End Function

    Private Shared Function IsSection(line As String) As Boolean
        Dim text = line.Trim()
        Return text.StartsWith("[") AndAlso text.EndsWith("]")
    End Function

    Private Shared Function FindSection(lines As List(Of String), section As String) As Integer
        For i = 0 To lines.Count - 1
            If IsSection(lines(i)) AndAlso String.Equals(lines(i).Trim().Trim("["c, "]"c).Trim(), section, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Looks from the section's header to the next header; -1 when not found.
    ''' </summary>
    Private Shared Function FindKey(lines As List(Of String), sectionIndex As Integer, key As String) As Integer
        If sectionIndex < 0 Then Return -1
        Dim i = sectionIndex + 1
        While i < lines.Count AndAlso Not IsSection(lines(i))
            Dim sign = lines(i).IndexOf("="c)
            If sign > 0 AndAlso String.Equals(lines(i).Substring(0, sign).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
            i += 1
        End While
        Return -1
    End Function
End Class
End Namespace
