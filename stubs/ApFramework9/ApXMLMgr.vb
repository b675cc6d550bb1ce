' Stand-in for the XML manager of the ApFramework9 library (ApProgWorkMgr.pXMLMgr), part of the
' framework replacement (README: stubs): XPath look-ups and edits on the loaded configuration.
Namespace ApFramework9
    Public Class ApXMLMgr
        Private ReadOnly mMgr As ApProgWorkMgr
        Friend Sub New(ByVal mgr As ApProgWorkMgr)
            mMgr = mgr
        End Sub

        ''' <summary>The node at an XPath, from the parent node or else from the document's root.</summary>
        Public Function GetNodeByName(ByVal sPath As String, Optional ByVal pParent As MSXML2.IXMLDOMNode = Nothing) As MSXML2.IXMLDOMNode
            If pParent IsNot Nothing Then Return pParent.selectSingleNode(sPath)
            If mMgr.Document Is Nothing Then Return Nothing
            Return mMgr.Document.selectSingleNode(If(sPath.StartsWith("/"), sPath, "/" & sPath))
        End Function

        ''' <summary>The attribute's text; "" when the node or the attribute is missing.</summary>
        Public Function GetAttributeValue(ByVal pNode As MSXML2.IXMLDOMNode, ByVal sName As String, Optional ByVal oUnused As Object = Nothing) As String
            If pNode Is Nothing Then Return ""
            Dim a As MSXML2.IXMLDOMNode = pNode.attributes.getNamedItem(sName)
            Return If(a Is Nothing, "", a.text)
        End Function

        Public Function CreateNode(ByVal sName As String, ByVal oNamespace As Object, ByVal nType As MSXML2.tagDOMNodeType, ByVal oUnused As Object) As MSXML2.IXMLDOMNode
            Return mMgr.Document.createNode(nType, sName, "")
        End Function

        ''' <summary>Appends the node under the parent, saving the configuration when bSave.</summary>
        Public Function InsertNodeUnder(ByVal pParent As MSXML2.IXMLDOMNode, ByVal pNode As MSXML2.IXMLDOMNode, Optional ByVal bSave As Boolean = False) As Boolean
            If pParent Is Nothing Then Return False
            pParent.appendChild(pNode)
            Return If(bSave, mMgr.Save(), True)
        End Function
    End Class
End Namespace
