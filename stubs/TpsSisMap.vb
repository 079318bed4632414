' Stand-in for the GIS map control (a GIS engine that can't be had here), written from the calls in
' src/CadcorpBkgrnd.vb. A caller puts overlays in with AddOverlay and features with AddFeature; the
' queries are answered from the features' coordinates.

Namespace TpsGisMapControls
    Public Interface ItpsMapControl
        Class Extents
            Public xMin, yMin, xMax, yMax As Double

            Public Sub New(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double)
                Me.xMin = xMin : Me.yMin = yMin : Me.xMax = xMax : Me.yMax = yMax
            End Sub
        End Class
    End Interface
End Namespace

Namespace Trimble.TPS.Controls.TpsSisControls
    Public Class TpsSisMapControl
        Public Enum GeometryTypes
            POINT
            LINE
            POLYGON
        End Enum

        Private ReadOnly overlays As New Dictionary(Of String, TpsSisOverlay)

        ''' <summary>The one current item of the control: each openItem of any list points it at that item.</summary>
        Public ReadOnly Property Current As New TpsSisCurrentItem

        Public Function AddOverlay(ByVal name As String) As TpsSisOverlay
            Dim overlay As New TpsSisOverlay(Me)
            overlays.Add(name, overlay)
            Return overlay
        End Function

        Public Function FindOverlay(ByVal name As String) As TpsSisOverlay
            Return overlays.GetValueOrDefault(name)
        End Function

        Public Function createRectangleLocus(ByVal name As String, ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) As TpsSisLocus
            Return New TpsSisLocus With {.Rectangle = New TpsGisMapControls.ItpsMapControl.Extents(xMin, yMin, xMax, yMax)}
        End Function
    End Class

    ''' <summary>A rectangle to select features by. The stand-in only tests intersection, of entire features.</summary>
    Public Class TpsSisLocus
        Public Enum eGeometryTest
            gtIntersects
        End Enum

        Public Enum eTestMode
            tmEntireFeature
        End Enum

        Public geometryTest As eGeometryTest
        Public testMode As eTestMode
        Public Rectangle As TpsGisMapControls.ItpsMapControl.Extents
    End Class

    Public Class TpsSisOverlay
        Private ReadOnly map As TpsSisMapControl
        Private ReadOnly features As New List(Of TpsSisFeature)

        ''' <summary>Pairs of (XProperty name, column name ending in its type: &amp; integer, # float, $ string).</summary>
        Public ReadOnly Attributes As New Dictionary(Of String, String)

        Friend Sub New(ByVal map As TpsSisMapControl)
            Me.map = map
        End Sub

        ''' <summary>Adds a feature with its column values and its parts, each part as x, y pairs in order.</summary>
        Public Sub AddFeature(ByVal dimension As TpsSisMapControl.GeometryTypes, ByVal values As Dictionary(Of String, Object), ByVal ParamArray parts As Double()())
            Dim geometry As New TpsSisPolygon
            For Each part In parts
                geometry.lineStrings.Add(New TpsSisLineString(part))
            Next
            features.Add(New TpsSisFeature With {.Dimension = dimension, .Values = values, .Geometry = geometry})
        End Sub

        ''' <summary>The features whose bounding box meets the locus's rectangle, listed whole.</summary>
        Public Function applyLocusIntoList(ByVal locus As TpsSisLocus) As TpsSisNamedList
            Return New TpsSisNamedList(map.Current, features.FindAll(Function(f) f.Geometry.Meets(locus.Rectangle)))
        End Function
    End Class

    Friend Class TpsSisFeature
        Public Dimension As TpsSisMapControl.GeometryTypes
        Public Geometry As TpsSisPolygon
        Public Values As Dictionary(Of String, Object)
    End Class

    Public Class TpsSisNamedList
        Private ReadOnly current As TpsSisCurrentItem
        Private ReadOnly features As List(Of TpsSisFeature)

        Friend Sub New(ByVal current As TpsSisCurrentItem, ByVal features As List(Of TpsSisFeature))
            Me.current = current
            Me.features = features
        End Sub

        Public Function size() As Integer
            Return features.Count
        End Function

        Public Sub openItem(ByVal i As Integer)
            current.Feature = features(i)
        End Sub
    End Class

    ''' <summary>Reads the feature of the last openItem. A column the feature has no value for reads as 0 or "".</summary>
    Public Class TpsSisCurrentItem
        Friend Feature As TpsSisFeature

        Public Function Dimension() As TpsSisMapControl.GeometryTypes
            Return Feature.Dimension
        End Function

        Public Function GeomPoly() As TpsSisPolygon
            Return Feature.Geometry
        End Function

        Public Function GeomPt(ByVal part As Integer, ByVal vertex As Integer) As TpsSisPoint
            Return Feature.Geometry.lineStrings(part).pts(vertex)
        End Function

        Public Function GetInt(ByVal column As String) As Integer
            Return CInt(Feature.Values.GetValueOrDefault(column, 0))
        End Function

        Public Function GetFlt(ByVal column As String) As Double
            Return CDbl(Feature.Values.GetValueOrDefault(column, 0.0))
        End Function

        Public Function GetStr(ByVal column As String) As String
            Return CStr(Feature.Values.GetValueOrDefault(column, ""))
        End Function
    End Class

    ''' <summary>A feature's geometry: its parts in order.</summary>
    Public Class TpsSisPolygon
        Public ReadOnly lineStrings As New List(Of TpsSisLineString)

        Friend Function Meets(ByVal rect As TpsGisMapControls.ItpsMapControl.Extents) As Boolean
            Dim pts = lineStrings.SelectMany(Function(l) l.pts)
            Return pts.Min(Function(p) p.x) <= rect.xMax AndAlso pts.Max(Function(p) p.x) >= rect.xMin AndAlso
                   pts.Min(Function(p) p.y) <= rect.yMax AndAlso pts.Max(Function(p) p.y) >= rect.yMin
        End Function
    End Class

    Public Class TpsSisLineString
        Public ReadOnly pts As TpsSisPoint()

        Friend Sub New(ByVal coordinates As Double())
            pts = Enumerable.Range(0, coordinates.Length \ 2).Select(Function(i) New TpsSisPoint(coordinates(2 * i), coordinates(2 * i + 1))).ToArray()
        End Sub

        Public Function size() As Integer
            Return pts.Length
        End Function

        ''' <summary>Its vertices, each in the form of TpsSisPoint.asObject.</summary>
        Public Function asObject() As Object
            Return pts.Select(Function(p) p.asObject()).ToArray()
        End Function
    End Class

    Public Class TpsSisPoint
        Public ReadOnly x, y As Double

        Friend Sub New(ByVal x As Double, ByVal y As Double)
            Me.x = x
            Me.y = y
        End Sub

        ''' <summary>The vertex form the drawing control takes: an Object() of x, y and z 0.</summary>
        Public Function asObject() As Object
            Return New Object() {x, y, 0.0}
        End Function
    End Class
End Namespace
