' Stands in for ArcObjects' namespace ESRI.ArcGIS.Geometry, written from this project's calls:
' points, envelopes, point collections (multipoint, polyline, polygon), a circular arc, spatial
' references and the geographic transformation interfaces. Coordinates compute in memory;
' projecting between two different coordinate systems keeps the coordinates as they are.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geometry

#Region "Enums"

    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryCircularArc = 14
    End Enum

    Public Enum esriTransformDirection
        esriTransformForward = 0
        esriTransformReverse = 1
    End Enum

#End Region

#Region "Spatial references"

    Public Interface ISpatialReference
        ReadOnly Property Name As String
        ReadOnly Property FactoryCode As Integer
        Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double)
        Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double)
        Sub GetZDomain(ByRef outZMin As Double, ByRef outZMax As Double)
        Sub SetZDomain(inZMin As Double, inZMax As Double)
    End Interface

    Public Interface ISpatialReference3
        Inherits ISpatialReference
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference3
    End Interface

    Public Interface IGeographicCoordinateSystem2
        Inherits IGeographicCoordinateSystem
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference3
        ReadOnly Property GeographicCoordinateSystem As IGeographicCoordinateSystem
    End Interface

    Public Interface IProjectedCoordinateSystem5
        Inherits IProjectedCoordinateSystem
    End Interface

    Public Interface IUnknownCoordinateSystem
        Inherits ISpatialReference3
    End Interface

    ''' <summary>What the coordinate systems share: a name, a factory code and the XY and Z
    ''' domains. Two are equal when they are of the same kind, name and code.</summary>
    Public MustInherit Class SpatialReference
        Implements ISpatialReference3, IClone, IPersistStream

        Protected m_name As String = ""
        Protected m_factoryCode As Integer
        Protected m_xMin As Double = -450359962737.05
        Protected m_xMax As Double = 450359962737.05
        Protected m_yMin As Double = -450359962737.05
        Protected m_yMax As Double = 450359962737.05
        Protected m_zMin As Double = -100000
        Protected m_zMax As Double = 900719825474.099

        Public Property Name As String
            Get
                Return m_name
            End Get
            Set(value As String)
                m_name = value
            End Set
        End Property

        Private ReadOnly Property ISpatialReference_Name As String Implements ISpatialReference.Name
            Get
                Return m_name
            End Get
        End Property

        Public Property FactoryCode As Integer
            Get
                Return m_factoryCode
            End Get
            Set(value As Integer)
                m_factoryCode = value
            End Set
        End Property

        Private ReadOnly Property ISpatialReference_FactoryCode As Integer Implements ISpatialReference.FactoryCode
            Get
                Return m_factoryCode
            End Get
        End Property

        Public Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double) Implements ISpatialReference.GetDomain
            XMin = m_xMin : XMax = m_xMax : YMin = m_yMin : YMax = m_yMax
        End Sub

        Public Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double) Implements ISpatialReference.SetDomain
            m_xMin = XMin : m_xMax = XMax : m_yMin = YMin : m_yMax = YMax
        End Sub

        Public Sub GetZDomain(ByRef outZMin As Double, ByRef outZMax As Double) Implements ISpatialReference.GetZDomain
            outZMin = m_zMin : outZMax = m_zMax
        End Sub

        Public Sub SetZDomain(inZMin As Double, inZMax As Double) Implements ISpatialReference.SetZDomain
            m_zMin = inZMin : m_zMax = inZMax
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim copy As SpatialReference = CType(Activator.CreateInstance(Me.GetType()), SpatialReference)
            copy.Assign(Me)
            Return copy
        End Function

        Public Overridable Sub Assign(src As IClone) Implements IClone.Assign
            Dim other As SpatialReference = CType(src, SpatialReference)
            m_name = other.m_name : m_factoryCode = other.m_factoryCode
            m_xMin = other.m_xMin : m_xMax = other.m_xMax : m_yMin = other.m_yMin : m_yMax = other.m_yMax
            m_zMin = other.m_zMin : m_zMax = other.m_zMax
        End Sub

        Public Overridable Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim sr As SpatialReference = TryCast(other, SpatialReference)
            Return sr IsNot Nothing AndAlso sr.GetType() Is Me.GetType() AndAlso
                String.Equals(sr.m_name, m_name, StringComparison.OrdinalIgnoreCase) AndAlso sr.m_factoryCode = m_factoryCode
        End Function

        Public Function IsIdentical(other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function

        Public Sub GetClassID(ByRef pClassID As Guid) Implements IPersistStream.GetClassID, IPersist.GetClassID
            pClassID = Me.GetType().GUID
        End Sub

        Public Sub IsDirty() Implements IPersistStream.IsDirty
        End Sub

        Public Overridable Sub Load(pstm As IStream) Implements IPersistStream.Load
            m_name = StreamValues.ReadString(pstm)
            m_factoryCode = StreamValues.ReadInt32(pstm)
            m_xMin = StreamValues.ReadDouble(pstm) : m_xMax = StreamValues.ReadDouble(pstm)
            m_yMin = StreamValues.ReadDouble(pstm) : m_yMax = StreamValues.ReadDouble(pstm)
            m_zMin = StreamValues.ReadDouble(pstm) : m_zMax = StreamValues.ReadDouble(pstm)
        End Sub

        Public Overridable Sub Save(pstm As IStream, fClearDirty As Integer) Implements IPersistStream.Save
            StreamValues.WriteString(pstm, m_name)
            StreamValues.WriteInt32(pstm, m_factoryCode)
            StreamValues.WriteDouble(pstm, m_xMin) : StreamValues.WriteDouble(pstm, m_xMax)
            StreamValues.WriteDouble(pstm, m_yMin) : StreamValues.WriteDouble(pstm, m_yMax)
            StreamValues.WriteDouble(pstm, m_zMin) : StreamValues.WriteDouble(pstm, m_zMax)
        End Sub

        Public Sub GetSizeMax(ByRef pcbSize As _ULARGE_INTEGER) Implements IPersistStream.GetSizeMax
            Dim probe As New MemoryBlobStream()
            Save(probe, 0)
            pcbSize.QuadPart = CULng(probe.Size)
        End Sub

        Public Overrides Function ToString() As String
            Return m_name
        End Function
    End Class

    Public Class UnknownCoordinateSystemClass
        Inherits UnknownCoordinateSystem
    End Class

    Public Class UnknownCoordinateSystem
        Inherits SpatialReference
        Implements IUnknownCoordinateSystem

        Public Sub New()
            m_name = "Unknown"
        End Sub
    End Class

    Public Class GeographicCoordinateSystem
        Inherits SpatialReference
        Implements IGeographicCoordinateSystem2
    End Class

    Public Class ProjectedCoordinateSystem
        Inherits SpatialReference
        Implements IProjectedCoordinateSystem5

        Private m_gcs As IGeographicCoordinateSystem = New GeographicCoordinateSystem()

        Public Property GeographicCoordinateSystem As IGeographicCoordinateSystem Implements IProjectedCoordinateSystem.GeographicCoordinateSystem
            Get
                Return m_gcs
            End Get
            Set(value As IGeographicCoordinateSystem)
                m_gcs = value
            End Set
        End Property

        Public Overrides Sub Assign(src As IClone)
            MyBase.Assign(src)
            Dim gcs As IClone = TryCast(CType(src, ProjectedCoordinateSystem).m_gcs, IClone)
            m_gcs = If(gcs Is Nothing, Nothing, CType(gcs.Clone(), IGeographicCoordinateSystem))
        End Sub

        Public Overrides Function IsEqual(other As IClone) As Boolean
            If Not MyBase.IsEqual(other) Then Return False
            Dim otherGcs As IClone = TryCast(CType(other, ProjectedCoordinateSystem).m_gcs, IClone)
            Dim gcs As IClone = TryCast(m_gcs, IClone)
            If gcs Is Nothing OrElse otherGcs Is Nothing Then Return gcs Is otherGcs
            Return gcs.IsEqual(otherGcs)
        End Function

        Public Overrides Sub Load(pstm As IStream)
            MyBase.Load(pstm)
            m_gcs = CType(StreamValues.ReadValue(pstm), IGeographicCoordinateSystem)
        End Sub

        Public Overrides Sub Save(pstm As IStream, fClearDirty As Integer)
            MyBase.Save(pstm, fClearDirty)
            StreamValues.WriteValue(pstm, m_gcs)
        End Sub
    End Class

    Public Interface IGeoTransformation
        ReadOnly Property Name As String
        Sub GetSpatialReferences(ByRef fromSpatialReference As ISpatialReference, ByRef toSpatialReference As ISpatialReference)
    End Interface

    Public Interface IGeoTransformationOperationSet
        ReadOnly Property Count As Integer
        Sub [Set](direction As esriTransformDirection, transformation As IGeoTransformation)
        Sub [Next](ByRef direction As esriTransformDirection, ByRef transformation As IGeoTransformation)
        Sub Reset()
    End Interface

    ''' <summary>The transformations a map keeps, walked with Next until it gives Nothing.</summary>
    Public Class GeoTransformationOperationSet
        Implements IGeoTransformationOperationSet

        Private ReadOnly m_items As New List(Of KeyValuePair(Of esriTransformDirection, IGeoTransformation))
        Private m_position As Integer

        Public ReadOnly Property Count As Integer Implements IGeoTransformationOperationSet.Count
            Get
                Return m_items.Count
            End Get
        End Property

        Public Sub [Set](direction As esriTransformDirection, transformation As IGeoTransformation) Implements IGeoTransformationOperationSet.Set
            m_items.Add(New KeyValuePair(Of esriTransformDirection, IGeoTransformation)(direction, transformation))
        End Sub

        Public Sub [Next](ByRef direction As esriTransformDirection, ByRef transformation As IGeoTransformation) Implements IGeoTransformationOperationSet.Next
            If m_position >= m_items.Count Then
                transformation = Nothing
                Return
            End If
            direction = m_items(m_position).Key
            transformation = m_items(m_position).Value
            m_position += 1
        End Sub

        Public Sub Reset() Implements IGeoTransformationOperationSet.Reset
            m_position = 0
        End Sub
    End Class

#End Region

#Region "Geometry interfaces"

    Public Interface IGeometry
        ReadOnly Property Envelope As IEnvelope
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property IsEmpty As Boolean
        Property SpatialReference As ISpatialReference
        Sub SetEmpty()
        Sub Project(newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IGeometry2
        Inherits IGeometry
        Sub ProjectEx(newReferenceSystem As ISpatialReference, direction As esriTransformDirection, GeoTransformation As IGeoTransformation, bAngularDensify As Boolean, maxSegmentLength As Double, maxDeviation As Double)
    End Interface

    Public Interface IZAware
        Property ZAware As Boolean
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property Z As Double
        Sub PutCoords(X As Double, Y As Double)
        Sub QueryCoords(ByRef X As Double, ByRef Y As Double)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property YMin As Double
        Property XMax As Double
        Property YMax As Double
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double)
        Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)
        Sub CenterAt(p As IPoint)
        Sub Expand(dx As Double, dy As Double, asRatio As Boolean)
        Sub Union(inEnvelope As IEnvelope)
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(i As Integer) As IPoint
        Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IPointCollection4
        Inherits IPointCollection
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface IPolyline
        Inherits IGeometry
    End Interface

    Public Interface IPolygon
        Inherits IGeometry
        Sub Close()
    End Interface

    Public Interface ISegment
        Inherits IGeometry
    End Interface

    Public Interface ISegmentCollection
        Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface ICircularArc
        Inherits ISegment
        ReadOnly Property CenterPoint As IPoint
        ReadOnly Property Radius As Double
    End Interface

    Public Interface IConstructCircularArc
        Sub ConstructCircle(centerPoint As IPoint, radius As Double, isCCW As Boolean)
    End Interface

    Public Interface IGeometryBridge2
        Sub AddPoints(pointCollection As IPointCollection4, ByRef newPoints As IPoint())
    End Interface

#End Region

#Region "Geometry classes"

    ''' <summary>What all geometries share: the spatial reference and Project.</summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry2, IClone

        Protected m_spatialReference As ISpatialReference

        Public MustOverride ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Public MustOverride Sub SetEmpty() Implements IGeometry.SetEmpty
        Protected MustOverride Function CreateCopy() As GeometryBase

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return m_spatialReference
            End Get
            Set(value As ISpatialReference)
                m_spatialReference = value
            End Set
        End Property

        ''' <summary>Takes the new spatial reference; the coordinates stay as they are (no
        ''' coordinate transformation is done by this stand-in).</summary>
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            m_spatialReference = newReferenceSystem
        End Sub

        Public Sub ProjectEx(newReferenceSystem As ISpatialReference, direction As esriTransformDirection, GeoTransformation As IGeoTransformation, bAngularDensify As Boolean, maxSegmentLength As Double, maxDeviation As Double) Implements IGeometry2.ProjectEx
            ' The direction, transformation and densify arguments are all ignored here, and the
            ' call only swaps the spatial reference through Project; in ArcObjects, ProjectEx
            ' applies the given geographic transformation in the given direction and can densify
            ' the result.
            Project(newReferenceSystem)
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim copy As GeometryBase = CreateCopy()
            copy.m_spatialReference = m_spatialReference
            Return copy
        End Function

        Public Sub Assign(src As IClone) Implements IClone.Assign
            ' Every geometry in this stub throws on Assign, so only Clone gives a copy; ArcObjects
            ' geometries support IClone.Assign and copy the source's properties into the receiver.
            Throw New NotSupportedException("Assign is not supported; use Clone.")
        End Sub

        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim g As GeometryBase = TryCast(other, GeometryBase)
            If g Is Nothing OrElse g.GeometryType <> GeometryType Then Return False
            Return g.Describe() = Describe()
        End Function

        Public Function IsIdentical(other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function

        Protected MustOverride Function Describe() As String
    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint, IZAware

        Private m_x As Double = Double.NaN
        Private m_y As Double = Double.NaN
        Private m_z As Double = Double.NaN
        Private m_zAware As Boolean

        Public Property X As Double Implements IPoint.X
            Get
                Return m_x
            End Get
            Set(value As Double)
                m_x = value
            End Set
        End Property

        Public Property Y As Double Implements IPoint.Y
            Get
                Return m_y
            End Get
            Set(value As Double)
                m_y = value
            End Set
        End Property

        Public Property Z As Double Implements IPoint.Z
            Get
                Return m_z
            End Get
            Set(value As Double)
                m_z = value
            End Set
        End Property

        Public Property ZAware As Boolean Implements IZAware.ZAware
            Get
                Return m_zAware
            End Get
            Set(value As Boolean)
                m_zAware = value
            End Set
        End Property

        Public Sub PutCoords(X As Double, Y As Double) Implements IPoint.PutCoords
            m_x = X : m_y = Y
        End Sub

        Public Sub QueryCoords(ByRef X As Double, ByRef Y As Double) Implements IPoint.QueryCoords
            X = m_x : Y = m_y
        End Sub

        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Dim env As New Envelope()
                If Not IsEmpty Then env.PutCoords(m_x, m_y, m_x, m_y)
                env.SpatialReference = m_spatialReference
                Return env
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Double.IsNaN(m_x) OrElse Double.IsNaN(m_y)
            End Get
        End Property

        Public Overrides Sub SetEmpty()
            m_x = Double.NaN : m_y = Double.NaN : m_z = Double.NaN
        End Sub

        Protected Overrides Function CreateCopy() As GeometryBase
            Dim copy As New Point()
            copy.m_x = m_x : copy.m_y = m_y : copy.m_z = m_z : copy.m_zAware = m_zAware
            Return copy
        End Function

        Protected Overrides Function Describe() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", m_x, m_y, m_z)
        End Function
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope

        Private m_xMin As Double = Double.NaN
        Private m_yMin As Double = Double.NaN
        Private m_xMax As Double = Double.NaN
        Private m_yMax As Double = Double.NaN

        Public Property XMin As Double Implements IEnvelope.XMin
            Get
                Return m_xMin
            End Get
            Set(value As Double)
                m_xMin = value
            End Set
        End Property

        Public Property YMin As Double Implements IEnvelope.YMin
            Get
                Return m_yMin
            End Get
            Set(value As Double)
                m_yMin = value
            End Set
        End Property

        Public Property XMax As Double Implements IEnvelope.XMax
            Get
                Return m_xMax
            End Get
            Set(value As Double)
                m_xMax = value
            End Set
        End Property

        Public Property YMax As Double Implements IEnvelope.YMax
            Get
                Return m_yMax
            End Get
            Set(value As Double)
                m_yMax = value
            End Set
        End Property

        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                Return If(IsEmpty, 0, m_xMax - m_xMin)
            End Get
        End Property

        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                Return If(IsEmpty, 0, m_yMax - m_yMin)
            End Get
        End Property

        Public Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double) Implements IEnvelope.PutCoords
            m_xMin = Math.Min(XMin, XMax) : m_xMax = Math.Max(XMin, XMax)
            m_yMin = Math.Min(YMin, YMax) : m_yMax = Math.Max(YMin, YMax)
        End Sub

        Public Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double) Implements IEnvelope.QueryCoords
            XMin = m_xMin : YMin = m_yMin : XMax = m_xMax : YMax = m_yMax
        End Sub

        Public Sub CenterAt(p As IPoint) Implements IEnvelope.CenterAt
            Dim w As Double = Width / 2, h As Double = Height / 2
            PutCoords(p.X - w, p.Y - h, p.X + w, p.Y + h)
        End Sub

        ''' <summary>Grows each side by dx/dy, or scales about the center when asRatio.</summary>
        Public Sub Expand(dx As Double, dy As Double, asRatio As Boolean) Implements IEnvelope.Expand
            If IsEmpty Then Return
            If asRatio Then
                Dim cx As Double = (m_xMin + m_xMax) / 2, cy As Double = (m_yMin + m_yMax) / 2
                Dim w As Double = Width * dx / 2, h As Double = Height * dy / 2
                PutCoords(cx - w, cy - h, cx + w, cy + h)
            Else
                PutCoords(m_xMin - dx, m_yMin - dy, m_xMax + dx, m_yMax + dy)
            End If
        End Sub

        Public Sub Union(inEnvelope As IEnvelope) Implements IEnvelope.Union
            If inEnvelope Is Nothing OrElse inEnvelope.IsEmpty Then Return
            If IsEmpty Then
                PutCoords(inEnvelope.XMin, inEnvelope.YMin, inEnvelope.XMax, inEnvelope.YMax)
            Else
                PutCoords(Math.Min(m_xMin, inEnvelope.XMin), Math.Min(m_yMin, inEnvelope.YMin),
                          Math.Max(m_xMax, inEnvelope.XMax), Math.Max(m_yMax, inEnvelope.YMax))
            End If
        End Sub

        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Return CType(Clone(), IEnvelope)
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Double.IsNaN(m_xMin) OrElse Double.IsNaN(m_yMin) OrElse Double.IsNaN(m_xMax) OrElse Double.IsNaN(m_yMax)
            End Get
        End Property

        Public Overrides Sub SetEmpty()
            m_xMin = Double.NaN : m_yMin = Double.NaN : m_xMax = Double.NaN : m_yMax = Double.NaN
        End Sub

        Protected Overrides Function CreateCopy() As GeometryBase
            Dim copy As New Envelope()
            copy.m_xMin = m_xMin : copy.m_yMin = m_yMin : copy.m_xMax = m_xMax : copy.m_yMax = m_yMax
            Return copy
        End Function

        Protected Overrides Function Describe() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} {3}", m_xMin, m_yMin, m_xMax, m_yMax)
        End Function
    End Class

    ''' <summary>A geometry made of an ordered list of points.</summary>
    Public MustInherit Class PointCollectionBase
        Inherits GeometryBase
        Implements IPointCollection4

        Protected ReadOnly m_points As New List(Of IPoint)

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return m_points.Count
            End Get
        End Property

        Public ReadOnly Property Point(i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return m_points(i)
            End Get
        End Property

        Public Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            If before IsNot Nothing Then
                m_points.Insert(CInt(before), inPoint)
            ElseIf after IsNot Nothing Then
                m_points.Insert(CInt(after) + 1, inPoint)
            Else
                m_points.Add(inPoint)
            End If
        End Sub

        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Dim env As New Envelope()
                For Each p As IPoint In m_points
                    If Not p.IsEmpty Then env.Union(p.Envelope)
                Next
                env.SpatialReference = m_spatialReference
                Return env
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return m_points.Count = 0
            End Get
        End Property

        Public Overrides Sub SetEmpty()
            m_points.Clear()
        End Sub

        Protected Overrides Function CreateCopy() As GeometryBase
            Dim copy As PointCollectionBase = CType(Activator.CreateInstance(Me.GetType()), PointCollectionBase)
            For Each p As IPoint In m_points
                copy.m_points.Add(CType(CType(p, IClone).Clone(), IPoint))
            Next
            Return copy
        End Function

        Protected Overrides Function Describe() As String
            Dim parts As New List(Of String)
            For Each p As IPoint In m_points
                parts.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", p.X, p.Y))
            Next
            Return String.Join(",", parts)
        End Function
    End Class

    Public Class Multipoint
        Inherits PointCollectionBase
        Implements IMultipoint

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property
    End Class

    Public Class Polyline
        Inherits PointCollectionBase
        Implements IPolyline

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property
    End Class

    ''' <summary>A single ring; segments added are turned into their points.</summary>
    Public Class Polygon
        Inherits PointCollectionBase
        Implements IPolygon, ISegmentCollection

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        ''' <summary>Closes the ring: the last point repeats the first.</summary>
        Public Sub Close() Implements IPolygon.Close
            If m_points.Count = 0 Then Return
            Dim first As IPoint = m_points(0), last As IPoint = m_points(m_points.Count - 1)
            If first.X <> last.X OrElse first.Y <> last.Y Then
                Dim p As New Point()
                p.PutCoords(first.X, first.Y)
                m_points.Add(p)
            End If
        End Sub

        ''' <summary>
        ''' Only a CircularArc is accepted here, and any other segment throws. The arc is stored as
        ''' the points from Densify rather than as a true curve, and before and after are ignored,
        ''' so those points always go at the end. ArcObjects accepts any segment type through
        ''' AddSegment and keeps a circular arc as a curve segment.
        ''' </summary>
        Public Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            Dim arc As CircularArc = TryCast(inSegment, CircularArc)
            If arc Is Nothing Then Throw New NotSupportedException("Only circular arcs can be added as segments.")
            For Each p As IPoint In arc.Densify()
                m_points.Add(p)
            Next
        End Sub
    End Class

    ''' <summary>A full circle given by center and radius.</summary>
    Public Class CircularArc
        Inherits GeometryBase
        Implements ICircularArc, IConstructCircularArc

        Private Const Steps As Integer = 72
        Private m_center As IPoint
        Private m_radius As Double
        Private m_ccw As Boolean

        Public Sub ConstructCircle(centerPoint As IPoint, radius As Double, isCCW As Boolean) Implements IConstructCircularArc.ConstructCircle
            m_center = centerPoint
            m_radius = radius
            m_ccw = isCCW
            If centerPoint IsNot Nothing AndAlso m_spatialReference Is Nothing Then m_spatialReference = centerPoint.SpatialReference
        End Sub

        Public ReadOnly Property CenterPoint As IPoint Implements ICircularArc.CenterPoint
            Get
                Return m_center
            End Get
        End Property

        Public ReadOnly Property Radius As Double Implements ICircularArc.Radius
            Get
                Return m_radius
            End Get
        End Property

        ''' <summary>The circle as points, first point repeated at the end.</summary>
        Public Function Densify() As List(Of IPoint)
            Dim result As New List(Of IPoint)
            For i As Integer = 0 To Steps
                Dim angle As Double = 2 * Math.PI * i / Steps * If(m_ccw, 1, -1)
                Dim p As New Point()
                p.PutCoords(m_center.X + m_radius * Math.Cos(angle), m_center.Y + m_radius * Math.Sin(angle))
                result.Add(p)
            Next
            Return result
        End Function

        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Dim env As New Envelope()
                If Not IsEmpty Then env.PutCoords(m_center.X - m_radius, m_center.Y - m_radius, m_center.X + m_radius, m_center.Y + m_radius)
                env.SpatialReference = m_spatialReference
                Return env
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryCircularArc
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return m_center Is Nothing OrElse m_center.IsEmpty
            End Get
        End Property

        Public Overrides Sub SetEmpty()
            m_center = Nothing
            m_radius = 0
        End Sub

        Protected Overrides Function CreateCopy() As GeometryBase
            Dim copy As New CircularArc()
            copy.m_center = m_center : copy.m_radius = m_radius : copy.m_ccw = m_ccw
            Return copy
        End Function

        Protected Overrides Function Describe() As String
            Return If(IsEmpty, "", String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", m_center.X, m_center.Y, m_radius))
        End Function
    End Class

    Public Class GeometryEnvironment
        Implements IGeometryBridge2

        Public Sub AddPoints(pointCollection As IPointCollection4, ByRef newPoints As IPoint()) Implements IGeometryBridge2.AddPoints
            For Each p As IPoint In newPoints
                pointCollection.AddPoint(p)
            Next
        End Sub
    End Class

#End Region

End Namespace
