' Translates the text shown by Windows Forms objects at runtime, using language packs kept as one
' file per culture in a folder, where each file name is a culture name and each file holds a
' DataTable with ID and Value rows. Setting the culture loads the matching table and keeps the one
' it replaces, so text already shown in the old language can be mapped back to its ID and looked
' up again in the new table. SmartReplaceAllObjectTextRecursively walks an object graph through
' reflection and passes every Text property through FindLanguageText. Errors are written to a
' rotating log file beside the executable instead of being thrown. Until a table has loaded, the
' walk changes nothing and lookups return the fallback text.
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Namespace Utilities
Public Class LanguageTools

#Region "Private Fields"
    ''' <summary>
    ''' Backing field that stays Nothing until a culture is set, so the getter falls back to
    ''' Application.CurrentCulture.
    ''' </summary>
    Private _currentCultureInfo As CultureInfo
    ''' <summary>
    ''' Table of the language that was active before the last change, used only for the reverse
    ''' lookup in FindLanguageText: it finds the ID of text already shown in the old language.
    ''' </summary>
    Private _previousLanguageResourceTable As DataTable
    ''' <summary>
    ''' Table for the active culture, searched by Rows.Find, so the deserialized table must carry a
    ''' primary key on the ID column.
    ''' </summary>
    Private _currentLanguageResourceTable As DataTable
    Private ReadOnly _languageFolderPath As String
    ''' <summary>
    ''' Cache mapping each culture to the full path of its pack file; it is filled on first access
    ''' and never rescanned.
    ''' </summary>
    Private _availableLanguages As Dictionary(Of CultureInfo, String)
#End Region

#Region "Public Properties"
    Public Property CurrentCultureInfo As CultureInfo
        Get
            If _currentCultureInfo Is Nothing Then
                'Default to the current U.I. culture if nothing is set...
                Return Application.CurrentCulture
            End If
            Return _currentCultureInfo
        End Get
        Set(value As CultureInfo)
            ' The check compares references, so assigning the same instance again does nothing,
            ' and in particular does not overwrite the previous table with the current one.
            If _currentCultureInfo IsNot value Then
                _currentCultureInfo = value
                ' Shifting current to previous must happen before the new table loads; if the new
                ' culture has no pack, the current table becomes Nothing and translation stops.
                _previousLanguageResourceTable = _currentLanguageResourceTable
                _currentLanguageResourceTable = GetLanguageResourceTable(value)
            End If
        End Set
    End Property

    Public ReadOnly Property AvailableLanguages As Dictionary(Of CultureInfo, String)
        Get
            If _availableLanguages Is Nothing Then
                'Populate the list of available languages...
                _availableLanguages = GetAvailableLanguagePacks()
            End If

            Return _availableLanguages
        End Get
    End Property
#End Region

