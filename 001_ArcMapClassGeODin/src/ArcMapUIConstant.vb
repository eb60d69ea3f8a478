' Declares a delegate that takes one object, plus two row-source contracts in the Data namespace.
' A row builds its geometry from a spatial reference, a default Z value and coordinate field
' names, and returns values by name. A collection counts and enumerates rows, holds a field name
' mapping, and builds workspace fields and a shape field.
Option Explicit On
Option Strict On

Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices

Public Delegate Sub GeODinCnn_Delegate(ByVal obj As Object)

Namespace Data
    Public Interface IXRow
        ''' <summary>
        ''' Because these parameters are ByRef, an implementation may replace the caller's spatial
        ''' reference or coordinate name dictionary.
        ''' </summary>
        Function Shape(ByRef SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference, ByVal DefaultZValue As Double, ByRef CoordinateFieldNames As Dictionary(Of Integer, String)) As ESRI.ArcGIS.Geometry.IGeometry
        Function Value(ByVal Name As String) As Object
    End Interface
    Public Interface IXRowCollection
        ReadOnly Property Count As Integer
        Function XRows() As IEnumerable(Of IXRow)

        Property FieldsMapping As Dictionary(Of String, String)
        Function FieldsForWorkspace(ByVal Workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByRef FieldMapping As Dictionary(Of String, String)) As ESRI.ArcGIS.Geodatabase.IFields2
        Function ShapeField(Optional ByRef SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing) As ESRI.ArcGIS.Geodatabase.IField
    End Interface

End Namespace
