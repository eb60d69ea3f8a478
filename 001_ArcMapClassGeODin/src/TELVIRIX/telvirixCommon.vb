Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry

Namespace TELVIRIX
Module telvirixCommon

    ''' <summary>
    ''' Shows the given cursor in the application, the hourglass (2) when Nothing, and returns
    ''' the MouseCursor that holds it.
    ''' </summary>
    Public Function SetMouseCursor(ByVal aCursor As Object) As Object
        Dim aMouseCursor As IMouseCursor = New MouseCursor
        aMouseCursor.SetCursor(If(aCursor, 2))
        Return aMouseCursor
    End Function

    ''' <summary>
    ''' True when both references are Nothing or equal as IClone.IsEqual sees them.
    ''' </summary>
    Public Function CompareSpatialReferences(ByVal aSR1 As ISpatialReference, ByVal aSR2 As ISpatialReference) As Boolean
        If aSR1 Is Nothing OrElse aSR2 Is Nothing Then Return aSR1 Is aSR2
        Return CType(aSR1, IClone).IsEqual(CType(aSR2, IClone))
    End Function

    ''' <summary>
    ''' Returns a copy of a spatial reference or geometry (any IClone), Nothing for Nothing.
    ''' </summary>
    Public Function CloneMe(ByVal aObject As Object) As Object
        Return If(aObject Is Nothing, Nothing, CType(aObject, IClone).Clone)
    End Function

    Public Function UnknownCoordinateSystem() As ISpatialReference
        Return New UnknownCoordinateSystemClass
    End Function

    ''' <summary>
    ''' Releases a COM object at once; other objects are left to the garbage collector.
    ''' </summary>
    Public Sub Release(ByVal comObj As Object)
        If comObj IsNot Nothing AndAlso Marshal.IsComObject(comObj) Then Marshal.FinalReleaseComObject(comObj)
    End Sub

End Module
End Namespace
