' Links ArcMap feature layers to GeODin queries by attaching a property set, tagged with this
' extension's ID, as a layer extension, and reads that set back to find the query again.
' BuildLayerProperties makes the tag; TryExtractProperties and TryRemoveProperties find it;
' ExtractQuery resolves its GUID through gGeODin.Databases. ConnectQuery and DisconnetQuery join
' these steps with ReplaceDataSource, which swaps a layer's feature class and uses FindMap to tell
' the owning map. Text comparison makes the "XtnID" string tests case-insensitive.
Option Compare Text

Imports log4net
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports Drametix.GeODinXtn_Utility
Imports ESRI.ArcGIS.Framework

Namespace FW


  Public Class XtnQueryLayer

    ''' <summary>Die eigene Log-Instanz</summary>
    Private Shared s_Log As ILog

    ''' <summary>Zugriff auf die eigene Log-Instanz</summary>
    Private Shared ReadOnly Property Log() As ILog
      Get
        ' The logger is created on first use, and XtnClass.ConfigureLog runs before it is fetched
        ' so that the first message already uses the configured setup.
        If s_Log Is Nothing Then
          Call XtnClass.ConfigureLog()
          s_Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
        End If

        Return s_Log
      End Get
    End Property

    ''' <summary>Aktuelle eigene ID</summary>
    Private Shared ReadOnly Property XtnUID() As String
      Get
        XtnUID = XtnClass.UID
      End Get
    End Property


    ''' <summary> Einen Namen nach Konvention bauen. </summary>
    ''' <remarks> Method, um die aktulle Namenskonvention eines Query-Layers herauszufinden und/oder für ein Item zu setzen.</remarks>
    Friend Shared Function BuildLayerName(ByVal Query As GeODinQuery) As String
      Dim strName As String

      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      ' Example: query "Wells" whose PrjID equals its database's PrjID gives "Wells (<database
      ' name>)"; otherwise it gives "Wells (<project name>)". IIf evaluates both branches before
      ' choosing one.
      strName = $"{Query.Name} ({IIf(Query.PrjID = Query.Database.PrjID, Query.Database.Name, Query.PrjName)})"

      BuildLayerName = strName
    End Function

    ''' <summary> Set the identifie properties to an esriSystem.PropertySet for the item </summary>
    Friend Shared Function BuildLayerProperties(ByVal Query As GeODinQuery) As IPropertySet2
      Dim aProp As New PropertySet
      Dim PSet As IPropertySet2

      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      ' Three keys: XtnID marks the set as this extension's, GUID identifies the query and DBID
      ' its database.
      PSet = aProp
      PSet.SetProperty("XtnID", XtnUID)
      PSet.SetProperty("GUID", Query.GUID)
      PSet.SetProperty("DBID", Query.Database.GUID)

      BuildLayerProperties = PSet
    End Function

    ''' <summary> Get the GeODinProperty PropertySet from the Layer self </summary>
    Friend Shared Function TryExtractProperties(ByVal Item As Object) As IPropertySet2
      Dim PSet As IPropertySet2 = Nothing
      Dim aExts As ILayerExtensions

      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      ' Only feature layers are searched; any other object, or Nothing, yields Nothing.
      If Not Item Is Nothing AndAlso TypeOf Item Is IFeatureLayer Then
        aExts = Item

        For i = 0 To aExts.ExtensionCount - 1
          Try
            PSet = aExts.Extension(i)
            ' An extension that is not a property set, or that lacks the key, throws and is
            ' skipped by the empty Catch. On a match, Exit For leaves PSet set; every other path
            ' resets it, so after the loop it is either the match or Nothing.
            If PSet.GetProperty("XtnID") = XtnUID Then
              Exit For
            End If
          Catch ex As Exception

          End Try
          PSet = Nothing
        Next
      End If

      TryExtractProperties = PSet
    End Function

    ''' <summary> Get the GeODinProperty PropertySet from the Layer self and remove the GeODinXtn </summary>
    Friend Shared Function TryRemoveProperties(ByVal Item As Object) As IPropertySet2
      Dim PSet As IPropertySet2 = Nothing
      Dim aExts As ILayerExtensions

      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      If Not Item Is Nothing AndAlso TypeOf Item Is IFeatureLayer Then
        aExts = Item

        For i = 0 To aExts.ExtensionCount - 1
          Try
            PSet = aExts.Extension(i)
            If PSet.GetProperty("XtnID") = XtnUID Then
              ' The matching set is still returned after removal, so callers can read the query
              ' GUID of a link that was just dropped.
              aExts.RemoveExtension(i)
              Exit For
            End If
          Catch ex As Exception

          End Try
          PSet = Nothing
        Next
      End If

      TryRemoveProperties = PSet
    End Function

    ''' <summary> Get the GeODinQuery query for the item, or Nothing </summary>
    Friend Shared Function TryExtractQuery(ByVal Item As Object) As GeODinQuery
      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      TryExtractQuery = ExtractQuery(TryExtractProperties(Item))
    End Function

    ''' <summary> Based on a present PropertySet based GeODinQuery </summary>
    Private Shared Function ExtractQuery(ByVal PSet As IPropertySet2) As GeODinQuery
      Dim Item As GeODinQuery
      Dim KeyVal As Object

      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      Item = Nothing
      If Not PSet Is Nothing Then
        Try
          KeyVal = PSet.GetProperty("GUID")
          ' A missing GUID key, or a failed lookup, ends in the empty Catch and the result is
          ' Nothing.
          Item = gGeODin.Databases.FindQuery(CType(KeyVal, String))
        Catch ex As Exception

        End Try
      End If
      ExtractQuery = Item
    End Function

    Friend Shared Function FindSelectedPonitLayer() As ILayer2
      Dim App As IApplication
      Dim CurItem As Object
      Dim CurFLayer As IFeatureLayer2

      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      CurItem = Nothing
      App = XtnClass.Application
      If TypeOf App Is IMxApplication Then
        ' The selected item is only read when the host is ArcMap; otherwise the result is Nothing.
        CurItem = CType(App.Document, IMxDocument).SelectedItem
      End If

      CurFLayer = Nothing
      If Not CurItem Is Nothing AndAlso TypeOf CurItem Is IFeatureLayer Then
        CurFLayer = CurItem
        ' Only point and multipoint layers are accepted; a selected layer of any other geometry
        ' gives Nothing.
        If CurFLayer.ShapeType <> esriGeometryType.esriGeometryPoint _
          AndAlso CurFLayer.ShapeType <> esriGeometryType.esriGeometryMultipoint _
         Then
          CurFLayer = Nothing
        End If
      End If

      FindSelectedPonitLayer = CurFLayer
    End Function

    Friend Shared Sub SaveLayerFile(ByRef Lyr As ILayer2, ByRef FileName As String)
      Dim aLayerF As ILayerFile

      aLayerF = New LayerFile
      ' Creates the layer file at FileName, puts the layer in it and writes it to disk, in that
      ' order.
      aLayerF.New(FileName)
      aLayerF.ReplaceContents(Lyr)
      aLayerF.Save()
    End Sub

    Friend Shared Function TrySelectedItem() As IFeatureLayer
      Dim App As IApplication
      Dim CurItem As Object
      Dim CurPSET As IPropertySet2

      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      CurItem = Nothing
      CurPSET = Nothing
      App = XtnClass.Application
      If TypeOf App Is IMxApplication Then
        CurItem = CType(App.Document, IMxDocument).SelectedItem
        CurPSET = TryExtractProperties(CurItem)
      End If

      ' The selected item is returned only when it carries this extension's property set.
      If CurPSET Is Nothing Then
        TrySelectedItem = Nothing
      Else
        TrySelectedItem = CurItem
      End If
    End Function


    Public Shared Function GetQryFromFLayer(ByRef aFLayer As IFeatureLayer) As GeODinQuery
      Dim aLEX As ILayerExtensions
      Dim aPSet As IPropertySet2
      Dim sGUID As String
      Dim aQuery As GeODinQuery = Nothing

      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      aLEX = aFLayer

      For I = 0 To aLEX.ExtensionCount - 1
        Try
          aPSet = aLEX.Extension(I)
          ' Unlike TryExtractProperties, the tag is compared with GeODinBase.Item.ExtensionUID,
          ' and the loop stops at the first extension whose GUID resolves to a query.
          If aPSet.GetProperty("XtnID") = (GeODinBase.Item.ExtensionUID.Value).ToString Then
            sGUID = aPSet.GetProperty("GUID")
            aQuery = gGeODin.Databases.FindQuery(sGUID)
          End If
        Catch ex As Exception

        End Try
        If Not aQuery Is Nothing Then Exit For
      Next I

      ' Callers get an exception, not Nothing, when the layer has no resolvable link.
      If aQuery Is Nothing Then Throw New ApplicationException("Kein GeODinLayer")

      Return aQuery

    End Function

    ''' <summary> Disconnect the current GeODinQuery from the Flayer 'Item'. </summary>
    Friend Shared Sub DisconnetQuery(ByVal Item As Object)
      Dim Qry As GeODinQuery
      Dim FLayer As IFeatureLayer

      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      ' The tag is removed first; the data source is then detached only when the layer still shows
      ' the query's own feature class, so a layer pointed elsewhere keeps its source.
      Qry = ExtractQuery(TryRemoveProperties(Item))

      If Not Qry Is Nothing Then
        FLayer = Item
        If Not FLayer.FeatureClass Is Nothing AndAlso FLayer.FeatureClass.Equals(Qry.FClass) Then
          Call ReplaceDataSource(FLayer, Nothing)
        End If
      End If
    End Sub

    ''' <summary> Connect a GeODinQuery to an existing Flayer 'Item'. </summary>
    Friend Shared Function ConnectQuery(ByVal Item As Object, ByVal newQuery As GeODinQuery) As Integer
      Dim aLayer As ILayer
      Dim aQLayer As GeODinQuery
      Dim aFClass As IFeatureClass
      Dim sName As String

      Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

      If Not Item Is Nothing AndAlso TypeOf Item Is IFeatureLayer AndAlso Not newQuery Is Nothing Then
        ' Any earlier link is removed first. Its expected name, or else the feature class alias,
        ' is kept so the layer can be renamed later.
        aQLayer = ExtractQuery(TryRemoveProperties(Item))
        If Not aQLayer Is Nothing Then
          sName = BuildLayerName(aQLayer)
        Else
          aFClass = CType(Item, IFeatureLayer).FeatureClass
          If Not aFClass Is Nothing Then
            sName = aFClass.AliasName
          Else
            sName = Nothing
          End If
        End If

        aLayer = Item
        aFClass = newQuery.TryFClass
        Call ReplaceDataSource(aLayer, aFClass)
        CType(aLayer, ILayerExtensions).AddExtension(BuildLayerProperties(newQuery))
        ' The layer is renamed only if its name still equals the old default, so a name set by the
        ' user survives.
        If aLayer.Name = sName Then aLayer.Name = BuildLayerName(newQuery)
      End If
      ' Always returns 0.
      Return 0
    End Function

    Private Shared Function FindMap(ByVal aFLayer As IFeatureLayer) As IMap
      Dim argUIDItem As New UID
      Dim aDoc As IMxDocument
      argUIDItem.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
      aDoc = XtnClass.Application.Document

      '1. alle layer der aktiven map durchsuchen
      Dim bFound As Boolean = False
      Dim aMap As IMap
      aMap = aDoc.FocusMap
      Dim aEnumL As IEnumLayer
      ' Layers are filtered by this UID, and the True argument also searches inside group layers.
      aEnumL = aMap.Layers(argUIDItem, True)
      Dim aLayer As ILayer2
      aLayer = aEnumL.Next
      Do While Not aLayer Is Nothing AndAlso Not bFound
        bFound = aLayer.Equals(aFLayer)
        aLayer = aEnumL.Next
      Loop

      '2. alle Maps mit Layern durchsuchen
      If Not bFound Then
        Dim i As Integer
        For i = 0 To aDoc.Maps.Count - 1
          If aDoc.Maps(i).LayerCount > 0 Then
            aMap = aDoc.Maps(i)
            aEnumL = aMap.Layers(argUIDItem, True)
            aLayer = aEnumL.Next
            Do While Not aLayer Is Nothing AndAlso Not bFound
              bFound = aLayer.Equals(aFLayer)
              aLayer = aEnumL.Next
            Loop
            If bFound Then Exit For
          End If
        Next
      End If

      If bFound Then
        FindMap = aMap
      Else
        FindMap = Nothing
      End If
    End Function


    Private Shared Sub ReplaceDataSource(ByVal aFLayer As IFeatureLayer, ByVal newFClass As IFeatureClass)
      Dim aMap As IMap
      Dim aOldFClass As IFeatureClass
      Dim aNewSpatRef As ISpatialReference
      Dim lCol As Integer

      aOldFClass = aFLayer.FeatureClass
      ' The selection is cleared before the swap, so selected IDs from the old class are not
      ' carried over.
      CType(aFLayer, IFeatureSelection).Clear()
      If Not newFClass Is Nothing Then
        lCol = newFClass.FindField(newFClass.ShapeFieldName)
        ' The new spatial reference is read from the geometry definition of the shape field.
        aNewSpatRef = newFClass.Fields.Field(lCol).GeometryDef.SpatialReference
        aFLayer.FeatureClass = newFClass
        aFLayer.SpatialReference = aNewSpatRef
        aMap = FindMap(aFLayer)
        If Not aMap Is Nothing Then
          ' The map is told of the change only if one holds the layer; a layer in no map is
          ' updated silently.
          CType(aMap, IMapAdmin2).FireChangeFeatureClass(aOldFClass, newFClass)
        End If
      Else
        ' A Nothing class just detaches the source, without telling any map.
        If Not aFLayer.FeatureClass Is Nothing Then
          aFLayer.FeatureClass = Nothing
        End If
      End If

    End Sub

  End Class

End Namespace
