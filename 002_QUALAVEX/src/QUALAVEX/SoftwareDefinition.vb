' Models one software package definition: descriptive text, identifiers, a version, catalog data,
' bit masks of the operating systems it applies to, an install search, and install, update and
' removal instructions held in DefinitionBasics. ConvertToXml writes everything as child elements
' of a single root, and each basics block is encrypted with the catalog key. RevertFromXmlDocument
' first calls ResetDefinition and then reads child elements by name, so any element left out keeps
' its default value. BuildHashIdentifier hashes the identifiers together with the encrypted basics
' and the search XML. VerifyLegitimateDefinition checks CatalogValidation as an RSA signature over
' that identifier.
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text

Namespace QUALAVEX
''' <summary>
''' Clone gives a deep copy of the search and of every basics block, so the copy can be edited
''' without changing the original's instructions.
''' </summary>
Public Class SoftwareDefinition
   Implements ICloneable
#Region "Strings"
   ''' <summary>
   ''' These values are the exact element names that both the writer and the reader use. Changing a
   ''' value means documents written with the old value no longer match any Case in
   ''' RevertFromXmlDocument, and their contents are skipped without an error.
   ''' </summary>
   Public Const DEFINITION_NAME As String = "DefinitionName"
   Public Const DEFINITION_DESCRIPTION As String = "DefinitionDescription"
   Public Const DEFINITION_MANUFACTURER As String = "DefinitionManufacturer"
   Public Const DEFINITION_PRODUCT As String = "DefinitionProduct"
   Public Const DEFINITION_GUID As String = "DefinitionGuid"
   Public Const EVVALIN_PRODUCT_KEY As String = "EvvalinProductKey"
   Public Const SOFTWARE_VERSION As String = "SoftwareVersion"
   Public Const INSTALL_SCRIPT As String = "InstallScript"
   Public Const UPDATE_SCRIPT As String = "UpdateScript"
   Public Const REMOVAL_SCRIPT As String = "RemovalScript"
   Public Const INSTALL_SEARCH As String = "InstallSearch"
   ''' <summary>
   ''' The plain basics element names are accepted only when reading. ConvertToXml writes only the
   ''' *_ENC forms below.
   ''' </summary>
   Public Const UPDATE_BASICS As String = "UpdateBasics"
   Public Const REMOVAL_BASICS As String = "RemovalBasics"
   Public Const INSTALL_BASICS As String = "InstallBasics"
   Public Const CATALOG_GUID As String = "CatalogGuid"
   Public Const CATALOG_NAME As String = "CatalogName"
   Public Const CATALOG_VALIDATION As String = "CatalogValidation"
   Public Const LANGUAGE_CODE As String = "LanguageCode"
   Public Const READINESS As String = "Readiness"
   Public Const OS_BITS As String = "OsBits"
   Public Const OS_TYPES As String = "OsTypes"
   Public Const OS_CLASSES As String = "OsClasses"
   Public Const INSTALL_BASICS_ENC As String = "InstallBasicsEnc"
   Public Const UPDATE_BASICS_ENC As String = "UpdateBasicsEnc"
   Public Const REMOVAL_BASICS_ENC As String = "RemovalBasicsEnc"
   Public Const IS_OPERATING_SYSTEM_PATCH As String = "OsPatch"
   ''' <summary>
   ''' ResetDefinition parses this same text as the default CatalogGuid.
   ''' </summary>
   Public Const NO_CATALOG_GUID As String = "ecae95be-30a8-11e5-bd4e-3553010c3b01"
   Public Const DEFINITION_CVSS As String = "CVSS"
   ''' <summary>
   ''' Used as the root element name of the definition document and also of each standalone document
   ''' built by DefinitionBasics.GetEncryptedText.
   ''' </summary>
   Public Const IMPORT_EXPORT_DEFINITION As String = "SoftwareDefinition"
   ''' <summary>
   ''' DownloadFiles wraps one DownloadFile element per file, and each of those holds the four
   ''' fields named below.
   ''' </summary>
   Public Const DEFINITION_BASICS_NODE As String = "DownloadFiles"
   Public Const DEFINITION_FILENODE As String = "DownloadFile"
   Public Const DEFINITION_DOWNLOADURL As String = "DownloadUrl"
   Public Const DEFINITION_FILELOCATION As String = "FileLocation"
   Public Const DEFINITION_MD5HASH As String = "MD5Validation"
   Public Const DEFINITION_ALIASNAME As String = "AliasName"
   Public Const EXECUTION_COMMAND As String = "ExecutionCommand"
   Public Const EXECUTION_PARAMETERS As String = "ExecutionParameters"
   Public Const PRE_INSTRUCTION_TYPE As String = "PreInstructionType"
   Public Const PRE_INSTRUCTION_SUPPORT As String = "PreInstructionSupport"
   Public Const PRE_INSTRUCTION_NOTE As String = "PreInstructionNote"
   Public Const POST_INSTRUCTION_TYPE As String = "PostInstructionType"
   Public Const POST_INSTRUCTION_SUPPORT As String = "PostInstructionSupport"
   Public Const POST_INSTRUCTION_NOTE As String = "PostInstructionNote"
   ''' <summary>
   ''' The catalog's public key: it checks CatalogValidation and seeds the cipher of the basics.
   ''' </summary>
   Public Const CATALOG_KEY As String = PatchUtilities.PATCHING_PUBLIC_KEY
#End Region

#Region "Fields"
   Private _definitionName As String
   Private _definitionDescription As String
   Private _definitionManufacturer As String
   Private _definitionProduct As String

   Private _definitionGuid As Guid
   Private _evvalinProductKey As Guid
   Private _softwareVersion As SuperVersion
   Private _catalogGuid As Guid
   Private _catalogName As String
   Private _catalogValidation As String
   Private _languageCode As String
   Private _readiness As Integer
   Private _applicableOSBits As Integer
   Private _applicableOSTypes As Integer
   Private _applicableOSClasses As Integer
   Private _isOSPatch As Boolean
   Private _cvss As Double

   Private _installSearchCheck As InstallSearch
   Private _installBasics As DefinitionBasics
   ''' <summary>
   ''' May be Nothing. ConvertToXml, Clone and BuildHashIdentifier all check for it, and the reader
   ''' creates it only when an update element is present.
   ''' </summary>
   Private _upgradeBasics As DefinitionBasics
   Private _removalBasics As DefinitionBasics

   ''' <summary>
   ''' FileName and SaveNeeded are copied by Clone but never written by ConvertToXml.
   ''' </summary>
   Private _definitionFileName As String
   Private _saveNeeded As Boolean

