' Stand-in for the MSXML 6 COM library (MSXML2), its DOM interfaces and DOMDocument
' (README: stubs). Every node object wraps a System.Xml.XmlNode, and one XmlNode always gives
' the same wrapper, so `Is` compares nodes as it does under COM.
Imports System.Runtime.CompilerServices
Imports System.Xml

Namespace MSXML2

    ''' <summary>The DOM node types; nodeType and createNode use these numbers.</summary>
    Public Enum tagDOMNodeType
        NODE_INVALID = 0
        NODE_ELEMENT = 1
        NODE_ATTRIBUTE = 2
        NODE_TEXT = 3
        NODE_CDATA_SECTION = 4
        NODE_ENTITY_REFERENCE = 5
        NODE_ENTITY = 6
        NODE_PROCESSING_INSTRUCTION = 7
        NODE_COMMENT = 8
        NODE_DOCUMENT = 9
        NODE_DOCUMENT_TYPE = 10
        NODE_DOCUMENT_FRAGMENT = 11
        NODE_NOTATION = 12
    End Enum

    Public Interface IXMLDOMNode
        ReadOnly Property nodeName As String
        ReadOnly Property nodeType As tagDOMNodeType
        Property text As String
        ReadOnly Property xml As String
        ReadOnly Property parentNode As IXMLDOMNode
        ReadOnly Property childNodes As IXMLDOMNodeList
        ReadOnly Property attributes As IXMLDOMNamedNodeMap
        Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode
        Function selectNodes(ByVal queryString As String) As IXMLDOMNodeList
        Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode
        Function removeChild(ByVal childNode As IXMLDOMNode) As IXMLDOMNode
    End Interface

    Public Interface IXMLDOMElement
        Inherits IXMLDOMNode
        ReadOnly Property tagName As String
        Function getAttribute(ByVal name As String) As Object
        Sub setAttribute(ByVal name As String, ByVal value As Object)
    End Interface

    Public Interface IXMLDOMAttribute
        Inherits IXMLDOMNode
        ReadOnly Property name As String
        Property value As Object
    End Interface

    ''' <summary>A list of nodes: item is 0-based; nextNode walks it until it gives Nothing.</summary>
    Public Interface IXMLDOMNodeList
        Inherits IEnumerable
        Default ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode
        ReadOnly Property length As Integer
        Function nextNode() As IXMLDOMNode
        Sub reset()
    End Interface

    ''' <summary>The attributes of an element; For Each gives IXMLDOMAttribute objects.</summary>
    Public Interface IXMLDOMNamedNodeMap
        Inherits IEnumerable
        Function getNamedItem(ByVal name As String) As IXMLDOMNode
        Default ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode
        ReadOnly Property length As Integer
    End Interface

    Public Interface IXMLDOMDocument
        Inherits IXMLDOMNode
        Property async As Boolean
        ReadOnly Property documentElement As IXMLDOMElement
        Function load(ByVal xmlSource As Object) As Boolean
        Function loadXML(ByVal bstrXML As String) As Boolean
        Sub save(ByVal destination As Object)
        Function createElement(ByVal tagName As String) As IXMLDOMElement
        Function createNode(ByVal type As Object, ByVal name As String, ByVal namespaceURI As String) As IXMLDOMNode
    End Interface

    ''' <summary>Any node; elements, attributes and documents have their own classes below.</summary>
    Public Class DOMNode
        Implements IXMLDOMNode

        Private Shared ReadOnly Cache As New ConditionalWeakTable(Of XmlNode, DOMNode)
        Friend ReadOnly XNode As XmlNode

        Friend Sub New(ByVal node As XmlNode)
            XNode = node
        End Sub

        ''' <summary>The one wrapper of a System.Xml node (Nothing for Nothing).</summary>
        Friend Shared Function Wrap(ByVal node As XmlNode) As IXMLDOMNode
            If node Is Nothing Then Return Nothing
            Return Cache.GetValue(node, Function(n As XmlNode) Create(n))
        End Function

        Friend Shared Sub Register(ByVal wrapper As DOMNode)
            Cache.Add(wrapper.XNode, wrapper)
        End Sub

        Private Shared Function Create(ByVal node As XmlNode) As DOMNode
            If TypeOf node Is XmlDocument Then Return New DOMDocument(DirectCast(node, XmlDocument))
            If TypeOf node Is XmlElement Then Return New DOMElement(node)
            If TypeOf node Is XmlAttribute Then Return New DOMAttribute(node)
            Return New DOMNode(node)
        End Function

        Friend Shared Function Unwrap(ByVal node As IXMLDOMNode) As XmlNode
            If node Is Nothing Then Return Nothing
            Return DirectCast(node, DOMNode).XNode
        End Function

        Public ReadOnly Property nodeName As String Implements IXMLDOMNode.nodeName
            Get
                Return XNode.Name
            End Get
        End Property

        Public ReadOnly Property nodeType As tagDOMNodeType Implements IXMLDOMNode.nodeType
            Get
                Select Case XNode.NodeType
                    Case XmlNodeType.Whitespace, XmlNodeType.SignificantWhitespace : Return tagDOMNodeType.NODE_TEXT
                    Case XmlNodeType.XmlDeclaration : Return tagDOMNodeType.NODE_PROCESSING_INSTRUCTION
                    Case Else : Return CType(CInt(XNode.NodeType), tagDOMNodeType)
                End Select
            End Get
        End Property

        ''' <summary>The text of the node and its descendants, without surrounding white space.
        ''' Setting it replaces the node's content by that text.</summary>
        Public Property text As String Implements IXMLDOMNode.text
            Get
                Return XNode.InnerText.Trim()
            End Get
            Set(ByVal value As String)
                XNode.InnerText = If(value, "")
            End Set
        End Property

        Public ReadOnly Property xml As String Implements IXMLDOMNode.xml
            Get
                Return XNode.OuterXml
            End Get
        End Property

        Public ReadOnly Property parentNode As IXMLDOMNode Implements IXMLDOMNode.parentNode
            Get
                Return Wrap(XNode.ParentNode)
            End Get
        End Property

        Public ReadOnly Property childNodes As IXMLDOMNodeList Implements IXMLDOMNode.childNodes
            Get
                Return New DOMNodeList(XNode.ChildNodes)
            End Get
        End Property

        ''' <summary>Nothing for nodes that have no attributes (text, comments, documents).</summary>
        Public ReadOnly Property attributes As IXMLDOMNamedNodeMap Implements IXMLDOMNode.attributes
            Get
                If XNode.Attributes Is Nothing Then Return Nothing
                Return New DOMNamedNodeMap(XNode.Attributes)
            End Get
        End Property

        Public Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode Implements IXMLDOMNode.selectSingleNode
            Return Wrap(XNode.SelectSingleNode(queryString))
        End Function

        Public Function selectNodes(ByVal queryString As String) As IXMLDOMNodeList Implements IXMLDOMNode.selectNodes
            Return New DOMNodeList(XNode.SelectNodes(queryString))
        End Function

        ''' <summary>A node of another document is copied into this one first.</summary>
        Public Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode Implements IXMLDOMNode.appendChild
            Dim child As XmlNode = Unwrap(newChild)
            Dim doc As XmlDocument = If(TryCast(XNode, XmlDocument), XNode.OwnerDocument)
            If child.OwnerDocument IsNot doc Then child = doc.ImportNode(child, True)
            Return Wrap(XNode.AppendChild(child))
        End Function

        Public Function removeChild(ByVal childNode As IXMLDOMNode) As IXMLDOMNode Implements IXMLDOMNode.removeChild
            Return Wrap(XNode.RemoveChild(Unwrap(childNode)))
        End Function
    End Class

    Public Class DOMElement
        Inherits DOMNode
        Implements IXMLDOMElement

        Friend Sub New(ByVal node As XmlNode)
            MyBase.New(node)
        End Sub

        Public ReadOnly Property tagName As String Implements IXMLDOMElement.tagName
            Get
                Return XNode.Name
            End Get
        End Property

        ''' <summary>The attribute's value, or Nothing when the element has no such attribute.</summary>
        Public Function getAttribute(ByVal name As String) As Object Implements IXMLDOMElement.getAttribute
            Dim a As XmlAttribute = DirectCast(XNode, XmlElement).GetAttributeNode(name)
            ' A missing attribute gives Nothing in this stub, unlike MSXML, whose getAttribute
            ' gives a null variant that reaches .NET code as DBNull.Value.
            If a Is Nothing Then Return Nothing
            Return a.Value
        End Function

        Public Sub setAttribute(ByVal name As String, ByVal value As Object) Implements IXMLDOMElement.setAttribute
            DirectCast(XNode, XmlElement).SetAttribute(name, CStr(value))
        End Sub
    End Class

    Public Class DOMAttribute
        Inherits DOMNode
        Implements IXMLDOMAttribute

        Friend Sub New(ByVal node As XmlNode)
            MyBase.New(node)
        End Sub

        Public ReadOnly Property name As String Implements IXMLDOMAttribute.name
            Get
                Return XNode.Name
            End Get
        End Property

        Public Property value As Object Implements IXMLDOMAttribute.value
            Get
                Return XNode.Value
            End Get
            Set(ByVal v As Object)
                XNode.Value = CStr(v)
            End Set
        End Property
    End Class

    ''' <summary>A live list over the children of a node, or the result of selectNodes.</summary>
    Public Class DOMNodeList
        Implements IXMLDOMNodeList

        Private ReadOnly mList As XmlNodeList
        Private mPos As Integer

        Friend Sub New(ByVal list As XmlNodeList)
            mList = list
        End Sub

        ''' <summary>Nothing for an index outside 0 .. length-1.</summary>
        Default Public ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode Implements IXMLDOMNodeList.item
            Get
                If index < 0 OrElse index >= mList.Count Then Return Nothing
                Return DOMNode.Wrap(mList(index))
            End Get
        End Property

        Public ReadOnly Property length As Integer Implements IXMLDOMNodeList.length
            Get
                Return mList.Count
            End Get
        End Property

        Public Function nextNode() As IXMLDOMNode Implements IXMLDOMNodeList.nextNode
            If mPos >= mList.Count Then Return Nothing
            mPos += 1
            Return DOMNode.Wrap(mList(mPos - 1))
        End Function

        Public Sub reset() Implements IXMLDOMNodeList.reset
            mPos = 0
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.Cast(Of XmlNode).Select(Function(n) DOMNode.Wrap(n)).ToList().GetEnumerator()
        End Function
    End Class

    Public Class DOMNamedNodeMap
        Implements IXMLDOMNamedNodeMap

        Private ReadOnly mMap As XmlAttributeCollection

        Friend Sub New(ByVal map As XmlAttributeCollection)
            mMap = map
        End Sub

        ''' <summary>Nothing when there is no attribute of that name.</summary>
        Public Function getNamedItem(ByVal name As String) As IXMLDOMNode Implements IXMLDOMNamedNodeMap.getNamedItem
            Return DOMNode.Wrap(mMap.GetNamedItem(name))
        End Function

        Default Public ReadOnly Property item(ByVal index As Integer) As IXMLDOMNode Implements IXMLDOMNamedNodeMap.item
            Get
                If index < 0 OrElse index >= mMap.Count Then Return Nothing
                Return DOMNode.Wrap(mMap(index))
            End Get
        End Property

        Public ReadOnly Property length As Integer Implements IXMLDOMNamedNodeMap.length
            Get
                Return mMap.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mMap.Cast(Of XmlNode).Select(Function(n) DOMNode.Wrap(n)).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>An XML document: New DOMDocument gives an empty one to load or build.</summary>
    Public Class DOMDocument
        Inherits DOMNode
        Implements IXMLDOMDocument

        Private mAsync As Boolean = True

        Public Sub New()
            MyBase.New(New XmlDocument())
            Register(Me)
        End Sub

        Friend Sub New(ByVal doc As XmlDocument)
            MyBase.New(doc)
        End Sub

        Private ReadOnly Property Doc As XmlDocument
            Get
                Return DirectCast(XNode, XmlDocument)
            End Get
        End Property

        ''' <summary>Kept for the callers; loading is always synchronous here.</summary>
        Public Property async As Boolean Implements IXMLDOMDocument.async
            Get
                Return mAsync
            End Get
            Set(ByVal value As Boolean)
                mAsync = value
            End Set
        End Property

        Public ReadOnly Property documentElement As IXMLDOMElement Implements IXMLDOMDocument.documentElement
            Get
                Return DirectCast(Wrap(Doc.DocumentElement), IXMLDOMElement)
            End Get
        End Property

        ''' <summary>Loads a file; False (and an empty document) when it is missing or not XML.
        ''' Backslashes in the path are read as folder separators.</summary>
        Public Function load(ByVal xmlSource As Object) As Boolean Implements IXMLDOMDocument.load
            Try
                ' Loading is synchronous here whatever async holds, unlike MSXML, where the
                ' default async True lets load return before the document is read. Only a path
                ' string is taken, while MSXML also loads from a URL or a stream.
                Doc.Load(LocalPath(CStr(xmlSource)))
                Return True
            Catch ex As Exception
                ' There is no parseError in this stub, so a caller learns of a failure only from
                ' the False. MSXML describes the failure in parseError.
                Doc.RemoveAll()
                Return False
            End Try
        End Function

        ''' <summary>Parses a string; False (and an empty document) when it is not XML.</summary>
        Public Function loadXML(ByVal bstrXML As String) As Boolean Implements IXMLDOMDocument.loadXML
            Try
                Doc.LoadXml(bstrXML)
                Return True
            Catch ex As Exception
                Doc.RemoveAll()
                Return False
            End Try
        End Function

        Public Sub save(ByVal destination As Object) Implements IXMLDOMDocument.save
            Doc.Save(LocalPath(CStr(destination)))
        End Sub

        Public Function createElement(ByVal tagName As String) As IXMLDOMElement Implements IXMLDOMDocument.createElement
            Return DirectCast(Wrap(Doc.CreateElement(tagName)), IXMLDOMElement)
        End Function

        ''' <summary>type is a tagDOMNodeType (or its number); the node is not yet in the tree.</summary>
        Public Function createNode(ByVal type As Object, ByVal name As String, ByVal namespaceURI As String) As IXMLDOMNode Implements IXMLDOMDocument.createNode
            ' type goes through CInt, so a node type given by name, such as "element", throws
            ' here, although MSXML accepts it. The numbers 1 to 12 are the same in tagDOMNodeType
            ' and XmlNodeType.
            Return Wrap(Doc.CreateNode(CType(CInt(type), XmlNodeType), name, If(namespaceURI, "")))
        End Function

        Private Shared Function LocalPath(ByVal sPath As String) As String
            If IO.Path.DirectorySeparatorChar = "/"c AndAlso Not IO.File.Exists(sPath) Then Return sPath.Replace("\"c, "/"c)
            Return sPath
        End Function
    End Class

End Namespace
