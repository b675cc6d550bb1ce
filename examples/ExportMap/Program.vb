' Exports a map document: ExportMap document.mxd output.png "LAYER;new source|..." "TEXT;new text|..." "XMin;YMin;XMax;YMax"
' MapExporter is made by its ProgID; it writes its errors to AHMapExporter.log beside the program.
Public Module Program
    Public Sub Main(ByVal args As String())
        Dim exporter As Object = CreateObject("ApMapExporter.MapExporter")
        Console.WriteLine(exporter.ExportMap(args(0), args(1), args(2), args(3), "", args(4)))
    End Sub
End Module
