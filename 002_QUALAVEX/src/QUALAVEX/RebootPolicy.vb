' Holds a reboot policy's settings and converts them to and from XML, adding reboot-specific
' fields to the schedule fields inherited from SchedulePolicyBase. ConvertToXml writes 26 settings
' as child elements of one root element and returns the markup. RevertFromXmlDocument walks a
' node's children and assigns each setting whose element name matches. Both methods derive each
' setting's element name from a td.ifc call with the same numeric argument, so the argument for a
' setting must stay identical in both methods for a round trip to restore it. Equals compares the
' same 26 settings one by one.
Imports System.Xml

Namespace QUALAVEX
Public Class RebootPolicy
    Inherits SchedulePolicyBase

    Public Sub New()
        ' The strings start empty rather than Nothing because Equals calls .Equals on them, and a
        ' Nothing value there throws, which Equals turns into False.
        Me.ServerAlertMessage = ""
        Me.RebootMessage = ""
        Me.DeadlineMessage = ""
        Me.BeforeScript = ""
        Me.AfterScript = ""
    End Sub
#Region " Constants "
    ''' <summary>
    ''' Codes c1 to c26 follow the same order in which ConvertToXml writes its elements, one code
    ''' per setting.
    ''' </summary>
    Public Const REBOOT_MODE As String = "c1"
    Public Const DEADLINE_PROMPT_DURATION As String = "c2"
    Public Const REBOOT_ACTION As String = "c3"
    Public Const EXTENDED_REBOOT As String = "c4"
    Public Const POLICY_DAY As String = "c5"
    Public Const START_TIME As String = "c6"
    Public Const POLICY_DURATION As String = "c7"
    Public Const CUSTOM_ACTION As String = "c8"
    Public Const POLICY_DATES As String = "c9"
    Public Const MONTHLY_OCCURRENCE As String = "c10"
    Public Const LAST_DAY As String = "c11"
    Public Const POLICY_OCCURRENCE As String = "c12"
    Public Const CUSTOM_DAYS As String = "c13"
    Public Const POLICY_OPTIONS As String = "c14"
    Public Const IGNORE_TIME As String = "c15"
    Public Const REBOOT_ALERT As String = "c16"
    Public Const REBOOT_TICKET_CATEGORY As String = "c17"
    Public Const REBOOT_REPORT_CATEGORY As String = "c18"
    Public Const SERVER_ALERT_MESSAGE As String = "c19"
    Public Const PROMPT_INTERVAL As String = "c20"
    Public Const REBOOT_DEADLINE As String = "c21"
    Public Const WORKSTATION_SUPPRESSED_OPTIONS As String = "c22"
    Public Const REBOOT_MESSAGE As String = "c23"
    Public Const DEADLINE_MESSAGE As String = "c24"
    Public Const BEFORE_SCRIPT As String = "c25"
    Public Const AFTER_SCRIPT As String = "c26"
#End Region

#Region " Data Members "
    Private _rebootMode As Integer
    Private _deadlinePromptDuration As Integer
    Private _rebootAction As Integer
    Private _extendReboot As Integer
    Private _options As Integer
    Private _ignoreTime As Integer
    Private _rebootAlert As Integer
    Private _rebootTicketCategory As Integer
    Private _rebootReportCategory As Integer
    Private _serverAlertMessage As String
    Private _promptInterval As Integer
    Private _rebootDeadline As Integer
    Private _workstationSuppressedOptions As Integer
    Private _rebootMessage As String
    Private _deadlineMessage As String
    Private _beforeScript As String
    Private _afterScript As String
