' Stands in for ArcObjects' namespace ESRI.ArcGIS.Carto, written from this project's calls: the
' map and view interfaces a host implements, a feature layer over an in-memory feature class
' (extensions, selection, identify, display strings), graphics layers and picture elements, and
' layer files.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

#Region "Enums"

    Public Enum esriAnchorPointEnum
        esriTopLeftCorner = 0
        esriTopMidPoint = 1
        esriTopRightCorner = 2
        esriLeftMidPoint = 3
        esriCenterPoint = 4
        esriRightMidPoint = 5
        esriBottomLeftCorner = 6
        esriBottomMidPoint = 7
        esriBottomRightCorner = 8
    End Enum

    Public Enum esriSelectionResultEnum
        esriSelectionResultNew = 0
        esriSelectionResultAdd = 1
        esriSelectionResultSubtract = 2
        esriSelectionResultAnd = 3
        esriSelectionResultXOR = 4
    End Enum

    <Flags>
    Public Enum esriViewDrawPhase
        esriViewNone = 0
        esriViewBackground = 1
        esriViewGeography = 2
        esriViewGeoSelection = 4
        esriViewGraphics = 8
        esriViewGraphicSelection = 16
        esriViewForeground = 32
    End Enum

#End Region

#Region "Map and view (implemented by the host)"

    Public Interface IActiveView
        Property Extent As IEnvelope
        ReadOnly Property FocusMap As IMap
        ReadOnly Property ScreenDisplay As IScreenDisplay
        Sub Refresh()
        Sub PartialRefresh(phase As esriViewDrawPhase, data As Object, envelope As IEnvelope)
    End Interface

    Public Delegate Sub IActiveViewEvents_ViewRefreshedEventHandler(view As IActiveView, phase As esriViewDrawPhase, data As Object, envelope As IEnvelope)
    Public Delegate Sub IActiveViewEvents_ItemAddedEventHandler(Item As Object)
    Public Delegate Sub IActiveViewEvents_ItemDeletedEventHandler(Item As Object)
    Public Delegate Sub IActiveViewEvents_ItemReorderedEventHandler(Item As Object, toIndex As Integer)
    Public Delegate Sub IActiveViewEvents_ContentsChangedEventHandler()

    Public Interface IActiveViewEvents_Event
        Event ViewRefreshed As IActiveViewEvents_ViewRefreshedEventHandler
        Event ItemAdded As IActiveViewEvents_ItemAddedEventHandler
        Event ItemDeleted As IActiveViewEvents_ItemDeletedEventHandler
        Event ItemReordered As IActiveViewEvents_ItemReorderedEventHandler
        Event ContentsChanged As IActiveViewEvents_ContentsChangedEventHandler
    End Interface

    Public Interface IMap
        Property Name As String
        Property MapScale As Double
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layers(Optional uid As UID = Nothing, Optional recursive As Boolean = False) As IEnumLayer
        Property SpatialReference As ISpatialReference
        ReadOnly Property BasicGraphicsLayer As IGraphicsLayer
        Sub AddLayer(Layer As ILayer)
        Sub DeleteLayer(Layer As ILayer)
        Sub SelectByShape(Shape As IGeometry, env As ISelectionEnvironment, justOne As Boolean)
    End Interface

    Public Interface IMaps
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(Index As Integer) As IMap
    End Interface

    Public Interface IMapAdmin2
        Sub FireChangeFeatureClass(oldClass As IFeatureClass, newClass As IFeatureClass)
    End Interface

    Public Interface IMapGeographicTransformations
        ReadOnly Property GeographicTransformations As IGeoTransformationOperationSet
    End Interface

    Public Interface IMapDocument
        ReadOnly Property ActiveView As IActiveView
    End Interface

    Public Interface IEnumLayer
        Function [Next]() As ILayer
        Sub Reset()
    End Interface

    Public Interface ISelectionEnvironment
        Property CombinationMethod As esriSelectionResultEnum
        Property SearchTolerance As Integer
    End Interface

#End Region