#End Region

   ''' <summary>
   ''' Setting InnerText stores the value as escaped text, so characters such as &lt; or &amp; in a
   ''' value cannot add markup.
   ''' </summary>
   Public Shared Sub AddNodeAndData(nodeName As String, nodeValue As String, parentNode As XmlElement, doc As XmlDocument)
      Dim elem As XmlElement = doc.CreateElement(nodeName)
      elem.InnerText = nodeValue
      parentNode.AppendChild(elem)
   End Sub

#Region "Properties"
   Public Property DefinitionName As String
      Get
         Return _definitionName
      End Get
      Set(value As String)
         _definitionName = value
      End Set
   End Property
   Public Property DefinitionDescription As String
      Get
         Return _definitionDescription
      End Get
      Set(value As String)
         _definitionDescription = value
      End Set
   End Property
   Public Property DefinitionManufacturer As String
      Get
         Return _definitionManufacturer
      End Get
      Set(value As String)
         _definitionManufacturer = value
      End Set
   End Property
   Public Property DefinitionProduct As String
      Get
         Return _definitionProduct
      End Get
      Set(value As String)
         _definitionProduct = value
      End Set
   End Property

   Public Property DefinitionGuid As Guid
      Get
         Return _definitionGuid
      End Get
      Set(value As Guid)
         _definitionGuid = value
      End Set
   End Property
   Public Property EvvalinProductKey As Guid
      Get
         Return _evvalinProductKey
      End Get
      Set(value As Guid)
         _evvalinProductKey = value
      End Set
   End Property
   Public Property SoftwareVersion As SuperVersion
      Get
         Return _softwareVersion
      End Get
      Set(value As SuperVersion)
         _softwareVersion = value
      End Set
   End Property
   Public Property CatalogGuid As Guid
      Get
         Return _catalogGuid
      End Get
      Set(value As Guid)
         _catalogGuid = value
      End Set
   End Property
   Public Property CatalogName As String
      Get
         Return _catalogName
      End Get
      Set(value As String)
         _catalogName = value
      End Set
   End Property
   Public Property CatalogValidation As String
      Get
         Return _catalogValidation
      End Get
      Set(value As String)
         _catalogValidation = value
      End Set
   End Property
   Public Property LanguageCode As String
      Get
         Return _languageCode
      End Get
      Set(value As String)
         _languageCode = value
      End Set
   End Property
   Public Property DefinitionReadiness As Integer
      Get
         Return _readiness
      End Get
      Set(value As Integer)
         _readiness = value
      End Set
   End Property
   Public Property ApplicableOperatingSystemBits As Integer
      Get
         Return _applicableOSBits
      End Get
      Set(value As Integer)
         _applicableOSBits = value
      End Set
   End Property
   Public Property ApplicableOperatingSystemTypes As Integer
      Get
         Return _applicableOSTypes
      End Get
      Set(value As Integer)
         _applicableOSTypes = value
      End Set
   End Property
   Public Property ApplicableOperatingSystemClasses As Integer
      Get
         Return _applicableOSClasses
      End Get
      Set(value As Integer)
         _applicableOSClasses = value
      End Set
   End Property
   Public Property IsOperatingSystemPatch As Boolean
      Get
         Return _isOSPatch
      End Get
      Set(value As Boolean)
         _isOSPatch = value
      End Set
   End Property
   Public Property CVSS As Double
      Get
         Return _cvss
      End Get
      Set(value As Double)
         _cvss = value
      End Set
   End Property
   Public Property InstallSearchCheck As InstallSearch
      Get
         Return _installSearchCheck
      End Get
      Set(value As InstallSearch)
         _installSearchCheck = value
      End Set
   End Property
   Public Property InstallBasics As DefinitionBasics
      Get
         Return _installBasics
      End Get
      Set(value As DefinitionBasics)
         _installBasics = value
      End Set
   End Property
   Public Property UpgradeBasics As DefinitionBasics
      Get
         Return _upgradeBasics
      End Get
      Set(value As DefinitionBasics)
         _upgradeBasics = value
      End Set
   End Property
   Public Property RemovalBasics As DefinitionBasics
      Get
         Return _removalBasics
      End Get
      Set(value As DefinitionBasics)
         _removalBasics = value
      End Set
   End Property
   Public Property FileName As String
      Get
         Return _definitionFileName
      End Get
      Set(value As String)
         _definitionFileName = value
      End Set
   End Property
   Public Property SaveNeeded As Boolean
      Get
         Return _saveNeeded
      End Get
      Set(value As Boolean)
         _saveNeeded = value
      End Set
   End Property
   ''' <summary>
   ''' Appends one marker character (ChrW(9641)) to the name while there are unsaved changes.
   ''' </summary>
   Public ReadOnly Property UIDisplayName As String
      Get
         If SaveNeeded Then
            Return DefinitionName & ChrW(9641)
         Else
            Return DefinitionName
         End If
      End Get
   End Property
#End Region

#Region "Constructors/Destructors"
   ''' <summary>
   ''' InstallSearchCheck and the basics objects must exist before ResetDefinition runs, because it
   ''' calls methods on them. Without them it would throw a NullReferenceException.
   ''' </summary>
   Public Sub New()
      CatalogName = ""
      LanguageCode = "en-Us"
      DefinitionReadiness = 0
      ApplicableOperatingSystemBits = 3
      ApplicableOperatingSystemTypes = 3
      ApplicableOperatingSystemClasses = 63
      FileName = String.Empty
      SaveNeeded = False
      InstallSearchCheck = New InstallSearch
      InstallBasics = New DefinitionBasics
      UpgradeBasics = Nothing
      RemovalBasics = New DefinitionBasics
      ResetDefinition()
   End Sub
#End Region

#Region "Methods"
   ''' <summary>
   ''' Resets only the text fields, the identifiers, the version, CVSS, CatalogGuid, the search and
   ''' the basics. CatalogName, CatalogValidation, LanguageCode, readiness, the OS masks and
   ''' IsOperatingSystemPatch keep their current values. A RevertFromXmlDocument on a reused
   ''' instance therefore keeps the earlier values of these when the document leaves them out.
   ''' </summary>
   Public Sub ResetDefinition()
      DefinitionName = ""
      DefinitionDescription = ""
      DefinitionManufacturer = ""
      DefinitionProduct = ""
      ' Each reset makes fresh identifiers. RevertFromXmlDocument overwrites them only when the
      ' document has DefinitionGuid and EvvalinProductKey elements.
      DefinitionGuid = Guid.NewGuid
      EvvalinProductKey = Guid.NewGuid
      SoftwareVersion = New SuperVersion("1.0.0")
      CVSS = 0.0
      CatalogGuid = New Guid("ecae95be-30a8-11e5-bd4e-3553010c3b01")
      InstallSearchCheck.SetAsAndSearch()
      InstallBasics.Reset()
      ' Drops any update block, so a definition stays without one unless the document supplies
      ' one.
      UpgradeBasics = Nothing
      RemovalBasics.Reset()
   End Sub

   ''' <summary>
   ''' Flat text fields come first, then one encrypted element per basics block, then the install
   ''' search in its own element. The reader matches by name, so the order has no effect on reading.
   ''' </summary>
   Public Overridable Function ConvertToXml() As String
      Dim doc As New XmlDocument
      Dim elem As XmlElement = doc.CreateElement(IMPORT_EXPORT_DEFINITION)
      doc.AppendChild(elem)

      AddNodeAndData(DEFINITION_NAME, DefinitionName, elem, doc)
      AddNodeAndData(DEFINITION_DESCRIPTION, DefinitionDescription, elem, doc)
      AddNodeAndData(DEFINITION_MANUFACTURER, DefinitionManufacturer, elem, doc)
      AddNodeAndData(DEFINITION_PRODUCT, DefinitionProduct, elem, doc)

      ' Guid.ToString uses the hyphenated form, which New Guid in the reader parses back.
      AddNodeAndData(DEFINITION_GUID, DefinitionGuid.ToString, elem, doc)
      AddNodeAndData(EVVALIN_PRODUCT_KEY, EvvalinProductKey.ToString, elem, doc)
      ' The reader hands this text to New SuperVersion, so the two must agree on the format.
      AddNodeAndData(SOFTWARE_VERSION, SoftwareVersion.ToString, elem, doc)

      AddNodeAndData(CATALOG_GUID, CatalogGuid.ToString, elem, doc)
      AddNodeAndData(CATALOG_NAME, CatalogName, elem, doc)
      AddNodeAndData(CATALOG_VALIDATION, CatalogValidation, elem, doc)
      AddNodeAndData(LANGUAGE_CODE, LanguageCode, elem, doc)

      AddNodeAndData(READINESS, DefinitionReadiness.ToString, elem, doc)
      ' CVSS is written with the current culture. It is read back in the invariant format first,
      ' falling back to the current culture, so both read back.
      AddNodeAndData(DEFINITION_CVSS, CVSS.ToString, elem, doc)
      AddNodeAndData(OS_BITS, ApplicableOperatingSystemBits.ToString, elem, doc)
      AddNodeAndData(OS_TYPES, ApplicableOperatingSystemTypes.ToString, elem, doc)
      AddNodeAndData(OS_CLASSES, ApplicableOperatingSystemClasses.ToString, elem, doc)
      ' Boolean.ToString gives "True" or "False", which CBool reads back.
      AddNodeAndData(IS_OPERATING_SYSTEM_PATCH, IsOperatingSystemPatch.ToString, elem, doc)

      Dim bascNode As XmlElement = doc.CreateElement(INSTALL_BASICS_ENC)
      elem.AppendChild(bascNode)
      bascNode.InnerText = InstallBasics.GetEncryptedText

      ' When there is no update block, the element is left out entirely, and the reader then keeps
      ' UpgradeBasics as Nothing after its reset.
      If Not IsNothing(UpgradeBasics) Then
         bascNode = doc.CreateElement(UPDATE_BASICS_ENC)
         elem.AppendChild(bascNode)
         bascNode.InnerText = UpgradeBasics.GetEncryptedText
      End If

      bascNode = doc.CreateElement(REMOVAL_BASICS_ENC)
      elem.AppendChild(bascNode)
      bascNode.InnerText = RemovalBasics.GetEncryptedText

      ' The reader passes only the first child of this element to RevertFromXmlNode, and an empty
      ' element becomes an AND search.
      bascNode = doc.CreateElement(INSTALL_SEARCH)
      elem.AppendChild(bascNode)
      InstallSearchCheck.StoreInXml(bascNode, doc)

      Return doc.OuterXml
   End Function

   ''' <summary>
   ''' Unknown element names are ignored. If a name repeats, the last one wins; basics are also
   ''' replaced because every load resets first. If both the plain and the _ENC form of a block
   ''' appear, the later one wins. A malformed Guid makes New Guid throw a FormatException, and a
   ''' non-numeric integer makes CInt throw an InvalidCastException, with the definition left partly
   ''' loaded.
   ''' </summary>
   Public Sub RevertFromXmlDocument(xmlDoc As XmlDocument)
      ' The first child is taken before the reset. A document with no root element makes
      ' DocumentElement Nothing, and this line then throws.
      Dim childNode As XmlNode = xmlDoc.DocumentElement.FirstChild
      ResetDefinition()
      While Not IsNothing(childNode)
         Select Case childNode.Name
            Case DEFINITION_NAME
               DefinitionName = childNode.InnerText
            Case DEFINITION_DESCRIPTION
               DefinitionDescription = childNode.InnerText
            Case DEFINITION_MANUFACTURER
               DefinitionManufacturer = childNode.InnerText
            Case DEFINITION_PRODUCT
               DefinitionProduct = childNode.InnerText
            Case DEFINITION_GUID
               DefinitionGuid = New Guid(childNode.InnerText)
            Case EVVALIN_PRODUCT_KEY
               EvvalinProductKey = New Guid(childNode.InnerText)
            Case SOFTWARE_VERSION
               SoftwareVersion = New SuperVersion(childNode.InnerText)
            Case INSTALL_SEARCH
               If childNode.HasChildNodes Then
                  InstallSearchCheck.RevertFromXmlNode(childNode.FirstChild)
               Else
                  InstallSearchCheck.SetAsAndSearch()
               End If

            Case INSTALL_BASICS
               InstallBasics.RetrieveFromXmlNode(childNode)
            Case UPDATE_BASICS
               If IsNothing(UpgradeBasics) Then
                  UpgradeBasics = New DefinitionBasics
               End If
               UpgradeBasics.RetrieveFromXmlNode(childNode)
            Case REMOVAL_BASICS
               RemovalBasics.RetrieveFromXmlNode(childNode)
            Case CATALOG_GUID
               CatalogGuid = New Guid(childNode.InnerText)
            Case CATALOG_NAME
               CatalogName = childNode.InnerText
            Case CATALOG_VALIDATION
               CatalogValidation = childNode.InnerText
            Case LANGUAGE_CODE
               LanguageCode = childNode.InnerText
            Case READINESS
               DefinitionReadiness = CInt(childNode.InnerText)

            Case INSTALL_BASICS_ENC
               InstallBasics.SetFromEncryptedText(childNode.InnerText)

            Case UPDATE_BASICS_ENC
               If IsNothing(UpgradeBasics) Then
                  UpgradeBasics = New DefinitionBasics
               End If
               UpgradeBasics.SetFromEncryptedText(childNode.InnerText)

            Case REMOVAL_BASICS_ENC
               RemovalBasics.SetFromEncryptedText(childNode.InnerText)

            Case DEFINITION_CVSS
               Dim cvssValue As Double
               ' Invariant parsing comes first. For example, "7.5" gives 7.5. Text such as "7,5",
               ' written under a comma-decimal culture, fails the invariant Float style (it does
               ' not allow thousands separators) and falls through to CDbl, which reads it as 7.5
               ' in that current culture.
               If Not Double.TryParse(childNode.InnerText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, cvssValue) Then cvssValue = CDbl(childNode.InnerText)
               CVSS = cvssValue

            Case OS_BITS
               ApplicableOperatingSystemBits = CInt(childNode.InnerText)
            Case OS_TYPES
               ApplicableOperatingSystemTypes = CInt(childNode.InnerText)
            Case OS_CLASSES
               ApplicableOperatingSystemClasses = CInt(childNode.InnerText)
            Case IS_OPERATING_SYSTEM_PATCH
               ' CBool accepts "True" or "False" in any letter case, and also numeric text, where
               ' any nonzero value is True.
               IsOperatingSystemPatch = CBool(childNode.InnerText)
         End Select
         childNode = childNode.NextSibling
      End While
   End Sub

   ''' <summary>
   ''' The constructor creates fresh Guids and a default version, and the lines below then overwrite
   ''' them with this instance's values.
   ''' </summary>
   Public Function Clone() As Object Implements ICloneable.Clone
      Dim retVal As New SoftwareDefinition
      retVal.DefinitionName = DefinitionName
      retVal.DefinitionDescription = DefinitionDescription
      retVal.DefinitionManufacturer = DefinitionManufacturer
      retVal.DefinitionProduct = DefinitionProduct
      retVal.DefinitionGuid = DefinitionGuid
      retVal.EvvalinProductKey = EvvalinProductKey
      retVal.SoftwareVersion = SoftwareVersion
      retVal.CatalogGuid = CatalogGuid
      retVal.CatalogValidation = CatalogValidation
      retVal.CatalogName = CatalogName
      retVal.LanguageCode = LanguageCode
      retVal.FileName = FileName
      retVal.SaveNeeded = SaveNeeded
      retVal.DefinitionReadiness = DefinitionReadiness
      retVal.CVSS = CVSS

      retVal.ApplicableOperatingSystemBits = ApplicableOperatingSystemBits
      retVal.ApplicableOperatingSystemTypes = ApplicableOperatingSystemTypes
      retVal.ApplicableOperatingSystemClasses = ApplicableOperatingSystemClasses
      retVal.IsOperatingSystemPatch = IsOperatingSystemPatch

      retVal.InstallSearchCheck = DirectCast(InstallSearchCheck.Clone, InstallSearch)

      retVal.InstallBasics = DirectCast(InstallBasics.Clone, DefinitionBasics)
      If Not IsNothing(UpgradeBasics) Then
         retVal.UpgradeBasics = DirectCast(UpgradeBasics.Clone, DefinitionBasics)
      Else
         retVal.UpgradeBasics = Nothing
      End If
      retVal.RemovalBasics = DirectCast(RemovalBasics.Clone, DefinitionBasics)
      Return (retVal)
   End Function

   ''' <summary>
   ''' Only the two Guids, the encrypted basics and the search XML go into the hash. Name,
   ''' description, version, CVSS, catalog name and the OS masks can change without changing the
   ''' identifier. The result stays the same for the same content only as long as GetEncryptedText
   ''' and ConvertToXml give the same text each time.
   ''' </summary>
   Public Function BuildHashIdentifier() As String
      Dim source As New StringBuilder
      source.Append(DefinitionGuid.ToString)
      source.Append(CatalogGuid.ToString)
      source.Append(InstallBasics.GetEncryptedText)
      If Not IsNothing(UpgradeBasics) Then
         source.Append(UpgradeBasics.GetEncryptedText)
      End If
      source.Append(RemovalBasics.GetEncryptedText)

      source.Append(InstallSearchCheck.ConvertToXml)

      ' The UTF-8 bytes of the concatenated text are hashed, and the hex digest is returned.
      Dim sha1 As New EvvaLinHash
      sha1.ComputeHash(Encoding.UTF8.GetBytes(source.ToString))

      Return sha1.DigestHex
   End Function

   ''' <summary>
   ''' Returns True only when CatalogValidation is a Base64 RSA signature, checked with SHA-1, over
   ''' the ASCII bytes of BuildHashIdentifier under the catalog public key. A signature that does
   ''' not match gives False. A CatalogValidation that is Nothing or not valid Base64 throws, and
   ''' the rethrow passes that exception to the caller.
   ''' </summary>
   Public Function VerifyLegitimateDefinition() As Boolean
      Dim xmlKey As String = CATALOG_KEY
      Using Provider As New RSACryptoServiceProvider(2048)

         Try
            Provider.FromXmlString(xmlKey)

            Dim RSASignature() As Byte = Convert.FromBase64String(CatalogValidation)

            Dim objUTF8 As New ASCIIEncoding
            Dim arrUTF8() As Byte = objUTF8.GetBytes(BuildHashIdentifier)

            If Provider.VerifyData(arrUTF8, New SHA1CryptoServiceProvider, RSASignature) Then
               Return True
            End If
         Catch ex As Exception
            Throw
         Finally
            ' Tells the provider not to keep its key container once it is disposed.
            Provider.PersistKeyInCsp = False

         End Try
      End Using
      Return False
   End Function

   ''' <summary>
   ''' Maps an InstallSearch.SearchType value to display text. Any other value is shown as its
   ''' number; for example, 99 gives "Unknown [99]".
   ''' </summary>
   Public Shared Function DescribeType(t As Integer) As String
      Select Case t
         Case InstallSearch.SearchType.DefinitelyNo
            Return "Definitely Not ready"
         Case InstallSearch.SearchType.MayBe
            Return "Maybe Ready"
         Case InstallSearch.SearchType.DefinitelyYes
            Return "Definitely Ready"
         Case Else
            Return String.Format("Unknown [{0}]", t)
      End Select
   End Function

   ''' <summary>
   ''' The three checks test whether the argument shares any set bit with the matching mask. With
   ''' the default bits mask 3, the value 2 gives 3 And 2 = 2, which is True, while 4 gives 0, which
   ''' is False. An argument of 0 always gives False.
   ''' </summary>
   Public Function IsOsBitSizeAllowed(osBitSize As Integer) As Boolean
      Return ((ApplicableOperatingSystemBits And osBitSize) <> 0)
   End Function
   Public Function IsOsTypeAllowed(osType As Integer) As Boolean
      Return ((ApplicableOperatingSystemTypes And osType) <> 0)
   End Function
   Public Function IsOsClassAllowed(osClass As Integer) As Boolean
      Return ((ApplicableOperatingSystemClasses And osClass) <> 0)
   End Function

#End Region

#Region "Embedded Classes"
   ''' <summary>
   ''' Holds one set of instructions: the files to download, a command with its parameters, and a
   ''' pre instruction and a post instruction. It is serialized as a small XML document, which the
   ''' parent definition stores encrypted.
   ''' </summary>
   Public Class DefinitionBasics
      Implements ICloneable
      Public DownloadFiles As New List(Of DownloadFileInformation)
      Public Class DownloadFileInformation
         Public DownloadUrl As String
         Public FileLocation As String
         Public MD5Validation As String
         Public AliasName As String = ""

         ''' <summary>
         ''' Wraps the alias in percent signs only where they are missing. "SETUP" and "%SETUP" both
         ''' become "%SETUP%". An empty alias becomes "%", because the one added sign counts as both
         ''' the start and the end.
         ''' </summary>
         Public ReadOnly Property AliasNameAsVariable As String
            Get
               Dim retVal As String = AliasName
               If Not retVal.StartsWith("%") Then
                  retVal = "%" + retVal
               End If
               If Not retVal.EndsWith("%") Then
                  retVal = retVal + "%"
               End If
               Return retVal
            End Get
         End Property
      End Class

      Public ExecutionCommand As String
      Public ExecutionParameters As String
      ''' <summary>
      ''' Reset replaces both instructions with new DoNothing instances, so after a reset or a load
      ''' they are never Nothing.
      ''' </summary>
      Public PreInstruction As AdvancedInstruction
      Public PostInstruction As AdvancedInstruction

      ''' <summary>
      ''' Bits of the ApplicableOperatingSystem* masks; the constructor's defaults (3, 3 and 63) allow
      ''' every one of them.
      ''' </summary>
      Public Enum OperatingSystemSide
         OS32Bit = 1
         OS64Bit = 2
      End Enum

      Public Enum OperatingSystemType
         DesktopWorkstation = 1
         Server = 2
      End Enum

      ''' <summary>
      ''' Each value is a single bit, so a mask combines them. For example, 4 + 32 = 36 allows only
      ''' the Windows7Or2008ServerR2 and Windows10 classes in IsOsClassAllowed.
      ''' </summary>
      Public Enum OperatingSystemClass
         WindowsXPOrLower = 1
         WindowsVista_2008Server = 2
         Windows7Or2008ServerR2 = 4
         Windows8_0Or2012Server = 8
         Windows8_1Or2012ServerR2 = 16
         Windows10 = 32
      End Enum

      ''' <summary>
      ''' Variable names the patching code hands to the instructions' scripts.
      ''' </summary>
      Public Class CString
         Public Const RunSearchSoftInstallLocation As String = PackedScript.IV_SOFTWARE_LOCATION
      End Class

      ''' <summary>
      ''' Stored in XML as its integer value and read back with CInt.
      ''' </summary>
      Public Enum AdvancedInstructionTypes
         DoNothing = 0
         RunVBScript = 1
         RunBatchFile = 2
         RunPowershell = 3
         RunPowershellBypass = 4
         RunCustomScript = 5
         RunRemoteAgentScript = 6
      End Enum

      Public Class AdvancedInstruction
         Implements ICloneable

         Public InstructionType As AdvancedInstructionTypes = AdvancedInstructionTypes.DoNothing
         Public InstructionSupport As String = ""
         Public InstructionNote As String = ""

         ''' <summary>
         ''' The copy starts with a new, empty RuntimeVariables dictionary.
         ''' </summary>
         Public Function Clone() As Object Implements ICloneable.Clone
            Return (New AdvancedInstruction With {.InstructionType = InstructionType,
                                                 .InstructionSupport = InstructionSupport,
                                                 .InstructionNote = InstructionNote})
         End Function

         ''' <summary>
         ''' Not written by StoreInXmlNode, so it exists only in memory.
         ''' </summary>
         Public Property RuntimeVariables As New Dictionary(Of String, String)
      End Class

      Public Sub Reset()
         DownloadFiles.Clear()
         ExecutionCommand = ""
         ExecutionParameters = ""
         PreInstruction = New AdvancedInstruction
         PostInstruction = New AdvancedInstruction
      End Sub

      ''' <summary>
      ''' Builds new DownloadFileInformation objects, so list entries are not shared between the
      ''' copy and the original.
      ''' </summary>
      Public Function Clone() As Object Implements ICloneable.Clone
         Dim retVal As New DefinitionBasics
         For Each file As DownloadFileInformation In DownloadFiles
            Dim newFile As New DefinitionBasics.DownloadFileInformation
            newFile.DownloadUrl = file.DownloadUrl
            newFile.FileLocation = file.FileLocation
            newFile.MD5Validation = file.MD5Validation
            newFile.AliasName = file.AliasName
            retVal.DownloadFiles.Add(newFile)
         Next
         retVal.ExecutionCommand = ExecutionCommand
         retVal.ExecutionParameters = ExecutionParameters

         retVal.PreInstruction = DirectCast(PreInstruction.Clone, AdvancedInstruction)
         retVal.PostInstruction = DirectCast(PostInstruction.Clone, AdvancedInstruction)

         Return retVal
      End Function

      ''' <summary>
      ''' The DownloadFiles element goes under rootNode first, followed by the command, the
      ''' parameters and the six instruction fields as its siblings.
      ''' </summary>
      Public Sub StoreInXmlNode(rootNode As XmlElement, doc As XmlDocument)
         Dim basicsNode As XmlElement = doc.CreateElement(DEFINITION_BASICS_NODE)
         rootNode.AppendChild(basicsNode)
         For Each dfile As DownloadFileInformation In DownloadFiles
            Dim fileNode As XmlElement = doc.CreateElement(DEFINITION_FILENODE)
            basicsNode.AppendChild(fileNode)
            AddNodeAndData(DEFINITION_DOWNLOADURL, dfile.DownloadUrl, fileNode, doc)
            AddNodeAndData(DEFINITION_FILELOCATION, dfile.FileLocation, fileNode, doc)
            AddNodeAndData(DEFINITION_MD5HASH, dfile.MD5Validation, fileNode, doc)
            AddNodeAndData(DEFINITION_ALIASNAME, dfile.AliasName, fileNode, doc)
         Next
         AddNodeAndData(EXECUTION_COMMAND, ExecutionCommand, rootNode, doc)
         AddNodeAndData(EXECUTION_PARAMETERS, ExecutionParameters, rootNode, doc)

         AddNodeAndData(PRE_INSTRUCTION_TYPE, CInt(PreInstruction.InstructionType).ToString, rootNode, doc)
         AddNodeAndData(PRE_INSTRUCTION_SUPPORT, PreInstruction.InstructionSupport, rootNode, doc)
         AddNodeAndData(PRE_INSTRUCTION_NOTE, PreInstruction.InstructionNote, rootNode, doc)

         AddNodeAndData(POST_INSTRUCTION_TYPE, CInt(PostInstruction.InstructionType).ToString, rootNode, doc)
         AddNodeAndData(POST_INSTRUCTION_SUPPORT, PostInstruction.InstructionSupport, rootNode, doc)
         AddNodeAndData(POST_INSTRUCTION_NOTE, PostInstruction.InstructionNote, rootNode, doc)
      End Sub

      ''' <summary>
      ''' Reset runs first, so fields missing from the node become empty or DoNothing, not their
      ''' earlier values.
      ''' </summary>
      Public Sub RetrieveFromXmlNode(basicsNode As XmlNode)
         Dim childNode As XmlNode = basicsNode.FirstChild
         Reset()
         While Not IsNothing(childNode)
            Select Case childNode.Name
               Case DEFINITION_BASICS_NODE
                  ' Each child of DownloadFiles becomes one entry, whatever its element name.
                  ' Subfields that are missing stay Nothing, except AliasName, which stays "".
                  For Each fileNode As XmlNode In childNode.ChildNodes
                     Dim retFile As New DefinitionBasics.DownloadFileInformation
                     For Each downloadFileNode As XmlNode In fileNode
                        Select Case downloadFileNode.Name
                           Case DEFINITION_DOWNLOADURL
                              retFile.DownloadUrl = downloadFileNode.InnerText
                           Case DEFINITION_FILELOCATION
                              retFile.FileLocation = downloadFileNode.InnerText
                           Case DEFINITION_MD5HASH
                              retFile.MD5Validation = downloadFileNode.InnerText
                           Case DEFINITION_ALIASNAME
                              retFile.AliasName = downloadFileNode.InnerText
                        End Select
                     Next
                     DownloadFiles.Add(retFile)
                  Next
               Case EXECUTION_COMMAND
                  ExecutionCommand = childNode.InnerText
               Case EXECUTION_PARAMETERS
                  ExecutionParameters = childNode.InnerText
               Case PRE_INSTRUCTION_TYPE
                  ' The integer is stored without a range check, so a number that is not one of
                  ' the enum's values is kept as it is.
                  PreInstruction.InstructionType = CInt(childNode.InnerText)
               Case PRE_INSTRUCTION_SUPPORT
                  PreInstruction.InstructionSupport = childNode.InnerText
               Case PRE_INSTRUCTION_NOTE
                  PreInstruction.InstructionNote = childNode.InnerText
               Case POST_INSTRUCTION_TYPE
                  PostInstruction.InstructionType = CInt(childNode.InnerText)
               Case POST_INSTRUCTION_SUPPORT
                  PostInstruction.InstructionSupport = childNode.InnerText
               Case POST_INSTRUCTION_NOTE
                  PostInstruction.InstructionNote = childNode.InnerText
            End Select
            childNode = childNode.NextSibling
         End While
      End Sub

      ''' <summary>
      ''' Serializes this block into its own document under the root element name, then encrypts the
      ''' resulting XML text with EvvaLinSecurity keyed by CATALOG_KEY.
      ''' </summary>
      Public Function GetEncryptedText() As String
         Dim source As New XmlDocument
         Dim flat As XmlElement = source.CreateElement(IMPORT_EXPORT_DEFINITION)
         source.AppendChild(flat)
         StoreInXmlNode(flat, source)

         Dim mySecure As New EvvaLinSecurity(CATALOG_KEY)
         Return mySecure.Encrypt(source.OuterXml)
      End Function

      ''' <summary>
      ''' Reverses GetEncryptedText. With XmlResolver set to Nothing, external references in the
      ''' decrypted XML are not resolved. Text that does not decrypt to XML makes LoadXml throw an
      ''' XmlException before any field changes.
      ''' </summary>
      Public Sub SetFromEncryptedText(text As String)
         Dim mySecure As New EvvaLinSecurity(CATALOG_KEY)
         Dim xmlDoc As New XmlDocument
         xmlDoc.XmlResolver = Nothing
         xmlDoc.LoadXml(mySecure.Decrypt(text))
         RetrieveFromXmlNode(xmlDoc.DocumentElement)
      End Sub
   End Class
#End Region

End Class
End Namespace
