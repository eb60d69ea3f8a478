''' <summary>
''' Contract for an identify UI that is enabled or disabled, shows options and exchanges ID array
''' and layer lists by reference.
''' </summary>
Public Interface IBaseIdentifyUI
    Sub Disable()
    Sub Enable()

    Sub UpdateIDArrays(ByRef IDArrays As List(Of ESRI.ArcGIS.esriSystem.IArray))
    Sub ShowOptions()
    Function IdentifyFrom() As List(Of ESRI.ArcGIS.Carto.ILayer2)
    Sub UpdateIDLayers(ByRef XLayers As List(Of ESRI.ArcGIS.Carto.ILayer2))
End Interface
