' Stand-in for the ActiveX drawing (CAD) control and its document (there is no COM here), written from
' the calls in src/CadcorpBkgrnd.vb: plain classes that keep the layers and figures added to the
' document, for a caller to go through.

Namespace AxVDProLib5
    Public Class AxVDPro
        Public ReadOnly ActiveDocument As New VDProLib5.vdDocument
    End Class
End Namespace

Namespace VDProLib5
    Public Enum VdConstXPropType
        vdString
    End Enum

    Public Class vdDocument
        Public ReadOnly Layers As New List(Of String)
        ''' <summary>The name of the layer that figures added from now on go on.</summary>
        Public ActiveLayer As String
        Public ReadOnly Entities As vdEntities

        Public Sub New()
            Entities = New vdEntities(Me)
        End Sub
    End Class

    ''' <summary>The figures in the document. A vertex or point is an Object() of x, y and z.</summary>
    Public Class vdEntities
        Inherits List(Of vdFigure)

        Private ReadOnly document As vdDocument
        Private lastHandle As Integer

        Friend Sub New(ByVal document As vdDocument)
            Me.document = document
        End Sub

        Private Function Place(Of T As vdFigure)(ByVal figure As T) As T
            lastHandle += 1
            figure.Handle = lastHandle
            figure.Layer = document.ActiveLayer
            Add(figure)
            Return figure
        End Function

        Public Function AddPolyLine(ByVal vertices As Object()) As vdPolyline
            Dim polyline As New vdPolyline
            polyline.Vertices.AddRange(vertices)
            Return Place(polyline)
        End Function

        Public Function AddPoint(ByVal point As Object()) As vdPoint
            Return Place(New vdPoint With {.InsertionPoint = point})
        End Function

        Public Function AddText(ByVal text As String, ByVal insertionPoint As Object, ByVal height As Double) As vdText
            Return Place(New vdText With {.TextString = text, .InsertionPoint = insertionPoint, .Height = height})
        End Function

        Public Sub RemoveItem(ByVal figure As vdFigure)
            Remove(figure)
        End Sub
    End Class

    Public MustInherit Class vdFigure
        Public Handle As Integer
        Public Layer As String
        Public ReadOnly XProperties As New vdXProperties

        ''' <summary>The class name in capitals: VDPOLYLINE, VDPOINT or VDTEXT.</summary>
        Public Function Type() As String
            Return Me.GetType().Name.ToUpperInvariant()
        End Function
    End Class

    Public Class vdPolyline
        Inherits vdFigure

        Public ReadOnly Vertices As New List(Of Object)
        ''' <summary>1 = closed.</summary>
        Public Flag As Integer

        Public Function GetVertexAt(ByVal i As Integer) As Object
            Return Vertices(i)
        End Function

        Public Function GetNumVerticies() As Integer
            Return Vertices.Count
        End Function

        Public Sub AppendVertex(ByVal pt As Object)
            Vertices.Add(pt)
        End Sub
    End Class

    Public Class vdPoint
        Inherits vdFigure

        Public InsertionPoint As Object
    End Class

    Public Class vdText
        Inherits vdFigure

        Public TextString As String
        Public InsertionPoint As Object
        Public Height As Double
        ''' <summary>In radians.</summary>
        Public Rotation As Double
    End Class

    Public Class vdXProperties
        Inherits List(Of vdXProperty)

        ''' <summary>The XProperty of that name, or Nothing.</summary>
        Public Function FindName(ByVal name As String) As vdXProperty
            Return Find(Function(p) p.Name = name)
        End Function

        Public Function AddXProperty(ByVal name As String, ByVal type As VdConstXPropType, ByVal value As Object) As vdXProperty
            Dim xprop As New vdXProperty With {.Name = name, .Value = value}
            Add(xprop)
            Return xprop
        End Function

        Public Sub AddItem(ByVal xprop As vdXProperty)
            Add(xprop)
        End Sub
    End Class

    Public Class vdXProperty
        Public Name As String
        Public Value As Object
    End Class
End Namespace
