' Keeps string settings in a private Dictionary, with lock-guarded lookups that can coerce values
' to Boolean or Integer. SerializeEncrypted and DeserializeEncrypted pair up to turn the whole
' dictionary into one encrypted text of encoded key=value lines joined by CRLF, and back.
' StoreToIniFile and ReadFromIniFile write and read a file of plain keys with individually
' encrypted values. Both loaders clear the dictionary first, and only the Safe-prefixed members
' take m_Lock.
Imports MeldeLix.Utilities.EvvaLinHash
Imports System.IO
Imports System.Text

Namespace QUALAVEX
Public Class ManagedDictionary

    ''' <summary>
    ''' Uses the default string comparer, so keys are case-sensitive except through
    ''' SafeGetValueNoCase.
    ''' </summary>
    Private m_Dictionary As New Dictionary(Of String, String)
    Private m_Lock As New Object

    ''' <summary>
    ''' Returns the dictionary itself, so reads and writes through it bypass m_Lock.
    ''' </summary>
    Public ReadOnly Property IManagedDictionary As IDictionary
        Get
            Return m_Dictionary
        End Get
    End Property

    Public Function SafeGetValue(argKey As String) As String
        SyncLock m_Lock
            'this will throw an exception if the key does not exist
            If m_Dictionary.ContainsKey(argKey) Then
                Return m_Dictionary.Item(argKey)
            Else : Throw New Exception("Key does not exist")
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Tries Boolean first, then Integer. "True" or "false" parse in any case, "0" gives False, "5"
    ''' gives True, and "yes" or a missing key gives defaultValue.
    ''' </summary>
    Public Function SafeGetValueAsBooleanOrDefault(argKey As String, defaultValue As Boolean) As Boolean
        If SafeCheckKey(argKey) Then
            Dim value As String = SafeGetValue(argKey)
            Dim bool As Boolean
            Dim intValue As Integer
            If Boolean.TryParse(value, bool) Then
                Return bool
            ElseIf Integer.TryParse(value, intValue) Then
                Return intValue <> 0
            Else
                Return defaultValue
            End If
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' A missing key, or text such as "1.5" that Integer.TryParse rejects, gives defaultValue; "12"
    ''' gives 12.
    ''' </summary>
    Public Function SafeGetvalueAsIntegerOrDefault(argKey As String, defaultValue As Integer) As Integer
        If SafeCheckKey(argKey) Then
            Dim value As Integer
            If Integer.TryParse(SafeGetValue(argKey), value) Then
                Return value
            Else
                Return defaultValue
            End If
        Else
            Return defaultValue
        End If
    End Function

    Public Function SafeCheckKey(argKey As String) As Boolean
        SyncLock m_Lock
            Return m_Dictionary.ContainsKey(argKey)
        End SyncLock
    End Function

    Public Sub SafeSetKey(argKey As String, argValue As String)
        SyncLock m_Lock
            If m_Dictionary.ContainsKey(argKey) Then
                m_Dictionary(argKey) = argValue
            Else
                m_Dictionary.Add(argKey, argValue)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Compares every key lower-cased; if two keys differ only by case, whichever the enumeration
    ''' meets first is returned.
    ''' </summary>
    Public Function SafeGetValueNoCase(argKey As String) As String
        SyncLock m_Lock
            'this will throw an exception if the key does not exist
            For Each strKey As String In m_Dictionary.Keys
                If strKey.ToLower = argKey.ToLower Then
                    Return m_Dictionary.Item(strKey)
                End If
            Next
            Throw New Exception("Key does not exist")
        End SyncLock
    End Function

    ''' <summary>
    ''' For two entries the text before encryption is encode(k1)=encode(v1), CRLF,
    ''' encode(k2)=encode(v2), with no trailing CRLF.
    ''' </summary>
    Public Function SerializeEncrypted() As String

        Dim bsbIniBuilder As New StringBuilder
        ' bFirst becomes True after the first entry, so the separator goes before every entry but
        ' the first.
        Dim bFirst As Boolean = False

        If m_Dictionary.Count = 0 Then
            ' This marker has no "=", so DeserializeEncrypted reloads it as an empty dictionary.
            bsbIniBuilder.Append("//Empty")
        Else
            For Each strKey As String In m_Dictionary.Keys
                If bFirst Then
                    bsbIniBuilder.Append(vbCrLf)
                End If
                bsbIniBuilder.Append(MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(strKey))
                bsbIniBuilder.Append("=")
                bsbIniBuilder.Append(MeldeLix.Utilities.StringUtilities.EvvaLinStringEncode(m_Dictionary.Item(strKey)))
                bFirst = True
            Next
        End If

        Return Encrypt(bsbIniBuilder.ToString, "", "", "ENCRYPTION_KEY_PLACEHOLDER")

    End Function

    Public Sub DeserializeEncrypted(argString As String)

        Dim strDecrypted As String = Decrypt(argString, "", "ENCRYPTION_KEY_PLACEHOLDER")
        Dim lineDivider As Integer
        Dim arrStrings() As String
        Dim arrStrKeyValue() As String
        Dim strKey, strValue As String

        m_Dictionary.Clear()

        lineDivider = strDecrypted.IndexOf("=")

        ' Text with no "=" after its first character, such as the empty marker, skips parsing.
        If lineDivider > 0 Then

            arrStrings = Split(strDecrypted, vbCrLf) 'Split-up all of the keys.

            For i As Integer = 0 To arrStrings.Length - 1
                ' Only the first two parts are used, so anything after a second "=" on a line is
                ' dropped, and lines without "=" are skipped.
                arrStrKeyValue = Split(arrStrings(i), "=") 'Split the key from the value.
                If arrStrKeyValue.Length > 1 Then
                    strKey = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(arrStrKeyValue(0))
                    strValue = MeldeLix.Utilities.StringUtilities.EvvaLinStringDecode(arrStrKeyValue(1))

                    If m_Dictionary.ContainsKey(strKey) Then
                        'Handle duplicate keys by just overwriting the key/value pair.
                        m_Dictionary(strKey) = strValue
                    Else
                        m_Dictionary.Add(strKey, strValue)
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Overwrites the file, writing each key as is and its value through Encrypt; any exception
    ''' returns False.
    ''' </summary>
    Public Function StoreToIniFile(argFileName As String) As Boolean

        Try
            Using iniWriter As New StreamWriter(argFileName, False)
                For Each strKey As String In m_Dictionary.Keys
                    iniWriter.WriteLine(String.Format("{0}={1}", strKey, Encrypt(m_Dictionary.Item(strKey), "", "", "ENCRYPTION_KEY_PLACEHOLDER")))
                Next
                iniWriter.Close()
            End Using
            Return True
        Catch ex As Exception
            'on error, do nothing
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Clears the dictionary before opening the file, so a missing file returns False with the
    ''' dictionary already empty.
    ''' </summary>
    Public Function ReadFromIniFile(argFileName As String) As Boolean

        Try

            m_Dictionary.Clear()

            Dim lineDivider As Integer
            Dim strKey, strValue As String

            ' The second argument turns off byte-order-mark detection.
            Using INIReader As New StreamReader(argFileName, False)
                While Not INIReader.EndOfStream
                    With INIReader.ReadLine
                        ' Splitting at the last "=" lets a key contain "=" as long as the stored
                        ' value text has none.
                        lineDivider = .LastIndexOf("=")
                        If lineDivider > 0 AndAlso lineDivider < .Length Then
                            strKey = .Substring(0, lineDivider)
                            strValue = Decrypt(.Substring(lineDivider + 1), "", "ENCRYPTION_KEY_PLACEHOLDER")
                            If strKey.Length > 0 Then
                                If m_Dictionary.ContainsKey(strKey) Then
                                    m_Dictionary.Item(strKey) = strValue
                                Else
                                    m_Dictionary.Add(strKey, strValue)
                                End If
                            End If
                        End If
                    End With
                End While
                INIReader.Close()
            End Using

            Return True
        Catch ex As Exception
            'do nothing on error
        End Try

        Return False

    End Function

End Class
End Namespace
