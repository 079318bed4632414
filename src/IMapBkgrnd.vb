''' <summary>
''' What a host map program sets and calls on a background exporter: createVdf copies the features of
''' the overlays in LayerList that meet the window into the drawing control's document and returns how
''' many figures it added, reporting progress through statusUpdate.
''' </summary>
Public Interface IMapBkgrnd
    Property TestPolylineMiddlePoint() As Boolean
    Property StatusMessage() As String
    Property ApplicationPath() As String
    Property ExportAllFields() As Boolean
    Property gridSize() As Double
    Property LayerList() As String()
    Function createVdf(ByVal VD As AxVDProLib5.AxVDPro, ByVal window As TpsGisMapControls.ItpsMapControl.Extents) As Integer
    Event statusUpdate(ByVal message As String)
End Interface
