' Stands in for ArcObjects' namespace ESRI.ArcGIS.Display, written from this project's calls:
' colors and simple symbols as plain values, the display interfaces a host implements, and the
' rubber band that tracks a rectangle with the mouse.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

#Region "Enums"

    ''' <summary>Raster operations; the values are those of GDI's R2_* codes.</summary>
    Public Enum esriRasterOpCode
        esriROPCopyPen = 13
        esriROPNotXOrPen = 10
        esriROPXOrPen = 7
    End Enum

    Public Enum esriScreenCache
        esriAllScreenCaches = -2
        esriNoScreenCache = -1
    End Enum

    <Flags>
    Public Enum esriScreenTransformationEnum
        esriTransformPosition = 1
        esriTransformSize = 2
        esriTransformToMap = 4
        esriTransformToDevice = 8
    End Enum

    Public Enum esriSimpleMarkerStyle
        esriSMSCircle = 0
        esriSMSSquare = 1
        esriSMSCross = 2
        esriSMSX = 3
        esriSMSDiamond = 4
    End Enum

#End Region

#Region "Colors"

    Public Interface IColor
        Property RGB As Integer
        Property Transparency As Byte
        Property NullColor As Boolean
    End Interface

    Public Interface IRgbColor
        Inherits IColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
    End Interface

    ''' <summary>A color of red, green and blue; RGB packs them as OLE does (red in the low byte).</summary>
    Public Class RgbColor
        Implements IRgbColor

        Private m_red As Integer
        Private m_green As Integer
        Private m_blue As Integer
        Private m_transparency As Byte = 255
        Private m_nullColor As Boolean

        Public Property Red As Integer Implements IRgbColor.Red
            Get
                Return m_red
            End Get
            Set(value As Integer)
                m_red = value And &HFF
            End Set
        End Property

        Public Property Green As Integer Implements IRgbColor.Green
            Get
                Return m_green
            End Get
            Set(value As Integer)
                m_green = value And &HFF
            End Set
        End Property

        Public Property Blue As Integer Implements IRgbColor.Blue
            Get
                Return m_blue
            End Get
            Set(value As Integer)
                m_blue = value And &HFF
            End Set
        End Property

        Public Property RGB As Integer Implements IColor.RGB
            Get
                Return m_red Or (m_green << 8) Or (m_blue << 16)
            End Get
            Set(value As Integer)
                m_red = value And &HFF
                m_green = (value >> 8) And &HFF
                m_blue = (value >> 16) And &HFF
            End Set
        End Property

        Public Property Transparency As Byte Implements IColor.Transparency
            Get
                Return m_transparency
            End Get
            Set(value As Byte)
                m_transparency = value
            End Set
        End Property

        Public Property NullColor As Boolean Implements IColor.NullColor
            Get
                Return m_nullColor
            End Get
            Set(value As Boolean)
                m_nullColor = value
            End Set
        End Property
    End Class

    Public Class RgbColorClass
        Inherits RgbColor
    End Class

#End Region

#Region "Symbols"

    Public Interface ISymbol
        Property ROP2 As esriRasterOpCode
    End Interface

    Public Interface ILineSymbol
        Property Color As IColor
        Property Width As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
    End Interface

    Public Interface IMarkerSymbol
        Property Color As IColor
        Property Size As Double
    End Interface

    Public Interface ISimpleMarkerSymbol
        Inherits IMarkerSymbol
        Property Style As esriSimpleMarkerStyle
    End Interface

    Public Interface IFillSymbol
        Property Color As IColor
        Property Outline As ILineSymbol
    End Interface

    Public Interface ISimpleFillSymbol
        Inherits IFillSymbol
    End Interface

    Public MustInherit Class SymbolBase
        Implements ISymbol

        Private m_rop2 As esriRasterOpCode = esriRasterOpCode.esriROPCopyPen

        Public Property ROP2 As esriRasterOpCode Implements ISymbol.ROP2
            Get
                Return m_rop2
            End Get
            Set(value As esriRasterOpCode)
                m_rop2 = value
            End Set
        End Property
    End Class

    Public Class SimpleLineSymbol
        Inherits SymbolBase
        Implements ISimpleLineSymbol

        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double = 1 Implements ILineSymbol.Width
    End Class

    Public Class SimpleMarkerSymbol
        Inherits SymbolBase
        Implements ISimpleMarkerSymbol

        Public Property Color As IColor Implements IMarkerSymbol.Color
        Public Property Size As Double = 8 Implements IMarkerSymbol.Size
        Public Property Style As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
    End Class

    Public Class SimpleFillSymbol
        Inherits SymbolBase
        Implements ISimpleFillSymbol

        Public Property Color As IColor Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol = New SimpleLineSymbol() Implements IFillSymbol.Outline
    End Class

