' Contract for an object edited in a property UI: a tag, title, help keyword and change flag, a
' settable spatial reference, and Refresh and Apply.
Imports ESRI.ArcGIS.Geometry

Namespace TELVIRIX.CPropertyUI
    Public Interface ICPropertySet
        ReadOnly Property ObjTag As Object
        ReadOnly Property ObjTitle As String
        ReadOnly Property HlpKeyword As String
        ReadOnly Property IsChanged As Boolean
        Property SpatialReference As ISpatialReference
        Property HasSpatialReference As Boolean

        Sub Refresh()
        Sub Apply()
        ''' <summary>
        ''' The signature matches the PropertyGrid.PropertyValueChanged event, so an implementation
        ''' can be attached as its handler.
        ''' </summary>
        Sub OnPropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs)
    End Interface
End Namespace