#Region "Layers"

    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
        ReadOnly Property Valid As Boolean
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface ILayer2
        Inherits ILayer
    End Interface

    Public Interface ILayerGeneralProperties
        Property LayerDescription As String
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
        Property Selectable As Boolean
        Property DisplayField As String
    End Interface

    Public Interface IFeatureLayer2
        Inherits IFeatureLayer
        ReadOnly Property ShapeType As esriGeometryType
    End Interface

    Public Interface IFeatureRenderer
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer As IFeatureRenderer
    End Interface

    Public Interface ILayerExtensions
        ReadOnly Property ExtensionCount As Integer
        ReadOnly Property Extension(Index As Integer) As Object
        Sub AddExtension(ext As Object)
        Sub RemoveExtension(Index As Integer)
    End Interface

    Public Interface IFeatureSelection
        Property SelectionSet As ISelectionSet
        Sub Clear()
        Sub Add(Feature As IFeature)
        Sub SelectFeatures(Filter As IQueryFilter, Method As esriSelectionResultEnum, justOne As Boolean)
    End Interface

    Public Interface IDisplayString
        Function FindDisplayString(pObject As IObject) As String
    End Interface

    Public Interface IIdentify
        Function Identify(pGeom As IGeometry) As IArray
    End Interface

    Public Interface IIdentifyObj
        ReadOnly Property Layer As ILayer
        ReadOnly Property Name As String
    End Interface

    Public Interface IRowIdentifyObject
        ReadOnly Property Row As IRow
    End Interface

    ''' <summary>A feature found by IIdentify.Identify.</summary>
    Public Class FeatureIdentifyObject
        Implements IIdentifyObj, IRowIdentifyObject

        Private ReadOnly m_layer As ILayer
        Private ReadOnly m_feature As IFeature
        Private ReadOnly m_name As String

        Public Sub New(layer As ILayer, feature As IFeature, name As String)
            m_layer = layer
            m_feature = feature
            m_name = name
        End Sub

        Public ReadOnly Property Layer As ILayer Implements IIdentifyObj.Layer
            Get
                Return m_layer
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IIdentifyObj.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Row As IRow Implements IRowIdentifyObject.Row
            Get
                Return m_feature
            End Get
        End Property
    End Class

    ''' <summary>A layer over a feature class: name, visibility, the extension objects kept with
    ''' it, its selection and identify. Persists its settings (not its features) to a stream.</summary>
    <ComVisible(True), Guid("E663A651-8AAD-11D0-BEC7-00805F7C4268")>
    Public Class FeatureLayer
        Implements ILayer2, IFeatureLayer2, IGeoFeatureLayer, ILayerExtensions, IFeatureSelection,
            IGeoDataset, IDisplayString, IIdentify, IPersistStream

        Private m_name As String = ""
        Private m_visible As Boolean = True
        Private m_selectable As Boolean = True
        Private m_displayField As String = ""
        Private m_featureClass As IFeatureClass
        Private m_spatialReference As ISpatialReference
        Private m_shapeType As esriGeometryType = esriGeometryType.esriGeometryNull
        Private m_renderer As IFeatureRenderer
        Private ReadOnly m_extensions As New List(Of Object)
        Private m_selectionSet As ISelectionSet

        Public Property Name As String Implements ILayer.Name
            Get
                Return m_name
            End Get
            Set(value As String)
                m_name = value
            End Set
        End Property

        Public Property Visible As Boolean Implements ILayer.Visible
            Get
                Return m_visible
            End Get
            Set(value As Boolean)
                m_visible = value
            End Set
        End Property

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return m_featureClass IsNot Nothing
            End Get
        End Property

        ''' <summary>The spatial reference the layer is shown in; that of its feature class until set.</summary>
        Public Property SpatialReference As ISpatialReference Implements ILayer.SpatialReference, IGeoDataset.SpatialReference
            Get
                If m_spatialReference IsNot Nothing Then Return m_spatialReference
                Dim ds As IGeoDataset = TryCast(m_featureClass, IGeoDataset)
                Return If(ds Is Nothing, Nothing, ds.SpatialReference)
            End Get
            Set(value As ISpatialReference)
                m_spatialReference = value
            End Set
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim ds As IGeoDataset = TryCast(m_featureClass, IGeoDataset)
                Return If(ds Is Nothing, New Envelope(), ds.Extent)
            End Get
        End Property

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return m_featureClass
            End Get
            Set(value As IFeatureClass)
                m_featureClass = value
                m_selectionSet = Nothing
                If value IsNot Nothing Then m_shapeType = value.ShapeType
            End Set
        End Property

        Public Property Selectable As Boolean Implements IFeatureLayer.Selectable
            Get
                Return m_selectable
            End Get
            Set(value As Boolean)
                m_selectable = value
            End Set
        End Property

        Public Property DisplayField As String Implements IFeatureLayer.DisplayField
            Get
                Return m_displayField
            End Get
            Set(value As String)
                m_displayField = value
            End Set
        End Property

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureLayer2.ShapeType
            Get
                Return If(m_featureClass Is Nothing, m_shapeType, m_featureClass.ShapeType)
            End Get
        End Property

        Public Property Renderer As IFeatureRenderer Implements IGeoFeatureLayer.Renderer
            Get
                Return m_renderer
            End Get
            Set(value As IFeatureRenderer)
                m_renderer = value
            End Set
        End Property

        Public ReadOnly Property ExtensionCount As Integer Implements ILayerExtensions.ExtensionCount
            Get
                Return m_extensions.Count
            End Get
        End Property

        Public ReadOnly Property Extension(Index As Integer) As Object Implements ILayerExtensions.Extension
            Get
                Return m_extensions(Index)
            End Get
        End Property

        Public Sub AddExtension(ext As Object) Implements ILayerExtensions.AddExtension
            m_extensions.Add(ext)
        End Sub

        Public Sub RemoveExtension(Index As Integer) Implements ILayerExtensions.RemoveExtension
            m_extensions.RemoveAt(Index)
        End Sub

        Public Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                If m_selectionSet Is Nothing Then m_selectionSet = New SelectionSet(m_featureClass)
                Return m_selectionSet
            End Get
            Set(value As ISelectionSet)
                m_selectionSet = value
            End Set
        End Property

        Public Sub Clear() Implements IFeatureSelection.Clear
            m_selectionSet = New SelectionSet(m_featureClass)
        End Sub

        Public Sub Add(Feature As IFeature) Implements IFeatureSelection.Add
            SelectionSet.Add(Feature.OID)
        End Sub

        Public Sub SelectFeatures(Filter As IQueryFilter, Method As esriSelectionResultEnum, justOne As Boolean) Implements IFeatureSelection.SelectFeatures
            Dim found As New List(Of Integer)
            Dim cursor As IFeatureCursor = m_featureClass.Search(Filter, False)
            Dim f As IFeature = cursor.NextFeature()
            While f IsNot Nothing
                found.Add(f.OID)
                If justOne Then Exit While
                f = cursor.NextFeature()
            End While
            Dim current As SelectionSet = CType(SelectionSet, SelectionSet)
            Dim result As New SelectionSet(m_featureClass)
            Select Case Method
                Case esriSelectionResultEnum.esriSelectionResultNew
                    found.ForEach(AddressOf result.Add)
                Case esriSelectionResultEnum.esriSelectionResultAdd
                    For Each id As Integer In current.IDs : result.Add(id) : Next
                    found.ForEach(AddressOf result.Add)
                Case esriSelectionResultEnum.esriSelectionResultSubtract
                    For Each id As Integer In current.IDs
                        If Not found.Contains(id) Then result.Add(id)
                    Next
                Case esriSelectionResultEnum.esriSelectionResultAnd
                    For Each id As Integer In current.IDs
                        If found.Contains(id) Then result.Add(id)
                    Next
                Case esriSelectionResultEnum.esriSelectionResultXOR
                    For Each id As Integer In current.IDs
                        If Not found.Contains(id) Then result.Add(id)
                    Next
                    For Each id As Integer In found
                        If Not current.IDs.Contains(id) Then result.Add(id)
                    Next
            End Select
            m_selectionSet = result
        End Sub

        ''' <summary>The value of the display field, or the OID when no display field is set.</summary>
        Public Function FindDisplayString(pObject As IObject) As String Implements IDisplayString.FindDisplayString
            Dim index As Integer = If(String.IsNullOrEmpty(m_displayField), -1, pObject.Fields.FindField(m_displayField))
            If index < 0 Then Return CStr(pObject.OID)
            Dim value As Object = pObject.Value(index)
            Return If(value Is Nothing OrElse TypeOf value Is DBNull, "", Convert.ToString(value))
        End Function

        ''' <summary>The features whose shape's envelope meets the envelope of pGeom, as
        ''' FeatureIdentifyObjects named by their display string; Nothing when none.</summary>
        Public Function Identify(pGeom As IGeometry) As IArray Implements IIdentify.Identify
            If m_featureClass Is Nothing OrElse pGeom Is Nothing Then Return Nothing
            Dim area As IEnvelope = pGeom.Envelope
            Dim result As New ArrayClass()
            Dim cursor As IFeatureCursor = m_featureClass.Search(Nothing, False)
            Dim f As IFeature = cursor.NextFeature()
            While f IsNot Nothing
                Dim shape As IGeometry = f.Shape
                If shape IsNot Nothing AndAlso Not shape.IsEmpty Then
                    Dim env As IEnvelope = shape.Envelope
                    ' Only the two envelopes are compared, so a feature whose envelope overlaps
                    ' the envelope of pGeom is returned even when its shape and pGeom do not
                    ' touch; ArcObjects' feature layer tests the geometries themselves.
                    If env.XMin <= area.XMax AndAlso env.XMax >= area.XMin AndAlso env.YMin <= area.YMax AndAlso env.YMax >= area.YMin Then
                        result.Add(New FeatureIdentifyObject(Me, f, FindDisplayString(f)))
                    End If
                End If
                f = cursor.NextFeature()
            End While
            Return If(result.Count = 0, Nothing, result)
        End Function

        Public Sub GetClassID(ByRef pClassID As Guid) Implements IPersistStream.GetClassID, IPersist.GetClassID
            pClassID = GetType(FeatureLayer).GUID
        End Sub

        Public Sub IsDirty() Implements IPersistStream.IsDirty
        End Sub

        ''' <summary>
        ''' Load restores the layer's settings but no feature class, so a loaded layer stays not
        ''' Valid and has no features until FeatureClass is set; ArcObjects' feature layer saves its
        ''' data source with it and reconnects to that source on load.
        ''' </summary>
        Public Sub Load(pstm As IStream) Implements IPersistStream.Load
            m_name = StreamValues.ReadString(pstm)
            m_visible = CBool(StreamValues.ReadValue(pstm))
            m_selectable = CBool(StreamValues.ReadValue(pstm))
            m_displayField = StreamValues.ReadString(pstm)
            m_shapeType = CType(StreamValues.ReadInt32(pstm), esriGeometryType)
            m_spatialReference = CType(StreamValues.ReadValue(pstm), ISpatialReference)
            m_renderer = CType(StreamValues.ReadValue(pstm), IFeatureRenderer)
            m_extensions.Clear()
            Dim n As Integer = StreamValues.ReadInt32(pstm)
            For i As Integer = 1 To n
                m_extensions.Add(StreamValues.ReadValue(pstm))
            Next
        End Sub

        Public Sub Save(pstm As IStream, fClearDirty As Integer) Implements IPersistStream.Save
            StreamValues.WriteString(pstm, m_name)
            StreamValues.WriteValue(pstm, m_visible)
            StreamValues.WriteValue(pstm, m_selectable)
            StreamValues.WriteString(pstm, m_displayField)
            StreamValues.WriteInt32(pstm, ShapeType)
            StreamValues.WriteValue(pstm, m_spatialReference)
            StreamValues.WriteValue(pstm, If(TypeOf m_renderer Is IPersistStream, m_renderer, Nothing))
            StreamValues.WriteInt32(pstm, m_extensions.Count)
            For Each ext As Object In m_extensions
                StreamValues.WriteValue(pstm, ext)
            Next
        End Sub

        Public Sub GetSizeMax(ByRef pcbSize As _ULARGE_INTEGER) Implements IPersistStream.GetSizeMax
            Dim probe As New MemoryBlobStream()
            Save(probe, 0)
            pcbSize.QuadPart = CULng(probe.Size)
        End Sub
    End Class

    Public Class FeatureLayerClass
        Inherits FeatureLayer
    End Class

#End Region

#Region "Graphics"

    Public Interface IElement
        Property Geometry As IGeometry
        Property Locked As Boolean
    End Interface

    Public Interface IElementProperties3
        Property Name As String
        Property AutoTransform As Boolean
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IPictureElement
        Sub ImportPictureFromFile(Path As String)
        Property MaintainAspectRatio As Boolean
        Property SavePictureInDocument As Boolean
        Sub QueryIntrinsicSize(ByRef widthPoints As Double, ByRef heightPoints As Double)
    End Interface

    Public Interface IPictureElement3
        Inherits IPictureElement
    End Interface

    Public Interface IPictureElement4
        Inherits IPictureElement3
    End Interface

    ''' <summary>A picture placed on the map; its size is read from the imported file.</summary>
    Public Class EmfPictureElement
        Implements IElement, IElementProperties3, IPictureElement4

        Private m_path As String
        Private m_widthPoints As Double
        Private m_heightPoints As Double

        Public Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Locked As Boolean Implements IElement.Locked
        Public Property Name As String = "" Implements IElementProperties3.Name
        Public Property AutoTransform As Boolean Implements IElementProperties3.AutoTransform
        Public Property SpatialReference As ISpatialReference Implements IElementProperties3.SpatialReference
        Public Property MaintainAspectRatio As Boolean = True Implements IPictureElement.MaintainAspectRatio
        Public Property SavePictureInDocument As Boolean Implements IPictureElement.SavePictureInDocument

        Public ReadOnly Property PicturePath As String
            Get
                Return m_path
            End Get
        End Property

        Public Sub ImportPictureFromFile(Path As String) Implements IPictureElement.ImportPictureFromFile
            Using image As System.Drawing.Image = System.Drawing.Image.FromFile(Path)
                m_widthPoints = image.Width * 72.0 / image.HorizontalResolution
                m_heightPoints = image.Height * 72.0 / image.VerticalResolution
            End Using
            m_path = Path
        End Sub

        Public Sub QueryIntrinsicSize(ByRef widthPoints As Double, ByRef heightPoints As Double) Implements IPictureElement.QueryIntrinsicSize
            widthPoints = m_widthPoints
            heightPoints = m_heightPoints
        End Sub
    End Class

    Public Interface IGraphicsLayer
    End Interface

    Public Interface IGraphicsContainer
        Sub AddElement(Element As IElement, zorder As Integer)
    End Interface

    Public Interface ICompositeGraphicsLayer2
        Function AddLayer(Name As String, pAssociatedLayer As IFeatureLayer) As IGraphicsLayer
        Function FindLayer(Name As String) As IGraphicsLayer
        Sub DeleteLayer(Name As String)
    End Interface

    ''' <summary>A graphics layer: holds elements and named sub layers, each tied to a feature
    ''' layer whose spatial reference it takes.</summary>
    Public Class CompositeGraphicsLayer
        Implements ILayer, IGraphicsLayer, IGraphicsContainer, ICompositeGraphicsLayer2, IGeoDataset, ILayerGeneralProperties

        Private ReadOnly m_elements As New List(Of IElement)
        Private ReadOnly m_subLayers As New List(Of CompositeGraphicsLayer)
        Private m_associatedLayer As IFeatureLayer
        Private m_spatialReference As ISpatialReference

        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public Property LayerDescription As String = "" Implements ILayerGeneralProperties.LayerDescription

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Elements As IList(Of IElement)
            Get
                Return m_elements.AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property SubLayers As IList(Of CompositeGraphicsLayer)
            Get
                Return m_subLayers.AsReadOnly()
            End Get
        End Property

        Public Property SpatialReference As ISpatialReference Implements ILayer.SpatialReference, IGeoDataset.SpatialReference
            Get
                If m_spatialReference IsNot Nothing Then Return m_spatialReference
                Dim ds As IGeoDataset = TryCast(m_associatedLayer, IGeoDataset)
                Return If(ds Is Nothing, Nothing, ds.SpatialReference)
            End Get
            Set(value As ISpatialReference)
                m_spatialReference = value
            End Set
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim env As New Envelope()
                env.SpatialReference = SpatialReference
                For Each e As IElement In m_elements
                    If e.Geometry IsNot Nothing AndAlso Not e.Geometry.IsEmpty Then env.Union(e.Geometry.Envelope)
                Next
                Return env
            End Get
        End Property

        Public Sub AddElement(Element As IElement, zorder As Integer) Implements IGraphicsContainer.AddElement
            m_elements.Add(Element)
        End Sub

        Public Function AddLayer(Name As String, pAssociatedLayer As IFeatureLayer) As IGraphicsLayer Implements ICompositeGraphicsLayer2.AddLayer
            Dim layer As New CompositeGraphicsLayer()
            layer.Name = Name
            layer.m_associatedLayer = pAssociatedLayer
            m_subLayers.Add(layer)
            Return layer
        End Function

        ''' <summary>The sub layer of this name; as ArcObjects does, an error when there is none.</summary>
        Public Function FindLayer(Name As String) As IGraphicsLayer Implements ICompositeGraphicsLayer2.FindLayer
            Dim layer As CompositeGraphicsLayer = m_subLayers.Find(Function(l) String.Equals(l.Name, Name, StringComparison.OrdinalIgnoreCase))
            If layer Is Nothing Then Throw New COMException("Graphics layer " & Name & " was not found.")
            Return layer
        End Function

        Public Sub DeleteLayer(Name As String) Implements ICompositeGraphicsLayer2.DeleteLayer
            m_subLayers.RemoveAll(Function(l) String.Equals(l.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Sub
    End Class

#End Region

#Region "Layer files"

    Public Interface ILayerFile
        ReadOnly Property Layer As ILayer
        ReadOnly Property Filename As String
        Function IsLayerFile(Path As String) As Boolean
        Sub [New](Path As String)
        Sub Open(Path As String)
        Sub ReplaceContents(Layer As ILayer)
        Sub Save()
    End Interface

    ''' <summary>A file that keeps one layer's settings (as the layer persists them), behind a
    ''' header that IsLayerFile checks.</summary>
    Public Class LayerFile
        Implements ILayerFile

        Private Const Header As String = "ESRI.ArcGIS stand-in layer file 1"
        Private m_path As String
        Private m_layer As ILayer

        Public ReadOnly Property Layer As ILayer Implements ILayerFile.Layer
            Get
                Return m_layer
            End Get
        End Property

        Public ReadOnly Property Filename As String Implements ILayerFile.Filename
            Get
                Return m_path
            End Get
        End Property

        ''' <summary>
        ''' Only files written by this class's Save pass this check, since they begin with its own
        ''' header; a layer file saved by ArcGIS gives False here and cannot be opened, unlike with
        ''' ArcObjects' LayerFile, and files written here are not ArcGIS layer files.
        ''' </summary>
        Public Function IsLayerFile(Path As String) As Boolean Implements ILayerFile.IsLayerFile
            If Not IO.File.Exists(Path) Then Return False
            Try
                Dim stream As New MemoryBlobStream()
                stream.LoadFromFile(Path)
                Return StreamValues.ReadString(stream) = Header
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub [New](Path As String) Implements ILayerFile.New
            m_path = Path
            m_layer = Nothing
        End Sub

        Public Sub Open(Path As String) Implements ILayerFile.Open
            If Not IsLayerFile(Path) Then Throw New COMException(Path & " is not a layer file.")
            Dim stream As New MemoryBlobStream()
            stream.LoadFromFile(Path)
            StreamValues.ReadString(stream)
            m_layer = CType(StreamValues.ReadValue(stream), ILayer)
            m_path = Path
        End Sub

        Public Sub ReplaceContents(Layer As ILayer) Implements ILayerFile.ReplaceContents
            m_layer = Layer
        End Sub

        Public Sub Save() Implements ILayerFile.Save
            Dim stream As New MemoryBlobStream()
            StreamValues.WriteString(stream, Header)
            StreamValues.WriteValue(stream, m_layer)
            stream.SaveToFile(m_path)
        End Sub
    End Class

#End Region

End Namespace
