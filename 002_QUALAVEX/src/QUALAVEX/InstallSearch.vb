' Holds a search as a tree of AbstractSearchNode objects under RootNode and converts that tree to
' and from XML. Callers set a root with SetAsAndSearch or SetAsOrSearch, then chain the Add
' methods, each of which appends a child and returns it. ConvertToXml and StoreInXml write the
' tree as nested SearchNode elements through CreateNodesInXmlFromData. RevertFromXml and
' RevertFromXmlNode rebuild it through GetNodesFromXml, which reads those elements back by name.
' Clone copies every node so the copy shares no node or child list with the source.
Imports System.Xml

Namespace QUALAVEX
Public Class InstallSearch
    Implements ICloneable


    ''' <summary>
    ''' Member names are written as text into NodeType elements and parsed back by name, so renaming
    ''' a member stops earlier XML from loading.
    ''' </summary>
    Public Enum SearchType
        AndNode
        OrNode
        ComparisonNode
        AnyMeetsNode
        NotNode

    End Enum

    Private _rootNode As AbstractSearchNode

    Public Property RootNode As AbstractSearchNode
        Get
            Return _rootNode
        End Get
        Set(value As AbstractSearchNode)
            _rootNode = value
        End Set
    End Property

    ''' <summary>
    ''' Discards any existing tree and starts a new empty root; children are then added through the
    ''' root's Add methods.
    ''' </summary>
    Public Sub SetAsAndSearch()
        RootNode = New AbstractSearchNode()
        RootNode.NodeType = SearchType.AndNode
    End Sub

    Public Sub SetAsOrSearch()
        RootNode = New AbstractSearchNode()
        RootNode.NodeType = SearchType.OrNode
    End Sub

    ''' <summary>
    ''' Appends one SearchNode element for s under e and writes each set property as its own child
    ''' element. A Children element follows, holding one SearchNode per child, built by recursion.
    ''' The While loop runs once because currentNode is cleared at its end, and nothing is appended
    ''' when s is Nothing. Properties that are Nothing are left out, so GetNodesFromXml leaves them
    ''' Nothing on reading.
    ''' </summary>
    Private Sub CreateNodesInXmlFromData(doc As XmlDocument, ByVal e As XmlElement, s As AbstractSearchNode)
        Dim currentNode As AbstractSearchNode = s
        While currentNode IsNot Nothing
            ' Create the subelement.
            Dim newNode = doc.CreateElement("SearchNode")
            Dim tempElement As XmlElement

            ' Add subelements for the data.
            tempElement = doc.CreateElement("NodeType")
            tempElement.InnerText = s.NodeType.ToString()
            newNode.AppendChild(tempElement)

            If currentNode.EvvaLinObjectName IsNot Nothing Then
                tempElement = doc.CreateElement("EvvaLinObjectName")
                tempElement.InnerText = currentNode.EvvaLinObjectName
                newNode.AppendChild(tempElement)
            End If

            If currentNode.EvvaLinObjectKey IsNot Nothing Then
                tempElement = doc.CreateElement("EvvaLinObjectKey")
                tempElement.InnerText = currentNode.EvvaLinObjectKey
                newNode.AppendChild(tempElement)
            End If

            If currentNode.ComparisonOperator.HasValue Then
                tempElement = doc.CreateElement("ComparisonOperator")
                ' With a value present, ToString gives the enum member's name, which
                ' GetNodesFromXml turns back into the member with Enum.Parse.
                tempElement.InnerText = currentNode.ComparisonOperator.ToString()
                newNode.AppendChild(tempElement)
            End If

            If currentNode.DataValue IsNot Nothing Then
                tempElement = doc.CreateElement("DataValue")
                tempElement.InnerText = currentNode.DataValue
                newNode.AppendChild(tempElement)
            End If

            If currentNode.DataKey IsNot Nothing Then
                tempElement = doc.CreateElement("DataKey")
                tempElement.InnerText = currentNode.DataKey
                newNode.AppendChild(tempElement)
            End If

            If currentNode.ChildrenNodes.Count > 0 Then
                tempElement = doc.CreateElement("Children")
                newNode.AppendChild(tempElement)
                ' We call our store children (in case of recursion).
                For Each aNode As AbstractSearchNode In currentNode.ChildrenNodes
                    CreateNodesInXmlFromData(doc, tempElement, aNode)
                Next
            End If
            e.AppendChild(newNode)
            currentNode = Nothing
        End While
    End Sub

    ''' <summary>
    ''' Returns a standalone document with InstallSearch as root and at most one SearchNode beneath
    ''' it; with RootNode Nothing the result is just an empty InstallSearch element.
    ''' </summary>
    Public Function ConvertToXml() As String
        Dim doc = New XmlDocument()
        Dim root As XmlElement = doc.CreateElement("InstallSearch")
        doc.AppendChild(root)

        ' Create everything else in XML.
        CreateNodesInXmlFromData(doc, root, RootNode)

        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Adds no InstallSearch wrapper, so the written SearchNode element is read back with
    ''' RevertFromXmlNode. doc must be the document that owns parentNode, because an element created
    ''' by one XmlDocument cannot be appended into another.
    ''' </summary>
    Public Sub StoreInXml(parentNode As XmlNode, doc As XmlDocument)
        Dim root As XmlElement = parentNode
        ' Create everything else in XML.
        CreateNodesInXmlFromData(doc, root, RootNode)
    End Sub

    ''' <summary>
    ''' Matches child elements by name, so their order does not matter and unknown names are
    ''' skipped. A missing NodeType leaves the default AndNode, the first member of SearchType.
    ''' NodeType or ComparisonOperator text that names no member makes Enum.Parse throw
    ''' ArgumentException.
    ''' </summary>
    Private Function GetNodesFromXml(ByVal xn As XmlNode) As AbstractSearchNode
        Dim newNode As New AbstractSearchNode()

        For Each s As XmlNode In xn.ChildNodes
            ' Figure out which node we're expecting.
            Select Case s.Name
                Case "NodeType"
                    newNode.NodeType = [Enum].Parse(GetType(SearchType), s.InnerText)
                Case "EvvaLinObjectName"
                    newNode.EvvaLinObjectName = s.InnerText
                Case "EvvaLinObjectKey"
                    newNode.EvvaLinObjectKey = s.InnerText
                Case "ComparisonOperator"
                    newNode.ComparisonOperator = New Nullable(Of EvvaLinComparer.Comparers)([Enum].Parse(GetType(EvvaLinComparer.Comparers), s.InnerText))
                Case "DataValue"
                    newNode.DataValue = s.InnerText
                Case "DataKey"
                    newNode.DataKey = s.InnerText
                Case "Children"
                    ' Recursive. At the end of the day, when we get an abstractnode and add it, essentially we're reconstructing the tree.
                    For Each childS As XmlNode In s.ChildNodes
                        newNode.ChildrenNodes.Add(GetNodesFromXml(childS))
                    Next
            End Select
        Next

        Return newNode
    End Function

    ''' <summary>
    ''' Returns False and leaves RootNode unchanged when the root element is not InstallSearch or
    ''' has no children. Malformed text makes LoadXml throw XmlException. Only the root's first
    ''' child is read.
    ''' </summary>
    Public Function RevertFromXml(xmlString As String) As Boolean
        Dim doc = New XmlDocument()
        ' With no resolver set, external DTDs and entities named in the input are not fetched.
        doc.XmlResolver = Nothing
        doc.LoadXml(xmlString)

        Dim root As XmlElement = doc.DocumentElement
        If root.Name <> "InstallSearch" Then Return False
        If root.HasChildNodes = False Then Return False
        Dim firstChild As XmlElement = root.FirstChild
        RootNode = GetNodesFromXml(firstChild)

        Return True
    End Function

    ''' <summary>
    ''' Expects the SearchNode element itself, not an InstallSearch wrapper.
    ''' </summary>
    Public Sub RevertFromXmlNode(xmlNode As XmlElement)
        RootNode = GetNodesFromXml(xmlNode)
    End Sub

    ''' <summary>
    ''' Adds a fresh copy of each source child to destinationNode and then recurses into it, so the
    ''' whole subtree is copied depth first.
    ''' </summary>
    Private Sub CopyNodesFromNodeToNode(sourceNode As AbstractSearchNode, destinationNode As AbstractSearchNode)
        For Each sNode As AbstractSearchNode In sourceNode.ChildrenNodes
            ' Copy a copy.
            Dim newNodeCopy As AbstractSearchNode = sNode.CreateSearchClone()
            destinationNode.ChildrenNodes.Add(newNodeCopy)

            If sourceNode.ChildrenNodes.Count > 0 Then
                CopyNodesFromNodeToNode(sNode, newNodeCopy)
            End If
        Next
    End Sub

    ''' <summary>
    ''' RootNode must be set; with Nothing, calling CreateSearchClone on it throws
    ''' NullReferenceException.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim ins As New InstallSearch()
        ins.RootNode = RootNode.CreateSearchClone()
        CopyNodesFromNodeToNode(RootNode, ins.RootNode)
        Return ins
    End Function

    ''' <summary>
    ''' Which properties matter depends on NodeType. Each instance starts with its own empty
    ''' ChildrenNodes list.
    ''' </summary>
    Public Class AbstractSearchNode
        Public Property NodeType As SearchType
        Public Property EvvaLinObjectName As String = Nothing
        Public Property EvvaLinObjectKey As String = Nothing
        Public Property ComparisonOperator As Nullable(Of EvvaLinComparer.Comparers) = Nothing
        Public Property DataValue As String = Nothing
        Public Property DataKey As String = Nothing
        Public Property ChildrenNodes As List(Of AbstractSearchNode) = New List(Of AbstractSearchNode)

        Public Function AddAndNode() As AbstractSearchNode
            Dim newNode As New AbstractSearchNode()
            newNode.NodeType = SearchType.AndNode

            ChildrenNodes.Add(newNode)

            Return newNode
        End Function

        Public Function AddOrNode() As AbstractSearchNode
            Dim newNode As New AbstractSearchNode()
            newNode.NodeType = SearchType.OrNode

            ChildrenNodes.Add(newNode)

            Return newNode
        End Function

        Public Function AddMeetsNode() As AbstractSearchNode
            Dim newNode As New AbstractSearchNode()
            newNode.NodeType = SearchType.AnyMeetsNode

            ChildrenNodes.Add(newNode)

            Return newNode
        End Function

        ''' <summary>
        ''' An empty or omitted key falls back to the name, so AddAnyMeetsNodeNode("A") stores "A"
        ''' as both name and key.
        ''' </summary>
        Public Function AddAnyMeetsNodeNode(evvalinObjectName As String, Optional evvalinObjectKey As String = "") As AbstractSearchNode
            Dim newNode As New AbstractSearchNode()
            newNode.NodeType = SearchType.AnyMeetsNode
            newNode.EvvaLinObjectName = evvalinObjectName
            newNode.EvvaLinObjectKey = If(String.IsNullOrEmpty(evvalinObjectKey), evvalinObjectName, evvalinObjectKey)

            ChildrenNodes.Add(newNode)

            Return newNode
        End Function

        ''' <summary>
        ''' In this overload the name doubles as the key and dataValue doubles as DataKey, so ("A",
        ''' op, "5") gives key "A" and DataKey "5".
        ''' </summary>
        Public Function AddComparisonNode(evvalinObjectName As String, comparer As EvvaLinComparer.Comparers, dataValue As String) As AbstractSearchNode
            Dim newNode As New AbstractSearchNode()
            newNode.NodeType = SearchType.ComparisonNode
            newNode.EvvaLinObjectName = evvalinObjectName
            newNode.EvvaLinObjectKey = evvalinObjectName
            newNode.ComparisonOperator = comparer
            newNode.DataKey = dataValue
            newNode.DataValue = dataValue

            ChildrenNodes.Add(newNode)

            Return newNode
        End Function

        Public Function AddComparisonNode(evvalinObjectName As String, evvalinObjectKey As String, comparer As EvvaLinComparer.Comparers, dataValue As String, dataKey As String) As AbstractSearchNode
            Dim newNode As New AbstractSearchNode()
            newNode.NodeType = SearchType.ComparisonNode
            newNode.EvvaLinObjectName = evvalinObjectName
            newNode.EvvaLinObjectKey = evvalinObjectKey
            newNode.ComparisonOperator = comparer
            newNode.DataKey = dataKey
            newNode.DataValue = dataValue

            ChildrenNodes.Add(newNode)

            Return newNode
        End Function

        ''' <summary>
        ''' Case Else covers ComparisonNode. When an operator is set, its text is the entry that
        ''' EvvaLinComparer.GetDictionaryOfOptions(Nothing) holds under the operator's integer
        ''' value. Without an operator, the node shows its name and value separated by a colon.
        ''' </summary>
        Public Overrides Function ToString() As String
            Select Case NodeType
                Case SearchType.AndNode
                    Return "AND"
                Case SearchType.AnyMeetsNode
                    Return String.Format("One {0} Meets:", EvvaLinObjectName)
                Case SearchType.OrNode
                    Return "OR"
                Case SearchType.NotNode
                    Return "NOT"
                Case Else
                    If ComparisonOperator IsNot Nothing Then
                        Return String.Format("{0} {1} {2}", EvvaLinObjectName, EvvaLinComparer.GetDictionaryOfOptions(Nothing)(CInt(ComparisonOperator.Value)), DataValue)
                    End If
                    Return String.Format("{0}: {1}", EvvaLinObjectName, DataValue)
            End Select
        End Function

        ''' <summary>
        ''' Copies only this node's own properties and leaves ChildrenNodes empty;
        ''' CopyNodesFromNodeToNode fills it.
        ''' </summary>
        Public Function CreateSearchClone() As AbstractSearchNode
            Return New AbstractSearchNode() With {
                .NodeType = NodeType,
                .ComparisonOperator = ComparisonOperator,
                .EvvaLinObjectKey = EvvaLinObjectKey,
                .EvvaLinObjectName = EvvaLinObjectName,
                .DataKey = DataKey,
                .DataValue = DataValue
            }
        End Function
    End Class
End Class
End Namespace
