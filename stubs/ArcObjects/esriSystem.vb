' Stand-in for ESRI.ArcGIS.esriSystem, part of the ArcObjects stand-in for the ArcMap host
' (README: stubs). Licences: every licence question is answered "not licensed".
Imports System.Runtime.InteropServices

Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriLicenseProductCode
        esriLicenseProductCodeEngine = 10
        esriLicenseProductCodeBasic = 40
        esriLicenseProductCodeStandard = 50
        esriLicenseProductCodeAdvanced = 60
        esriLicenseProductCodeArcView = 40
        esriLicenseProductCodeArcEditor = 50
        esriLicenseProductCodeArcInfo = 60
    End Enum

    Public Enum esriLicenseStatus
        esriLicenseAvailable = 10
        esriLicenseNotLicensed = 20
        esriLicenseUnavailable = 30
        esriLicenseFailure = 40
        esriLicenseAlreadyInitialized = 50
        esriLicenseNotInitialized = 60
        esriLicenseCheckedOut = 70
        esriLicenseCheckedIn = 80
    End Enum

    Public Interface IAoInitialize
        Function Initialize(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus
        Function IsProductCodeAvailable(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus
        Sub Shutdown()
    End Interface

    ''' <summary>The licence manager of the host: no product is licensed on this machine.</summary>
    Public Class AoInitialize
        Implements IAoInitialize
        ''' <summary>
        ''' Initialize ignores the product code and always answers not licensed in this stub,
        ''' whereas the ArcObjects licence manager checks out the requested product and reports it
        ''' as checked out when a licence is available.
        ''' </summary>
        Public Function Initialize(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.Initialize
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function
        ''' <summary>
        ''' IsProductCodeAvailable also ignores its argument and always answers not licensed in this
        ''' stub, unlike ArcObjects, which reports a product as available when this machine is
        ''' licensed for it.
        ''' </summary>
        Public Function IsProductCodeAvailable(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.IsProductCodeAvailable
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function
        ''' <summary>
        ''' Shutdown does nothing in this stub, whereas in ArcObjects it releases the licences that
        ''' Initialize checked out.
        ''' </summary>
        Public Sub Shutdown() Implements IAoInitialize.Shutdown
        End Sub
    End Class
    Public Class AoInitializeClass : Inherits AoInitialize
    End Class

    ''' <summary>A rectangle in device units (pixels).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure tagRECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

End Namespace

Namespace stdole
    Public Interface IPicture
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
    End Interface
    Public Interface IPictureDisp
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
    End Interface

    ''' <summary>A picture loaded from a file: its path and its size in pixels.</summary>
    Public Class StdPicture
        Implements IPicture, IPictureDisp
        Public ReadOnly Path As String
        Private ReadOnly mWidth, mHeight As Integer
        Public Sub New(ByVal sPath As String)
            Path = sPath
            Using img As System.Drawing.Image = System.Drawing.Image.FromFile(sPath)
                mWidth = img.Width
                mHeight = img.Height
            End Using
        End Sub
        ''' <summary>
        ''' Width and Height are given in pixels in this stub, whereas the OLE picture interfaces
        ''' give them in HIMETRIC units (hundredths of a millimetre).
        ''' </summary>
        Public ReadOnly Property Width As Integer Implements IPicture.Width, IPictureDisp.Width
            Get
                Return mWidth
            End Get
        End Property
        Public ReadOnly Property Height As Integer Implements IPicture.Height, IPictureDisp.Height
            Get
                Return mHeight
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Interface IUID
        Property Value As Object
    End Interface
    ''' <summary>A class identifier: a GUID in braces or a ProgID.</summary>
    Public Class UID
        Implements IUID
        Private mValue As Object
        Public Property Value As Object Implements IUID.Value
            Get
                Return mValue
            End Get
            Set(ByVal v As Object)
                mValue = v
            End Set
        End Property
    End Class
    Public Class UIDClass : Inherits UID
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Interface IArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(ByVal Index As Integer) As Object
        Sub Add(ByVal unk As Object)
        Sub Insert(ByVal Index As Integer, ByVal unk As Object)
        Sub Remove(ByVal Index As Integer)
        Sub RemoveAll()
    End Interface
    ''' <summary>An ordered list of objects. (Named ArrayClass only: a class named Array would hide
    ''' System.Array in the parts' files that import this namespace.)</summary>
    Public Class ArrayClass
        Implements IArray
        Private ReadOnly mItems As New List(Of Object)
        Public ReadOnly Property Count As Integer Implements IArray.Count
            Get
                Return mItems.Count
            End Get
        End Property
        Public ReadOnly Property Element(ByVal Index As Integer) As Object Implements IArray.Element
            Get
                Return mItems(Index)
            End Get
        End Property
        Public Sub Add(ByVal unk As Object) Implements IArray.Add
            mItems.Add(unk)
        End Sub
        Public Sub Insert(ByVal Index As Integer, ByVal unk As Object) Implements IArray.Insert
            mItems.Insert(Index, unk)
        End Sub
        Public Sub Remove(ByVal Index As Integer) Implements IArray.Remove
            mItems.RemoveAt(Index)
        End Sub
        Public Sub RemoveAll() Implements IArray.RemoveAll
            mItems.Clear()
        End Sub
    End Class

    Public Interface ISet
        ReadOnly Property Count As Integer
        Sub Add(ByVal unk As Object)
        Sub Remove(ByVal unk As Object)
        Sub RemoveAll()
        Function Find(ByVal unk As Object) As Boolean
        Function [Next]() As Object
        Sub Reset()
    End Interface
    ''' <summary>A set of objects (each once), read in the order added.</summary>
    Public Class [Set]
        Implements ISet
        Private ReadOnly mItems As New List(Of Object)
        Private mPos As Integer
        Public ReadOnly Property Count As Integer Implements ISet.Count
            Get
                Return mItems.Count
            End Get
        End Property
        Public Sub Add(ByVal unk As Object) Implements ISet.Add
            If Not mItems.Contains(unk) Then mItems.Add(unk)
        End Sub
        Public Sub Remove(ByVal unk As Object) Implements ISet.Remove
            mItems.Remove(unk)
        End Sub
        Public Sub RemoveAll() Implements ISet.RemoveAll
            mItems.Clear() : mPos = 0
        End Sub
        Public Function Find(ByVal unk As Object) As Boolean Implements ISet.Find
            Return mItems.Contains(unk)
        End Function
        Public Function [Next]() As Object Implements ISet.Next
            If mPos >= mItems.Count Then Return Nothing
            mPos += 1
            Return mItems(mPos - 1)
        End Function
        Public Sub Reset() Implements ISet.Reset
            mPos = 0
        End Sub
    End Class
    Public Class SetClass : Inherits [Set]
    End Class

    Public Interface ITrackCancel
        Sub Cancel()
        Function [Continue]() As Boolean
        Property CancelOnClick As Boolean
        Property CancelOnKeyPress As Boolean
    End Interface
    Public Interface IStepProgressor
        Property MinRange As Integer
        Property MaxRange As Integer
        Property StepValue As Integer
        Property Position As Integer
        Property Message As String
        Sub [Step]()
        Sub Show()
        Sub Hide()
    End Interface

    Public Interface IVariantArray
        Sub Add(ByVal Element As Object)
    End Interface
    ''' <summary>An ordered list of values (the parameters of a geoprocessing tool).</summary>
    Public Class VarArray
        Implements IVariantArray
        Friend ReadOnly Items As New List(Of Object)
        Public Sub Add(ByVal Element As Object) Implements IVariantArray.Add
            Items.Add(Element)
        End Sub
    End Class

    Public Interface IStatisticsResults
        ReadOnly Property Count As Integer
        ReadOnly Property Minimum As Double
        ReadOnly Property Maximum As Double
        ReadOnly Property Sum As Double
        ReadOnly Property Mean As Double
        ReadOnly Property StandardDeviation As Double
    End Interface
    ''' <summary>Simple statistics of a list of numbers (all 0 for an empty list).</summary>
    Public Class StatisticsResults
        Implements IStatisticsResults
        Private ReadOnly mValues As List(Of Double)
        Public Sub New(ByVal values As List(Of Double))
            mValues = values
        End Sub
        Public ReadOnly Property Count As Integer Implements IStatisticsResults.Count
            Get
                Return mValues.Count
            End Get
        End Property
        Public ReadOnly Property Minimum As Double Implements IStatisticsResults.Minimum
            Get
                Return If(mValues.Count = 0, 0, mValues.Min())
            End Get
        End Property
        Public ReadOnly Property Maximum As Double Implements IStatisticsResults.Maximum
            Get
                Return If(mValues.Count = 0, 0, mValues.Max())
            End Get
        End Property
        Public ReadOnly Property Sum As Double Implements IStatisticsResults.Sum
            Get
                Return mValues.Sum()
            End Get
        End Property
        Public ReadOnly Property Mean As Double Implements IStatisticsResults.Mean
            Get
                Return If(mValues.Count = 0, 0, mValues.Average())
            End Get
        End Property
        Public ReadOnly Property StandardDeviation As Double Implements IStatisticsResults.StandardDeviation
            Get
                If mValues.Count = 0 Then Return 0
                Dim m As Double = Mean
                Return Math.Sqrt(mValues.Sum(Function(v) (v - m) * (v - m)) / mValues.Count)
            End Get
        End Property
    End Class

    Public Interface IXMLStream
        Sub LoadFromFile(ByVal Path As String)
        Sub LoadFromString(ByVal s As String)
        Sub SaveToFile(ByVal Path As String)
        Function SaveToString() As String
    End Interface
    ''' <summary>XML text held in memory.</summary>
    Public Class XMLStream
        Implements IXMLStream
        Friend Text As String = ""
        Public Sub LoadFromFile(ByVal Path As String) Implements IXMLStream.LoadFromFile
            Text = IO.File.ReadAllText(Path)
        End Sub
        Public Sub LoadFromString(ByVal s As String) Implements IXMLStream.LoadFromString
            Text = s
        End Sub
        Public Sub SaveToFile(ByVal Path As String) Implements IXMLStream.SaveToFile
            IO.File.WriteAllText(Path, Text)
        End Sub
        Public Function SaveToString() As String Implements IXMLStream.SaveToString
            Return Text
        End Function
    End Class
    Public Class XMLStreamClass : Inherits XMLStream
    End Class
    Public Interface IXMLWriter
        Sub WriteTo(ByVal outputStream As Object)
    End Interface
    Public Class XMLWriter
        Implements IXMLWriter
        Friend Stream As XMLStream
        Public Sub WriteTo(ByVal outputStream As Object) Implements IXMLWriter.WriteTo
            Stream = CType(outputStream, XMLStream)
        End Sub
    End Class
    Public Class XMLWriterClass : Inherits XMLWriter
    End Class
    Public Interface IXMLReader
        Sub ReadFrom(ByVal inputStream As Object)
    End Interface
    Public Class XMLReader
        Implements IXMLReader
        Friend Stream As XMLStream
        Public Sub ReadFrom(ByVal inputStream As Object) Implements IXMLReader.ReadFrom
            Stream = CType(inputStream, XMLStream)
        End Sub
    End Class
    Public Class XMLReaderClass : Inherits XMLReader
    End Class
    Public Interface IXMLFlags
        Sub SetFlag(ByVal Name As String, ByVal Value As Boolean)
        Function GetFlag(ByVal Name As String) As Boolean
    End Interface
    Public Class XMLFlags
        Implements IXMLFlags
        Private ReadOnly mFlags As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Public Sub SetFlag(ByVal Name As String, ByVal Value As Boolean) Implements IXMLFlags.SetFlag
            mFlags(Name) = Value
        End Sub
        Public Function GetFlag(ByVal Name As String) As Boolean Implements IXMLFlags.GetFlag
            Dim b As Boolean
            mFlags.TryGetValue(Name, b)
            Return b
        End Function
    End Class
    Public Class XMLFlagsClass : Inherits XMLFlags
    End Class
    Public Interface IXMLSerializer
        Sub WriteObject(ByVal writer As IXMLWriter, ByVal env As Object, ByVal flags As IXMLFlags, ByVal elementName As String, ByVal elementURI As String, ByVal obj As Object)
        Function ReadObject(ByVal reader As IXMLReader, ByVal env As Object, ByVal flags As IXMLFlags) As Object
    End Interface
    ''' <summary>The ArcObjects XML serialization of objects is not rebuilt: both calls refuse.</summary>
    Public Class XMLSerializer
        Implements IXMLSerializer
        Public Sub WriteObject(ByVal writer As IXMLWriter, ByVal env As Object, ByVal flags As IXMLFlags, ByVal elementName As String, ByVal elementURI As String, ByVal obj As Object) Implements IXMLSerializer.WriteObject
            Throw New COMException("XML serialization of ArcObjects is not available here.")
        End Sub
        Public Function ReadObject(ByVal reader As IXMLReader, ByVal env As Object, ByVal flags As IXMLFlags) As Object Implements IXMLSerializer.ReadObject
            Throw New COMException("XML serialization of ArcObjects is not available here.")
        End Function
    End Class
    Public Class XMLSerializerClass : Inherits XMLSerializer
    End Class
End Namespace
