' Checks and looks up datum (geographic) transformations between a map and a layer, or between two
' spatial references. Each routine reduces both sides to their geographic coordinate system,
' taking it from a projected system when needed. It stops when either side has none or when both
' match. Otherwise it walks the map's set of geographic transformations for one whose two spatial
' references pair the map side and the data side in the order its direction requires.
' CheckGeoTransformation hands an unmatched layer to a DatumChecker, while both
' FindGeoTransformation overloads return the match through ByRef outputs.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto

Namespace TELVIRIX.ArcGIS
Module modArcGIS

    ''' <summary>
    ''' Compares the map's and the layer's geographic coordinate systems. When they differ and the
    ''' map holds no transformation between them in either direction, it passes the layer to a
    ''' DatumChecker. Nothing is returned to the caller.
    ''' </summary>
    Public Sub CheckGeoTransformation(aMap As IMap, aLayer As ILayer)

        ' DirectCast throws InvalidCastException when the layer does not implement IGeoDataset, so
        ' only layers that carry their own spatial reference may be passed.
        Dim pGeoDataset As IGeoDataset = DirectCast(aLayer, IGeoDataset)
        Dim pGeoSet As IGeoTransformationOperationSet = (DirectCast(aMap, IMapGeographicTransformations)).GeographicTransformations
        Dim pMapGeoCS As IGeographicCoordinateSystem2
        Dim pDataGeoCS As IGeographicCoordinateSystem2

        ' A projected system is reduced to the geographic system it is based on, so two systems
        ' projected differently on the same datum count as equal. Any other kind of reference
        ' leaves the variable Nothing.
        If TypeOf aMap.SpatialReference Is IProjectedCoordinateSystem5 Then
            pMapGeoCS = DirectCast(DirectCast(aMap.SpatialReference, IProjectedCoordinateSystem5).GeographicCoordinateSystem, IGeographicCoordinateSystem2)
        ElseIf TypeOf aMap.SpatialReference Is IGeographicCoordinateSystem2 Then
            pMapGeoCS = DirectCast(aMap.SpatialReference, IGeographicCoordinateSystem2)
        End If

        If TypeOf pGeoDataset.SpatialReference Is IProjectedCoordinateSystem5 Then
            pDataGeoCS = DirectCast(DirectCast(pGeoDataset.SpatialReference, IProjectedCoordinateSystem5).GeographicCoordinateSystem, IGeographicCoordinateSystem2)
        ElseIf TypeOf pGeoDataset.SpatialReference Is IGeographicCoordinateSystem2 Then
            pDataGeoCS = DirectCast(pGeoDataset.SpatialReference, IGeographicCoordinateSystem2)
        End If


        ' An unknown or unsupported spatial reference on either side skips the check entirely.
        If pMapGeoCS Is Nothing Or pDataGeoCS Is Nothing Then
            Exit Sub
        End If

        ' IsEqual compares the two coordinate systems by their properties rather than by
        ' reference, so separately created but identical systems need no transformation.
        Dim pMapGeoCSClone As IClone = DirectCast(pMapGeoCS, IClone)
        Dim pDataGeoCSClone As IClone = DirectCast(pDataGeoCS, IClone)
        If Not pMapGeoCSClone.IsEqual(pDataGeoCSClone) Then

            Dim bFound As Boolean = False
            Dim pGeoTrans As IGeoTransformation
            Dim direction As esriTransformDirection
            Dim pInSR1 As ISpatialReference3 = Nothing
            Dim pInSR2 As ISpatialReference3 = Nothing

            ' Reset moves the set's enumeration to its first entry, so the search always covers
            ' the whole set.
            pGeoSet.Reset()
            pGeoSet.Next(direction, pGeoTrans)
            Do Until pGeoTrans Is Nothing Or bFound = True
                pGeoTrans.GetSpatialReferences(pInSR1, pInSR2)
                Dim pInSR1Clone As IClone = DirectCast(pInSR1, IClone)
                Dim pInSR2Clone As IClone = DirectCast(pInSR2, IClone)
                ' A forward entry must go from the map's system to the data's, and a reverse entry
                ' from the data's to the map's. With the map on A and the layer on B, entries (A,
                ' B, forward) and (B, A, reverse) match, but (B, A, forward) does not.
                bFound =
                ((direction = esriTransformDirection.esriTransformForward) And (pInSR1Clone.IsEqual(pMapGeoCSClone)) And (pInSR2Clone.IsEqual(pDataGeoCSClone))) Or
                ((direction = esriTransformDirection.esriTransformReverse) And (pInSR1Clone.IsEqual(pDataGeoCSClone)) And (pInSR2Clone.IsEqual(pMapGeoCSClone)))
                ' The next entry is fetched even after a match, but only bFound is read after the
                ' loop, so the outcome is unchanged.
                pGeoSet.Next(direction, pGeoTrans)
            Loop

            ' With no matching entry, the DatumChecker is reset and given this single layer, with
            ' 0 as the last argument.
            If Not bFound = True Then
                Dim pDC As ESRI.ArcGIS.CartoUI.DatumChecker
                pDC = New ESRI.ArcGIS.CartoUI.DatumChecker
                pDC.AddLayerReset()
                pDC.AddLayerCheck(aMap, aLayer, 0)
            End If
        End If

    End Sub


    ''' <param name="aFromSpatialReference">from spatial reference</param>
    ''' <param name="aToSpatialReference">to spatial reference</param>
    Public Sub FindGeoTransformation(ByRef aMap As IMap, ByRef aFromSpatialReference As ISpatialReference, ByRef aToSpatialReference As ISpatialReference, ByRef outDirection As esriTransformDirection, ByRef outGeoTransformation As IGeoTransformation)

        ' The outputs start as forward and Nothing, so callers see Nothing in outGeoTransformation
        ' whenever either reference has no geographic system or both systems are equal.
        outDirection = esriTransformDirection.esriTransformForward
        outGeoTransformation = Nothing

        Dim pGeoSet As IGeoTransformationOperationSet = (DirectCast(aMap, IMapGeographicTransformations)).GeographicTransformations
        Dim pMapGeoCS As IGeographicCoordinateSystem2
        Dim pDataGeoCS As IGeographicCoordinateSystem2

        ' aToSpatialReference plays the map side and aFromSpatialReference the data side in the
        ' match below, mirroring the layer overload.
        If TypeOf aToSpatialReference Is IProjectedCoordinateSystem5 Then
            pMapGeoCS = DirectCast(DirectCast(aToSpatialReference, IProjectedCoordinateSystem5).GeographicCoordinateSystem, IGeographicCoordinateSystem2)
        ElseIf TypeOf aToSpatialReference Is IGeographicCoordinateSystem2 Then
            pMapGeoCS = DirectCast(aToSpatialReference, IGeographicCoordinateSystem2)
        Else
            pMapGeoCS = Nothing
        End If

        If TypeOf aFromSpatialReference Is IProjectedCoordinateSystem5 Then
            pDataGeoCS = DirectCast(DirectCast(aFromSpatialReference, IProjectedCoordinateSystem5).GeographicCoordinateSystem, IGeographicCoordinateSystem2)
        ElseIf TypeOf aFromSpatialReference Is IGeographicCoordinateSystem2 Then
            pDataGeoCS = DirectCast(aFromSpatialReference, IGeographicCoordinateSystem2)
        Else
            pDataGeoCS = Nothing
        End If


        If pMapGeoCS Is Nothing Or pDataGeoCS Is Nothing Then
            Exit Sub
        End If

        Dim pMapGeoCSClone As IClone = DirectCast(pMapGeoCS, IClone)
        Dim pDataGeoCSClone As IClone = DirectCast(pDataGeoCS, IClone)
        If Not pMapGeoCSClone.IsEqual(pDataGeoCSClone) Then

            Dim pInSR1 As ISpatialReference3 = Nothing
            Dim pInSR1Clone As IClone

            Dim pInSR2 As ISpatialReference3 = Nothing
            Dim pInSR2Clone As IClone

            Dim pGeoTrans As IGeoTransformation = Nothing

            Dim bFound As Boolean = False

            pGeoSet.Reset()
            ' outDirection itself receives each entry's direction. After a failed search it holds
            ' whatever the last Next call wrote, so only outGeoTransformation reliably signals a
            ' miss.
            pGeoSet.Next(outDirection, pGeoTrans)

            Do Until pGeoTrans Is Nothing Or bFound = True
                pGeoTrans.GetSpatialReferences(pInSR1, pInSR2)

                pInSR2Clone = DirectCast(pInSR2, IClone)
                pInSR1Clone = DirectCast(pInSR1, IClone)

                bFound =
                ((outDirection = esriTransformDirection.esriTransformForward) And (pInSR1Clone.IsEqual(pMapGeoCSClone)) And (pInSR2Clone.IsEqual(pDataGeoCSClone))) Or
                ((outDirection = esriTransformDirection.esriTransformReverse) And (pInSR1Clone.IsEqual(pDataGeoCSClone)) And (pInSR2Clone.IsEqual(pMapGeoCSClone)))

                ' Next is skipped after a match, so pGeoTrans and outDirection still describe the
                ' matched entry when the loop ends.
                If Not bFound Then
                    pGeoSet.Next(outDirection, pGeoTrans)
                End If

            Loop

            ' outGeoTransformation stays Nothing when no entry matched.
            If bFound Then
                outDirection = outDirection
                outGeoTransformation = pGeoTrans
            End If

        End If

    End Sub

    ''' <summary>
    ''' Searches for an appropriate GeoTransformation in the map's GeographicTransformations for the layer.
    ''' </summary>
    ''' <param name="aLayer">layer to be checked against map</param>
    Public Sub FindGeoTransformation(aMap As IMap, aLayer As ILayer, ByRef outDirection As esriTransformDirection, ByRef outGeoTransformation As IGeoTransformation)

        outDirection = esriTransformDirection.esriTransformForward
        outGeoTransformation = Nothing

        ' As in CheckGeoTransformation, the layer must implement IGeoDataset or DirectCast throws.
        Dim pGeoDataset As IGeoDataset = DirectCast(aLayer, IGeoDataset)
        Dim pGeoSet As IGeoTransformationOperationSet = (DirectCast(aMap, IMapGeographicTransformations)).GeographicTransformations
        Dim pMapGeoCS As IGeographicCoordinateSystem2
        Dim pDataGeoCS As IGeographicCoordinateSystem2

        If TypeOf aMap.SpatialReference Is IProjectedCoordinateSystem5 Then
            pMapGeoCS = DirectCast(DirectCast(aMap.SpatialReference, IProjectedCoordinateSystem5).GeographicCoordinateSystem, IGeographicCoordinateSystem2)
        ElseIf TypeOf aMap.SpatialReference Is IGeographicCoordinateSystem2 Then
            pMapGeoCS = DirectCast(aMap.SpatialReference, IGeographicCoordinateSystem2)
        End If

        If TypeOf pGeoDataset.SpatialReference Is IProjectedCoordinateSystem5 Then
            pDataGeoCS = DirectCast(DirectCast(pGeoDataset.SpatialReference, IProjectedCoordinateSystem5).GeographicCoordinateSystem, IGeographicCoordinateSystem2)
        ElseIf TypeOf pGeoDataset.SpatialReference Is IGeographicCoordinateSystem2 Then
            pDataGeoCS = DirectCast(pGeoDataset.SpatialReference, IGeographicCoordinateSystem2)
        End If


        If pMapGeoCS Is Nothing Or pDataGeoCS Is Nothing Then
            Exit Sub
        End If

        Dim pMapGeoCSClone As IClone = DirectCast(pMapGeoCS, IClone)
        Dim pDataGeoCSClone As IClone = DirectCast(pDataGeoCS, IClone)
        If Not pMapGeoCSClone.IsEqual(pDataGeoCSClone) Then

            Dim bFound As Boolean = False
            Dim pGeoTrans As IGeoTransformation
            ' A separate direction variable keeps outDirection at its forward default unless a
            ' match is found.
            Dim direction As esriTransformDirection
            Dim pInSR1 As ISpatialReference3 = Nothing
            Dim pInSR2 As ISpatialReference3 = Nothing

            pGeoSet.Reset()
            pGeoSet.Next(direction, pGeoTrans)
            Do Until pGeoTrans Is Nothing Or bFound = True
                pGeoTrans.GetSpatialReferences(pInSR1, pInSR2)
                Dim pInSR1Clone As IClone = DirectCast(pInSR1, IClone)
                Dim pInSR2Clone As IClone = DirectCast(pInSR2, IClone)
                bFound =
                ((direction = esriTransformDirection.esriTransformForward) And (pInSR1Clone.IsEqual(pMapGeoCSClone)) And (pInSR2Clone.IsEqual(pDataGeoCSClone))) Or
                ((direction = esriTransformDirection.esriTransformReverse) And (pInSR1Clone.IsEqual(pDataGeoCSClone)) And (pInSR2Clone.IsEqual(pMapGeoCSClone)))
                ' Skipping Next on a match keeps direction and pGeoTrans pointing at the matched
                ' entry.
                If Not bFound = True Then
                    pGeoSet.Next(direction, pGeoTrans)
                End If
            Loop

            ' Both outputs are written together, so a non-Nothing transformation always comes with
            ' the direction it was stored under.
            If bFound = True Then
                outDirection = direction
                outGeoTransformation = pGeoTrans
            End If

        End If

    End Sub

End Module
End Namespace
