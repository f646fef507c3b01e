' Holds a tree of search nodes (AND, OR, NOT, comparisons and collection "any item meets" nodes),
' writes it to a compact XML form, reads it back, and deep-copies it. A caller first sets RootNode
' with SetAsAndSearch or SetAsOrSearch and then grows the tree through the Add methods on each
' node. ConvertToXml and StoreInXml both write the tree through the recursive AddNodesToXml.
' RevertFromXml and RevertFromXmlNode rebuild it through RevertNodeToAbtractNode. Clone copies
' each node's own fields with CreateSearchClone and rebuilds the child lists with CloneChildren.
Imports System.Collections.Generic
Imports System.Xml

Imports MeldeLix.Utilities

Namespace Patching
Public Class InstallSearch
    Implements ICloneable
    ''' <summary>
    ''' Members are stored in XML by name, through ToString, and read back with Enum.Parse, so
    ''' renaming a member makes previously stored searches fail to load.
    ''' </summary>
    Public Enum SearchType
        AndNode
        OrNode
        ComparisonNode
        AnyMeetsNode
        NotNode
        DefinitelyNo
        MayBe
        DefinitelyYes
    End Enum

    ''' <summary>
    ''' One node type serves every kind of node; which of the optional fields matter depends on
    ''' NodeType, and unset ones stay Nothing so the XML writer can leave them out.
    ''' </summary>
    Public Class AbstractSearchNode
        Public Property NodeType As SearchType
        Public Property EvvaLinObjectName As String = Nothing
        Public Property EvvaLinObjectKey As String = Nothing
        Public Property ComparisonOperator As EvvaLinComparer.Comparers? = Nothing
        Public Property DataValue As String = Nothing
        Public Property DataKey As String = Nothing
        ''' <summary>
        ''' Starts as an empty list, so the Count checks in AddNodesToXml and CloneChildren work on
        ''' a freshly created node.
        ''' </summary>
        Public Property ChildrenNodes As New List(Of AbstractSearchNode)

        ''' <summary>
        ''' Returns the new child rather than this node, so callers add grandchildren to the
        ''' returned node to build nested groups.
        ''' </summary>
        Public Function AddAndNode() As AbstractSearchNode
            Dim retNode As New AbstractSearchNode
            retNode.NodeType = SearchType.AndNode
            ChildrenNodes.Add(retNode)
            Return retNode
        End Function

        Public Function AddOrNode() As AbstractSearchNode
            Dim retNode As New AbstractSearchNode
            retNode.NodeType = SearchType.OrNode
            ChildrenNodes.Add(retNode)
            Return retNode
        End Function

        ''' <summary>
        ''' Leaves the object name and key as Nothing, unlike AddAnyMeetsNodeNode, so ToString shows
        ''' an empty collection name for such a node.
        ''' </summary>
        Public Function AddMeetsNode() As AbstractSearchNode
            Dim retNode As New AbstractSearchNode
            retNode.NodeType = SearchType.AnyMeetsNode
            ChildrenNodes.Add(retNode)
            Return retNode
        End Function

        Public Function AddAnyMeetsNodeNode(evvalinObjectName As String, Optional evvalinObjectKey As String = "") As AbstractSearchNode
            Dim retNode As New AbstractSearchNode
            retNode.NodeType = SearchType.AnyMeetsNode
            retNode.EvvaLinObjectName = evvalinObjectName
            ' The key falls back to the name when it is empty or Nothing; for example,
            ' AddAnyMeetsNodeNode("Patches") stores "Patches" as both name and key.
            retNode.EvvaLinObjectKey = If(String.IsNullOrEmpty(evvalinObjectKey), evvalinObjectName, evvalinObjectKey)
            ChildrenNodes.Add(retNode)
            Return retNode
        End Function

        ''' <summary>
        ''' Short overload: the key mirrors the name, and DataKey mirrors DataValue, so both data
        ''' fields hold the same text.
        ''' </summary>
        Public Function AddComparisonNode(evvalinObjectName As String, comparer As EvvaLinComparer.Comparers, dataValue As String) As AbstractSearchNode
            Dim retNode As New AbstractSearchNode
            retNode.NodeType = SearchType.ComparisonNode
            retNode.EvvaLinObjectName = evvalinObjectName
            retNode.EvvaLinObjectKey = evvalinObjectName
            retNode.ComparisonOperator = comparer
            retNode.DataKey = dataValue
            retNode.DataValue = dataValue
            ChildrenNodes.Add(retNode)
            Return retNode
        End Function

        ''' <summary>
        ''' Full overload for when the object key or the data key differs from the name or the
        ''' value.
        ''' </summary>
        Public Function AddComparisonNode(evvalinObjectName As String, evvalinObjectKey As String, comparer As EvvaLinComparer.Comparers, dataValue As String, dataKey As String) As AbstractSearchNode
            Dim retNode As New AbstractSearchNode
            retNode.NodeType = SearchType.ComparisonNode
            retNode.EvvaLinObjectName = evvalinObjectName
            retNode.EvvaLinObjectKey = evvalinObjectKey
            retNode.ComparisonOperator = comparer
            retNode.DataKey = dataKey
            retNode.DataValue = dataValue
            ChildrenNodes.Add(retNode)
            Return retNode
        End Function

        Public Overrides Function ToString() As String
            Dim valueToDisplay As String

            Select Case NodeType
                Case SearchType.AndNode
                    valueToDisplay = "All Of The Following (AND):"
                Case SearchType.AnyMeetsNode
                    valueToDisplay = String.Format("Collection of {0} has item that Meets:", EvvaLinObjectName)
                Case SearchType.OrNode
                    valueToDisplay = "Any Of The Following (OR):"
                Case SearchType.NotNode
                    valueToDisplay = "Not the following:"
                ' Reached by ComparisonNode and also by DefinitelyNo, MayBe and DefinitelyYes,
                ' which have no case of their own.
                Case Else
                    If ComparisonOperator.HasValue Then
                        ' The options are keyed by the operator's integer value, which is why the
                        ' operator is converted to Int32 before the lookup.
                        Dim possibleOptions As Dictionary(Of Int32, String) = EvvaLinComparer.GetDictionaryOfOptions(Nothing)
                        valueToDisplay = String.Format("{0} {1} {2}", EvvaLinObjectName, possibleOptions(CType(ComparisonOperator.Value, Int32)), DataValue)
                    Else
                        valueToDisplay = String.Format("{0} compared to {1}", EvvaLinObjectName, DataValue)
                    End If
            End Select

            Return valueToDisplay
        End Function

        ''' <summary>
        ''' Copies only this node's own fields; the clone gets a new, empty child list, and
        ''' CloneChildren fills it.
        ''' </summary>
        Public Function CreateSearchClone() As AbstractSearchNode
            Dim clonedNode As New AbstractSearchNode
            clonedNode.NodeType = NodeType
            clonedNode.ComparisonOperator = ComparisonOperator
            clonedNode.EvvaLinObjectKey = EvvaLinObjectKey
            clonedNode.EvvaLinObjectName = EvvaLinObjectName
            clonedNode.DataKey = DataKey
            clonedNode.DataValue = DataValue
            Return clonedNode
        End Function
    End Class

    ''' <summary>
    ''' Nothing until SetAsAndSearch, SetAsOrSearch or a revert method sets it; ConvertToXml then
    ''' writes only the empty root element, and Clone dereferences it, so it must be set first.
    ''' </summary>
    Public Property RootNode As AbstractSearchNode

    ''' <summary>
    ''' Replaces the whole tree rather than adding to it.
    ''' </summary>
    Public Sub SetAsAndSearch()
        RootNode = New AbstractSearchNode
        RootNode.NodeType = SearchType.AndNode
    End Sub

    Public Sub SetAsOrSearch()
        RootNode = New AbstractSearchNode
        RootNode.NodeType = SearchType.OrNode
    End Sub

    ''' <summary>
    ''' Writes one "asn" element with an "st" type child, then "lon", "lok", "co", "dv" and "dk"
    ''' only for fields that are set. Children go under "cn", recursing depth-first in list order.
    ''' </summary>
    Private Sub AddNodesToXml(xmlDocument As XmlDocument, parentNode As XmlElement, asn As AbstractSearchNode)
        If asn Is Nothing Then Return

        Dim xmlElement As XmlElement = xmlDocument.CreateElement("asn")
        Dim subElement As XmlElement = xmlDocument.CreateElement("st")
        subElement.InnerText = asn.NodeType.ToString
        xmlElement.AppendChild(subElement)

        If asn.EvvaLinObjectName IsNot Nothing Then
            subElement = xmlDocument.CreateElement("lon")
            subElement.InnerText = asn.EvvaLinObjectName
            xmlElement.AppendChild(subElement)
        End If

        If asn.EvvaLinObjectKey IsNot Nothing Then
            subElement = xmlDocument.CreateElement("lok")
            subElement.InnerText = asn.EvvaLinObjectKey
            xmlElement.AppendChild(subElement)
        End If

        If asn.ComparisonOperator.HasValue Then
            subElement = xmlDocument.CreateElement("co")
            ' ToString on the nullable gives the enum member's name, which RevertNodeToAbtractNode
            ' parses back.
            subElement.InnerText = asn.ComparisonOperator.ToString
            xmlElement.AppendChild(subElement)
        End If

        If asn.DataValue IsNot Nothing Then
            subElement = xmlDocument.CreateElement("dv")
            subElement.InnerText = asn.DataValue
            xmlElement.AppendChild(subElement)
        End If

        If asn.DataKey IsNot Nothing Then
            subElement = xmlDocument.CreateElement("dk")
            subElement.InnerText = asn.DataKey
            xmlElement.AppendChild(subElement)
        End If

        ' The "cn" element is written only when there are children; the reader does not need it,
        ' so a leaf comes back with an empty list.
        If asn.ChildrenNodes.Count > 0 Then
            subElement = xmlDocument.CreateElement("cn")
            xmlElement.AppendChild(subElement)

            For Each node In asn.ChildrenNodes
                AddNodesToXml(xmlDocument, subElement, node)
            Next
        End If

        ' The element is attached only after its subtree is built, and it is placed after any
        ' siblings already written, which keeps the child order.
        parentNode.AppendChild(xmlElement)
    End Sub

    ''' <summary>
    ''' The result holds the root element "EvvaLinAbstractSearch" with a single "asn" child.
    ''' RevertFromXml expects exactly this shape.
    ''' </summary>
    Public Function ConvertToXml() As String
        Dim stringXml As String
        Dim xmlDoc As New XmlDocument

        Dim root As XmlElement = xmlDoc.CreateElement("EvvaLinAbstractSearch")
        xmlDoc.AppendChild(root)
        AddNodesToXml(xmlDoc, root, RootNode)
        stringXml = xmlDoc.OuterXml

        Return stringXml
    End Function

    Public Sub StoreInXml(parentNode As XmlNode, doc As XmlDocument)
        ' This lets you take an existing parent/child XML relationship (e.i.
        ' nodes and nodeitems), and pass it here to store under an existing node. No ID or
        ' creation time is passed, as this should be handle by the caller... It simply goes
        ' through and loops over the nodes to store.

        Dim xmlParentElement As XmlElement = parentNode
        ' parentNode must be an XmlElement belonging to doc, because AppendChild rejects nodes
        ' created by a different XmlDocument.
        AddNodesToXml(doc, xmlParentElement, RootNode)
    End Sub

    ''' <summary>
    ''' Element names that are not recognised are skipped. If "st" is missing, NodeType stays at its
    ''' default, AndNode, which is the enum's first member.
    ''' </summary>
    Private Function RevertNodeToAbtractNode(node As XmlNode) As AbstractSearchNode
        Dim workingNode As New AbstractSearchNode
        For Each subNode As XmlNode In node.ChildNodes
            Select Case subNode.Name
                Case "st" 'Search Type
                    workingNode.NodeType = DirectCast([Enum].Parse(GetType(SearchType), subNode.InnerText), SearchType)
                Case "lon" 'Evvalin Object Name
                    workingNode.EvvaLinObjectName = subNode.InnerText
                Case "lok" 'Evvalin Object key
                    workingNode.EvvaLinObjectKey = subNode.InnerText
                Case "co" 'Comparison Operator
                    ' Throws if the text is not a member name of Comparers.
                    workingNode.ComparisonOperator = CType([Enum].Parse(GetType(EvvaLinComparer.Comparers), subNode.InnerText), EvvaLinComparer.Comparers?)
                Case "dv" 'Data Value
                    workingNode.DataValue = subNode.InnerText
                Case "dk" 'Data Key (Location instead of data)
                    workingNode.DataKey = subNode.InnerText
                Case "cn" 'Children Nodes
                    ' Every child of "cn" is read as a node without checking its element name.
                    For Each childNode As XmlNode In subNode.ChildNodes
                        workingNode.ChildrenNodes.Add(RevertNodeToAbtractNode(childNode))
                    Next
            End Select
        Next
        Return workingNode
    End Function

    ''' <summary>
    ''' Returns False for a wrong root name or an empty root, but malformed text makes LoadXml throw
    ''' rather than return False.
    ''' </summary>
    Public Function RevertFromXml(xmlString As String) As Boolean
        Dim xmlDoc As New XmlDocument
        ' With no resolver set, external DTDs or entities referenced by the text are not fetched
        ' while loading.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(xmlString)

        Dim root As XmlElement = xmlDoc.DocumentElement
        If root.Name <> "EvvaLinAbstractSearch" Then Return False
        If Not root.HasChildNodes Then Return False

        ' Only the first child is read, matching the single node that ConvertToXml writes.
        Dim firstChild As XmlElement = root.FirstChild
        RootNode = RevertNodeToAbtractNode(firstChild)
        Return True
    End Function

    ''' <summary>
    ''' Expects the "asn" element itself, such as the one StoreInXml appended under its parent, not
    ''' the parent element.
    ''' </summary>
    Public Sub RevertFromXmlNode(xmlNode As XmlElement)
        RootNode = RevertNodeToAbtractNode(xmlNode)
    End Sub

    ''' <summary>
    ''' Recursion walks the source and destination trees in step, so each copied child lands in the
    ''' list of its copied parent, in the same order.
    ''' </summary>
    Private Sub CloneChildren(sourceSearchNode As AbstractSearchNode, destSearchNode As AbstractSearchNode)
        For Each item In sourceSearchNode.ChildrenNodes
            Dim newNode As AbstractSearchNode = item.CreateSearchClone
            destSearchNode.ChildrenNodes.Add(newNode)

            If sourceSearchNode.ChildrenNodes.Count > 0 Then CloneChildren(item, newNode)
        Next
    End Sub

    ''' <summary>
    ''' The copy shares no node or list with the original, so editing one tree leaves the other
    ''' unchanged.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim newSearch As New InstallSearch
        newSearch.RootNode = RootNode.CreateSearchClone
        CloneChildren(RootNode, newSearch.RootNode)

        Return newSearch
    End Function
End Class
End Namespace
