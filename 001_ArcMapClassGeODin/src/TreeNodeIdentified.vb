' Builds Windows Forms tree nodes from ArcMap identify results: a group node for one identify
' array holds one child node per identified feature. Both node types implement a shared interface,
' so a caller can ask any node for its GeODin query, its foreign keys and its field values, or
' flash, pan or zoom the map to it. The group node merges all child point shapes into one
' multipoint, so its map actions cover every hit at once. A feature node works on its own shape.
Imports Drametix.GeODinXtn
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display


''' <summary>
''' Group node for one identify array. Tag keeps the whole array, and Text takes the layer name of
''' its first element.
''' </summary>
Public Class TreeNodeIDGrp
  Inherits TreeNode
  Implements ITreeNodeIdentified


  ''' <summary>
  ''' Multipoint built once in the constructor from every element's shape; Flash, PanTo and ZoomTo
  ''' all use it.
  ''' </summary>
  Private Geometry As IGeometry

  Private _XtnQuery As GeODinQuery

  ''' <summary>
  ''' Reads element 0 first, so an empty array fails here. The query is taken from the first
  ''' element's layer only.
  ''' </summary>
  Public Sub New(ByRef IDArray As IArray)
    Dim IDObject As IIdentifyObj = IDArray.Element(0)

    ' Nodes get no context menu unless the second constructor assigns one.
    ContextMenuStrip = Nothing
    Tag = IDArray
    Text = IDObject.Layer.Name

    Geometry = CreateMultipoint(IDArray)

    _XtnQuery = GeODinQuery.GetQryFromFLayer(CType(IDObject.Layer, IFeatureLayer))

    ' Adds one child per element in array order, so a child's index matches its array index.
    For AID As Long = 0 To IDArray.Count - 1
      Nodes.Add(New TreeNodeIDObj(IDArray.Element(AID)))
    Next
  End Sub

  ''' <summary>
  ''' Runs the plain constructor first, then gives the same menu to the group and to each child it
  ''' already added.
  ''' </summary>
  Public Sub New(ByRef IDArray As IArray, ByRef CMnStrip As ContextMenuStrip)
    Me.New(IDArray)

    ContextMenuStrip = CMnStrip
    For Each aNode As TreeNode In Nodes
      aNode.ContextMenuStrip = CMnStrip
    Next
  End Sub

  ReadOnly Property XtnQuery As GeODinQuery Implements ITreeNodeIdentified.XtnQuery
    Get
      XtnQuery = _XtnQuery
    End Get
  End Property

  ''' <summary>
  ''' Rebuilt on every read by walking the children. Each child is cast to TreeNodeIDObj, so any
  ''' other node type under the group throws an InvalidCastException.
  ''' </summary>
  ReadOnly Property XtnFKeys As List(Of GeODinObject.FKey) Implements ITreeNodeIdentified.XtnFKeys
    Get
      XtnFKeys = New List(Of GeODinObject.FKey)
      For Each aNode In Nodes
        XtnFKeys.Add(CType(aNode, TreeNodeIDObj).XtnFKey)
      Next
    End Get
  End Property

  ''' <summary>
  ''' Every element must be a row identify object whose feature shape is a point; a line or polygon
  ''' shape fails the DirectCast. For example, three identified points give a Points array of length
  ''' 3 and a multipoint with 3 vertices.
  ''' </summary>
  Private Function CreateMultipoint(ByRef IDArray As IArray) As IMultipoint
    Dim Points(IDArray.Count - 1) As IPoint

    'IPoints erzeugen
    For PID As Integer = 0 To IDArray.Count - 1
      Dim aGeometry As IGeometry = CType(DirectCast(IDArray.Element(PID), IRowIdentifyObject).Row, IFeature).Shape
      Points(PID) = DirectCast(aGeometry, IPoint)
    Next

    ' Die IGeometryBridge2 der Punkte  holen um daraus einen Multipoint zu formen...
    Dim geomBridge As IGeometryBridge2 = New GeometryEnvironment

    ' Neuen Multipoint erzeugen und die Punkte zuweisen...!
    Dim aMultiPoint As New Multipoint
    Dim aPointCollection As IPointCollection4 = aMultiPoint
    ' The geometry bridge adds the whole point array to the multipoint's point collection in one
    ' call.
    geomBridge.AddPoints(aPointCollection, Points)

    ' Geometrische Daten zusätzlich vom ersten Punkt kopieren
    DirectCast(aMultiPoint, IGeometry).SpatialReference = Points(0).SpatialReference

    Return aMultiPoint
  End Function


  ''' <summary>
  ''' Always False for a group, which lets callers tell groups from feature nodes; its
  ''' FieldValueList is also always empty.
  ''' </summary>
  ReadOnly Property IsFeature As Boolean Implements ITreeNodeIdentified.IsFeature
    Get
      Return False
    End Get
  End Property

  Public Function FieldValueList() As List(Of String()) Implements ITreeNodeIdentified.FieldValueList
    Return New List(Of String())
  End Function

  ''' <summary>
  ''' Same flash call and arguments as TreeNodeIDObj, but on the combined multipoint, so all hits
  ''' flash together.
  ''' </summary>
  Public Overloads Sub Flash(ByRef aActiveView As IActiveView) Implements ITreeNodeIdentified.Flash
    aoFeature.Flash(Geometry, aActiveView, Nothing, 250, 3)
  End Sub

  Public Overloads Sub PanTo(ByRef aActiveView As IActiveView) Implements ITreeNodeIdentified.PanTo
    aoFeature.PanTo(Geometry, aActiveView)
  End Sub

  Public Overloads Sub ZoomTo(ByRef aActiveView As IActiveView) Implements ITreeNodeIdentified.ZoomTo
    aoFeature.ZoomTo(Geometry, aActiveView)
  End Sub

End Class

''' <summary>
''' Leaf node for one identified feature. Tag holds the identify object and Text its display name.
''' </summary>
Public Class TreeNodeIDObj
  Inherits TreeNode
  Implements ITreeNodeIdentified

  Private Feature As IFeature
  Private Geometry As IGeometry
  ''' <summary>
  ''' Key built from the layer's query and the feature; the parent group gathers these keys into its
  ''' XtnFKeys list.
  ''' </summary>
  Friend XtnFKey As GeODinObject.FKey

  Private _XtnQuery As GeODinQuery

  ''' <summary>
  ''' aObject must be both an IRowIdentifyObject and an IIdentifyObj, and its row must be an
  ''' IFeature, or the casts fail.
  ''' </summary>
  Public Sub New(ByRef aObject As Object)
    Dim aRow As IRow = CType(aObject, IRowIdentifyObject).Row

    Tag = aObject
    Text = CType(aObject, IIdentifyObj).Name

    Feature = aRow
    Geometry = Feature.Shape

    _XtnQuery = GeODinQuery.GetQryFromFLayer(CType(CType(aObject, IIdentifyObj).Layer, IFeatureLayer))
    XtnFKey = New GeODinObject.FKey(_XtnQuery, Feature)
  End Sub


  ReadOnly Property XtnQuery As GeODinQuery Implements ITreeNodeIdentified.XtnQuery
    Get
      XtnQuery = _XtnQuery
    End Get
  End Property

  ReadOnly Property XtnFKeys As List(Of GeODinObject.FKey) Implements ITreeNodeIdentified.XtnFKeys
    Get
      ' A one-element list, so callers can treat group and feature nodes alike.
      Return New List(Of GeODinObject.FKey) From {XtnFKey}
    End Get
  End Property

  ReadOnly Property IsFeature As Boolean Implements ITreeNodeIdentified.IsFeature
    Get
      Return True
    End Get
  End Property

  Public Sub Execeute()

  End Sub

  ''' <summary>
  ''' Values come from aoFeature.FieldValueList for the stored feature, whereas a group node returns
  ''' an empty list.
  ''' </summary>
  Public Function FieldValueList() As List(Of String()) Implements ITreeNodeIdentified.FieldValueList
    Dim Values As List(Of String()) = aoFeature.FieldValueList(Feature)

    Return Values
  End Function

  Public Overloads Sub Flash(ByRef aActiveView As IActiveView) Implements ITreeNodeIdentified.Flash
    aoFeature.Flash(Geometry, aActiveView, Nothing, 250, 3)
  End Sub

  Public Overloads Sub PanTo(ByRef aActiveView As IActiveView) Implements ITreeNodeIdentified.PanTo
    aoFeature.PanTo(Geometry, aActiveView)
  End Sub

  Public Overloads Sub ZoomTo(ByRef aActiveView As IActiveView) Implements ITreeNodeIdentified.ZoomTo
    aoFeature.ZoomTo(Geometry, aActiveView)
  End Sub

End Class
