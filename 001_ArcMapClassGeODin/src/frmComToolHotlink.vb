' Lists the features currently selected in a feature layer, which arrives through the form's Tag,
' and lets the user narrow the map selection to one of them. Load reads the OID and display text
' of each selected feature into FItem objects and binds them to the list box. Load also stores the
' selection, a where-clause template and the map document, which the accept and closing handlers
' use later. Accept replaces the selection with the single feature whose OID is chosen. Closing
' with any DialogResult other than OK clears the layer's selection instead. Option Compare Text
' makes string comparisons here case-insensitive.
Option Compare Text
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Class frmComToolHotlink

    Private mMxDocument As IMxDocument
    Private mFSel As IFeatureSelection
    Private mLstFItems As ArrayList
    ''' <summary>
    ''' Template of the form "&lt;OID field&gt; = {0}". For a chosen OID of 42 it becomes "&lt;OID
    ''' field&gt; = 42".
    ''' </summary>
    Private mWhereClause As String

    ''' <summary>
    ''' DisplayMember and ValueMember refer to the properties "val" and "key" by name, so renaming
    ''' them breaks the list box binding.
    ''' </summary>
    Private Class FItem
        Property key As Long
        Property val As String
        Sub New(aKey As Long, aVal As String)
            key = aKey
            val = aVal
        End Sub

    End Class

    Private Sub frmComToolHotlink_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Any close without an OK result drops the selection the form started from.
        If (DialogResult <> Windows.Forms.DialogResult.OK) Then
            If (Not mFSel Is Nothing) Then
                ' Hide feturehightlight 
                mMxDocument.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
                mFSel.Clear()
                mMxDocument.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            End If
        End If
    End Sub

    Private Sub frmComToolHotlink_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim lFeatureLayer As IFeatureLayer2 = Nothing
        Dim lFeatureClass As IFeatureClass = Nothing
        Dim displayString As IDisplayString
        Dim lOIDFieldIndex As Integer
        Dim lOID As Long
        Dim myDisplayString As String
        Dim pFCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim myFItem As FItem

        ' Tag has to be set to the layer before the form loads. If Tag is not a feature layer, the
        ' list stays empty, mFSel stays Nothing, and the accept and close handlers leave the map
        ' alone.
        lFeatureLayer = TryCast(Tag, IFeatureLayer)
        mMxDocument = GeODinModule.gGeODin.Application.Document
        mLstFItems = New ArrayList
        If Not lFeatureLayer Is Nothing Then

            lFeatureClass = lFeatureLayer.FeatureClass
            ' The feature layer is also used as IDisplayString, which gives the text shown for
            ' each feature.
            displayString = lFeatureLayer

            mWhereClause = lFeatureClass.OIDFieldName & " = {0}"
            lOIDFieldIndex = lFeatureClass.FindField(lFeatureClass.OIDFieldName)

            mFSel = lFeatureLayer
            ' A Nothing filter returns every feature in the current selection set, read through a
            ' non-recycling cursor.
            mFSel.SelectionSet.Search(Nothing, False, pFCursor)
            pFeature = pFCursor.NextFeature()
            While (Not pFeature Is Nothing)
                ' Value returns Object, which is converted implicitly to Long for the list key.
                lOID = pFeature.Value(lOIDFieldIndex)
                myDisplayString = displayString.FindDisplayString(pFeature)
                myFItem = New FItem(lOID, myDisplayString)
                mLstFItems.Add(myFItem)
                pFeature = pFCursor.NextFeature()
            End While
            ' The cursor is released once the loop has read every selected feature.
            TELVIRIX.telvirixCommon.Release(pFCursor)
            ' The list is bound as a whole, so items are shown by their val text while
            ' SelectedValue returns their key.
            lstBox.DataSource = mLstFItems
            lstBox.DisplayMember = "val"
            lstBox.ValueMember = "key"
        End If
    End Sub
    Public Sub SelectMapFeaturesByAttributeQuery(activeView As IActiveView, featureLayer As IFeatureLayer,
                                                        whereClause As String)
        If (Not activeView Is Nothing) Then

            If (Not featureLayer Is Nothing) Then
            End If
        End If
    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        If Not mFSel Is Nothing Then
            ' SelectedValue is the OID of the chosen item, which fills the {0} in the where
            ' clause.
            If (mWhereClause <> "") AndAlso (Not lstBox.SelectedValue Is Nothing) Then
                Dim pQf As IQueryFilter = New QueryFilter()
                pQf.WhereClause = String.Format(mWhereClause, lstBox.SelectedValue)
                mMxDocument.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
                ' esriSelectionResultNew replaces the existing selection, leaving only the feature
                ' that matches the OID.
                mFSel.SelectFeatures(pQf, esriSelectionResultEnum.esriSelectionResultNew, False)
                mMxDocument.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

            End If
        End If
        ' The form closes whether or not a selection was made, and FormClosing then runs with the
        ' form's current DialogResult.
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
