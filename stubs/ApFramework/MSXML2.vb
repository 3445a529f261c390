' Stand-in for the outside XML library MSXML2: its DOM node, element, node list and document
' interfaces, over System.Xml.
Imports System.Xml

Namespace MSXML2

    Public Interface IXMLDOMNode
        ReadOnly Property nodeName() As String
        ReadOnly Property baseName() As String
        Property text() As String
        ReadOnly Property xml() As String
        ReadOnly Property attributes() As IXMLDOMNamedNodeMap
        ReadOnly Property childNodes() As IXMLDOMNodeList
        ReadOnly Property firstChild() As IXMLDOMNode
        ReadOnly Property lastChild() As IXMLDOMNode
        ReadOnly Property nextSibling() As IXMLDOMNode
        ReadOnly Property parentNode() As IXMLDOMNode
        ReadOnly Property ownerDocument() As IXMLDOMDocument2
        Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode
        Function selectNodes(ByVal queryString As String) As IXMLDOMNodeList
        Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode
        Function insertBefore(ByVal newChild As IXMLDOMNode, ByVal refChild As Object) As IXMLDOMNode
        Function removeChild(ByVal childNode As IXMLDOMNode) As IXMLDOMNode
        Function cloneNode(ByVal deep As Boolean) As IXMLDOMNode
    End Interface

    Public Interface IXMLDOMElement
        Inherits IXMLDOMNode
        Function getAttribute(ByVal name As String) As Object
        Sub setAttribute(ByVal name As String, ByVal value As Object)
    End Interface

    Public Interface IXMLDOMNodeList
        ReadOnly Property length() As Integer
        ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode
        Function nextNode() As IXMLDOMNode
        Sub reset()
    End Interface

    Public Interface IXMLDOMNamedNodeMap
        ReadOnly Property length() As Integer
        ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode
        Function getNamedItem(ByVal name As String) As IXMLDOMNode
    End Interface

    Public Interface IXMLDOMDocument2
        Inherits IXMLDOMNode
        ReadOnly Property documentElement() As IXMLDOMElement
        Function load(ByVal xmlSource As Object) As Boolean
        Function loadXML(ByVal bstrXML As String) As Boolean
        Sub save(ByVal destination As Object)
        Function createElement(ByVal tagName As String) As IXMLDOMElement
    End Interface

    ''' <summary>A node of a System.Xml document seen through the DOM interfaces.</summary>
    Public Class DOMNode
        Implements IXMLDOMElement

        Public ReadOnly Node As XmlNode

        Protected Sub New(ByVal node As XmlNode)
            Me.Node = node
        End Sub

        ''' <summary>The DOM view of a node, or Nothing.</summary>
        Public Shared Function Wrap(ByVal node As XmlNode) As IXMLDOMNode
            If node Is Nothing Then Return Nothing
            If TypeOf node Is XmlDocument Then Return New DOMDocument(CType(node, XmlDocument))
            Return New DOMNode(node)
        End Function

        Public ReadOnly Property nodeName() As String Implements IXMLDOMNode.nodeName
            Get
                Return Node.Name
            End Get
        End Property

        Public ReadOnly Property baseName() As String Implements IXMLDOMNode.baseName
            Get
                Return Node.LocalName
            End Get
        End Property

        Public Property text() As String Implements IXMLDOMNode.text
            Get
                Return Node.InnerText
            End Get
            Set(ByVal value As String)
                Node.InnerText = value
            End Set
        End Property

        Public ReadOnly Property xml() As String Implements IXMLDOMNode.xml
            Get
                Return Node.OuterXml
            End Get
        End Property

        Public ReadOnly Property attributes() As IXMLDOMNamedNodeMap Implements IXMLDOMNode.attributes
            Get
                Return If(Node.Attributes Is Nothing, Nothing, New DOMAttributes(Node.Attributes))
            End Get
        End Property

        Public ReadOnly Property childNodes() As IXMLDOMNodeList Implements IXMLDOMNode.childNodes
            Get
                ' Only element children are kept, so text, comment and processing-instruction
                ' nodes never appear in this list or its length, unlike MSXML, whose childNodes
                ' lists every child node; firstChild, lastChild and nextSibling still return any
                ' node type.
                Return New DOMNodeList(Node.ChildNodes.Cast(Of XmlNode)().Where(Function(n) n.NodeType = XmlNodeType.Element).ToList())
            End Get
        End Property

        Public ReadOnly Property firstChild() As IXMLDOMNode Implements IXMLDOMNode.firstChild
            Get
                Return Wrap(Node.FirstChild)
            End Get
        End Property

        Public ReadOnly Property lastChild() As IXMLDOMNode Implements IXMLDOMNode.lastChild
            Get
                Return Wrap(Node.LastChild)
            End Get
        End Property

        Public ReadOnly Property nextSibling() As IXMLDOMNode Implements IXMLDOMNode.nextSibling
            Get
                Return Wrap(Node.NextSibling)
            End Get
        End Property

        Public ReadOnly Property parentNode() As IXMLDOMNode Implements IXMLDOMNode.parentNode
            Get
                Return Wrap(Node.ParentNode)
            End Get
        End Property

        Public ReadOnly Property ownerDocument() As IXMLDOMDocument2 Implements IXMLDOMNode.ownerDocument
            Get
                ' For a document node, this stub returns a view of that same document, because the
                ' System.Xml owner is Nothing there; MSXML gives null for the ownerDocument of a
                ' document.
                Return New DOMDocument(If(Node.OwnerDocument, CType(Node, XmlDocument)))
            End Get
        End Property

        Public Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode Implements IXMLDOMNode.selectSingleNode
            Return Wrap(Node.SelectSingleNode(queryString))
        End Function

        Public Function selectNodes(ByVal queryString As String) As IXMLDOMNodeList Implements IXMLDOMNode.selectNodes
            Return New DOMNodeList(Node.SelectNodes(queryString).Cast(Of XmlNode)().ToList())
        End Function

        ''' <summary>Adds a child; a node of another document is imported first.</summary>
        Public Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode Implements IXMLDOMNode.appendChild
            Return Wrap(Node.AppendChild(Own(newChild)))
        End Function

        Public Function insertBefore(ByVal newChild As IXMLDOMNode, ByVal refChild As Object) As IXMLDOMNode Implements IXMLDOMNode.insertBefore
            Dim reference = TryCast(refChild, DOMNode)
            Return Wrap(Node.InsertBefore(Own(newChild), If(reference Is Nothing, Nothing, reference.Node)))
        End Function

        Private Function Own(ByVal child As IXMLDOMNode) As XmlNode
            Dim n = CType(child, DOMNode).Node
            Dim doc = If(Node.OwnerDocument, CType(Node, XmlDocument))
            If n.OwnerDocument IsNot doc Then n = doc.ImportNode(n, True)
            Return n
        End Function

        Public Function removeChild(ByVal childNode As IXMLDOMNode) As IXMLDOMNode Implements IXMLDOMNode.removeChild
            Return Wrap(Node.RemoveChild(CType(childNode, DOMNode).Node))
        End Function

        Public Function cloneNode(ByVal deep As Boolean) As IXMLDOMNode Implements IXMLDOMNode.cloneNode
            Return Wrap(Node.CloneNode(deep))
        End Function

        Public Function getAttribute(ByVal name As String) As Object Implements IXMLDOMElement.getAttribute
            Dim a = Node.Attributes?(name)
            Return If(a Is Nothing, Nothing, CObj(a.Value))
        End Function

        Public Sub setAttribute(ByVal name As String, ByVal value As Object) Implements IXMLDOMElement.setAttribute
            CType(Node, XmlElement).SetAttribute(name, CStr(value))
        End Sub
    End Class

    Public Class DOMNodeList
        Implements IXMLDOMNodeList

        Private ReadOnly m_nodes As List(Of XmlNode)
        Private m_position As Integer

        Public Sub New(ByVal nodes As List(Of XmlNode))
            m_nodes = nodes
        End Sub

        Public ReadOnly Property length() As Integer Implements IXMLDOMNodeList.length
            Get
                Return m_nodes.Count
            End Get
        End Property

        Public ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode Implements IXMLDOMNodeList.item
            Get
                ' An index at or past the end gives Nothing, as in MSXML, but a negative index
                ' throws here instead of giving null.
                Return If(index < m_nodes.Count, DOMNode.Wrap(m_nodes(index)), Nothing)
            End Get
        End Property

        Public Function nextNode() As IXMLDOMNode Implements IXMLDOMNodeList.nextNode
            If m_position >= m_nodes.Count Then Return Nothing
            m_position += 1
            Return DOMNode.Wrap(m_nodes(m_position - 1))
        End Function

        Public Sub reset() Implements IXMLDOMNodeList.reset
            m_position = 0
        End Sub
    End Class

    Public Class DOMAttributes
        Implements IXMLDOMNamedNodeMap

        Private ReadOnly m_attributes As XmlAttributeCollection

        Public Sub New(ByVal attributes As XmlAttributeCollection)
            m_attributes = attributes
        End Sub

        Public ReadOnly Property length() As Integer Implements IXMLDOMNamedNodeMap.length
            Get
                Return m_attributes.Count
            End Get
        End Property

        Public ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode Implements IXMLDOMNamedNodeMap.item
            Get
                Return DOMNode.Wrap(m_attributes(index))
            End Get
        End Property

        Public Function getNamedItem(ByVal name As String) As IXMLDOMNode Implements IXMLDOMNamedNodeMap.getNamedItem
            Return DOMNode.Wrap(m_attributes(name))
        End Function
    End Class

    Public Class DOMDocument
        Inherits DOMNode
        Implements IXMLDOMDocument2

        Public Sub New()
            MyBase.New(New XmlDocument())
        End Sub

        Public Sub New(ByVal document As XmlDocument)
            MyBase.New(document)
        End Sub

        Public ReadOnly Property Document() As XmlDocument
            Get
                Return CType(Node, XmlDocument)
            End Get
        End Property

        Public ReadOnly Property documentElement() As IXMLDOMElement Implements IXMLDOMDocument2.documentElement
            Get
                Return CType(Wrap(Document.DocumentElement), IXMLDOMElement)
            End Get
        End Property

        Public Function load(ByVal xmlSource As Object) As Boolean Implements IXMLDOMDocument2.load
            Try
                Document.Load(CStr(xmlSource).Replace("\"c, IO.Path.DirectorySeparatorChar))
                Return True
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is XmlException
                Return False
            End Try
        End Function

        Public Function loadXML(ByVal bstrXML As String) As Boolean Implements IXMLDOMDocument2.loadXML
            Try
                Document.LoadXml(bstrXML)
                Return True
            Catch ex As XmlException
                Return False
            End Try
        End Function

        Public Sub save(ByVal destination As Object) Implements IXMLDOMDocument2.save
            Document.Save(CStr(destination).Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Sub

        Public Function createElement(ByVal tagName As String) As IXMLDOMElement Implements IXMLDOMDocument2.createElement
            Return CType(Wrap(Document.CreateElement(tagName)), IXMLDOMElement)
        End Function
    End Class

    Public Class DOMDocument60
        Inherits DOMDocument
    End Class

End Namespace