#End Region

#Region "Display (implemented by the host)"

    Public Interface IDisplayTransformation
        ReadOnly Property DeviceFrame As tagRECT
        ReadOnly Property VisibleBounds As IEnvelope
        Property ReferenceScale As Double
        ReadOnly Property ScaleRatio As Double
        Function FromPoints(pointDistance As Double) As Double
        Function ToPoints(mapDistance As Double) As Double
        Function ToMapPoint(X As Integer, Y As Integer) As IPoint
        Sub TransformRect(mapRect As IEnvelope, ByRef deviceRect As tagRECT, transformFlags As Integer)
    End Interface

    Public Interface IDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
        ReadOnly Property hDC As Integer
        Sub StartDrawing(hDC As Integer, cacheID As Short)
        Sub FinishDrawing()
        Sub SetSymbol(sym As ISymbol)
        Sub DrawPoint(Geometry As IGeometry)
        Sub DrawMultipoint(Geometry As IGeometry)
        Sub DrawPolyline(Geometry As IGeometry)
        Sub DrawPolygon(Geometry As IGeometry)
    End Interface

    Public Interface IScreenDisplay
        Inherits IDisplay
        ReadOnly Property hWnd As Integer
        Sub Invalidate(rect As IEnvelope, [erase] As Boolean, cacheIndex As Short)
    End Interface

#End Region

#Region "Rubber band"

    Public Interface IRubberBand
        Function TrackNew(ScreenDisplay As IScreenDisplay, symbol As ISymbol) As IGeometry
    End Interface

    Public Interface IRubberBand2
        Inherits IRubberBand
    End Interface

    ''' <summary>Tracks a rectangle from where the mouse is pressed to where it is let go, on the
    ''' window of the screen display; gives the rectangle as a polygon in map units (empty for a
    ''' click).</summary>
    Public Class RubberRectangularPolygon
        Implements IRubberBand2

        ''' <summary>
        ''' The symbol argument is ignored and nothing is drawn while the mouse moves, unlike
        ''' ArcObjects, which draws the band with that symbol as it tracks. A window that is not a
        ''' WinForms control gives Nothing here.
        ''' </summary>
        Public Function TrackNew(ScreenDisplay As IScreenDisplay, symbol As ISymbol) As IGeometry Implements IRubberBand.TrackNew
            Dim window As Control = Control.FromHandle(New IntPtr(ScreenDisplay.hWnd))
            If window Is Nothing Then Return Nothing
            Dim start As System.Drawing.Point = window.PointToClient(Control.MousePosition)
            While Control.MouseButtons <> MouseButtons.None
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Dim finish As System.Drawing.Point = window.PointToClient(Control.MousePosition)
            Dim transformation As IDisplayTransformation = ScreenDisplay.DisplayTransformation
            Dim p1 As IPoint = transformation.ToMapPoint(start.X, start.Y)
            Dim p2 As IPoint = transformation.ToMapPoint(finish.X, finish.Y)
            Dim result As New Polygon()
            result.SpatialReference = p1.SpatialReference
            ' A click without a drag gives an empty polygon.
            If start = finish Then Return result
            For Each corner As Double() In {New Double() {p1.X, p1.Y}, New Double() {p2.X, p1.Y}, New Double() {p2.X, p2.Y}, New Double() {p1.X, p2.Y}}
                Dim p As New Point()
                p.PutCoords(corner(0), corner(1))
                result.AddPoint(p)
            Next
            result.Close()
            Return result
        End Function
    End Class

#End Region

End Namespace
