' Each test exports through CadcorpBkgrnd as IMapBkgrnd, from the map stand-in into the drawing stand-in.
Public Class CadcorpBkgrndTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts with an empty map and an
    ''' empty document.
    ''' </summary>
    Private ReadOnly map As New TpsSisMapControl
    Private ReadOnly vd As New AxVDProLib5.AxVDPro
    Private ReadOnly exporter As IMapBkgrnd = New CadcorpBkgrnd(map)

    ''' <summary>
    ''' The window is 0..10 on both axes, and the count covers this call only: the middle-point
    ''' test's second export returns 2.
    ''' </summary>
    Private Function Export(ByVal ParamArray layers As String()) As Integer
        exporter.LayerList = layers
        Return exporter.createVdf(vd, New ItpsMapControl.Extents(0, 0, 10, 10))
    End Function

    ''' <summary>
    ''' Keys and values alternate, and a trailing key without a value is dropped, so Row("Id&amp;",
    ''' 7) gives one entry.
    ''' </summary>
    Private Shared Function Row(ByVal ParamArray pairs As Object()) As Dictionary(Of String, Object)
        Row = New Dictionary(Of String, Object)
        For i = 0 To pairs.Length - 2 Step 2
            Row.Add(pairs(i), pairs(i + 1))
        Next
    End Function

    <Fact>
    Public Sub ExportsTheFeaturesThatMeetTheWindowOnTheirOverlaysLayers()
        Dim roads = map.AddOverlay("Roads")
        roads.AddFeature(LINE, Nothing, {1, 1, 4, 4})
        ' Its box, 20..30 on both axes, misses the window, so it is not exported.
        roads.AddFeature(LINE, Nothing, {20, 20, 30, 30})
        map.AddOverlay("Parcels").AddFeature(POLYGON, Nothing, {2, 2, 3, 2, 3, 3})
        Dim trees = map.AddOverlay("Trees")
        trees.AddFeature(POINT, Nothing, {5, 5})
        ' x = 50 lies outside the window even though y = 5 is inside, so this tree is not
        ' exported.
        trees.AddFeature(POINT, Nothing, {50, 5})

        ' The empty layer name adds nothing, which leaves 3 figures on 3 layers.
        Assert.Equal(3, Export("Roads", "", "Parcels", "Trees"))

        Dim figures = vd.ActiveDocument.Entities
        Assert.Equal({"Roads", "Parcels", "Trees"}, vd.ActiveDocument.Layers)
        Assert.Equal({"Roads VDPOLYLINE", "Parcels VDPOLYLINE", "Trees VDPOINT"}, figures.Select(Function(f) f.Layer & " " & f.Type))
        Assert.Equal({New Object() {1.0, 1.0, 0.0}, New Object() {4.0, 4.0, 0.0}}, CType(figures(0), vdPolyline).Vertices)
        Assert.Equal(0, CType(figures(0), vdPolyline).Flag)
        Assert.Equal(1, CType(figures(1), vdPolyline).Flag)
        Assert.Equal(New Object() {5.0, 5.0, 0.0}, CType(figures(2), vdPoint).InsertionPoint)
    End Sub

    <Fact>
    Public Sub StoresTheAttributesAsStringsReadByTheColumnsSuffix()
        Dim roads = map.AddOverlay("Roads")
        roads.Attributes.Add("Id", "Id&")
        roads.Attributes.Add("Width", "Width#")
        roads.Attributes.Add("Name", "Name$")
        roads.AddFeature(LINE, Row("Id&", 7, "Width#", 2.5, "Name$", "Mill Lane"), {1, 1, 4, 4})

        Export("Roads")

        Dim xprops = vd.ActiveDocument.Entities(0).XProperties
        ' DirectCast fails unless each value is stored as a String, so 7 must become "7", under
        ' the key without its column suffix.
        Assert.Equal({"Id=7", "Width=2.5", "Name=Mill Lane"}, xprops.Select(Function(p) p.Name & "=" & DirectCast(p.Value, String)))
    End Sub

    <Fact>
    Public Sub ReplacesALabelledFeatureWithItsText()
        Dim trees = map.AddOverlay("Trees")
        trees.Attributes.Add("TextString", "TextString$")
        trees.Attributes.Add("label_text", "label_text$")
        trees.Attributes.Add("label_orientation", "label_orientation#")
        ' The text comes from TextString, not label_text: "Oak", height 2.0 with no label_height
        ' column, and 90 degrees as π/2 radians.
        trees.AddFeature(POINT, Row("TextString$", "Oak", "label_text$", "Tree", "label_orientation#", 90.0), {1, 2})
        ' label_text alone does not turn a point into text, so this one stays a VDPOINT.
        trees.AddFeature(POINT, Row("label_text$", "Elm"), {3, 3})
        Dim parcels = map.AddOverlay("Parcels")
        parcels.Attributes.Add("label_text", "label_text$")
        parcels.Attributes.Add("label_height", "label_height#")
        ' On a polygon, label_text does make text: "P1" at the first vertex (2,4), height 1.5,
        ' rotation 0.
        parcels.AddFeature(POLYGON, Row("label_text$", "P1", "label_height#", 1.5), {2, 4, 6, 4, 6, 8})

        Assert.Equal(3, Export("Trees", "Parcels"))

        Dim figures = vd.ActiveDocument.Entities
        Assert.Equal({"VDTEXT", "VDPOINT", "VDTEXT"}, figures.Select(Function(f) f.Type))
        Dim oak As vdText = figures(0)
        Assert.Equal(("Oak", 2.0), (oak.TextString, oak.Height))
        Assert.Equal(Math.PI / 2, oak.Rotation, 12)
        Assert.Equal(New Object() {1.0, 2.0, 0.0}, oak.InsertionPoint)
        Assert.Equal({"TextString", "label_text", "label_orientation"}, oak.XProperties.Select(Function(p) p.Name))
        Dim parcel As vdText = figures(2)
        Assert.Equal(("P1", 1.5, 0.0), (parcel.TextString, parcel.Height, parcel.Rotation))
        Assert.Equal(New Object() {2.0, 4.0, 0.0}, parcel.InsertionPoint)
    End Sub

    <Fact>
    Public Sub MiddlePointTestDropsALineWhoseMiddleVertexIsOutsideTheWindow()
        Dim roads = map.AddOverlay("Roads")
        ' This line's middle vertex (20,20) lies outside the window, while the next line's middle
        ' (5,5) is inside, and both boxes meet the window.
        roads.AddFeature(LINE, Nothing, {1, 1, 20, 20, 2, 2})
        roads.AddFeature(LINE, Nothing, {1, 1, 5, 5, 20, 20})

        exporter.TestPolylineMiddlePoint = True
        Assert.Equal(1, Export("Roads"))
        exporter.TestPolylineMiddlePoint = False
        Assert.Equal(2, Export("Roads"))
    End Sub

    <Fact>
    Public Sub JoinsThePartsOfAFeatureIntoOnePolyline()
        Dim roads = map.AddOverlay("Roads")
        ' The second part lies outside the window, yet the feature's whole box meets it, so both
        ' parts are exported.
        roads.AddFeature(LINE, Nothing, {0, 0, 5, 5, 10, 10}, {20, 20, 30, 30})
        map.AddOverlay("Parcels").AddFeature(POLYGON, Nothing, {1, 1, 3, 1, 3, 3}, {4, 4, 5, 4, 5, 5})

        Assert.Equal(2, Export("Roads", "Parcels"))

        Dim road As vdPolyline = vd.ActiveDocument.Entities(0)
        ' The x values are 0, 5, 10 from the first part, 20, 30 from the second, then 10 again,
        ' and the two-triangle polygon ends with 7 vertices from 6 points.
        Assert.Equal({0.0, 5, 10, 20, 30, 10}, road.Vertices.Select(Function(v) CDbl(v(0))))
        Assert.Equal(7, CType(vd.ActiveDocument.Entities(1), vdPolyline).GetNumVerticies())
        Assert.Equal(1, CType(vd.ActiveDocument.Entities(1), vdPolyline).Flag)

        ' A first part that fails the middle-point test takes the later parts with it.
        roads.AddFeature(LINE, Nothing, {0, 0, 50, 50, 1, 1}, {2, 2, 3, 3})
        ' Only the first road counts, because the new road's first part has its middle vertex
        ' (50,50) outside the window.
        exporter.TestPolylineMiddlePoint = True
        Assert.Equal(1, Export("Roads"))
    End Sub

    <Fact>
    Public Sub ReportsTheStartAndTheEndOfTheExport()
        Dim messages As New List(Of String)
        AddHandler exporter.statusUpdate, Sub(message) messages.Add(message)
        exporter.StatusMessage = "roads"
        map.AddOverlay("Roads").AddFeature(LINE, Nothing, {1, 1, 4, 4})

        Export("Roads")

        ' StatusMessage is framed as "Exporting roads" at the start and gets " (Complete)" added
        ' at the end, and messages in between are not checked.
        Assert.Equal("Exporting roads", messages.First())
        Assert.Equal("Exporting roads (Complete)", messages.Last())
    End Sub
End Class
