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
        Public Function Initialize(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.Initialize
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function
        Public Function IsProductCodeAvailable(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.IsProductCodeAvailable
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function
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