#End Region

    ''' <summary>
    ''' Creates an element named nodeName in doc, stores nodeValue as its text and appends it as the
    ''' last child of parentNode, so repeated calls keep the calling order.
    ''' </summary>
    Public Shared Sub AddNodeAndData(ByVal nodeName As String, ByVal nodeValue As String, ByVal parentNode As XmlElement, ByVal doc As XmlDocument)
        Dim node As XmlElement = doc.CreateElement(nodeName)
        With node
            ' InnerText stores the value as text content, so characters such as < or & in messages
            ' or scripts are escaped on output instead of being parsed as markup.
            .InnerText = nodeValue
        End With
        ' The element is created by doc but is not attached to any parent until this call;
        ' parentNode must also come from doc, or AppendChild throws an ArgumentException.
        parentNode.AppendChild(node)
    End Sub

#Region " Reboot Machine properties "
    Public Property RebootMode() As Integer
        Get
            Return _rebootMode
        End Get
        Set(value As Integer)
            _rebootMode = value
        End Set
    End Property

    Public Property DeadlinePromptDuration() As Integer
        Get
            Return _deadlinePromptDuration
        End Get
        Set(value As Integer)
            _deadlinePromptDuration = value
        End Set
    End Property

    Public Property RebootAction() As Integer
        Get
            Return _rebootAction
        End Get
        Set(value As Integer)
            _rebootAction = value
        End Set
    End Property

    Public Property ExtendReboot() As Integer
        Get
            Return _extendReboot
        End Get
        Set(value As Integer)
            _extendReboot = value
        End Set
    End Property

    Public Property Options() As Integer
        Get
            Return _options
        End Get
        Set(value As Integer)
            _options = value
        End Set
    End Property

    Public Property IgnoreTime() As Integer
        Get
            Return _ignoreTime
        End Get
        Set(value As Integer)
            _ignoreTime = value
        End Set
    End Property

    Public Property RebootAlert() As Integer
        Get
            Return _rebootAlert
        End Get
        Set(value As Integer)
            _rebootAlert = value
        End Set
    End Property

    Public Property RebootTicketCategory() As Integer
        Get
            Return _rebootTicketCategory
        End Get
        Set(value As Integer)
            _rebootTicketCategory = value
        End Set
    End Property

    Public Property RebootReportCategory() As Integer
        Get
            Return _rebootReportCategory
        End Get
        Set(value As Integer)
            _rebootReportCategory = value
        End Set
    End Property

    Public Property ServerAlertMessage() As String
        Get
            Return _serverAlertMessage
        End Get
        Set(value As String)
            _serverAlertMessage = value
        End Set
    End Property

    Public Property PromptInterval() As Integer
        Get
            Return _promptInterval
        End Get
        Set(value As Integer)
            _promptInterval = value
        End Set
    End Property

    Public Property RebootDeadline() As Integer
        Get
            Return _rebootDeadline
        End Get
        Set(value As Integer)
            _rebootDeadline = value
        End Set
    End Property

    Public Property WorkstationSuppressedOptions() As Integer
        Get
            Return _workstationSuppressedOptions
        End Get
        Set(value As Integer)
            _workstationSuppressedOptions = value
        End Set
    End Property

    Public Property RebootMessage() As String
        Get
            Return _rebootMessage
        End Get
        Set(value As String)
            _rebootMessage = value
        End Set
    End Property

    Public Property DeadlineMessage() As String
        Get
            Return _deadlineMessage
        End Get
        Set(value As String)
            _deadlineMessage = value
        End Set
    End Property

    Public Property BeforeScript() As String
        Get
            Return _beforeScript
        End Get
        Set(value As String)
            _beforeScript = value
        End Set
    End Property

    Public Property AfterScript() As String
        Get
            Return _afterScript
        End Get
        Set(value As String)
            _afterScript = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Builds a fresh document with one root element and a child element per setting, then
    ''' serialises it. For example, with RebootMode = 3 and LastDay = True, the RebootMode element
    ''' holds the text 3 and the LastDay element holds True. DaysAfter and the next-window times
    ''' from the base class are not written.
    ''' </summary>
    Public Function ConvertToXml() As String
        Dim xmlDoc As New XmlDocument()
        ' A single root is required because an XmlDocument accepts only one document element;
        ' every setting hangs beneath it.
        Dim parentNode As XmlElement = xmlDoc.CreateElement(td.ifc(29296))
        xmlDoc.AppendChild(parentNode)
        AddNodeAndData(td.ifc(29917), RebootMode.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29904), DeadlinePromptDuration.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29907), RebootAction.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29910), ExtendReboot.ToString(), parentNode, xmlDoc)
        ' From here through CustomDays the values come from the SchedulePolicyBase properties
        ' rather than from this class's fields.
        AddNodeAndData(td.ifc(29897), Day.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29900), StartTime.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29903), Duration.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29890), CustomAction.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29893), Dates.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29944), MonthlyOccurrence.ToString(), parentNode, xmlDoc)
        ' Boolean.ToString writes True or False, which CBool in RevertFromXmlDocument reads back.
        AddNodeAndData(td.ifc(29948), LastDay.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29936), Occurrence.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29940), CustomDays.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29928), Options.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29932), IgnoreTime.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29920), RebootAlert.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29924), RebootTicketCategory.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29848), RebootReportCategory.ToString(), parentNode, xmlDoc)
        ' String settings are written unchanged, so an empty message produces an empty element and
        ' reads back as an empty string.
        AddNodeAndData(td.ifc(29852), ServerAlertMessage, parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29840), PromptInterval.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29844), RebootDeadline.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29832), WorkstationSuppressedOptions.ToString(), parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29836), RebootMessage, parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29293), DeadlineMessage, parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29281), BeforeScript, parentNode, xmlDoc)
        AddNodeAndData(td.ifc(29285), AfterScript, parentNode, xmlDoc)
        ' OuterXml of the document yields the root element's markup with no XML declaration,
        ' because none was added.
        Return xmlDoc.OuterXml
    End Function

    ''' <summary>
    ''' Reads only the direct children of xmlNod, so the caller must pass the element whose children
    ''' are the settings, such as the root that ConvertToXml produces. A setting with no matching
    ''' child keeps its current value. If a conversion fails partway, the settings already assigned
    ''' stay changed.
    ''' </summary>
    Public Sub RevertFromXmlDocument(ByVal xmlNod As XmlNode)
        Dim child As XmlNode = xmlNod.FirstChild
        While Not child Is Nothing
            ' Element names are compared as exact, case-sensitive strings. A child that matches no
            ' case is skipped, and if two children share a name, the later one wins.
            Select Case child.Name
                Case td.ifc(29917)
                    ' CInt on text parses a number and rounds to the nearest whole value, with
                    ' halves going to the even neighbour, so 2.5 becomes 2. Text that is not
                    ' numeric, including an empty element, throws InvalidCastException.
                    RebootMode = CInt(child.InnerText)
                Case td.ifc(29904)
                    DeadlinePromptDuration = CInt(child.InnerText)
                Case td.ifc(29907)
                    RebootAction = CInt(child.InnerText)
                Case td.ifc(29910)
                    ExtendReboot = CInt(child.InnerText)
                Case td.ifc(29897)
                    Day = CInt(child.InnerText)
                Case td.ifc(29900)
                    StartTime = CInt(child.InnerText)
                Case td.ifc(29903)
                    Duration = CInt(child.InnerText)
                Case td.ifc(29890)
                    CustomAction = CInt(child.InnerText)
                Case td.ifc(29893)
                    Dates = CInt(child.InnerText)
                Case td.ifc(29944)
                    MonthlyOccurrence = CInt(child.InnerText)
                Case td.ifc(29948)
                    ' CBool accepts True or False as written by ConvertToXml, and also accepts
                    ' numeric text, where 0 is False and any other number is True.
                    LastDay = CBool(child.InnerText)
                Case td.ifc(29936)
                    Occurrence = CInt(child.InnerText)
                Case td.ifc(29940)
                    CustomDays = CInt(child.InnerText)
                Case td.ifc(29928)
                    Options = CInt(child.InnerText)
                Case td.ifc(29932)
                    IgnoreTime = CInt(child.InnerText)
                Case td.ifc(29920)
                    RebootAlert = CInt(child.InnerText)
                Case td.ifc(29924)
                    RebootTicketCategory = CInt(child.InnerText)
                Case td.ifc(29848)
                    RebootReportCategory = CInt(child.InnerText)
                Case td.ifc(29852)
                    ' Text settings are taken as they stand with no conversion, so they cannot
                    ' fail the way the numeric cases can.
                    ServerAlertMessage = child.InnerText
                Case td.ifc(29840)
                    PromptInterval = CInt(child.InnerText)
                Case td.ifc(29844)
                    RebootDeadline = CInt(child.InnerText)
                Case td.ifc(29832)
                    WorkstationSuppressedOptions = CInt(child.InnerText)
                Case td.ifc(29836)
                    RebootMessage = child.InnerText
                Case td.ifc(29293)
                    DeadlineMessage = child.InnerText
                Case td.ifc(29281)
                    BeforeScript = child.InnerText
                Case td.ifc(29285)
                    AfterScript = child.InnerText
            End Select
            ' Advancing by sibling visits children in document order and ends when the last child
            ' returns Nothing.
            child = child.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Compares the 26 settings that ConvertToXml writes and returns False at the first difference.
    ''' DaysAfter and the next-window times are not compared. Any exception raised during the
    ''' comparison is swallowed, and the result is False.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Try
            ' When obj is Nothing, DirectCast yields Nothing and the first pol access throws a
            ' NullReferenceException. When obj is another type, DirectCast throws an
            ' InvalidCastException. Both are caught, so the result is False.
            Dim pol As RebootPolicy = DirectCast(obj, RebootPolicy)

            If Day <> pol.Day Then Return False
            If StartTime <> pol.StartTime Then Return False
            If Duration <> pol.Duration Then Return False
            If CustomAction <> pol.CustomAction Then Return False
            If Dates <> pol.Dates Then Return False
            If MonthlyOccurrence <> pol.MonthlyOccurrence Then Return False
            If LastDay <> pol.LastDay Then Return False
            If Occurrence <> pol.Occurrence Then Return False
            If CustomDays <> pol.CustomDays Then Return False
            ' String.Equals compares ordinally and case-sensitively. If this instance's string is
            ' Nothing, the call throws, and the result is False even when the other policy's
            ' string is Nothing too.
            If Not AfterScript.Equals(pol.AfterScript) Then Return False
            If Not BeforeScript.Equals(pol.BeforeScript) Then Return False
            If Not DeadlineMessage.Equals(pol.DeadlineMessage) Then Return False
            If DeadlinePromptDuration <> pol.DeadlinePromptDuration Then Return False
            If ExtendReboot <> pol.ExtendReboot Then Return False
            If IgnoreTime <> pol.IgnoreTime Then Return False
            If Options <> pol.Options Then Return False
            If PromptInterval <> pol.PromptInterval Then Return False
            If RebootAction <> pol.RebootAction Then Return False
            If RebootAlert <> pol.RebootAlert Then Return False
            If RebootDeadline <> pol.RebootDeadline Then Return False
            If Not RebootMessage.Equals(pol.RebootMessage) Then Return False
            If RebootMode <> pol.RebootMode Then Return False
            If RebootReportCategory <> pol.RebootReportCategory Then Return False
            If RebootTicketCategory <> pol.RebootTicketCategory Then Return False
            If Not ServerAlertMessage.Equals(pol.ServerAlertMessage) Then Return False
            If WorkstationSuppressedOptions <> pol.WorkstationSuppressedOptions Then Return False
            Return True
        Catch ex As Exception
        End Try
        ' This line is reached only when the comparison threw, because every normal path returns
        ' inside the Try.
        Return False
    End Function

End Class

End Namespace
