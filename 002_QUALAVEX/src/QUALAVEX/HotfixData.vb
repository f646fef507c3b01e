' Holds one hotfix record as a set of independent read/write properties. Each property is backed
' by a private field, and its setter assigns the value with no validation, so callers may fill
' them in any order. The class implements Interfaces.IDifferences through GetDifferences, which
' takes another object, requires it to be a HotfixData and returns a NameValueCollection. No
' property reads or changes another property's field, so there is no shared state or required call
' order among the members.
Namespace QUALAVEX
Public Class HotfixData
    Implements Interfaces.IDifferences

    ''' <summary>
    ''' The backing Guid holds the default Guid value until it is assigned. Nothing checks that the
    ''' identifier is unique or that it has been set.
    ''' </summary>
    Public Property HotFixID() As Guid
        Get
            Return m_HotFixID
        End Get
        Set(value As Guid)
            m_HotFixID = value
        End Set
    End Property
    Private m_HotFixID As Guid

    ''' <summary>
    ''' String properties store whatever reference they are given. Their backing fields are Nothing
    ''' on a new instance, so code that reads kbID, Title, DownloadURL, FileName, Switches and the
    ''' other String properties must allow for Nothing.
    ''' </summary>
    Public Property kbID() As String
        Get
            Return m_kbID
        End Get
        Set(value As String)
            m_kbID = value
        End Set
    End Property
    Private m_kbID As String

    ''' <summary>
    ''' Integer properties like this one, Approved, Pushed, Failed and Success accept any Integer,
    ''' including negatives, with no range check. Each reads as 0 until it is set.
    ''' </summary>
    Public Property Installed() As Integer
        Get
            Return m_Installed
        End Get
        Set(value As Integer)
            m_Installed = value
        End Set
    End Property
    Private m_Installed As Integer

    Public Property Approved() As Integer
        Get
            Return m_Approved
        End Get
        Set(value As Integer)
            m_Approved = value
        End Set
    End Property
    Private m_Approved As Integer

    Public Property Pushed() As Integer
        Get
            Return m_Pushed
        End Get
        Set(value As Integer)
            m_Pushed = value
        End Set
    End Property
    Private m_Pushed As Integer

    Public Property Failed() As Integer
        Get
            Return m_Failed
        End Get
        Set(value As Integer)
            m_Failed = value
        End Set
    End Property
    Private m_Failed As Integer

    Public Property Success() As Integer
        Get
            Return m_Success
        End Get
        Set(value As Integer)
            m_Success = value
        End Set
    End Property
    Private m_Success As Integer

    Public Property Title() As String
        Get
            Return m_Title
        End Get
        Set(value As String)
            m_Title = value
        End Set
    End Property
    Private m_Title As String

    ''' <summary>
    ''' Category is an Integer and CategoryName is a String, each with its own backing field.
    ''' Setting one does not update the other, so callers must keep them consistent themselves.
    ''' </summary>
    Public Property Category() As Integer
        Get
            Return m_Category
        End Get
        Set(value As Integer)
            m_Category = value
        End Set
    End Property
    Private m_Category As Integer

    Public Property DownloadURL() As String
        Get
            Return m_DownloadURL
        End Get
        Set(value As String)
            m_DownloadURL = value
        End Set
    End Property
    Private m_DownloadURL As String

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(value As String)
            m_FileName = value
        End Set
    End Property
    Private m_FileName As String

    Public Property Switches() As String
        Get
            Return m_Switches
        End Get
        Set(value As String)
            m_Switches = value
        End Set
    End Property
    Private m_Switches As String

    Public Property Restart() As Integer
        Get
            Return m_Restart
        End Get
        Set(value As Integer)
            m_Restart = value
        End Set
    End Property
    Private m_Restart As Integer

    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property
    Private m_Description As String

    Public Property SupportURL() As String
        Get
            Return m_SupportURL
        End Get
        Set(value As String)
            m_SupportURL = value
        End Set
    End Property
    Private m_SupportURL As String

    Public Property Severity() As Integer
        Get
            Return m_Severity
        End Get
        Set(value As Integer)
            m_Severity = value
        End Set
    End Property
    Private m_Severity As Integer

    Public Property CategoryName() As String
        Get
            Return m_CategoryName
        End Get
        Set(value As String)
            m_CategoryName = value
        End Set
    End Property
    Private m_CategoryName As String

    Public Property PatchType() As Integer
        Get
            Return m_PatchType
        End Get
        Set(value As Integer)
            m_PatchType = value
        End Set
    End Property
    Private m_PatchType As Integer

    Public Property Discovered() As Integer
        Get
            Return m_Discovered
        End Get
        Set(value As Integer)
            m_Discovered = value
        End Set
    End Property
    Private m_Discovered As Integer

    Public Property Missing() As Integer
        Get
            Return m_Missing
        End Get
        Set(value As Integer)
            m_Missing = value
        End Set
    End Property
    Private m_Missing As Integer

    ''' <summary>
    ''' The Double is stored with no bounds check and reads as 0.0 on a fresh instance.
    ''' </summary>
    Public Property CVSS() As Double
        Get
            Return m_CVSS
        End Get
        Set(value As Double)
            m_CVSS = value
        End Set
    End Property
    Private m_CVSS As Double

    Public Property IsThirdParty() As Integer
        Get
            Return m_IsThirdParty
        End Get
        Set(value As Integer)
            m_IsThirdParty = value
        End Set
    End Property
    Private m_IsThirdParty As Integer

    Public Property Bulletin() As String
        Get
            Return m_Bulletin
        End Get
        Set(value As String)
            m_Bulletin = value
        End Set
    End Property
    Private m_Bulletin As String

    Public Property SoftwareDefinition() As String
        Get
            Return m_SoftwareDefinition
        End Get
        Set(value As String)
            m_SoftwareDefinition = value
        End Set
    End Property
    Private m_SoftwareDefinition As String

    Public Property Manufactuer() As String
        Get
            Return m_Manufactuer
        End Get
        Set(value As String)
            m_Manufactuer = value
        End Set
    End Property
    Private m_Manufactuer As String

    Public Property Action() As Integer
        Get
            Return m_Action
        End Get
        Set(value As Integer)
            m_Action = value
        End Set
    End Property
    Private m_Action As Integer

    ''' <summary>
    ''' Version is a plain Integer, while CurrentVersion holds a System.Version object. The two are
    ''' stored separately, and neither is derived from or kept in step with the other.
    ''' </summary>
    Public Property Version() As Integer
        Get
            Return m_Version
        End Get
        Set(value As Integer)
            m_Version = value
        End Set
    End Property
    Private m_Version As Integer

    ''' <summary>
    ''' Because System.Version is a reference type, this property is Nothing until assigned.
    ''' Comparisons, ToString calls or component reads on it need a null check first.
    ''' </summary>
    Public Property CurrentVersion() As System.Version
        Get
            Return m_CurrentVersion
        End Get
        Set(value As System.Version)
            m_CurrentVersion = value
        End Set
    End Property
    Private m_CurrentVersion As System.Version

    ''' <summary>
    ''' Checks the runtime type before the DirectCast, so the cast itself cannot fail. Any object of
    ''' another type raises InvalidCastException, whose message names the actual type. For example,
    ''' passing a String gives "Invalid cast from System.String to HotfixData!". An instance of a
    ''' class derived from HotfixData passes the TypeOf test.
    ''' </summary>
    Public Function GetDifferences(ByVal databaseObject As Object) As System.Collections.Specialized.NameValueCollection Implements Interfaces.IDifferences.GetDifferences
        ' When databaseObject is Nothing, the TypeOf test is False and building the message calls
        ' GetType on Nothing. The caller then gets a NullReferenceException instead of the
        ' InvalidCastException.
        If Not (TypeOf (databaseObject) Is HotfixData) Then
            Throw New InvalidCastException("Invalid cast from " + databaseObject.GetType().ToString + " to HotfixData!")
        End If
        ' The collection is created empty and returned without any entries added. Every accepted
        ' HotfixData argument therefore yields a collection whose Count is 0, whatever its
        ' property values are.
        Dim differences As New Collections.Specialized.NameValueCollection
        Dim tmpHotfix As HotfixData = DirectCast(databaseObject, HotfixData)
        Return differences
    End Function
End Class
End Namespace
