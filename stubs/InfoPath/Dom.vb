' Stand-in for the MSXML-style DOM that InfoPath (host program, not available here) hands to form
' code through Microsoft.Office.Interop.InfoPath.SemiTrust: the node interfaces and node types the
' form code calls, wrapping System.Xml. One wrapper stands for one XmlNode, so "Is" compares nodes.
Imports System.Runtime.CompilerServices
Imports System.Xml

Namespace Microsoft.Office.Interop.InfoPath.SemiTrust

    ' Values are those of System.Xml.XmlNodeType, which match the DOM's.
    Public Enum DOMNodeType
        ''' <summary>
        ''' Only four node types are named here. The cast in nodeType can still give any other
        ''' System.Xml value.
        ''' </summary>
        NODE_ELEMENT = 1
        NODE_ATTRIBUTE = 2
        NODE_TEXT = 3
        NODE_DOCUMENT = 9
    End Enum

    Public Interface IXMLDOMNode
        ReadOnly Property nodeName() As String
        ReadOnly Property baseName() As String
        ReadOnly Property prefix() As String
        ReadOnly Property namespaceURI() As String
        ReadOnly Property nodeType() As DOMNodeType
        ReadOnly Property parentNode() As IXMLDOMNode
        ReadOnly Property childNodes() As IXMLDOMNodeList
        ReadOnly Property attributes() As IXMLDOMNamedNodeMap
        Property text() As String
        ReadOnly Property xml() As String
        Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode
    End Interface

    Public Interface IXMLDOMElement
        Inherits IXMLDOMNode
        Sub setAttribute(ByVal name As String, ByVal value As Object)
    End Interface

    Public Interface IXMLDOMDocument
        Inherits IXMLDOMNode
        ReadOnly Property documentElement() As IXMLDOMElement
    End Interface

    Public Interface IXMLDOMNodeList
        ReadOnly Property length() As Integer
        Default ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode
    End Interface

    Public Interface IXMLDOMNamedNodeMap
        ReadOnly Property length() As Integer
        Default ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode
        Function getNamedItem(ByVal name As String) As IXMLDOMNode
    End Interface

    Public Class DOMNode
        Implements IXMLDOMNode

        Private Shared ReadOnly Wrappers As New ConditionalWeakTable(Of XmlNode, DOMNode)

        ' The System.Xml node behind this one (for the host).
        Public ReadOnly XmlNode As XmlNode

        Protected Sub New(ByVal node As XmlNode)
            XmlNode = node
        End Sub

        ' The one wrapper of a System.Xml node (Nothing for Nothing).
        Public Shared Function Wrap(ByVal node As XmlNode) As DOMNode
            If node Is Nothing Then Return Nothing
            Return Wrappers.GetValue(node, AddressOf Create)
        End Function

        Private Shared Function Create(ByVal node As XmlNode) As DOMNode
            If TypeOf node Is XmlElement Then Return New DOMElement(node)
            If TypeOf node Is XmlDocument Then Return New DOMDocument(node)
            Return New DOMNode(node)
        End Function

        Public ReadOnly Property nodeName() As String Implements IXMLDOMNode.nodeName
            Get
                Return XmlNode.Name
            End Get
        End Property

        Public ReadOnly Property baseName() As String Implements IXMLDOMNode.baseName
            Get
                Return XmlNode.LocalName
            End Get
        End Property

        Public ReadOnly Property prefix() As String Implements IXMLDOMNode.prefix
            Get
                Return XmlNode.Prefix
            End Get
        End Property

        Public ReadOnly Property namespaceURI() As String Implements IXMLDOMNode.namespaceURI
            Get
                Return XmlNode.NamespaceURI
            End Get
        End Property

        Public ReadOnly Property nodeType() As DOMNodeType Implements IXMLDOMNode.nodeType
            Get
                ' The cast passes System.Xml's value through unchanged. A whitespace node in a
                ' document loaded with PreserveWhitespace therefore gives 13 or 14, which MSXML
                ' does not have. MSXML reports such whitespace as NODE_TEXT.
                Return CType(XmlNode.NodeType, DOMNodeType)
            End Get
        End Property

        ' As in the DOM, an attribute has no parent node.
        Public ReadOnly Property parentNode() As IXMLDOMNode Implements IXMLDOMNode.parentNode
            Get
                Return Wrap(XmlNode.ParentNode)
            End Get
        End Property

        Public ReadOnly Property childNodes() As IXMLDOMNodeList Implements IXMLDOMNode.childNodes
            Get
                Return New DOMNodeList(XmlNode.ChildNodes)
            End Get
        End Property

        Public ReadOnly Property attributes() As IXMLDOMNamedNodeMap Implements IXMLDOMNode.attributes
            Get
                If XmlNode.Attributes Is Nothing Then Return Nothing
                Return New DOMNamedNodeMap(XmlNode.Attributes)
            End Get
        End Property

        Public Property text() As String Implements IXMLDOMNode.text
            Get
                Return XmlNode.InnerText
            End Get
            Set(ByVal value As String)
                XmlNode.InnerText = value
            End Set
        End Property

        Public ReadOnly Property xml() As String Implements IXMLDOMNode.xml
            Get
                Return XmlNode.OuterXml
            End Get
        End Property

        ' XPath from this node; ".." from an attribute gives its element.
        Public Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode Implements IXMLDOMNode.selectSingleNode
            ' No namespace manager is passed, so a query with a namespace prefix throws an
            ' XPathException here. MSXML resolves prefixes declared in the document's
            ' SelectionNamespaces property.
            Return Wrap(XmlNode.SelectSingleNode(queryString))
        End Function
    End Class

    Public Class DOMElement
        Inherits DOMNode
        Implements IXMLDOMElement

        Friend Sub New(ByVal node As XmlNode)
            MyBase.New(node)
        End Sub

        Public Sub setAttribute(ByVal name As String, ByVal value As Object) Implements IXMLDOMElement.setAttribute
            CType(XmlNode, XmlElement).SetAttribute(name, CStr(value))
        End Sub
    End Class

    Public Class DOMDocument
        Inherits DOMNode
        Implements IXMLDOMDocument

        Friend Sub New(ByVal node As XmlNode)
            MyBase.New(node)
        End Sub

        Public ReadOnly Property documentElement() As IXMLDOMElement Implements IXMLDOMDocument.documentElement
            Get
                Return CType(Wrap(CType(XmlNode, XmlDocument).DocumentElement), IXMLDOMElement)
            End Get
        End Property
    End Class

    Friend Class DOMNodeList
        Implements IXMLDOMNodeList

        Private ReadOnly Nodes As XmlNodeList

        Friend Sub New(ByVal list As XmlNodeList)
            Nodes = list
        End Sub

        Public ReadOnly Property length() As Integer Implements IXMLDOMNodeList.length
            Get
                Return Nodes.Count
            End Get
        End Property

        Default Public ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode Implements IXMLDOMNodeList.item
            Get
                Return DOMNode.Wrap(Nodes(index))
            End Get
        End Property
    End Class

    Friend Class DOMNamedNodeMap
        Implements IXMLDOMNamedNodeMap

        Private ReadOnly Map As XmlAttributeCollection

        Friend Sub New(ByVal attributes As XmlAttributeCollection)
            Map = attributes
        End Sub

        Public ReadOnly Property length() As Integer Implements IXMLDOMNamedNodeMap.length
            Get
                Return Map.Count
            End Get
        End Property

        Default Public ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode Implements IXMLDOMNamedNodeMap.item
            Get
                ' An index out of range throws here, as XmlAttributeCollection does, while MSXML's
                ' item gives null.
                Return DOMNode.Wrap(Map(index))
            End Get
        End Property

        Public Function getNamedItem(ByVal name As String) As IXMLDOMNode Implements IXMLDOMNamedNodeMap.getNamedItem
            Return DOMNode.Wrap(Map.GetNamedItem(name))
        End Function
    End Class

End Namespace
