' Flattens an XML document into a string dictionary, one entry per child of the root element.
Imports System.Xml

Namespace QUALAVEX.RemoteAgent.Service.Adapters
Public Class XmlAdapter
    Implements QUALAVEX.RemoteAgent.Service.Adapters.Interfaces.IXmlAdapter

    Function ToDictionary(ByVal xmlDocument As XmlDocument) As Dictionary(Of String, String) Implements QUALAVEX.RemoteAgent.Service.Adapters.Interfaces.IXmlAdapter.ToDictionary

        Dim XmlDict As New Dictionary(Of String, String)

        Dim XmlNode As XmlNode = xmlDocument.DocumentElement.FirstChild

        Do While XmlNode IsNot Nothing
            ' The first child's text is the key and the second's is the value, so a repeated key
            ' makes Add throw, and a node with fewer than two children fails.
            XmlDict.Add(XmlNode.ChildNodes.Item(0).InnerText, XmlNode.ChildNodes.Item(1).InnerText)
            XmlNode = XmlNode.NextSibling
        Loop

        Return XmlDict
    End Function
End Class
End Namespace
