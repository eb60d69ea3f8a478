''' <summary>
''' Contract for an identified result node: whether it is a feature, its query, foreign keys and
''' field value rows, and flash, pan or zoom on an active view.
''' </summary>
Public Interface ITreeNodeIdentified
    ReadOnly Property IsFeature() As Boolean
    ReadOnly Property XtnQuery As GeODinQuery
    ReadOnly Property XtnFKeys As List(Of GeODinObject.FKey)
    Function FieldValueList() As List(Of String())
    Sub Flash(ByRef aActiveView As ESRI.ArcGIS.Carto.IActiveView)
    Sub PanTo(ByRef aActiveView As ESRI.ArcGIS.Carto.IActiveView)
    Sub ZoomTo(ByRef aActiveView As ESRI.ArcGIS.Carto.IActiveView)
End Interface
