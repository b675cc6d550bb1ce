Imports Xunit
Imports ESRI.ArcGIS.SystemUI
Imports ArcMapHost

Public Class RegistrationTests
    <Fact>
    Public Sub EveryItemTheBarsList_IsCreatedByItsProgID()
        Dim host As New Host
        host.RegisterParts(AppDomain.CurrentDomain.BaseDirectory)

        ' Every item that each bar lists must be creatable from its ID as a command, a menu or a
        ' tool control; the message names the first ID that is not.
        For Each bar As Object In host.Bars()
            For Each d As ItemDef In Host.ItemIds(bar)
                Dim item As Object = host.CreateItem(d.ID)
                Assert.True(TypeOf item Is ICommand OrElse TypeOf item Is IMenuDef OrElse TypeOf item Is IToolControl, "not created: " & d.ID)
            Next
        Next
        ' Captions of the ArcHydroNet category. Each one listed below must be among them; other
        ' captions may be there as well.
        Dim captions As List(Of String) = host.CommandsByCategory()("ArcHydroNet").Select(Function(c) c.Caption).ToList()
        For Each c As String In {"Sink Selection", "Sink Prescreening", "Sink Evaluation", "Depression Evaluation", "Level DEM", "Deranged Flow Direction",
                                 "Sink Segmentation", "Flow Direction with Sinks", "Adjust Flow Direction in Lakes", "Combine Stream Link and Sink Link",
                                 "Burn Stream Slope", "Flow Direction with Streams", "Create ArcHydro GP Tools",
                                 "Assign Stream Slope", "Drainage Line from Stream", "Stream Segmentation from Drainage Line", "Populate DrainArea for Drainage Line",
                                 "Basin Length", "Basin Length Points", "Main Flow Path", "Delineate from Multiple Inlets and Outlets",
                                 "Batch Watershed Delineation for Polygons", "NHD Plus Delineation"}
            Assert.Contains(c, captions)
        Next
    End Sub
End Class
