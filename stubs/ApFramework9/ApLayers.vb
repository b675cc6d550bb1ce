' Stand-in for ApLayers and ApLayer of the ApFramework9 library, part of the framework
' replacement (README: stubs). A command describes the layers it needs with Create and Add; the
' framework's layer dialog fills in the chosen layers (pLayer, pTable, Name, TargetLocation ...).
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ApFramework9

    ''' <summary>
    ''' An ordered list of ApLayer objects with optional keys, as a VB6 Collection: item takes a
    ''' 1-based position or a key; keys, tag names, names and aliases compare without case.
    ''' </summary>
    Public Class ApLayers
        Implements IEnumerable(Of ApLayer)

        Private ReadOnly mItems As New List(Of ApLayer)
        Private ReadOnly mKeys As New List(Of String)

        ''' <summary>
        ''' A new layer description (not added: the callers Add it). Name defaults to TagName,
        ''' Alias to Name and Desc to Alias; the layer gets an empty ApFields when Fields is
        ''' Nothing. bVisible is not used (every caller that passes it passes True). An output made
        ''' without a creation mode is created by the layer dialog when missing, else emptied
        ''' (apMustOverwrite): the commands that pass none use their output layers right after it.
        ''' </summary>
        Public Function Create(ByVal TagName As String, Optional ByVal ForInput As Boolean = True,
                               Optional ByVal LayerType As ApLayerType = ApLayerType.apFeatureLayer,
                               Optional ByVal CanCreate As ApLayerCreation = ApLayerCreation.apMustOverwrite,
                               Optional ByVal Fields As ApFields = Nothing,
                               Optional ByVal ShapeType As esriGeometryType = esriGeometryType.esriGeometryPoint,
                               Optional ByVal FeatureType As esriFeatureType = esriFeatureType.esriFTSimple,
                               Optional ByVal AllowNull As Boolean = False,
                               Optional ByVal Name As String = "", Optional ByVal [Alias] As String = "",
                               Optional ByVal Desc As String = "", Optional ByVal LayerKey As String = "",
                               Optional ByVal hasM As ApHas = ApHas.apNo, Optional ByVal hasZ As ApHas = ApHas.apNo,
                               Optional ByVal SubTypeName As String = "", Optional ByVal bVisible As Boolean = True) As ApLayer
            Dim l As New ApLayer
            l.TagName = TagName
            l.ForInput = ForInput
            l.LayerType = LayerType
            l.CanCreate = CanCreate
            If Fields IsNot Nothing Then l.Fields = Fields
            l.ShapeType = ShapeType
            l.FeatureType = FeatureType
            l.AllowNull = AllowNull
            l.Name = If(String.IsNullOrEmpty(Name), TagName, Name)
            l.Alias = If(String.IsNullOrEmpty([Alias]), l.Name, [Alias])
            l.Desc = If(String.IsNullOrEmpty(Desc), l.Alias, Desc)
            l.LayerKey = If(LayerKey, "")
            l.hasM = hasM
            l.hasZ = hasZ
            l.SubTypeName = If(SubTypeName, "")
            Return l
        End Function

        ''' <summary>Adds at the end; a key already present has its layer replaced in place
        ''' (HydraulicElementID adds its XML layers again under the same tag names).</summary>
        Public Sub Add(ByVal l As ApLayer, Optional ByVal key As String = Nothing)
            Dim i As Integer = IndexOfKey(key)
            If i >= 0 Then
                mItems(i) = l
            Else
                mItems.Add(l)
                mKeys.Add(key)
            End If
        End Sub

        ''' <summary>Fields of the collection itself; only AHGenerateReport reads it
        ''' (apLayers.Fields.GetFieldValue), and nothing fills it.</summary>
        Public Property Fields As New ApFields

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        ''' <summary>A String is a key (the alias when no layer has that key); a number is a
        ''' 1-based position. Nothing when there is no such layer.</summary>
        Default Public ReadOnly Property item(ByVal index As Object) As ApLayer
            Get
                If TypeOf index Is String Then
                    Dim i As Integer = IndexOfKey(CStr(index))
                    If i >= 0 Then Return mItems(i)
                    Return GetApLayerByAlias(CStr(index))
                End If
                Dim n As Integer = CInt(index)
                If n < 1 OrElse n > mItems.Count Then Return Nothing
                Return mItems(n - 1)
            End Get
        End Property

        Public Function GetApLayerByTagName(ByVal TagName As String) As ApLayer
            Return mItems.Find(Function(l) Same(l.TagName, TagName))
        End Function

        Public Function GetApLayerByName(ByVal Name As String) As ApLayer
            Return mItems.Find(Function(l) Same(l.Name, Name))
        End Function

        Public Function GetApLayerByAlias(ByVal [Alias] As String) As ApLayer
            Return mItems.Find(Function(l) Same(l.Alias, [Alias]))
        End Function

        ''' <summary>One line per layer (TagName: Name (Alias) TargetLocation\TargetDatasets),
        ''' joined by sSep, or by new lines when sSep is "".</summary>
        Public Overloads Function ToString(ByVal sSep As String) As String
            Dim lines As New List(Of String)
            For Each l As ApLayer In mItems
                lines.Add(l.TagName & ": " & l.Name & " (" & l.Alias & ") " & l.TargetLocation & "\" & l.TargetDatasets)
            Next
            Return String.Join(If(String.IsNullOrEmpty(sSep), vbCrLf, sSep), lines)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ApLayer) Implements IEnumerable(Of ApLayer).GetEnumerator
            Return mItems.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function

        Private Function IndexOfKey(ByVal key As String) As Integer
            If String.IsNullOrEmpty(key) Then Return -1
            Return mKeys.FindIndex(Function(k) Same(k, key))
        End Function

        Friend Shared Function Same(ByVal a As String, ByVal b As String) As Boolean
            Return String.Equals(If(a, ""), If(b, ""), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
    Public Class ApLayersClass : Inherits ApLayers
    End Class

    ''' <summary>One layer a command needs or makes, and what the layer dialog chose for it.</summary>
    Public Class ApLayer
        Public Property TagName As String = ""
        Public Property Name As String = ""
        Public Property [Alias] As String = ""
        Public Property Desc As String = ""
        Public Property LayerType As ApLayerType = ApLayerType.apFeatureLayer
        Public Property CanCreate As ApLayerCreation = ApLayerCreation.apNoOverwrite
        Public Property ForInput As Boolean = True
        ''' <summary>True when the layer may be left unchosen.</summary>
        Public Property AllowNull As Boolean
        Public Property ShapeType As esriGeometryType = esriGeometryType.esriGeometryPoint
        Public Property FeatureType As esriFeatureType = esriFeatureType.esriFTSimple
        Public Property hasM As ApHas = ApHas.apNo
        Public Property hasZ As ApHas = ApHas.apNo
        Public Property SubTypeName As String = ""
        ''' <summary>The workspace path of the dataset.</summary>
        Public Property TargetLocation As String = ""
        ''' <summary>The feature dataset (or folder) inside TargetLocation.</summary>
        Public Property TargetDatasets As String = ""
        Public Property LayerKey As String = ""
        Public Property pLayer As ILayer
        Public Property pTable As ITable
        Public Property Fields As New ApFields
        ''' <summary>The layers the dialog offers for this one.</summary>
        Public Property CandidateLayers As ApLayers
        ''' <summary>The configuration node the layer was read from, if any.</summary>
        Public Property XMLNode As MSXML2.IXMLDOMNode

        ''' <summary>
        ''' Writes Name, Alias, TargetLocation and TargetDatasets back into XMLNode: into the child
        ''' element of that name when the node has one, else into the attribute of that name.
        ''' Does nothing without an XMLNode.
        ''' </summary>
        Public Sub UpdateNode()
            Dim pElement As MSXML2.IXMLDOMElement = TryCast(XMLNode, MSXML2.IXMLDOMElement)
            If pElement Is Nothing Then Return
            SetValue(pElement, "Name", Name)
            SetValue(pElement, "Alias", [Alias])
            SetValue(pElement, "TargetLocation", TargetLocation)
            SetValue(pElement, "TargetDatasets", TargetDatasets)
        End Sub

        Private Shared Sub SetValue(ByVal pElement As MSXML2.IXMLDOMElement, ByVal sName As String, ByVal sValue As String)
            Dim pChild As MSXML2.IXMLDOMNode = pElement.selectSingleNode(sName)
            If pChild IsNot Nothing Then
                pChild.text = sValue
            Else
                pElement.setAttribute(sName, sValue)
            End If
        End Sub
    End Class

End Namespace
