' Part of the ArcObjects stand-in (README: stubs): stands in for the host's reading of an ESRI ASCII
' grid (.asc) as a raster dataset of its folder: the header (ncols, nrows, xllcorner or xllcenter,
' yllcorner or yllcenter, cellsize, optional NODATA_value), then the cell values row by row from the
' top. NODATA cells become NaN.
Imports System.Globalization
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase
    Friend Module AsciiGrid
        ''' <summary>The grid of the file as a raster of that name (in no workspace yet).</summary>
        Friend Function Read(ByVal sFile As String, ByVal sName As String) As MemRaster
            Dim words As String() = File.ReadAllText(sFile).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim header As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            Dim i As Integer = 0
            While i + 1 < words.Length AndAlso Char.IsLetter(words(i)(0))
                header(words(i)) = Number(words(i + 1))
                i += 2
            End While
            For Each sKey As String In {"ncols", "nrows", "cellsize"}
                If Not header.ContainsKey(sKey) Then Throw New InvalidDataException("The ASCII grid has no " & sKey & ": " & sFile)
            Next
            Dim nCols As Integer = CInt(header("ncols")), nRows As Integer = CInt(header("nrows"))
            Dim dCell As Double = header("cellsize")
            Dim x As Double = If(header.ContainsKey("xllcenter"), header("xllcenter") - dCell / 2, header("xllcorner"))
            Dim y As Double = If(header.ContainsKey("yllcenter"), header("yllcenter") - dCell / 2, header("yllcorner"))
            Dim dNoData As Double = Double.NaN
            header.TryGetValue("nodata_value", dNoData)
            If words.Length - i < nCols * nRows Then Throw New InvalidDataException("The ASCII grid has fewer values than ncols x nrows: " & sFile)

            Dim env As New Envelope
            env.PutCoords(x, y, x + nCols * dCell, y + nRows * dCell)
            Dim r As New MemRaster(env, dCell, sName)
            Dim bWhole As Boolean = True
            For row As Integer = 0 To nRows - 1
                For col As Integer = 0 To nCols - 1
                    Dim s As String = words(i)
                    i += 1
                    Dim v As Double = Number(s)
                    bWhole = bWhole AndAlso s.IndexOfAny(".eE".ToCharArray()) < 0
                    r.Values(row, col) = If(v = dNoData, Double.NaN, v)
                Next
            Next
            If bWhole Then r.PixelType = rstPixelType.PT_LONG
            Return r
        End Function

        Private Function Number(ByVal s As String) As Double
            Return Double.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace
