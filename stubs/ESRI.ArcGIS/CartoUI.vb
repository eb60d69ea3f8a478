' Stands in for ArcObjects' namespace ESRI.ArcGIS.CartoUI, written from this project's calls:
' the datum checker that warns when a layer's geographic coordinate system differs from the map's.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.CartoUI

    Public Interface IDatumChecker
        Sub AddLayerReset()
        Function AddLayerCheck(pMap As IMap, pLayer As ILayer, hWnd As Integer) As Boolean
    End Interface

    ''' <summary>Warns once per reset when a layer's geographic coordinate system differs from
    ''' that of the map. AddLayerCheck gives True when they agree (or one is not known).</summary>
    Public Class DatumChecker
        Implements IDatumChecker

        Private m_warned As Boolean

        Public Sub AddLayerReset() Implements IDatumChecker.AddLayerReset
            m_warned = False
        End Sub

        Private Shared Function GeographicPart(sr As ISpatialReference) As ISpatialReference
            If TypeOf sr Is IProjectedCoordinateSystem Then Return CType(sr, IProjectedCoordinateSystem).GeographicCoordinateSystem
            If TypeOf sr Is IGeographicCoordinateSystem Then Return sr
            Return Nothing
        End Function

        Public Function AddLayerCheck(pMap As IMap, pLayer As ILayer, hWnd As Integer) As Boolean Implements IDatumChecker.AddLayerCheck
            Dim layerData As IGeoDataset = TryCast(pLayer, IGeoDataset)
            Dim mapGcs As IClone = TryCast(GeographicPart(pMap.SpatialReference), IClone)
            Dim layerGcs As IClone = TryCast(GeographicPart(If(layerData Is Nothing, Nothing, layerData.SpatialReference)), IClone)
            If mapGcs Is Nothing OrElse layerGcs Is Nothing OrElse mapGcs.IsEqual(layerGcs) Then Return True
            If Not m_warned Then
                m_warned = True
                MessageBox.Show(String.Format("The layer {0} uses the geographic coordinate system {1}, which differs from the map's {2}. Its data may be shown misplaced.",
                                              pLayer.Name, CType(layerGcs, ISpatialReference).Name, CType(mapGcs, ISpatialReference).Name),
                                "Geographic Coordinate Systems Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return False
        End Function
    End Class

End Namespace
