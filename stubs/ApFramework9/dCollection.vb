' Stand-in for dCollection and ApError of the ApFramework9 library, part of the framework
' replacement (README: stubs). A dCollection holds the dialog parameters a command passes to
' GetApLayersByCollection and the result it gets back: the ApLayers under key "0", or an ApError
' under key "1".

Namespace ApFramework9

    ''' <summary>Values by key, in the order added. Keys compare without case; GetValue(0) and
    ''' GetValue("0") are the same key.</summary>
    Public Class dCollection
        Private ReadOnly mKeys As New List(Of String)
        Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Adds value under key; a key already present gets the new value.</summary>
        Public Sub Add(ByVal value As Object, ByVal key As String)
            If key Is Nothing Then key = ""
            If Not mValues.ContainsKey(key) Then mKeys.Add(key)
            mValues(key) = value
        End Sub

        ''' <summary>Sets the value under key, adding the key when it is new.</summary>
        Public Sub SetValue(ByVal value As Object, ByVal key As String)
            Add(value, key)
        End Sub

        ''' <summary>The value under CStr(key), or Nothing when there is none.</summary>
        Public Function GetValue(ByVal key As Object) As Object
            Dim value As Object = Nothing
            If key IsNot Nothing Then mValues.TryGetValue(CStr(key), value)
            Return value
        End Function

        ''' <summary>The value under key as text; "" when there is none.</summary>
        Public Function GetValueString(ByVal key As Object) As String
            Dim value As Object = GetValue(key)
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return CStr(value)
        End Function

        ''' <summary>The keys in the order they were added.</summary>
        Public Function ReturnKeys() As String()
            Return mKeys.ToArray()
        End Function

        Default Public ReadOnly Property Item(ByVal key As Object) As Object
            Get
                Return GetValue(key)
            End Get
        End Property
    End Class
    Public Class dCollectionClass : Inherits dCollection
    End Class

    ''' <summary>Why GetApLayersByCollection gave no layers: Number 20000 when the user cancelled.</summary>
    Public Class ApError
        Public Property Number As Integer
        Public Property Description As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal Number As Integer, ByVal Description As String)
            Me.Number = Number
            Me.Description = Description
        End Sub

        Public Overrides Function ToString() As String
            Return "Error " & Number & ": " & Description
        End Function
    End Class

End Namespace
