' Does the host map program's part: puts three overlays into the map stand-in, exports them through
' IMapBkgrnd into the drawing stand-in and prints the status messages, the count and the document.
Module Program
    Sub Main()
        ' Overlays are keyed by name, so a second AddOverlay with a name already used throws from
        ' Dictionary.Add.
        Dim map As New TpsSisMapControl

        Dim roads = map.AddOverlay("Roads")
        ' The key names the figure's XProperty, and the value names the column that XProperty is
        ' read from, suffix included.
        roads.Attributes.Add("RoadId", "RoadId&")
        roads.Attributes.Add("Name", "Name$")
        ' A road of two parts, the second outside the window: the feature meets it, so it comes whole, as one polyline.
        roads.AddFeature(TpsSisMapControl.GeometryTypes.LINE, New Dictionary(Of String, Object) From {{"RoadId&", 1}, {"Name$", "High Street"}}, {0, 0, 5, 5, 10, 10}, {20, 20, 30, 30})
        ' Mill Lane runs from (1,7) to (6,7), wholly inside the 0..8 window.
        roads.AddFeature(TpsSisMapControl.GeometryTypes.LINE, New Dictionary(Of String, Object) From {{"RoadId&", 2}, {"Name$", "Mill Lane"}}, {1, 7, 6, 7})

        Dim parcels = map.AddOverlay("Parcels")
        parcels.Attributes.Add("label_text", "label_text$")
        parcels.Attributes.Add("label_orientation", "label_orientation#")
        parcels.Attributes.Add("label_height", "label_height#")
        ' The orientation of 90 degrees comes out as a rotation of π/2 radians, which the 0.####
        ' format prints as 1.5708.
        parcels.AddFeature(TpsSisMapControl.GeometryTypes.POLYGON, New Dictionary(Of String, Object) From {{"label_text$", "Parcel 12"}, {"label_orientation#", 90.0}, {"label_height#", 1.5}}, {2, 2, 4, 2, 4, 4, 2, 4})
        ' GetStr reads a column given as "" the same as a missing one.
        parcels.AddFeature(TpsSisMapControl.GeometryTypes.POLYGON, New Dictionary(Of String, Object) From {{"label_text$", ""}}, {5, 1, 7, 1, 7, 3})

        Dim trees = map.AddOverlay("Trees")
        trees.Attributes.Add("Species", "Species$")
        trees.Attributes.Add("TextString", "TextString$")
        ' As the tests show, a point with a TextString is exported as that text rather than as a
        ' point, and Ash below, without one, stays a point.
        trees.AddFeature(TpsSisMapControl.GeometryTypes.POINT, New Dictionary(Of String, Object) From {{"Species$", "Oak"}, {"TextString$", "Old oak"}}, {3, 6})
        trees.AddFeature(TpsSisMapControl.GeometryTypes.POINT, New Dictionary(Of String, Object) From {{"Species$", "Ash"}}, {6, 5})
        ' (50,50) lies outside the 0..8 window, so Elm is not selected and prints nothing.
        trees.AddFeature(TpsSisMapControl.GeometryTypes.POINT, New Dictionary(Of String, Object) From {{"Species$", "Elm"}}, {50, 50})

        Dim vd As New AxVDProLib5.AxVDPro
        Dim exporter As IMapBkgrnd = New CadcorpBkgrnd(map)
        ' The empty entry adds no layer or figure, and the other overlays are exported in this
        ' order.
        exporter.LayerList = {"Roads", "", "Parcels", "Trees"}
        exporter.StatusMessage = "example map"
        ' Attached before createVdf, the handler gets both the starting message and the completion
        ' message.
        AddHandler exporter.statusUpdate, Sub(message) Console.WriteLine("Status: " & message)

        Console.WriteLine("Figures added: " & exporter.createVdf(vd, New ItpsMapControl.Extents(0, 0, 8, 8)))

        For Each figure In vd.ActiveDocument.Entities
            Console.Write(figure.Layer & " " & figure.Type)
            Select Case figure.Type
                Case "VDPOLYLINE"
                    Dim polyline As vdPolyline = figure
                    ' Flag 1 marks a closed polyline, as parcels are, while roads stay open.
                    Console.Write(" " & String.Join(" ", polyline.Vertices.Select(AddressOf Vertex)) & If(polyline.Flag = 1, " closed", " open"))
                Case "VDPOINT"
                    Console.Write(" at " & Vertex(CType(figure, vdPoint).InsertionPoint))
                Case "VDTEXT"
                    Dim text As vdText = figure
                    Console.Write($" ""{text.TextString}"" at {Vertex(text.InsertionPoint)} height {text.Height} rotation {text.Rotation:0.####}")
            End Select
            Console.WriteLine(" [" & String.Join(", ", figure.XProperties.Select(Function(p) p.Name & "=" & p.Value)) & "]")
        Next
    End Sub

    Function Vertex(ByVal point As Object) As String
        ' point is an Object() of x, y and z, indexed late-bound, and z is left out.
        Return $"({point(0)},{point(1)})"
    End Function
End Module
