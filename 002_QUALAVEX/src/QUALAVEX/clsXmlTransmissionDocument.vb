Namespace QUALAVEX
    ''' <summary>
    ''' One transmission of the probe channel, request or reply, as XML:
    ''' &lt;Transmission&gt; with &lt;MetaData&gt; (ComputerId, Version, ClientId, LocationId,
    ''' CommandCode, Password, StatusFlags), &lt;Status&gt; and &lt;Data&gt; (an &lt;Item Name=""&gt;
    ''' per value), &lt;Events&gt; (an &lt;Event Level="" Date=""&gt; per event) and, in a reply,
    ''' &lt;Commands&gt; and the lists the server sends in &lt;Data&gt;. On the wire the XML text
    ''' is UTF-8 in Base64. A reply's element names may be numbers, which XML writes escaped
    ''' (XmlConvert.EncodeName: 58461 is _x0035_8461); parsing turns them back.
    ''' </summary>
    Public Class clsXmlTransmissionDocument
        Public ReadOnly Property XmlDoc As New Xml.XmlDocument
        Public ReadOnly Property CommandsNode As Xml.XmlNode
        Public ReadOnly Property DataNode As Xml.XmlNode

        Public Sub CreateRequestNodes()
            Dim root As Xml.XmlElement = XmlDoc.CreateElement("Transmission")
            XmlDoc.AppendChild(root)
            For Each name As String In {"MetaData", "Status", "Events", "Data"}
                root.AppendChild(XmlDoc.CreateElement(name))
            Next
            _DataNode = root("Data")
        End Sub

        Private Function AddElement(ByVal parent As String, ByVal name As String, ByVal value As String) As Xml.XmlElement
            Dim element As Xml.XmlElement = XmlDoc.CreateElement(name)
            element.InnerText = If(value, "")
            XmlDoc.DocumentElement(parent).AppendChild(element)
            Return element
        End Function

        Public Sub SetMetaDataComputerId(ByVal value As String)
            AddElement("MetaData", "ComputerId", value)
        End Sub

        Public Sub SetMetaDataVersion(ByVal value As String)
            AddElement("MetaData", "Version", value)
        End Sub

        Public Sub SetMetaDataClientId(ByVal value As String)
            AddElement("MetaData", "ClientId", value)
        End Sub

        Public Sub SetMetaDataLocationId(ByVal value As String)
            AddElement("MetaData", "LocationId", value)
        End Sub

        Public Sub SetMetaDataCommandCode(ByVal value As String)
            AddElement("MetaData", "CommandCode", value)
        End Sub

        Public Sub SetMetaDataPassword(ByVal value As String)
            AddElement("MetaData", "Password", value)
        End Sub

        Public Sub SetMetaDataStatusFlags(ByVal flags As Integer)
            AddElement("MetaData", "StatusFlags", flags.ToString())
        End Sub

        Public Sub AddStatusToRequest(ByVal name As String, ByVal value As String)
            AddElement("Status", "Item", value).SetAttribute("Name", name)
        End Sub

        Public Sub AddEventToRequest(ByVal text As String, ByVal level As Integer, ByVal eventDate As Date)
            Dim element As Xml.XmlElement = AddElement("Events", "Event", text)
            element.SetAttribute("Level", level.ToString())
            element.SetAttribute("Date", Settings.FormatTimeForEvvaLinServer(eventDate))
        End Sub

        Public Sub AddNamedValueCollectionToRequest(ByVal values As Specialized.NameValueCollection)
            For Each key As String In values.Keys
                AddElement("Data", "Item", values(key)).SetAttribute("Name", key)
            Next
        End Sub

        Public Function ConvertToEncodedString() As String
            Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(XmlDoc.OuterXml))
        End Function

        Public Shared Function ConvertServerResponseToReadableString(ByVal response As String) As String
            Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(response.Trim()))
        End Function

        ''' <summary>
        ''' Loads the transmission, element names unescaped; CommandsNode and DataNode are its
        ''' &lt;Commands&gt; and &lt;Data&gt;, Nothing when it has none.
        ''' </summary>
        Public Sub ParseServerReturnString(ByVal text As String)
            Dim received As New Xml.XmlDocument
            received.LoadXml(text)
            XmlDoc.RemoveAll()
            XmlDoc.AppendChild(CopyWithNames(received.DocumentElement))
            _CommandsNode = XmlDoc.DocumentElement("Commands")
            _DataNode = XmlDoc.DocumentElement("Data")
        End Sub

        Private Function CopyWithNames(ByVal source As Xml.XmlNode) As Xml.XmlNode
            If source.NodeType <> Xml.XmlNodeType.Element Then Return XmlDoc.ImportNode(source, False)
            Dim element As Xml.XmlElement = XmlDoc.CreateElement(Xml.XmlConvert.DecodeName(source.Name))
            For Each attribute As Xml.XmlAttribute In source.Attributes
                element.SetAttribute(attribute.Name, attribute.Value)
            Next
            For Each child As Xml.XmlNode In source.ChildNodes
                element.AppendChild(CopyWithNames(child))
            Next
            Return element
        End Function
    End Class
End Namespace
