Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>
''' Each test runs a command as the host would: OnCreate with the session's application, then
''' OnClick inside a DialogDriver whose steps answer the forms the click opens.
''' </summary>
Public Class CommandTests
    <Fact>
    Public Sub DataManagement_OffersTheMapsLayersForEachControlLayer()
        Dim s As New ArcMapSession
        Layer(s, "HydroJunction", esriGeometryType.esriGeometryPoint)
        Layer(s, "Edges", esriGeometryType.esriGeometryPolyline)
        Dim cmd As New LANVANEX.DataManagement
        Dim shown As New List(Of String)
        cmd.OnCreate(s.App)
        Dim d As New DialogDriver(Sub(frm)
                                      ' The combos are visited sorted by name, so the recorded
                                      ' list keeps the expected order cboApInput1 to cboApInput5
                                      ' whatever order the form holds its controls in.
                                      For Each c As ComboBox In DialogDriver.AllControls(frm).OfType(Of ComboBox)().OrderBy(Function(x) x.Name)
                                          shown.Add(c.Name & "=" & c.Text & "[" & String.Join(";", c.Items.Cast(Of Object)) & "]")
                                      Next
                                      DialogDriver.Click("OK")(frm)
                                  End Sub)
        d.Run(Sub() cmd.OnClick())
        ' One combo per control layer, each listing the map's layers of its shape (DrainageArea: none), the named one chosen.
        Assert.Equal({"cboApInput1=HydroJunction[HydroJunction;<Null>]", "cboApInput2=<Null>[Edges;<Null>]", "cboApInput3=<Null>[<Null>]",
                      "cboApInput4=<Null>[Edges;<Null>]", "cboApInput5=<Null>[HydroJunction;<Null>]"}, shown.ToArray())
    End Sub

    <Fact>
    Public Sub Help_ReportsTheMissingHelpFile()
        Dim s As New ArcMapSession
        Dim cmd As New LANVANEX.Help
        cmd.OnCreate(s.App)
        Dim d As New DialogDriver(DialogDriver.Click("OK"))
        d.Run(Sub() cmd.OnClick())
        ' The expected path is built from getAppPath at run time, so the check holds wherever the
        ' application folder lies; the file name is appended directly to it.
        Assert.Equal({"Help: The help file was not found: " & ArcHydroNet.ApConfigG.getAppPath() & "ArcHydroTools.chm"}, d.Texts.ToArray())
    End Sub
End Class
