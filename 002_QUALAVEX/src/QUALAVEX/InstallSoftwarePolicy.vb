' Keeps the settings of one update-installation schedule and turns them into a flat XML string and
' back. ConvertToXml writes one child element per setting under an InstallSoftwarePolicy root,
' each named by a short code constant. RevertFromXmlNode walks the children of a given node and
' assigns each recognised code to the matching property, so the constants are the only link
' between writer and reader. Equals compares the inherited schedule values together with the
' install options declared here, field by field, and treats any exception during the comparison as
' inequality.
Imports System.Xml

Namespace QUALAVEX
''' <summary>
''' Update-installation schedule for one managed computer. Day, StartTime, Duration, CustomAction,
''' Dates, MonthlyOccurrence, LastDay, Occurrence, CustomDays and DaysAfter are inherited from
''' SchedulePolicyBase, but they are saved, read and compared here together with this class's
''' own fields.
''' </summary>
Public Class InstallSoftwarePolicy
    Inherits SchedulePolicyBase


    ''' <summary>
    ''' Name of the root element that ConvertToXml creates. RevertFromXmlNode never checks it; it
    ''' only reads the children of whatever node it is handed.
    ''' </summary>
    Public Const ROOT_NODE As String = "InstallSoftwarePolicy"
    ''' <summary>
    ''' Stored XML is matched against these exact strings. Changing a value makes previously stored
    ''' policies lose that setting on reading, because unmatched elements are skipped without error.
    ''' </summary>
    Public Const UPDATE_MODE As String = "c1"
    Public Const POLICY_DAY As String = "c2"
    Public Const START_TIME As String = "c3"
    Public Const POLICY_DURATION As String = "c4"
    Public Const CUSTOM_ACTION As String = "c5"
    Public Const POLICY_DATES As String = "c6"
    Public Const MONTHLY_OCCURRENCE As String = "c7"
    Public Const LAST_DAY As String = "c8"
    Public Const POLICY_OCCURRENCE As String = "c9"
    Public Const CUSTOM_DAYS As String = "c10"
    Public Const POLICY_OPTIONS As String = "c11"
    Public Const POLICY_UPTIME As String = "c12"
    Public Const POLICY_CVSS As String = "c13"
    Public Const PROMPT_INTERVAL As String = "c14"
    Public Const REBOOT_DEADLINE As String = "c15"
    Public Const SOFTWARE_UPDATE_MESSAGE As String = "c16"
    Public Const IS_THIRD_PARTY As String = "c17"
    Public Const BEFORE_SCRIPT As String = "c18"
    Public Const AFTER_SCRIPT As String = "c19"
    Public Const DAYS_AFTER As String = "c20"
    Public Const SERVICE_BRANCH As String = "c21"
    Public Const FEATURE_UPDATES_DELAY As String = "c22"
    Public Const QUALITY_UPDATES_DELAY As String = "c23"

    ''' <summary>
    ''' Appends one child element with the given text to parentNode. The element is created by doc
    ''' but attached to parentNode, so parentNode must belong to doc or AppendChild throws. Because
    ''' the value is set through InnerText, characters such as &lt; or &amp; in a message or script
    ''' are escaped when serialized and come back unchanged through InnerText on reading.
    ''' </summary>
    Public Shared Sub AddNodeAndData(ByVal nodeName As String, ByVal nodeValue As String, ByVal parentNode As XmlElement, ByVal doc As XmlDocument)

            Dim tempXmlNode As XmlElement = doc.CreateElement(nodeName)
            tempXmlNode.InnerText = nodeValue
            parentNode.AppendChild(tempXmlNode)


    End Sub

    Private _updateMode As Integer
    Public Property UpdateMode() As Integer
        Get
            Return Me._updateMode
        End Get
        Set(ByVal value As Integer)
            Me._updateMode = value
        End Set
    End Property

    ''' <summary>
    ''' Options, Uptime, PromptInterval and RebootDeadline are plain stored integers; this class
    ''' attaches no unit or range to them.
    ''' </summary>
    Private _options As Integer
    Public Property Options() As Integer
        Get
            Return Me._options
        End Get
        Set(ByVal value As Integer)
            Me._options = value
        End Set
    End Property

    Private _uptime As Integer
    Public Property Uptime() As Integer
        Get
            Return Me._uptime
        End Get
        Set(ByVal value As Integer)
            Me._uptime = value
        End Set
    End Property

    ''' <summary>
    ''' Held as a Double and compared with exact equality in Equals, so 7.5 and 7.50000001 count as
    ''' different policies.
    ''' </summary>
    Private _cvss As Double
    Public Property CVSS() As Double
        Get
            Return Me._cvss
        End Get
        Set(ByVal value As Double)
            Me._cvss = value
        End Set
    End Property

    Private _promptInterval As Integer
    Public Property PromptInterval() As Integer
        Get
            Return Me._promptInterval
        End Get
        Set(ByVal value As Integer)
            Me._promptInterval = value
        End Set
    End Property

    Private _rebootDeadline As Integer
    Public Property RebootDeadline() As Integer
        Get
            Return Me._rebootDeadline
        End Get
        Set(ByVal value As Integer)
            Me._rebootDeadline = value
        End Set
    End Property

    ''' <summary>
    ''' The message and both scripts start as empty strings rather than Nothing, so a new policy can
    ''' be written and compared without a null check; an empty element read back also yields an
    ''' empty string.
    ''' </summary>
    Private _softwareUpdateMessage As String = ""
    Public Property SoftwareUpdateMessage() As String
        Get
            Return Me._softwareUpdateMessage
        End Get
        Set(ByVal value As String)
            Me._softwareUpdateMessage = value
        End Set
    End Property

    Private _is3rdParty As Boolean
    Public Property IsThirdParty() As Boolean
        Get
            Return Me._is3rdParty
        End Get
        Set(ByVal value As Boolean)
            Me._is3rdParty = value
        End Set
    End Property

    Private _beforeScript As String = ""
    Public Property BeforeScript() As String
        Get
            Return Me._beforeScript
        End Get
        Set(ByVal value As String)
            Me._beforeScript = value
        End Set
    End Property

    Private _afterScript As String = ""
    Public Property AfterScript() As String
        Get
            Return Me._afterScript
        End Get
        Set(ByVal value As String)
            Me._afterScript = value
        End Set
    End Property

    Private _serviceBranch As Integer
    Public Property ServiceBranch() As Integer
        Get
            Return _serviceBranch
        End Get
        Set(value As Integer)
            _serviceBranch = value
        End Set
    End Property

    Private _featureUpdatesDelay As Integer
    Public Property FeatureUpdatesDelay() As Integer
        Get
            Return _featureUpdatesDelay
        End Get
        Set(value As Integer)
            _featureUpdatesDelay = value
        End Set
    End Property

    Private _qualityUpdatesDelay As Integer
    Public Property QualityUpdatesDelay() As Integer
        Get
            Return _qualityUpdatesDelay
        End Get
        Set(value As Integer)
            _qualityUpdatesDelay = value
        End Set
    End Property

    Private _inDaytimePatching As Boolean
    Public Property InDaytimePatching() As Boolean
        Get
            Return _inDaytimePatching
        End Get
        Set(value As Boolean)
            _inDaytimePatching = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new document on each call and returns its OuterXml, which has no XML declaration,
    ''' for example
    ''' &lt;InstallSoftwarePolicy&gt;&lt;c1&gt;2&lt;/c1&gt;...&lt;/InstallSoftwarePolicy&gt;. All
    ''' twenty-three codes are written even when a value is zero or empty.
    ''' </summary>
    Public Function ConvertToXml() As String

        Dim xdoc As New XmlDocument
        Dim rootNode = xdoc.CreateElement(InstallSoftwarePolicy.ROOT_NODE)
        Dim node = xdoc.AppendChild(rootNode)

        'updateMode
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.UPDATE_MODE, UpdateMode.ToString, rootNode, xdoc)
        ' The inherited schedule values are written with their own ToString, and RevertFromXmlNode
        ' assigns that same text straight back to them.
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.POLICY_DAY, Day.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.START_TIME, StartTime.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.POLICY_DURATION, Duration.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.CUSTOM_ACTION, CustomAction.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.POLICY_DATES, Dates.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.MONTHLY_OCCURRENCE, MonthlyOccurrence.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.LAST_DAY, LastDay.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.POLICY_OCCURRENCE, Occurrence.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.CUSTOM_DAYS, CustomDays.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.POLICY_OPTIONS, Options.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.POLICY_UPTIME, Uptime.ToString, rootNode, xdoc)
        ' CVSS is written with the current culture's number format. RevertFromXmlNode reads the
        ' invariant format first and falls back to the current culture, so both read back.
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.POLICY_CVSS, CVSS.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.PROMPT_INTERVAL, PromptInterval.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.REBOOT_DEADLINE, RebootDeadline.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.SOFTWARE_UPDATE_MESSAGE, SoftwareUpdateMessage, rootNode, xdoc)
        ' Written as lowercase true or false. On reading, the text goes through Visual Basic's
        ' string-to-Boolean conversion, which accepts either case.
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.IS_THIRD_PARTY, If(IsThirdParty, "true", "false"), rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.BEFORE_SCRIPT, BeforeScript, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.AFTER_SCRIPT, AfterScript, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.DAYS_AFTER, DaysAfter.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.SERVICE_BRANCH, ServiceBranch.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.FEATURE_UPDATES_DELAY, FeatureUpdatesDelay.ToString, rootNode, xdoc)
        InstallSoftwarePolicy.AddNodeAndData(InstallSoftwarePolicy.QUALITY_UPDATES_DELAY, QualityUpdatesDelay.ToString, rootNode, xdoc)
        Return xdoc.OuterXml

    End Function

    ''' <summary>
    ''' Loads values from the children of xmlNod, so xmlNod must be the InstallSoftwarePolicy
    ''' element itself. If the XmlDocument were passed instead, the loop would see only the root
    ''' element, match no code and change nothing. Unknown element names are skipped, missing ones
    ''' leave the current value in place, a repeated code lets the later element win, and child
    ''' order does not matter.
    ''' </summary>
    Public Sub RevertFromXmlNode(ByVal xmlNod As XmlNode)

        Dim xn As XmlNode

        xn = xmlNod.FirstChild
        While (xn IsNot Nothing)

            Select Case xn.Name
                Case InstallSoftwarePolicy.UPDATE_MODE
                    ' These assignments rely on Visual Basic's implicit string conversion. Text
                    ' that does not convert throws InvalidCastException out of this method, and
                    ' any settings read before it stay assigned.
                    UpdateMode = xn.InnerText
                Case InstallSoftwarePolicy.POLICY_DAY
                    Day = xn.InnerText
                Case InstallSoftwarePolicy.START_TIME
                    StartTime = xn.InnerText
                Case InstallSoftwarePolicy.POLICY_DURATION
                    Duration = xn.InnerText
                Case InstallSoftwarePolicy.CUSTOM_ACTION
                    CustomAction = xn.InnerText
                Case InstallSoftwarePolicy.POLICY_DATES
                    Dates = xn.InnerText
                Case InstallSoftwarePolicy.MONTHLY_OCCURRENCE
                    MonthlyOccurrence = xn.InnerText
                Case InstallSoftwarePolicy.LAST_DAY
                    LastDay = xn.InnerText
                Case InstallSoftwarePolicy.POLICY_OCCURRENCE
                    Occurrence = xn.InnerText
                Case InstallSoftwarePolicy.CUSTOM_DAYS
                    CustomDays = xn.InnerText
                Case InstallSoftwarePolicy.POLICY_OPTIONS
                    Options = xn.InnerText
                Case InstallSoftwarePolicy.POLICY_UPTIME
                    Uptime = xn.InnerText
                Case InstallSoftwarePolicy.POLICY_CVSS
                    Dim cvssValue As Double
                    ' As a worked example, 7,5 written under a comma-decimal culture fails the
                    ' invariant parse because NumberStyles.Float allows no group separators, and
                    ' the fallback conversion yields 7.5. Text written as 7.5 passes the invariant
                    ' parse in any culture.
                    If Not Double.TryParse(xn.InnerText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, cvssValue) Then cvssValue = xn.InnerText
                    CVSS = cvssValue
                Case InstallSoftwarePolicy.PROMPT_INTERVAL
                    PromptInterval = xn.InnerText
                Case InstallSoftwarePolicy.REBOOT_DEADLINE
                    RebootDeadline = xn.InnerText
                Case InstallSoftwarePolicy.SOFTWARE_UPDATE_MESSAGE
                    SoftwareUpdateMessage = xn.InnerText
                Case InstallSoftwarePolicy.IS_THIRD_PARTY
                    IsThirdParty = xn.InnerText
                Case InstallSoftwarePolicy.BEFORE_SCRIPT
                    BeforeScript = xn.InnerText
                Case InstallSoftwarePolicy.AFTER_SCRIPT
                    AfterScript = xn.InnerText
                Case InstallSoftwarePolicy.DAYS_AFTER
                    DaysAfter = xn.InnerText
                Case InstallSoftwarePolicy.SERVICE_BRANCH
                    ' Unlike the cases above, these use Convert.ToInt32, which parses with the
                    ' current culture and throws FormatException on empty or non-numeric text.
                    ServiceBranch = Convert.ToInt32(xn.InnerText)
                Case InstallSoftwarePolicy.FEATURE_UPDATES_DELAY
                    FeatureUpdatesDelay = Convert.ToInt32(xn.InnerText)
                Case InstallSoftwarePolicy.QUALITY_UPDATES_DELAY
                    QualityUpdatesDelay = Convert.ToInt32(xn.InnerText)
            End Select

            ' Moving by sibling visits every direct child but no nested element. Non-element
            ' children such as comments match no case and are passed over.
            xn = xn.NextSibling

        End While

    End Sub

    ''' <summary>
    ''' Returns False rather than throwing when obj is Nothing or of another type, because the
    ''' conversion or the first member access fails inside the Try and the Catch returns False. The
    ''' same happens if this policy's AfterScript or BeforeScript is Nothing, since .Equals is then
    ''' called on Nothing.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        Try
            Dim item As InstallSoftwarePolicy = obj

            If Not (Day = item.Day) Then
                Return False
            End If
            If Not (StartTime = item.StartTime) Then
                Return False
            End If
            If Not (Duration = item.Duration) Then
                Return False
            End If
            If Not (CustomAction = item.CustomAction) Then
                Return False
            End If
            If Not (Dates = item.Dates) Then
                Return False
            End If
            If Not (MonthlyOccurrence = item.MonthlyOccurrence) Then
                Return False
            End If
            If Not (LastDay = item.LastDay) Then
                Return False
            End If
            If Not (Occurrence = item.Occurrence) Then
                Return False
            End If
            If Not (CustomDays = item.CustomDays) Then
                Return False
            End If
            If Not (DaysAfter = item.DaysAfter) Then
                Return False
            End If
            ' String.Equals is ordinal and case-sensitive, so scripts that differ only in letter
            ' case are unequal.
            If Not (AfterScript.Equals(item.AfterScript)) Then
                Return False
            End If
            If Not (BeforeScript.Equals(item.BeforeScript)) Then
                Return False
            End If
            If Not (CVSS = item.CVSS) Then
                Return False
            End If
            If Not (FeatureUpdatesDelay = item.FeatureUpdatesDelay) Then
                Return False
            End If
            If Not (QualityUpdatesDelay = item.QualityUpdatesDelay) Then
                Return False
            End If
            If Not (IsThirdParty = item.IsThirdParty) Then
                Return False
            End If
            If Not (Options = item.Options) Then
                Return False
            End If
            If Not (PromptInterval = item.PromptInterval) Then
                Return False
            End If
            If Not (RebootDeadline = item.RebootDeadline) Then
                Return False
            End If
            If Not (ServiceBranch = item.ServiceBranch) Then
                Return False
            End If
            ' The Visual Basic = operator on strings treats Nothing and an empty string as equal,
            ' unlike the .Equals checks on the scripts above.
            If Not (SoftwareUpdateMessage = item.SoftwareUpdateMessage) Then
                Return False
            End If
            If Not (UpdateMode = item.UpdateMode) Then
                Return False
            End If
            If Not (Uptime = item.Uptime) Then
                Return False
            End If


            ' Reached only when every compared setting matched; each check above returns at the
            ' first difference.
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
End Namespace
