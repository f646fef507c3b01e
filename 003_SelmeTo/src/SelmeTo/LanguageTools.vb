' Translates Windows Forms text through per-culture DataTables deserialized from files in a
' language folder. The folder is scanned once, on first need, into a culture-to-path map. Choosing
' a culture loads its table, or its parent culture's table, as the active one and keeps the
' previously active table for reverse lookups. A lookup tries the active table first, then maps
' text already shown in the previous language back to its original. A reflection walk applies the
' lookup to a form and everything reachable from it, and failures go to a size-capped log file
' beside the executable.
Option Explicit On
Option Strict On
Imports System.IO

Imports System.Globalization
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Data

Namespace SelmeTo
Public Class LanguageTools
    ''' <summary>
    ''' Stays Nothing until a culture is assigned; until then the getter reports the application
    ''' culture, but no table has been loaded for it.
    ''' </summary>
    Private _currentCultureInfo As CultureInfo

    ''' <summary>
    ''' _defaultTable is the active language's table, and every lookup and the recursive walk depend
    ''' on it; _currentTable is the table that was active before the last change and only serves
    ''' reverse lookups. Either one is Nothing when no file matched or loading failed.
    ''' </summary>
    Private _currentTable, _defaultTable As DataTable
    Private ReadOnly _LanguageFolderPath As String
    ''' <summary>
    ''' Built on first access and never rebuilt, so files added to the folder later are not seen by
    ''' this instance.
    ''' </summary>
    Private _availableLanguages As Dictionary(Of CultureInfo, String)

    Public Delegate Sub CultureInfoChangedEventHandler()
    ''' <summary>
    ''' Raised only by SetCurrentCultureInfo, not by assigning the property directly, and raised
    ''' even when the culture did not change.
    ''' </summary>
    Public Event CultureInfoChanged As CultureInfoChangedEventHandler

    Public Property CurrentCultureInfo As CultureInfo
        Get
            If _currentCultureInfo Is Nothing Then Return Application.CurrentCulture
            Return _currentCultureInfo
        End Get
        Set(ByVal value As CultureInfo)
            ' This is a reference comparison, so a different CultureInfo instance for the same
            ' culture still reloads the file and shifts the tables.
            If Not _currentCultureInfo Is value Then
                _currentCultureInfo = value
                ' The outgoing table must move before it is replaced so that text shown in the old
                ' language can still be mapped back. Example: switching from de to fr leaves the
                ' de table here and puts the fr table, or Nothing, in _defaultTable.
                _currentTable = Me._defaultTable
                ' Nothing reaches Dictionary.ContainsKey and throws ArgumentNullException, after
                ' the field and _currentTable have already changed.
                Me._defaultTable = Me._LoadLanguageFromDictionary(value)
            End If
        End Set
    End Property

    Public ReadOnly Property AvailableLanguages As Dictionary(Of CultureInfo, String)
        Get
            If _availableLanguages Is Nothing Then _availableLanguages = Me._EnumLanguageFiles()
            Return _availableLanguages
        End Get
    End Property

    ''' <summary>
    ''' Only stores the path; the folder is read later, when AvailableLanguages or a culture change
    ''' first needs it.
    ''' </summary>
    Public Sub New(ByVal argLanguageFolderPath As String)
        _LanguageFolderPath = argLanguageFolderPath
    End Sub
    ''' <summary>
    ''' Loads the table through the property setter first, so subscribers are notified only after
    ''' the new table is in place.
    ''' </summary>
    Public Sub SetCurrentCultureInfo(ByVal argCultureInfo As CultureInfo)
        Me.CurrentCultureInfo = argCultureInfo
        RaiseEvent CultureInfoChanged()
    End Sub
    ''' <summary>
    ''' Returns the translation, or else defaultText when it is non-empty, or else text unchanged;
    ''' text must not be Nothing.
    ''' </summary>
    Public Function GetLanguageValue(ByVal text As String, Optional ByVal defaultText As String = "") As String
        Return Me._GetLanguageValue(text, defaultText)
    End Function
    ''' <summary>
    ''' Works in pre-order: an object's Text is translated before its children are visited, and the
    ''' same flags are passed to every level. Each recursive call has its own Try, so a failing
    ''' child is logged and its siblings still run, while a failure in this object's own code stops
    ''' only its remaining branches.
    ''' </summary>
    Public Sub SmartReplaceAllObjectTextRecursively( _
       ByVal argParentObject As Object, _
       Optional ByVal argParseTreeNodes As Boolean = True, _
       Optional ByVal argParseListViewItems As Boolean = True, _
       Optional ByVal argParseToolStripItems As Boolean = True, _
       Optional ByVal argParseDropDownItems As Boolean = True, _
       Optional ByVal argParseMainMenuStripItems As Boolean = True, _
       Optional ByVal argParseContextMenuItems As Boolean = True, _
       Optional ByVal argParseControls As Boolean = True)
        Try
            ' With no active table the whole walk is skipped, children included.
            If Not Me._defaultTable Is Nothing Then
                If Not argParentObject.GetType.GetProperty("Text") Is Nothing Then
                    Try
                        ' Reads Text, translates it and writes it back through a public instance
                        ' setter; a Nothing Text or a missing setter throws here and is ignored.
                        argParentObject.GetType.InvokeMember( _
                            "Text", _
                            Reflection.BindingFlags.Public Or _
                            Reflection.BindingFlags.SetProperty Or _
                            Reflection.BindingFlags.Instance, _
                            Type.DefaultBinder, _
                            argParentObject, _
                            New Object() {Me._GetLanguageValue( _
                                           argParentObject.GetType.GetProperty("Text").GetValue( _
                                                argParentObject, Nothing).ToString)})
                    Catch ex As Exception
                    End Try

                End If
                If argParseControls Then
                    If Not argParentObject.GetType.GetProperty("Controls") Is Nothing Then
                        Dim ctrlList As Control.ControlCollection = _
                           CType(argParentObject.GetType.GetProperty("Controls").GetValue(argParentObject, Nothing), Control.ControlCollection)
                        For Each ctrlChild As Control In ctrlList
                            Me.SmartReplaceAllObjectTextRecursively( _
                               ctrlChild, _
                               argParseTreeNodes, _
                               argParseListViewItems, _
                               argParseToolStripItems, _
                               argParseDropDownItems, _
                               argParseMainMenuStripItems, _
                               argParseContextMenuItems, _
                               argParseControls)
                        Next
                    End If
                End If
                ' The ContextMenu property is found by name, so any object that exposes one is
                ' handled here.
                If argParseContextMenuItems Then
                    If Not argParentObject.GetType.GetProperty("ContextMenu") Is Nothing Then
                        If Not argParentObject.GetType.GetProperty("ContextMenu").GetValue(argParentObject, Nothing) Is Nothing Then
                            Dim contextMenus As ContextMenu = CType(argParentObject.GetType.GetProperty("ContextMenu").GetValue(argParentObject, Nothing), ContextMenu)
                            For Each contextSubItem As MenuItem In contextMenus.MenuItems
                                Me.SmartReplaceAllObjectTextRecursively( _
                                   contextSubItem, _
                                   argParseTreeNodes, _
                                   argParseListViewItems, _
                                   argParseToolStripItems, _
                                   argParseDropDownItems, _
                                   argParseMainMenuStripItems, _
                                   argParseContextMenuItems, _
                                   argParseControls)
                            Next
                        End If
                    End If
                End If
                ' Covers the strip's top-level items and any ContextMenu attached to the strip;
                ' deeper menu levels are reached when each item recurses through the DropDownItems
                ' branch.
                If argParseMainMenuStripItems Then
                    If Not argParentObject.GetType.GetProperty("MainMenuStrip") Is Nothing Then
                        If Not argParentObject.GetType.GetProperty("MainMenuStrip").GetValue(argParentObject, Nothing) Is Nothing Then
                            Dim menuStrip As MenuStrip = CType(argParentObject.GetType.GetProperty("MainMenuStrip").GetValue(argParentObject, Nothing), MenuStrip)
                            For Each strip As ToolStripItem In menuStrip.Items
                                Me.SmartReplaceAllObjectTextRecursively( _
                                   strip, _
                                   argParseTreeNodes, _
                                   argParseListViewItems, _
                                   argParseToolStripItems, _
                                   argParseDropDownItems, _
                                   argParseMainMenuStripItems, _
                                   argParseContextMenuItems, _
                                   argParseControls)
                            Next
                            If Not menuStrip.ContextMenu Is Nothing Then
                                For Each contextSubItem As MenuItem In menuStrip.ContextMenu.MenuItems
                                    Me.SmartReplaceAllObjectTextRecursively( _
                                       contextSubItem, _
                                       argParseTreeNodes, _
                                       argParseListViewItems, _
                                       argParseToolStripItems, _
                                       argParseDropDownItems, _
                                       argParseMainMenuStripItems, _
                                       argParseContextMenuItems, _
                                       argParseControls)
                                Next
                            End If
                        End If
                    End If
                End If
                If argParseDropDownItems Then
                    If Not argParentObject.GetType.GetProperty("DropDownItems") Is Nothing Then
                        If Not argParentObject.GetType.GetProperty("DropDownItems").GetValue(argParentObject, Nothing) Is Nothing Then
                            Dim dropDownItems As ToolStripItemCollection = CType(argParentObject.GetType.GetProperty("DropDownItems").GetValue(argParentObject, Nothing), ToolStripItemCollection)
                            For Each items As ToolStripItem In dropDownItems
                                Me.SmartReplaceAllObjectTextRecursively( _
                                   items, _
                                   argParseTreeNodes, _
                                   argParseListViewItems, _
                                   argParseToolStripItems, _
                                   argParseDropDownItems, _
                                   argParseMainMenuStripItems, _
                                   argParseContextMenuItems, _
                                   argParseControls)
                            Next
                        End If
                    End If
                End If
                ' Several control types expose Items, so the runtime type decides what happens: a
                ' ToolStripItemCollection is handled here, a ListView's collection is handled
                ' below, and any other kind, such as a ListBox's, is skipped.
                If argParseToolStripItems Then
                    If Not argParentObject.GetType.GetProperty("Items") Is Nothing Then
                        If Not argParentObject.GetType.GetProperty("Items").GetValue(argParentObject, Nothing) Is Nothing Then
                            If TypeOf argParentObject.GetType.GetProperty("Items").GetValue(argParentObject, Nothing) Is ToolStripItemCollection Then
                                Dim items As ToolStripItemCollection = CType(argParentObject.GetType.GetProperty("Items").GetValue(argParentObject, Nothing), ToolStripItemCollection)
                                For Each toolstripItem As ToolStripItem In items
                                    Me.SmartReplaceAllObjectTextRecursively( _
                                       toolstripItem, _
                                       argParseTreeNodes, _
                                       argParseListViewItems, _
                                       argParseToolStripItems, _
                                       argParseDropDownItems, _
                                       argParseMainMenuStripItems, _
                                       argParseContextMenuItems, _
                                       argParseControls)
                                Next
                            End If
                        End If
                    End If
                End If
                ' TreeView and TreeNode both expose Nodes, so the recursion descends the whole
                ' tree.
                If argParseTreeNodes Then
                    If Not argParentObject.GetType.GetProperty("Nodes") Is Nothing Then
                        If Not argParentObject.GetType.GetProperty("Nodes").GetValue(argParentObject, Nothing) Is Nothing Then
                            If TypeOf argParentObject.GetType.GetProperty("Nodes").GetValue(argParentObject, Nothing) Is TreeNodeCollection Then
                                Dim nodes As TreeNodeCollection = CType(argParentObject.GetType.GetProperty("Nodes").GetValue(argParentObject, Nothing), TreeNodeCollection)
                                For Each node As TreeNode In nodes
                                    Me.SmartReplaceAllObjectTextRecursively( _
                                       node, _
                                       argParseTreeNodes, _
                                       argParseListViewItems, _
                                       argParseToolStripItems, _
                                       argParseDropDownItems, _
                                       argParseMainMenuStripItems, _
                                       argParseContextMenuItems, _
                                       argParseControls)
                                Next
                            End If
                        End If
                    End If
                End If
                If argParseListViewItems Then
                    If Not argParentObject.GetType.GetProperty("Items") Is Nothing Then
                        If Not argParentObject.GetType.GetProperty("Items").GetValue(argParentObject, Nothing) Is Nothing Then
                            If TypeOf argParentObject.GetType.GetProperty("Items").GetValue(argParentObject, Nothing) Is ListView.ListViewItemCollection Then
                                Dim items As ListView.ListViewItemCollection = CType(argParentObject.GetType.GetProperty("Items").GetValue(argParentObject, Nothing), ListView.ListViewItemCollection)
                                For Each listviewItem As ListViewItem In items
                                    Me.SmartReplaceAllObjectTextRecursively( _
                                       listviewItem, _
                                       argParseTreeNodes, _
                                       argParseListViewItems, _
                                       argParseToolStripItems, _
                                       argParseDropDownItems, _
                                       argParseMainMenuStripItems, _
                                       argParseContextMenuItems, _
                                       argParseControls)
                                Next
                            End If
                        End If
                    End If
                    ' A ListViewSubItem has Text but no children, so its call ends right after its
                    ' text is translated.
                    If TypeOf argParentObject Is ListViewItem Then
                        Dim item As ListViewItem = CType(argParentObject, ListViewItem)
                        For Each subitem As ListViewItem.ListViewSubItem In item.SubItems
                            Me.SmartReplaceAllObjectTextRecursively( _
                               subitem, _
                               argParseTreeNodes, _
                               argParseListViewItems, _
                               argParseToolStripItems, _
                               argParseDropDownItems, _
                               argParseMainMenuStripItems, _
                               argParseContextMenuItems, _
                               argParseControls)
                        Next
                    End If

                End If
            End If
        Catch ex As Exception
            Me._writeToLanguageErrorLog("Error in SmartReplaceRecursively: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Falls back in this order: the active table by filtered key, then the previous language's
    ''' table, then defaultText, then text itself. Reading text.Length first means Nothing throws.
    ''' </summary>
    Private Function _GetLanguageValue(ByVal text As String, Optional ByVal defaultText As String = "") As String
        Dim _textLength As Integer = text.Length
        Dim dr As DataRow
        Dim _realKey As String = String.Empty

        ' Every path through the body either returns or exits the loop, so the body runs at most
        ' once; an empty text skips it and goes straight to the fallback.
        For i As Integer = 0 To _textLength - 1


            ' Keeps runs of tab, line feed and carriage return through DEL, and drops other low
            ' control characters and everything above 0x7F. Example: "A…B" yields the runs "A" and
            ' "B".
            Dim reg As New Regex("[\t-\n\x0D-\x7F]+")
            Dim match_ As Match = reg.Match(text)

            ' When the first run covers the whole text it is used as is; otherwise all runs are
            ' joined, so "A…B" becomes the key "AB", and text with no kept characters gives an
            ' empty key.
            If match_.Value = text Then
                _realKey = text
            Else
                _realKey = String.Empty
                Dim matches_ As MatchCollection = reg.Matches(text)
                For Each match_L As Match In matches_
                    _realKey += match_L.Value
                Next
            End If

            If Not Me._defaultTable Is Nothing Then
                ' Rows.Find searches the primary key, which must hold the original texts; the
                ' row's In_Text is the translation.
                dr = Me._defaultTable.Rows.Find(_realKey)
                If Not dr Is Nothing Then
                    Return dr.Item("In_Text").ToString
                Else
                    If Not Me._currentTable Is Nothing Then
                        ' Uses the raw text, not the filtered key, with quotes doubled for the
                        ' filter expression. Example: after switching from de to fr, "Speichern"
                        ' matches a de row whose Org_text is "Save", and the fr row for "Save"
                        ' supplies the result.
                        Dim refDr() As DataRow = Me._currentTable.Select("In_Text = '" & text.Replace("'", "''") & "'")
                        If refDr.Length > 0 Then
                            ' When several originals share one translation, only the first
                            ' matching row is used.
                            dr = Me._defaultTable.Rows.Find(refDr(0)("Org_text"))
                            If Not dr Is Nothing Then
                                Return dr.Item("In_Text").ToString
                            Else
                                Exit For
                            End If
                        Else
                            Exit For
                        End If
                    Else
                        Exit For
                    End If
                End If
            End If
            Exit For
        Next
        If Not String.IsNullOrEmpty(defaultText) Then
            Return defaultText
        End If
        Return text
    End Function
    ''' <summary>
    ''' Swallows every exception, since it is called from catch blocks and must not throw from
    ''' there.
    ''' </summary>
    Private Sub _writeToLanguageErrorLog(ByVal text As String)
        Try
            Dim fiLang As New FileInfo(Application.StartupPath & "\LanguageErrorLog.txt")
            If fiLang.Exists Then
                ' Past 50000 bytes the log is renamed to the _old file, replacing any earlier one,
                ' so the next write starts a fresh file.
                If fiLang.Length > 50000 Then
                    If File.Exists(Application.StartupPath & "\LanguageErrorLog_old.txt") Then File.Delete(Application.StartupPath & "\LanguageErrorLog_old.txt")
                    File.Move(Application.StartupPath & "\LanguageErrorLog.txt", Application.StartupPath & "\LanguageErrorLog_old.txt")
                End If
            End If
            Using fOpenRead As New StreamWriter(Application.StartupPath & "\LanguageErrorLog.txt", True)

                fOpenRead.WriteLine(Date.Now.ToString & " - " & text)
                fOpenRead.Close()
            End Using
        Catch
            'Keep away from text errors.
        End Try
    End Sub
    ''' <summary>
    ''' Accepts a file of any extension whose name without extension is a culture name, such as
    ''' fr-FR.xml for fr-FR. A missing folder gives an empty map, and an error while listing is
    ''' logged and returns whatever was collected so far.
    ''' </summary>
    Private Function _EnumLanguageFiles() As Dictionary(Of CultureInfo, String)
        Dim fileDict As New Dictionary(Of CultureInfo, String)

        Try
            Dim _languageDirInfo As IO.DirectoryInfo

            If IO.Directory.Exists(_LanguageFolderPath) Then 'to check whether the directory exists or not
                _languageDirInfo = New IO.DirectoryInfo(_LanguageFolderPath)

                For Each _fileInfo As IO.FileInfo In _languageDirInfo.GetFiles()
                    Dim _loopCultureInfo As CultureInfo
                    Try
                        ' A name that is not a culture throws here and is skipped instead of
                        ' aborting the scan.
                        _loopCultureInfo = CultureInfo.GetCultureInfo(IO.Path.GetFileNameWithoutExtension(_fileInfo.Name))
                    Catch ex As Exception
                        _loopCultureInfo = Nothing
                    End Try
                    If Not _loopCultureInfo Is Nothing Then
                        ' When two files name the same culture, such as fr.xml and fr.bak, only
                        ' the first one listed is kept.
                        If Not fileDict.ContainsKey(_loopCultureInfo) Then
                            fileDict.Add(_loopCultureInfo, _fileInfo.FullName)

                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            _writeToLanguageErrorLog("Error loading available languages: " & ex.Message)
        End Try
        Return fileDict
    End Function
    Private Function _LoadLanguageFromDictionary(ByVal argLanguageCultureInfo As CultureInfo) As DataTable
        Dim argFilename As String
        ' CultureInfo keys compare by culture, so an instance created elsewhere with the same name
        ' still matches.
        If Me.AvailableLanguages.ContainsKey(argLanguageCultureInfo) Then
            argFilename = Me.AvailableLanguages.Item(argLanguageCultureInfo)
        Else
            ' Falls back one level only: fr-CA with only fr.xml present loads fr, and when the
            ' parent is missing too, translation stays off.
            If Me.AvailableLanguages.ContainsKey(argLanguageCultureInfo.Parent) Then
                argFilename = Me.AvailableLanguages.Item(argLanguageCultureInfo.Parent)
            Else
                Return Nothing  'default to not translating
            End If
        End If

        Try
            Using myFile As IO.Stream = IO.File.OpenRead(argFilename)
                ' The file must be a DataTable serialized by XmlSerializer, and its schema must
                ' declare the primary key that Rows.Find depends on.
                Dim mySerializer As New Xml.Serialization.XmlSerializer(GetType(DataTable))
                Return CType(mySerializer.Deserialize(myFile), DataTable)
            End Using
        Catch ex As Exception
            _writeToLanguageErrorLog(String.Format("Failed to load langauage file {0}. ({2} , {1})", _
                                                   argFilename, _
                                                   argLanguageCultureInfo.Name, _
                                                   ex.Message))
            Return Nothing
        End Try
    End Function
End Class
End Namespace
