' Collects the currently selected features of a feature layer as ObjRecord entries. Each entry
' holds the object ID, the value of the named key field and the layer's display string for that
' feature.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto

<HideModuleName()>
Friend Module OxComToolModul

  Friend Structure ObjRecord

    Property OID As Long
    Property Key As Object
    Property Val As String

    Public Sub New(aOID As Long, aKey As Object, aVal As String)
      OID = aOID
      Key = aKey
      Val = aVal
    End Sub

  End Structure

  Friend Function GetObjList(ByRef aFLayer As IFeatureLayer, aKeyFieldName As String) As ArrayList
    ' A null layer gives Nothing rather than an empty list, so callers must check for it.
    If aFLayer Is Nothing Then Return Nothing
    Dim lObjList As ArrayList = New ArrayList
    Dim lFLayer2 As IFeatureLayer2 = aFLayer
    Dim lFCursor As IFeatureCursor
    Dim lFeat As IFeature

    Dim lOIDIdx As Integer = lFLayer2.FeatureClass.FindField(lFLayer2.FeatureClass.OIDFieldName)
    Dim lKeyIdx As Integer = lFLayer2.FeatureClass.FindField(aKeyFieldName)

    Dim lDispString = TryCast(lFLayer2, IDisplayString)

    Dim lSelSet As ISelectionSet = CType(lFLayer2, IFeatureSelection).SelectionSet

    ' With no query filter, every selected feature is visited. With recycling off, each
    ' NextFeature returns a separate feature object.
    lSelSet.Search(Nothing, False, lFCursor)
    lFeat = lFCursor.NextFeature
    Dim lKey As Object
    Dim lVal As String
    Dim lOID As Long

    Do While Not lFeat Is Nothing
      lOID = lFeat.Value(lOIDIdx)
      lKey = lFeat.Value(lKeyIdx)
      lVal = lDispString.FindDisplayString(lFeat)
      lObjList.Add(New ObjRecord(lOID, lKey, lVal))
      lFeat = lFCursor.NextFeature
    Loop
    ' The cursor is released only after the loop ends, once NextFeature has returned Nothing.
    TELVIRIX.telvirixCommon.Release(lFCursor)

    Return lObjList
  End Function


End Module