#Region "Public Events"
    ''' <summary>
    ''' Raised only through SetCurrentCultureInfo, not when the property is assigned directly.
    ''' </summary>
    Public Event CultureInfoChanged()
#End Region

#Region "Constructors"
    Public Sub New(argLanguageFolderPath As String)
        _languageFolderPath = argLanguageFolderPath
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Loads the new table through the property setter before raising the event, so handlers can
    ''' already translate with the new language.
    ''' </summary>
    Public Sub SetCurrentCultureInfo(argCultureInfo As CultureInfo)
        CurrentCultureInfo = argCultureInfo
        RaiseEvent CultureInfoChanged()
    End Sub

    ''' <summary>
    ''' Returns the translation if one is found, otherwise defaultText when it is non-empty,
    ''' otherwise the original text.
    ''' </summary>
    Public Function GetLanguageValue(text As String, Optional defaultText As String = "") As String
        Return FindLanguageText(text, defaultText)
    End Function

    Public Sub SmartReplaceAllObjectTextRecursively(argParentObject As Object,
                                                               Optional argParseTreeNodes As Boolean = True,
                                                               Optional argParseListViewItems As Boolean = True,
                                                               Optional argParseToolStripItems As Boolean = True,
                                                               Optional argParseDropDownItems As Boolean = True,
                                                               Optional argParseMainMenuStripItems As Boolean = True,
                                                               Optional argParseContextMenuItems As Boolean = True,
                                                               Optional argParseControls As Boolean = True)

        ' Each recursive call has its own Try, so an exception in one child stops only that
        ' child's subtree, while one at this level skips the remaining collections of this object.
        Try
            If _currentLanguageResourceTable IsNot Nothing Then
                If argParentObject.GetType().GetProperty("Text") IsNot Nothing Then
                    Try
                        ' Reads Text through reflection, translates it, and writes it back; a
                        ' Nothing Text (which fails on ToString) or a property that cannot be set
                        ' is swallowed here, and the walk goes on.
                        argParentObject.GetType().InvokeMember("Text", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.SetProperty, Type.DefaultBinder, argParentObject, New Object() {FindLanguageText(argParentObject.GetType().GetProperty("Text").GetValue(argParentObject, Nothing).ToString())})
                    Catch
                        'Unable to set the Text value
                    End Try
                End If
                If argParseControls Then
                    If argParentObject.GetType().GetProperty("Controls") IsNot Nothing Then
                        ' A Controls property of any other type makes CType throw, which the outer
                        ' handler logs.
                        Dim objectControls As Control.ControlCollection = CType(argParentObject.GetType().GetProperty("Controls").GetValue(argParentObject, Nothing), Control.ControlCollection)
                        For Each childControl As Control In objectControls
                            SmartReplaceAllObjectTextRecursively(childControl, argParseTreeNodes, argParseListViewItems, argParseToolStripItems, argParseDropDownItems, argParseMainMenuStripItems, argParseContextMenuItems, argParseControls)
                        Next
                    End If
                End If

                If argParseContextMenuItems Then
                    ' Covers the older ContextMenu property; each MenuItem is walked so that its
                    ' own Text is translated.
                    If argParentObject.GetType().GetProperty("ContextMenu") IsNot Nothing AndAlso argParentObject.GetType().GetProperty("ContextMenu").GetValue(argParentObject, Nothing) IsNot Nothing Then
                        Dim contextMenu As ContextMenu = CType(argParentObject.GetType().GetProperty("ContextMenu").GetValue(argParentObject, Nothing), ContextMenu)

                        For Each menuItem As MenuItem In contextMenu.MenuItems
                            SmartReplaceAllObjectTextRecursively(menuItem, argParseTreeNodes, argParseListViewItems, argParseToolStripItems, argParseDropDownItems, argParseMainMenuStripItems, argParseContextMenuItems, argParseControls)
                        Next
                    End If
                End If


                If argParseMainMenuStripItems Then
                    ' MainMenuStrip is exposed by forms; its items and any ContextMenu attached to
                    ' the strip are walked.
                    If argParentObject.GetType().GetProperty("MainMenuStrip") IsNot Nothing AndAlso argParentObject.GetType().GetProperty("MainMenuStrip").GetValue(argParentObject, Nothing) IsNot Nothing Then
                        Dim objectMenuStrip As MenuStrip = CType(argParentObject.GetType().GetProperty("MainMenuStrip").GetValue(argParentObject, Nothing), MenuStrip)

                        For Each menuItem As ToolStripItem In objectMenuStrip.Items
                            SmartReplaceAllObjectTextRecursively(menuItem, argParseTreeNodes, argParseListViewItems, argParseToolStripItems, argParseDropDownItems, argParseMainMenuStripItems, argParseContextMenuItems, argParseControls)
                        Next

                        If objectMenuStrip.ContextMenu IsNot Nothing Then
                            For Each menuItem As MenuItem In objectMenuStrip.ContextMenu.MenuItems
                                SmartReplaceAllObjectTextRecursively(menuItem, argParseTreeNodes, argParseListViewItems, argParseToolStripItems, argParseDropDownItems, argParseMainMenuStripItems, argParseContextMenuItems, argParseControls)
                            Next
                        End If
                    End If
                End If

                ' DropDownItems holds the submenu entries of a ToolStripMenuItem, so this branch
                ' reaches nested menus at any depth.
                If argParseDropDownItems Then
                    If argParentObject.GetType().GetProperty("DropDownItems") IsNot Nothing AndAlso argParentObject.GetType().GetProperty("DropDownItems").GetValue(argParentObject, Nothing) IsNot Nothing Then
                        Dim toolStripItemCollection As ToolStripItemCollection = CType(argParentObject.GetType().GetProperty("DropDownItems").GetValue(argParentObject, Nothing), ToolStripItemCollection)

                        For Each toolStripItem As ToolStripItem In toolStripItemCollection
                            SmartReplaceAllObjectTextRecursively(toolStripItem, argParseTreeNodes, argParseListViewItems, argParseToolStripItems, argParseDropDownItems, argParseMainMenuStripItems, argParseContextMenuItems, argParseControls)
                        Next
                    End If
                End If

                If argParseToolStripItems Then
                    ' Both ToolStrip and ListView expose an Items property, so the TypeOf test
                    ' limits this branch to ToolStripItemCollection; other Items collections, such
                    ' as a ComboBox's, are left alone.
                    If argParentObject.GetType().GetProperty("Items") IsNot Nothing AndAlso argParentObject.GetType().GetProperty("Items").GetValue(argParentObject, Nothing) IsNot Nothing AndAlso TypeOf argParentObject.GetType().GetProperty("Items").GetValue(argParentObject, Nothing) Is ToolStripItemCollection Then
                        Dim toolStripItemCollection As ToolStripItemCollection = CType(argParentObject.GetType().GetProperty("Items").GetValue(argParentObject, Nothing), ToolStripItemCollection)

                        For Each toolStripItem As ToolStripItem In toolStripItemCollection
                            SmartReplaceAllObjectTextRecursively(toolStripItem, argParseTreeNodes, argParseListViewItems, argParseToolStripItems, argParseDropDownItems, argParseMainMenuStripItems, argParseContextMenuItems, argParseControls)
                        Next
                    End If
                End If

                If argParseTreeNodes Then
                    ' TreeView and TreeNode both expose Nodes, so every level of a tree is reached
                    ' through this one branch.
                    If argParentObject.GetType().GetProperty("Nodes") IsNot Nothing AndAlso argParentObject.GetType().GetProperty("Nodes").GetValue(argParentObject, Nothing) IsNot Nothing AndAlso TypeOf argParentObject.GetType().GetProperty("Nodes").GetValue(argParentObject, Nothing) Is TreeNodeCollection Then
                        Dim treeNodeCollection As TreeNodeCollection = CType(argParentObject.GetType().GetProperty("Nodes").GetValue(argParentObject, Nothing), TreeNodeCollection)

                        For Each treeNode As TreeNode In treeNodeCollection
                            SmartReplaceAllObjectTextRecursively(treeNode, argParseTreeNodes, argParseListViewItems, argParseToolStripItems, argParseDropDownItems, argParseMainMenuStripItems, argParseContextMenuItems, argParseControls)
                        Next
                    End If
                End If

                If argParseListViewItems Then
                    If argParentObject.GetType().GetProperty("Items") IsNot Nothing AndAlso argParentObject.GetType().GetProperty("Items").GetValue(argParentObject, Nothing) IsNot Nothing AndAlso TypeOf argParentObject.GetType().GetProperty("Items").GetValue(argParentObject, Nothing) Is ListView.ListViewItemCollection Then
                        Dim listViewItemsCollection As ListView.ListViewItemCollection = CType(argParentObject.GetType().GetProperty("Items").GetValue(argParentObject, Nothing), ListView.ListViewItemCollection)

                        For Each listViewItem As ListViewItem In listViewItemsCollection
                            SmartReplaceAllObjectTextRecursively(listViewItem, argParseTreeNodes, argParseListViewItems, argParseToolStripItems, argParseDropDownItems, argParseMainMenuStripItems, argParseContextMenuItems, argParseControls)
                        Next
                    End If

                    ' ListViewItem has no Items or Nodes property, so its SubItems are walked
                    ' explicitly to translate each column's text.
                    If TypeOf argParentObject Is ListViewItem Then
                        Dim listViewItem As ListViewItem = CType(argParentObject, ListViewItem)

                        For Each listViewSubItem As ListViewItem.ListViewSubItem In listViewItem.SubItems
                            SmartReplaceAllObjectTextRecursively(listViewSubItem, argParseTreeNodes, argParseListViewItems, argParseToolStripItems, argParseDropDownItems, argParseMainMenuStripItems, argParseContextMenuItems, argParseControls)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            LogError("Error at 'LanguageTools.vb -> SmartReplaceAllObjectTextRecursively'.  Message: " + ex.Message)
        End Try
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Finds the translated text for a key or displayed string; the result is also used as the
    ''' fallback chosen at the end of the function.
    ''' </summary>
    Private Function FindLanguageText(argOriginalText As String, Optional defaultText As String = "") As String
        If argOriginalText.Length > 0 Then
            Dim searchStringText As String = argOriginalText
            ' \S* matches a run of non-whitespace and can also match empty, so if the first match
            ' is the whole string, the text has no whitespace and is used as the key unchanged.
            Dim searchRegex As New Regex("\S*")

            'See if first regex matches the complete string...
            'If not, it means there is an embedded resource_ instance in the string and we should isolate it...
            If Not (searchRegex.Match(argOriginalText).Value = argOriginalText) Then
                ' Otherwise, joining every match removes all whitespace: "Save File" yields
                ' "Save", "", "File", "", and the key becomes "SaveFile".
                searchStringText = String.Empty
                For Each match As Match In searchRegex.Matches(argOriginalText)
                    searchStringText += match.Value
                Next
            End If

            If _currentLanguageResourceTable IsNot Nothing Then
                ' First try: the whitespace-stripped text looked up directly as an ID in the
                ' current table.
                Dim currentRow As DataRow = _currentLanguageResourceTable.Rows.Find(searchStringText)
                If currentRow IsNot Nothing Then
                    Return currentRow.Item("Value").ToString
                Else
                    If _previousLanguageResourceTable IsNot Nothing Then
                        ' Second try: the original, unstripped text is looked up as a Value in the
                        ' previous language, with single quotes doubled for the filter syntax, so
                        ' "Don't" becomes Value = 'Don''t'.
                        Dim previousRows As DataRow() = _previousLanguageResourceTable.Select("Value = '" + argOriginalText.Replace("'", "''") + "'")
                        If previousRows.Length > 0 Then
                            ' Only the first matching row's ID is used to find the new language's
                            ' Value.
                            currentRow = _currentLanguageResourceTable.Rows.Find(previousRows(0).Item("ID"))
                            If currentRow IsNot Nothing Then
                                Return currentRow.Item("Value").ToString
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Empty input, a missing table and a missed lookup all reach this fallback.
        Return If(Not String.IsNullOrEmpty(defaultText), defaultText, argOriginalText)
    End Function

    ''' <summary>
    ''' Appends a timestamped line to LTLanguageErrors.txt in the startup folder, and every
    ''' exception is swallowed so logging never throws.
    ''' </summary>
    Private Sub LogError(argErrorMessage As String)
        Try
            Dim errorsFile As FileInfo = New FileInfo(Application.StartupPath & "\LTLanguageErrors.txt")
            ' Once the log exceeds 50000 bytes, it is renamed to the -old file, replacing any
            ' earlier one, so there are at most two log files.
            If errorsFile.Exists AndAlso errorsFile.Length > 50000 Then
                If System.IO.File.Exists(Application.StartupPath & "\LTLanguageErrors-old.txt") Then
                    System.IO.File.Delete(Application.StartupPath & "\LTLanguageErrors-old.txt")
                End If
                System.IO.File.Move(Application.StartupPath & "\LTLanguageErrors.txt", Application.StartupPath & "\LTLanguageErrors-old.txt")
            End If

            Using writer As StreamWriter = New StreamWriter(Application.StartupPath & "\LTLanguageErrors.txt", True)
                writer.WriteLine(DateTime.Now.ToString() & " - Error Details: " & argErrorMessage)
                writer.Close()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the culture-to-path map from the pack folder; a missing folder, or an error during
    ''' the scan, yields an empty or partial dictionary.
    ''' </summary>
    Private Function GetAvailableLanguagePacks() As Dictionary(Of CultureInfo, String)
        Dim cultureInfoList As New Dictionary(Of CultureInfo, String)

        Try
            If Directory.Exists(_languageFolderPath) Then
                For Each file As FileInfo In New DirectoryInfo(_languageFolderPath).GetFiles
                    Dim cultureInfo As CultureInfo
                    Try
                        ' The file name without its extension is taken as the culture name, so
                        ' "de-DE.xml" maps to de-DE; a name that is not a culture throws, and that
                        ' file is skipped.
                        cultureInfo = System.Globalization.CultureInfo.GetCultureInfo(Path.GetFileNameWithoutExtension(file.Name))
                    Catch ex As Exception
                        cultureInfo = Nothing
                    End Try

                    ' When two files map to the same culture, such as "de-DE.xml" and "de-DE.bak",
                    ' the first one returned by GetFiles is kept.
                    If cultureInfo IsNot Nothing AndAlso Not cultureInfoList.ContainsKey(cultureInfo) Then
                        cultureInfoList.Add(cultureInfo, file.FullName)
                    End If
                Next
            End If
        Catch ex As Exception
            LogError("Error in LanguageTools.GetAvailableLanguagePacks. Message: " + ex.Message)
        End Try

        Return cultureInfoList
    End Function

    ''' <summary>
    ''' Loads the table for a culture, or Nothing if no pack applies or the file cannot be read.
    ''' </summary>
    Private Function GetLanguageResourceTable(ByVal cultureInfo As CultureInfo) As DataTable
        Dim languageFilePath As String

        ' Reading AvailableLanguages scans the folder on first use; if there is no exact match,
        ' the parent culture is tried, so de-AT can use a "de" pack, but only one level up is
        ' checked.
        If AvailableLanguages.ContainsKey(cultureInfo) Then
            languageFilePath = AvailableLanguages(cultureInfo)
        ElseIf AvailableLanguages.ContainsKey(cultureInfo.Parent) Then
            languageFilePath = AvailableLanguages(cultureInfo.Parent)
        Else
            Return Nothing
        End If

        Try
            Using myFileStream As Stream = File.OpenRead(languageFilePath)
                ' DTD processing is prohibited and no resolver is set, so reading a pack does not
                ' process DTDs or resolve external references.
                Dim readerSettings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
                Using myXmlReader As XmlReader = XmlReader.Create(myFileStream, readerSettings)
                    ' XmlSerializer on DataTable reads the schema and rows that DataTable writes
                    ' for itself, which is how the primary key used by Rows.Find arrives with the
                    ' data.
                    Dim myXmlSerializer As XmlSerializer = New XmlSerializer(GetType(DataTable))
                    Return CType(myXmlSerializer.Deserialize(myXmlReader), DataTable)
                End Using
            End Using
        Catch ex As Exception
            LogError(String.Format("Error in LanguageTools.GetLanguageResourceTable trying to get deserialize {0}. Requested CultureCode: {1} Message: {2}", languageFilePath, cultureInfo.Name, ex.Message))
            ' The setter stores this Nothing as the current table, which turns translation off
            ' until another culture loads.
            Return Nothing
        End Try
    End Function
#End Region

End Class
End Namespace
