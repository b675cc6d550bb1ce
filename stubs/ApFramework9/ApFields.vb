' Stand-in for ApFields, ApField, TrnFields and TrnField of the ApFramework9 library, part of
' the framework replacement (README: stubs). An ApField names a field a command reads or writes
' by its TagName; Name is the field's name in the chosen table and index its position there.
Imports ESRI.ArcGIS.Geodatabase

Namespace ApFramework9

    ''' <summary>The fields of an ApLayer (or of a parameter set read from the configuration).</summary>
    Public Class ApFields
        Implements IEnumerable(Of ApField)

        Private ReadOnly mItems As New List(Of ApField)
        Private ReadOnly mKeys As New List(Of String)

        ''' <summary>
        ''' A new field description (not added: the callers Add it). Name defaults to TagName and
        ''' Alias to Name; Nothing for a String argument counts as "". A field made without MustExist
        ''' is optional: Level DEM's FILLELEV, which its code reads only when the lake layer has it.
        ''' </summary>
        Public Function Create(ByVal TagName As String,
                               Optional ByVal MustExist As ApFieldMustExist = ApFieldMustExist.apfmeIgnore,
                               Optional ByVal Type As esriFieldType = esriFieldType.esriFieldTypeString,
                               Optional ByVal Name As String = "", Optional ByVal [Alias] As String = "",
                               Optional ByVal FieldWidth As Integer = 0, Optional ByVal Decimals As Integer = 0,
                               Optional ByVal DomainName As String = "", Optional ByVal Required As Boolean = False) As ApField
            Dim f As New ApField
            f.TagName = TagName
            f.MustExist = MustExist
            f.Type = Type
            f.Name = If(String.IsNullOrEmpty(Name), TagName, Name)
            f.Alias = If(String.IsNullOrEmpty([Alias]), f.Name, [Alias])
            f.FieldWidth = FieldWidth
            f.Decimals = Decimals
            f.DomainName = If(DomainName, "")
            f.Required = Required
            Return f
        End Function

        ''' <summary>Adds at the end; a key already present has its field replaced in place.</summary>
        Public Sub Add(ByVal f As ApField, Optional ByVal key As String = Nothing)
            Dim i As Integer = If(String.IsNullOrEmpty(key), -1, mKeys.FindIndex(Function(k) ApLayers.Same(k, key)))
            If i >= 0 Then
                mItems(i) = f
            Else
                mItems.Add(f)
                mKeys.Add(key)
            End If
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Public Function GetApFieldByTagName(ByVal TagName As String) As ApField
            Return mItems.Find(Function(f) ApLayers.Same(f.TagName, TagName))
        End Function

        Public Function GetApFieldByName(ByVal Name As String) As ApField
            Return mItems.Find(Function(f) ApLayers.Same(f.Name, Name))
        End Function

        ''' <summary>Sets each field's index to its position in the feature class (-1 if absent).</summary>
        Public Sub UpdateFieldsIndex(ByVal pFeatureClass As IFeatureClass)
            For Each f As ApField In mItems
                f.index = pFeatureClass.FindField(f.Name)
            Next
        End Sub

        ''' <summary>Sets each field's index to its position in the table (-1 if absent).</summary>
        Public Sub UpdateFieldsIndex2(ByVal pTable As ITable)
            For Each f As ApField In mItems
                f.index = pTable.FindField(f.Name)
            Next
        End Sub

        ''' <summary>The Value of the field with that TagName; "" when there is none.
        ''' (AHGenerateReport reads it through ApLayers.Fields.)</summary>
        Public Function GetFieldValue(ByVal TagName As String) As Object
            Dim f As ApField = GetApFieldByTagName(TagName)
            If f Is Nothing OrElse f.Value Is Nothing Then Return ""
            Return f.Value
        End Function

        ''' <summary>
        ''' AHExportData and ExportData pass an ApField variable, always Nothing, where an ApFields
        ''' is expected. Under COM both were interfaces and that compiled; so here Nothing converts
        ''' to Nothing, and a field, as under COM, fails with InvalidCastException.
        ''' </summary>
        Public Shared Narrowing Operator CType(ByVal f As ApField) As ApFields
            If f Is Nothing Then Return Nothing
            Throw New InvalidCastException("An ApField is not an ApFields.")
        End Operator

        Public Function GetEnumerator() As IEnumerator(Of ApField) Implements IEnumerable(Of ApField).GetEnumerator
            Return mItems.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Public Class ApField
        Public Property TagName As String = ""
        Public Property Name As String = ""
        Public Property [Alias] As String = ""
        Public Property Type As esriFieldType = esriFieldType.esriFieldTypeString
        Public Property MustExist As ApFieldMustExist = ApFieldMustExist.apMustExist
        Public Property FieldWidth As Integer
        Public Property Decimals As Integer
        Public Property DomainName As String = ""
        Public Property Required As Boolean
        ''' <summary>The field's position in its table; -1 until UpdateFieldsIndex finds it.</summary>
        Public Property index As Integer = -1
        ''' <summary>A value computed for the field (ComputePointParameter).</summary>
        Public Property Value As Object
        ''' <summary>Extra settings as "KEY=value;KEY=value", read by GetAdditionalParams.</summary>
        Public Property AdditionalParams As String = ""
        ''' <summary>The layers a parameter field reads, from the configuration.</summary>
        Public Property ApLayers As ApLayers

        ''' <summary>
        ''' The KEY=value pairs of sParams (AdditionalParams when sParams is ""), split at sItemSep
        ''' and sValueSep, as a dCollection keyed by KEY (keys never compare with case here, so
        ''' bCaseSensitive changes nothing). Empty when there are none.
        ''' </summary>
        Public Function GetAdditionalParams(Optional ByVal sParams As String = "", Optional ByVal sItemSep As String = ";",
                                            Optional ByVal sValueSep As String = "=", Optional ByVal bCaseSensitive As Boolean = False) As dCollection
            Dim d As New dCollection
            If String.IsNullOrEmpty(sParams) Then sParams = AdditionalParams
            For Each sItem As String In If(sParams, "").Split(New String() {sItemSep}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = sItem.IndexOf(sValueSep, StringComparison.Ordinal)
                If i < 0 Then
                    If sItem.Trim() <> "" Then d.Add("", sItem.Trim())
                Else
                    d.Add(sItem.Substring(i + sValueSep.Length).Trim(), sItem.Substring(0, i).Trim())
                End If
            Next
            Return d
        End Function
    End Class

    ''' <summary>Field renamings (FromField to ToField) handed to the copy functions in a dCollection
    ''' under "TRNFIELDS".</summary>
    Public Class TrnFields
        Inherits List(Of TrnField)
    End Class

    Public Class TrnField
        Public Property FromField As String = ""
        Public Property ToField As String = ""
    End Class

End Namespace
