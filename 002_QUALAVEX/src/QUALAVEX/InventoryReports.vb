Namespace QUALAVEX
''' <summary>
''' The files of the base folder that the diagnostic pages' reports read. A report file holds one
''' "name=value" line each (values URL-encoded); a repository file a JSON list. Nothing in this
''' program writes them, so those reports show as not activated.
''' </summary>
Friend Module DataFiles
    Public ReadOnly Property AccountInfoFile As String
        Get
            Return ReportPath("AccountInfo.json")
        End Get
    End Property

    Public ReadOnly Property ComputerInfoFile As String
        Get
            Return ReportPath("ComputerInfo.json")
        End Get
    End Property

    Public ReadOnly Property AppSettingsFile As String
        Get
            Return ReportPath("AppSettings.json")
        End Get
    End Property

    Public ReadOnly Property PrintersFile As String
        Get
            Return ReportPath("Printers.json")
        End Get
    End Property

    Friend Function ReportPath(ByVal name As String) As String
        Return SystemCmds.ExpandEnvironment(Settings.BasePath & "\Reports\" & name)
    End Function

    ''' <summary>
    ''' Adds the lines of the report file to data; False when there is none.
    ''' </summary>
    Friend Function ReadReport(ByVal name As String, ByVal data As Specialized.NameValueCollection) As Boolean
        Dim path As String = ReportPath(name & ".txt")
        If Not IO.File.Exists(path) Then Return False
        For Each line As String In IO.File.ReadAllLines(path)
            Dim split As Integer = line.IndexOf("="c)
            If split > 0 Then data.Add(line.Substring(0, split), line.Substring(split + 1))
        Next
        Return True
    End Function

    ''' <summary>
    ''' The JSON list of the file, or Nothing when there is none.
    ''' </summary>
    Friend Function ReadList(Of T)(ByVal path As String) As List(Of T)
        If Not IO.File.Exists(path) Then Return Nothing
        Return New Helpers.JsonSerializer().GetObjectFromJson(Of List(Of T))(IO.File.ReadAllText(path))
    End Function
End Module

''' <summary>
''' The reports the diagnostic pages show, read from their files (DataFiles); the flag is whether
''' the caller also sends them, which these reports never are.
''' </summary>
Friend Module DataStore
    Public Function GetReportData(ByVal name As String, ByVal transmitData As Boolean, ByVal data As Specialized.NameValueCollection) As Boolean
        Return ReadReport(name, data)
    End Function
End Module

Friend Module ScanFilterStore
    Public Function GetReportData(ByVal transmitData As Boolean, ByVal data As Specialized.NameValueCollection) As Boolean
        Return ReadReport("scanfilter", data)
    End Function
End Module

Friend Module InventoryStore
    Public Function GetDevicesReportData(ByVal transmitData As Boolean, ByVal data As Specialized.NameValueCollection) As Boolean
        Return ReadReport("devices", data)
    End Function

    Public Function GetSettingsReportData(ByVal transmitData As Boolean, ByVal data As Specialized.NameValueCollection) As Boolean
        Return ReadReport("settings", data)
    End Function
End Module
End Namespace

Namespace QUALAVEX.Utilities
''' <summary>
''' The Base64 form the reports give their JSON in: Encrypt encodes UTF-8 text, Decrypt decodes it.
''' </summary>
Public NotInheritable Class StringCipher
    Public Shared Function Encrypt(ByVal plain As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(plain))
    End Function

    Public Shared Function Decrypt(ByVal encoded As String) As String
        Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(encoded))
    End Function
End Class
End Namespace

Namespace QUALAVEX.Repositories.InventoryRepo
Friend Class PrintersRepository
    Private ReadOnly file As String

    Public Sub New(ByVal file As String)
        Me.file = file
    End Sub

    Public Function GetPrinters() As List(Of Classes.Models.Inventory.PrinterData)
        Return ReadList(Of Classes.Models.Inventory.PrinterData)(file)
    End Function
End Class

Friend Class ServicesRepository
    Private ReadOnly file As String

    Public Sub New(ByVal file As String)
        Me.file = file
    End Sub

    Public Function GetServices() As List(Of Classes.Models.Inventory.ServiceData)
        Return ReadList(Of Classes.Models.Inventory.ServiceData)(file)
    End Function
End Class

''' <summary>
''' The installed software of the account, computer and application files, in that order, from
''' the source number on (1 all three).
''' </summary>
Friend Class SoftwareRepository
    Private ReadOnly files() As String
    Private ReadOnly firstSource As Integer

    Public Sub New(ByVal accountFile As String, ByVal computerFile As String, ByVal appSettingsFile As String, ByVal firstSource As Integer)
        files = {accountFile, computerFile, appSettingsFile}
        Me.firstSource = firstSource
    End Sub

    Public Function GetInstalledSoftware() As List(Of Classes.Models.Inventory.SoftwareData)
        Dim software As New List(Of Classes.Models.Inventory.SoftwareData)
        For i As Integer = firstSource - 1 To files.Length - 1
            Dim listed As List(Of Classes.Models.Inventory.SoftwareData) = ReadList(Of Classes.Models.Inventory.SoftwareData)(files(i))
            If listed IsNot Nothing Then software.AddRange(listed)
        Next
        Return software
    End Function
End Class
End Namespace

Namespace QUALAVEX.Classes.Models.Inventory
Public Class ServiceData
    Public Name As String
    Public DisplayName As String
    Public State As String
End Class

Public Class SoftwareData
    Public Name As String
    Public Version As String
    Public Publisher As String
End Class
End Namespace
