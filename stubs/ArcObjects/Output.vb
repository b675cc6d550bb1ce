' Stand-in for ESRI.ArcGIS.Output, part of the ArcObjects stand-in for the ArcMap host
' (README: stubs). Drawing is not rebuilt: an export writes a blank page of the asked size in the
' format of its class (a white image, or an empty PDF, SVG or PostScript page).
Imports System.Drawing
Imports System.Drawing.Imaging
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Output

    Public Interface IExport
        Property ExportFileName As String
        Property Resolution As Double
        Property PixelBounds As IEnvelope
        Function StartExporting() As Integer
        Sub FinishExporting()
        Sub Cleanup()
    End Interface

    Public MustInherit Class ExportBase
        Implements IExport
        Private Shared ReadOnly Devices As New Dictionary(Of Integer, ExportBase)
        Private Shared mNextHandle As Integer = 1
        Private mFile As String = ""
        Private mResolution As Double = 96
        Private mBounds As IEnvelope
        Private mHandle As Integer
        Private mDrawn As Boolean

        Public Property ExportFileName As String Implements IExport.ExportFileName
            Get
                Return mFile
            End Get
            Set(ByVal value As String)
                mFile = value
            End Set
        End Property
        Public Property Resolution As Double Implements IExport.Resolution
            Get
                Return mResolution
            End Get
            Set(ByVal value As Double)
                mResolution = value
            End Set
        End Property
        Public Property PixelBounds As IEnvelope Implements IExport.PixelBounds
            Get
                Return mBounds
            End Get
            Set(ByVal value As IEnvelope)
                mBounds = value
            End Set
        End Property
        ''' <summary>Opens the device; the handle it returns is what a view's Output draws on.</summary>
        Public Function StartExporting() As Integer Implements IExport.StartExporting
            SyncLock Devices
                mHandle = mNextHandle
                mNextHandle += 1
                Devices(mHandle) = Me
            End SyncLock
            mDrawn = False
            Return mHandle
        End Function
        Friend Shared Sub Draw(ByVal hDC As Integer)
            SyncLock Devices
                If Devices.ContainsKey(hDC) Then Devices(hDC).mDrawn = True
            End SyncLock
        End Sub
        ''' <summary>Writes the file once a view has drawn on the device; a second call writes nothing.</summary>
        Public Sub FinishExporting() Implements IExport.FinishExporting
            If Not mDrawn Then Return
            mDrawn = False
            ' Resolution is never read: the page is PixelBounds' width by height, taken as pixels
            ' for images and as points for PDF, SVG and PostScript. ArcObjects sizes a vector page
            ' as PixelBounds divided by Resolution inches.
            Dim w As Integer = Math.Max(1, CInt(If(mBounds Is Nothing, 1, mBounds.Width)))
            Dim h As Integer = Math.Max(1, CInt(If(mBounds Is Nothing, 1, mBounds.Height)))
            WritePage(mFile, w, h)
        End Sub
        Public Sub Cleanup() Implements IExport.Cleanup
            SyncLock Devices
                Devices.Remove(mHandle)
            End SyncLock
        End Sub
        Protected MustOverride Sub WritePage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)

        Protected Shared Sub WriteImage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer, ByVal fmt As ImageFormat)
            Using bmp As New Bitmap(w, h)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                End Using
                bmp.Save(sFile, fmt)
            End Using
        End Sub
        Protected Shared Sub WriteText(ByVal sFile As String, ByVal sText As String)
            IO.File.WriteAllText(sFile, sText, New System.Text.UTF8Encoding(False))
        End Sub
        Protected Shared Function PostScriptPage(ByVal w As Integer, ByVal h As Integer) As String
            Return "%!PS-Adobe-3.0" & vbLf & "%%BoundingBox: 0 0 " & w & " " & h & vbLf & "%%Pages: 1" & vbLf & "%%Page: 1 1" & vbLf & "showpage" & vbLf & "%%EOF" & vbLf
        End Function
    End Class

    Public Class ExportJPEG
        Inherits ExportBase
        Protected Overrides Sub WritePage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)
            WriteImage(sFile, w, h, ImageFormat.Jpeg)
        End Sub
    End Class
    Public Class ExportPNG
        Inherits ExportBase
        Protected Overrides Sub WritePage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)
            WriteImage(sFile, w, h, ImageFormat.Png)
        End Sub
    End Class
    Public Class ExportBMP
        Inherits ExportBase
        Protected Overrides Sub WritePage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)
            WriteImage(sFile, w, h, ImageFormat.Bmp)
        End Sub
    End Class
    Public Class ExportGIF
        Inherits ExportBase
        Protected Overrides Sub WritePage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)
            WriteImage(sFile, w, h, ImageFormat.Gif)
        End Sub
    End Class
    Public Class ExportTIFF
        Inherits ExportBase
        Protected Overrides Sub WritePage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)
            WriteImage(sFile, w, h, ImageFormat.Tiff)
        End Sub
    End Class
    Public Class ExportSVG
        Inherits ExportBase
        Protected Overrides Sub WritePage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)
            WriteText(sFile, "<?xml version=""1.0""?>" & vbLf & "<svg xmlns=""http://www.w3.org/2000/svg"" width=""" & w & """ height=""" & h & """><rect width=""100%"" height=""100%"" fill=""white""/></svg>" & vbLf)
        End Sub
    End Class
    Public Class ExportPS
        Inherits ExportBase
        Protected Overrides Sub WritePage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)
            WriteText(sFile, PostScriptPage(w, h))
        End Sub
    End Class
    Public Class ExportAI
        Inherits ExportBase
        ''' <summary>
        ''' The page written is the same PostScript page as ExportPS, whereas ArcObjects writes an
        ''' Adobe Illustrator file here.
        ''' </summary>
        Protected Overrides Sub WritePage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)
            WriteText(sFile, PostScriptPage(w, h))
        End Sub
    End Class
    Public Class ExportPDF
        Inherits ExportBase
        ''' <summary>A one-page PDF with an empty page of w x h points.</summary>
        Protected Overrides Sub WritePage(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)
            Dim objs As String() = {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & w & " " & h & "] >>"}
            Dim sb As New System.Text.StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objs.Length - 1
                offsets.Add(sb.Length)
                sb.Append(i + 1 & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = sb.Length
            sb.Append("xref" & vbLf & "0 " & objs.Length + 1 & vbLf & "0000000000 65535 f " & vbLf)
            For Each o As Integer In offsets
                sb.Append(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            sb.Append("trailer" & vbLf & "<< /Size " & objs.Length + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            WriteText(sFile, sb.ToString())
        End Sub
    End Class

End Namespace
