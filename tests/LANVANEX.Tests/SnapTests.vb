Imports System.Windows.Forms
Imports Xunit
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports TestSupport

''' <summary>
''' Each test runs the LANVANEX.SnapJunctions command through its tolerance dialog, on a session
''' holding a DrainageBoundary polyline and HydroJunction points.
''' </summary>
Public Class SnapTests
    ''' <summary>A boundary line y = 0 from x 0 to 10 and three junctions: an Inlet 1 above it, an Inlet 5 above it, a Manhole 1 above it.</summary>
    Private Shared Function Junctions(ByVal s As ArcMapSession) As IFeatureClass
        ' The boundary lies on the x axis, so a junction's distance to it is its y value as long
        ' as its x is between 0 and 10.
        Dim db As IFeatureClass = Layer(s, "DrainageBoundary", esriGeometryType.esriGeometryPolyline)
        AddFeature(db, LineThrough(0, 0, 10, 0))
        ' INCLUDECONNECT_DESC is an int field that starts with no values; the first test expects
        ' it to be 1 on every row after a completed snap.
        Dim hj As IFeatureClass = Layer(s, "HydroJunction", esriGeometryType.esriGeometryPoint, "HYDRAULIC_TYPE_DESC", "INCLUDECONNECT_DESC:int")
        AddFeature(hj, Pt(5, 1), "HYDRAULIC_TYPE_DESC", "Inlet")
        AddFeature(hj, Pt(5, 5), "HYDRAULIC_TYPE_DESC", "Inlet")
        AddFeature(hj, Pt(3, 1), "HYDRAULIC_TYPE_DESC", "Manhole")
        Return hj
    End Function

    ''' <summary>
    ''' Reads object ids 1 to 3, which these tests expect to be the three junctions in the order
    ''' they were added, and returns each shape as "x,y".
    ''' </summary>
    Private Shared Function Shapes(ByVal fc As IFeatureClass) As String()
        Return Enumerable.Range(1, 3).Select(Function(oid) CType(fc.GetFeature(oid).Shape, IPoint)).Select(Function(p) p.X & "," & p.Y).ToArray()
    End Function

    ''' <summary>
    ''' The command is passed the two layer names; answer handles the tolerance dialog, and the
    ''' tests search the returned text for the command's messages.
    ''' </summary>
    Private Shared Function Snap(ByVal s As ArcMapSession, ByVal answer As Action(Of Form)) As String
        Return ConnectivityTests.Click(s, New LANVANEX.SnapJunctions, {"DrainageBoundary", "HydroJunction"}, answer)
    End Function

    <Fact>
    Public Sub SnapJunctions_MovesTheJunctionsOfTheConfiguredTypesWithinTheToleranceOntoTheBoundary()
        Dim s As New ArcMapSession
        Dim hj As IFeatureClass = Junctions(s)

        Dim texts As String = Snap(s, Sub(frm)
                                         ' With a tolerance of 2, the Inlet at (5,1) is 1 from the
                                         ' line and moves to (5,0), and the Inlet at (5,5) is 5
                                         ' away and stays; the Manhole at (3,1) is within range
                                         ' but is not a snap type.
                                         ArcMapSession.Control(Of TextBox)(frm, "txtSnap").Text = "2"
                                         DialogDriver.Click("OK")(frm)
                                     End Sub)

        Assert.Contains("1 HydroJunction(s) processed.", texts)
        ' The far Inlet is beyond the tolerance, the Manhole is not a snap type.
        Assert.Equal({"5,0", "5,5", "3,1"}, Shapes(hj))
        ' Every row gets 1 here, including the two junctions that did not move.
        Assert.Equal({"1", "1", "1"}, Rows(CType(hj, ITable), "INCLUDECONNECT_DESC").ToArray())
    End Sub

    <Fact>
    Public Sub SnapJunctions_WithoutTheOptionalIncludeConnectFieldSnapsAllJunctions()
        Dim s As New ArcMapSession
        AddFeature(Layer(s, "DrainageBoundary", esriGeometryType.esriGeometryPolyline), LineThrough(0, 0, 10, 0))
        ' The same three junctions are built, but without INCLUDECONNECT_DESC; the command must
        ' still run and move the same single Inlet.
        Dim hj As IFeatureClass = Layer(s, "HydroJunction", esriGeometryType.esriGeometryPoint, "HYDRAULIC_TYPE_DESC")
        AddFeature(hj, Pt(5, 1), "HYDRAULIC_TYPE_DESC", "Inlet")
        AddFeature(hj, Pt(5, 5), "HYDRAULIC_TYPE_DESC", "Inlet")
        AddFeature(hj, Pt(3, 1), "HYDRAULIC_TYPE_DESC", "Manhole")

        Dim texts As String = Snap(s, Sub(frm)
                                         ArcMapSession.Control(Of TextBox)(frm, "txtSnap").Text = "2"
                                         DialogDriver.Click("OK")(frm)
                                     End Sub)

        Assert.Contains("1 HydroJunction(s) processed.", texts)
        Assert.Equal({"5,0", "5,5", "3,1"}, Shapes(hj))
    End Sub

    <Fact>
    Public Sub SnapJunctions_KeepsTheUsersOpenEditSessionAndItsEdits()
        Dim s As New ArcMapSession
        Dim hj As IFeatureClass = Junctions(s)
        ' The user is editing the junctions: the Manhole becomes an Outlet, not saved yet.
        Dim editor As ESRI.ArcGIS.Editor.IEditor = ArcHydroNet.ApConfig.Editor
        editor.StartEditing(CType(hj, IDataset).Workspace)
        ' Object id 3 is the Manhole; storing the change inside the session leaves it unsaved.
        Dim f As IFeature = hj.GetFeature(3)
        f.Value(hj.FindField("HYDRAULIC_TYPE_DESC")) = "Outlet"
        f.Store()

        Dim texts As String = Snap(s, Sub(frm)
                                         ArcMapSession.Control(Of TextBox)(frm, "txtSnap").Text = "2"
                                         DialogDriver.Click("OK")(frm)
                                     End Sub)

        ' The command can't open its own session; the user's session and edit stay.
        Assert.DoesNotContain("processed", texts)
        ' The command must leave the session open rather than stop or save it.
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateEditing, editor.EditState)
        ' The unsaved Outlet value survives, so the command did not discard the user's edits.
        Assert.Equal({"Inlet", "Inlet", "Outlet"}, Rows(CType(hj, ITable), "HYDRAULIC_TYPE_DESC").ToArray())
        ' Ends the session without saving, so the test leaves no open edit behind.
        editor.StopEditing(False)
    End Sub

    <Fact>
    Public Sub SnapJunctions_CancelledToleranceChangesNothing()
        Dim s As New ArcMapSession
        Dim hj As IFeatureClass = Junctions(s)

        ' Cancel on the tolerance dialog must stop the command before any edit.
        Snap(s, DialogDriver.Click("Cancel"))

        Assert.Equal({"5,1", "5,5", "3,1"}, Shapes(hj))
        ' Rows reads the never-set INCLUDECONNECT_DESC values as empty strings, which shows that
        ' cancelling writes nothing to the field.
        Assert.Equal({"", "", ""}, Rows(CType(hj, ITable), "INCLUDECONNECT_DESC").ToArray())
    End Sub
End Class
