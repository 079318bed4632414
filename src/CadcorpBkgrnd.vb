' Copies map features from a TpsSis map control into a VDPro drawing. createBackgroundVdf builds a
' rectangle locus from the given extents and walks each layer name in LayerList. For each one it
' opens every feature the locus selects on that overlay and adds a polyline or point entity to a
' VDPro layer of the same name. Each new entity receives the feature's overlay attributes as
' XProperties through addXproperties. makeAnnotation then swaps entities that carry label text for
' text entities. LayerList, StatusMessage and TestPolylineMiddlePoint are read during the export,
' and progress is reported through the statusUpdate event.
Imports Trimble.TPS.Controls
Imports Trimble.TPS.Controls.TpsSisControls
Imports TpsGisMapControls

Public Class CadcorpBkgrnd
    Implements IMapBkgrnd

    ''' <summary>
    ''' Map control supplied to the constructor; the export reads each opened feature through its
    ''' Current item.
    ''' </summary>
    Dim tpsSis As Trimble.TPS.Controls.TpsSisControls.TpsSisMapControl
    Dim gsApplicationPath As String
    Dim gbDoNotSplit As Boolean
    Dim gbEntireDataset As Boolean
    Dim gbExportAllFields As Boolean
    Dim gdGridSize As Double
    ''' <summary>
    ''' Overlay names to export, also used as the VDPro layer names; entries that are Nothing or
    ''' empty are skipped.
    ''' </summary>
    Dim gsLayerlist() As String
    Dim giMaxEntities As Integer
    Dim gsGrpFile As String
    Dim gsVdfFile As String
    Dim gsStatusMessage As String
    ''' <summary>
    ''' When True, a line or polygon feature is written only if the middle vertex of its first part
    ''' lies inside the export window.
    ''' </summary>
    Dim gbTestPolylineMiddlePoint As Boolean

    Public Property TestPolylineMiddlePoint() As Boolean Implements IMapBkgrnd.TestPolylineMiddlePoint
        Get
            Return gbTestPolylineMiddlePoint
        End Get
        Set(ByVal pbTestPolylineMiddlePoint As Boolean)
            gbTestPolylineMiddlePoint = pbTestPolylineMiddlePoint
        End Set
    End Property


    ''' <summary>
    ''' Text placed inside every progress message raised by createBackgroundVdf.
    ''' </summary>
    Public Property StatusMessage() As String Implements IMapBkgrnd.StatusMessage
        Get
            Return gsStatusMessage
        End Get
        Set(ByVal Value As String)
            gsStatusMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Every other member reaches the map data through this stored control.
    ''' </summary>
    Public Sub New(ByVal mapControl As Trimble.TPS.Controls.TpsSisControls.TpsSisMapControl)
        tpsSis = mapControl
    End Sub

    '-------------------------------------------------------------------------------------------------------
    Public Property ApplicationPath() As String Implements IMapBkgrnd.ApplicationPath
        Get
            ApplicationPath = gsApplicationPath
        End Get
        Set(ByVal Value As String)
            gsApplicationPath = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------------------------------
    Public Function createBackgroundVdf(ByVal VD As AxVDProLib5.AxVDPro, ByVal window As ItpsMapControl.Extents) As Integer Implements IMapBkgrnd.createVdf
        ' Entity for the feature being exported; later parts of a multi-part feature are appended
        ' to it rather than becoming separate entities.
        Dim polyline As VDProLib5.vdPolyline
        Dim m As Integer
        Dim ptEndPolyline As Object
        ' Counts entities created. It is not lowered when makeAnnotation later replaces an entity
        ' with a text entity.
        Dim nrOfEntities As Integer = 0
        Dim locus As TpsSisControls.TpsSisLocus
        Dim vdFig As VDProLib5.vdFigure
        Dim layer As String
        Dim overlay As Trimble.TPS.Controls.TpsSisControls.TpsSisOverlay
        Dim list As TpsSisControls.TpsSisNamedList
        Dim current As TpsSisControls.TpsSisCurrentItem
        Dim poly As TpsSisControls.TpsSisPolygon
        Dim first As Boolean
        Dim part As TpsSisControls.TpsSisLineString

        Dim newTime As Date

        ' newTime is the earliest moment the next progress message may be raised, so status
        ' updates come at most about every two seconds rather than once per feature.
        newTime = Now()
        newTime = newTime.AddSeconds(2)
        RaiseEvent statusUpdate("Exporting " & gsStatusMessage)

        ' A single locus is shared by every layer. With gtIntersects and tmEntireFeature, a
        ' feature that crosses the window is selected whole, even where parts of it lie outside.
        locus = tpsSis.createRectangleLocus("tmpRectLocus", window.xMin, window.yMin, window.xMax, window.yMax)
        locus.geometryTest = TpsSisControls.TpsSisLocus.eGeometryTest.gtIntersects
        locus.testMode = TpsSisControls.TpsSisLocus.eTestMode.tmEntireFeature

        'If All Layers selected, loop through them
        For Each layer In gsLayerlist
            '----------------------------------------
            'Create Layer
            If Not layer Is Nothing AndAlso layer.Length > 0 Then
                ' The layer is added and made active first, so every entity created below lands on
                ' the layer named after its overlay.
                VD.ActiveDocument.Layers.Add(layer)
                VD.ActiveDocument.ActiveLayer = layer

                '-------------------------------------------------
                'Get all features on current layer of current view
                overlay = tpsSis.FindOverlay(layer)

                ' Features of this overlay that the window locus selects; the loop below indexes
                ' them from 0 to size - 1.
                list = overlay.applyLocusIntoList(locus)
                Trace.WriteLine("SIZE " & list.size.ToString)

                ' Taken once per layer; the code depends on this object showing whichever item
                ' openItem has just opened.
                current = tpsSis.Current
                For m = 0 To list.size - 1

                    ' Makes feature m the current item, which both the geometry reads and
                    ' addXproperties rely on.
                    list.openItem(m)

                    vdFig = Nothing

                    Trace.WriteLine(m.ToString & " Dimension:" & tpsSis.Current.Dimension.ToString)
                    Select Case tpsSis.Current.Dimension
                        Case TpsSisMapControl.GeometryTypes.LINE, TpsSisMapControl.GeometryTypes.POLYGON                          '-------------------------------
                            'LINEs, POLYGONs, Transformers
                            'GEOMETRY IS A POLYLINE
                            poly = current.GeomPoly
                            If poly Is Nothing Then Trace.WriteLine("Poly is nothing")
                            ' The first linestring part creates the entity, and every later part
                            ' extends it.
                            first = True
                            polyline = Nothing
                            If Not poly Is Nothing Then
                                For Each part In poly.lineStrings

                                    Dim bWriteMe As Boolean = False
                                    If first Then
                                        If Not gbTestPolylineMiddlePoint Then
                                            ' With no middle-point test, the first part is always
                                            ' written.
                                            bWriteMe = True
                                        Else
                                            ' Only the first part is tested, at its middle vertex:
                                            ' index size \ 2, so 5 points give index 2 and 4
                                            ' points also give index 2. If it fails,
                                            ' polyline stays Nothing and every later part
                                            ' of the feature is skipped too.
                                            bWriteMe = pointIsInsideRectangle(part.pts(part.size \ 2), window)
                                        End If

                                        ' Attributes are attached before makeAnnotation runs,
                                        ' because makeAnnotation finds the label text, rotation
                                        ' and height among those XProperties.
                                        If bWriteMe Then
                                            Trace.WriteLine(part.ToString)
                                            polyline = VD.ActiveDocument.Entities.AddPolyLine(part.asObject)
                                            Trace.WriteLine(polyline.Handle & " VD Polyline")

                                            If Not polyline Is Nothing Then
                                                nrOfEntities += 1
                                                addXproperties(polyline, overlay)
                                                makeAnnotation(VD, polyline)
                                            End If
                                        End If
                                        first = False
                                    Else
                                        ' Each later part is appended to the same polyline,
                                        ' followed by the vertex that ended the polyline before
                                        ' the part was added. For example, parts A-B-C and D-E-F
                                        ' give A-B-C-D-E-F-C.
                                        If Not polyline Is Nothing Then
                                            ptEndPolyline = polyline.GetVertexAt(polyline.GetNumVerticies - 1)
                                            For Each vertex In part.asObject
                                                polyline.AppendVertex(vertex)
                                            Next
                                            'append objects from polyline to this one.
                                            polyline.AppendVertex(ptEndPolyline)
                                        End If
                                    End If
                                Next

                                ' Flag = 1 closes the outline of polygon features; line features
                                ' stay open.
                                If tpsSis.Current.Dimension = TpsSisMapControl.GeometryTypes.POLYGON Then
                                    'If this is a polygon feature, make it closed.
                                    If Not polyline Is Nothing Then polyline.Flag = 1
                                End If
                            End If

                        ' A point feature is written from its first vertex, GeomPt(0, 0), as a
                        ' VDPro point.
                        Case TpsSisMapControl.GeometryTypes.POINT
                            '-------------------------------
                            vdFig = VD.ActiveDocument.Entities.AddPoint(current.GeomPt(0, 0).asObject)
                            Trace.WriteLine(vdFig.Handle & " VD Point")
                            If Not vdFig Is Nothing Then
                                nrOfEntities += 1
                                addXproperties(vdFig, overlay)
                            End If
                            makeAnnotation(VD, vdFig)

                        ' Any other dimension produces a message box for each such feature and
                        ' adds nothing to the drawing or the count.
                        Case Else
                            Trace.WriteLine(m.ToString & " UNKNOWN GEOMETRY")
                            MsgBox("Unknown Geometry")

                    End Select

                    'update StatusBar every 2 seconds
                    If Now() > newTime Then
                        newTime = Now()
                        newTime = newTime.AddSeconds(2)
                        ' The current running count is shown in brackets, for example "Exporting
                        ' Roads (250)".
                        RaiseEvent statusUpdate("Exporting " & gsStatusMessage & " (" & nrOfEntities.ToString & ")")
                    End If

                Next  'Loop

            End If 'Not layer.length = 0
        Next
        'Update status bar
        RaiseEvent statusUpdate("Exporting " & gsStatusMessage & " (Complete)")

        'Return number of entities.
        createBackgroundVdf = nrOfEntities
    End Function


    ''' <summary>
    ''' Turns an entity that carries label text into a VDPro text entity at the entity's position,
    ''' with the label's rotation and height, and copies the entity's XProperties onto it. The
    ''' source entity is then removed from the drawing.
    ''' </summary>
    Private Sub makeAnnotation(ByVal VD As AxVDProLib5.AxVDPro, ByVal vdFig As VDProLib5.vdFigure)
        Dim pt As Object
        Dim rotation As Double
        Dim height As Double
        Dim textString As String
        Dim pText As VDProLib5.vdText
        Dim propObject As VDProLib5.vdXProperty
        Dim xprop As VDProLib5.vdXProperty

        ' TextString is preferred, and label_text is the fallback. If neither exists, or the text
        ' is empty, the entity stays as it is.
        propObject = vdFig.XProperties.FindName("TextString")
        textString = ""
        If propObject Is Nothing Then propObject = vdFig.XProperties.FindName("label_text")
        If propObject Is Nothing Then Exit Sub
        textString = CType(propObject.Value, String)
        If textString.Length = 0 Then Exit Sub

        propObject = vdFig.XProperties.FindName("Rotation")
        If propObject Is Nothing Then propObject = vdFig.XProperties.FindName("label_orientation")
        ' Rotation stays 0 when no rotation property exists. A value that is not a number makes
        ' Double.Parse throw.
        If Not propObject Is Nothing Then rotation = System.Double.Parse(CType(propObject.Value, String))

        ' A height of 2 is used unless TextHeight or label_height supplies one.
        height = 2
        propObject = vdFig.XProperties.FindName("TextHeight")
        If propObject Is Nothing Then propObject = vdFig.XProperties.FindName("label_height")
        If Not propObject Is Nothing Then height = System.Double.Parse(CType(propObject.Value, String))

        'Determine Insertion Point depending on origin of vdFig
        pt = Nothing
        ' Points anchor text at their insertion point and polylines at their first vertex. Any
        ' other entity type leaves pt as Nothing, so no annotation is made.
        Select Case vdFig.Type
            Case "VDPOINT"
                Dim pPoint As VDProLib5.vdPoint
                pPoint = vdFig
                pt = pPoint.InsertionPoint

            Case "VDPOLYLINE"
                Dim pPolyline As VDProLib5.vdPolyline
                pPolyline = vdFig
                pt = pPolyline.GetVertexAt(0)
        End Select
        If pt Is Nothing Then Exit Sub

        'Create annotation
        pText = VD.ActiveDocument.Entities.AddText(textString, pt, 0.0)
        pText.Height = height
        ' Property values are in degrees and VDPro expects radians, so 90 becomes about 1.5708.
        pText.Rotation = rotation * Math.PI / 180
        Trace.WriteLine("Annotation: " & pText.Handle & " " & textString)

        'Copy XProperties from field to annotation
        For Each xprop In vdFig.XProperties
            ' The text entity inherits every attribute, so its data is kept once the source entity
            ' is removed below.
            pText.XProperties.AddItem(xprop)
        Next

        'Remove field record (annotation placeholder)
        VD.ActiveDocument.Entities.RemoveItem(vdFig)

    End Sub

    '-------------------------------------------------------------
    Private Function pointIsInsideRectangle(ByVal pt As Trimble.TPS.Controls.TpsSisControls.TpsSisPoint, ByVal rect As ItpsMapControl.Extents) As Boolean
        ' Points on an edge count as inside; for example, x equal to xMin passes every test.
        If pt.x < rect.xMin Then Return False
        If pt.y < rect.yMin Then Return False
        If pt.x > rect.xMax Then Return False
        If pt.y > rect.yMax Then Return False
        Return True

    End Function
    '-------------------------------------------------------------------------------------------------------
    Public Property ExportAllFields() As Boolean Implements IMapBkgrnd.ExportAllFields
        Get
            ExportAllFields = gbExportAllFields
        End Get
        Set(ByVal Value As Boolean)
            gbExportAllFields = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------------------------------
    Public Property gridSize() As Double Implements IMapBkgrnd.gridSize
        Get
            gridSize = gdGridSize
        End Get
        Set(ByVal Value As Double)
            gdGridSize = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------------------------------
    Public Property LayerList() As String() Implements IMapBkgrnd.LayerList
        Get
            LayerList = gsLayerlist
        End Get
        Set(ByVal Value As String())
            gsLayerlist = Value
        End Set
    End Property

    ''' <summary>
    ''' Raised at the start of an export, about every two seconds during it and once on completion.
    ''' </summary>
    Public Event statusUpdate(ByVal message As String) Implements IMapBkgrnd.statusUpdate

    ''' <summary>
    ''' Writes the current feature's overlay attributes onto the entity as XProperties, creating
    ''' each property or overwriting an existing one of the same name.
    ''' </summary>
    Private Sub addXproperties(ByVal vFig As VDProLib5.vdFigure, ByVal overlay As Trimble.TPS.Controls.TpsSisControls.TpsSisOverlay)
        Dim current As TpsSisControls.TpsSisCurrentItem
        Dim xprops As VDProLib5.vdXProperties
        Dim value As String
        Dim oldAttribute As VDProLib5.vdXProperty
        xprops = vFig.XProperties
        value = ""

        current = tpsSis.Current
        ' The suffix of the attribute value selects the reader: "&" for integer, "#" for float,
        ' "$" for string. The full value, suffix included, is passed to that reader.
        For Each attr As System.Collections.Generic.KeyValuePair(Of String, String) In overlay.Attributes
            If attr.Value.EndsWith("&") Then
                value = current.GetInt(attr.Value).ToString
            ElseIf attr.Value.EndsWith("#") Then
                value = current.GetFlt(attr.Value).ToString
            ElseIf attr.Value.EndsWith("$") Then
                value = current.GetStr(attr.Value)
            End If

            ' New properties are always added with string type, so integer and float attributes
            ' are stored as their ToString text.
            oldAttribute = xprops.FindName(attr.Key)
            If oldAttribute Is Nothing Then
                oldAttribute = xprops.AddXProperty(attr.Key, VDProLib5.VdConstXPropType.vdString, value)
            Else
                oldAttribute.Value = value
            End If
        Next
        Trace.WriteLine(xprops.Count.ToString & " Attributes")
    End Sub
End Class
