' Turns a GeoJSON row collection into geodatabase field definitions for a given workspace. The
' factory overrides make the base class store GeoJSONXRow objects in GJRowList, which XColumns and
' XRows cast back. FieldsForWorkspace validates the merged columns and maps validated names to
' original names in FieldsMapping. ShapeField builds the separate geometry field.
Imports ArcMapClassGeODin.TELVIRIX
Imports Drametix.GeODinXtn.Data
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace Data

    Public Class GeoJSONXRowCollection
        Inherits GeoJSONRowCollection
        Implements IXRowCollection

#Region "Constructors"
        Sub New(Value As String, GeometryType As GeoJSONGeometryType)
            MyBase.New(Value, GeometryType)
        End Sub

        Sub New(ByRef value As GeoJSONData, GeometryType As GeoJSONGeometryType)
            MyBase.New(value, GeometryType)
        End Sub

#End Region

#Region "Properties & Methods"
        Public Overloads ReadOnly Property Count As Integer Implements IXRowCollection.Count
            Get
                Return MyBase.Count
            End Get
        End Property

        ''' <summary>
        ''' Both overrides make the base collection create GeoJSONXRow instances, and the DirectCast
        ''' calls in XColumns and XRows depend on this.
        ''' </summary>
        Protected Overrides Function CreateIRow(geometry As Drametix.GeODinXtn.GeoJSON.Geometry.IGeometryObject, Optional properties As Dictionary(Of String, Object) = Nothing, Optional id As String = Nothing) As Drametix.GeODinXtn.Data.IRow
            CreateIRow = New GeoJSONXRow(geometry, properties, id)
        End Function

        Protected Overrides Function CreateIRow(geometry As Drametix.GeODinXtn.GeoJSON.Geometry.IGeometryObject, properties As Object, Optional id As String = Nothing) As Drametix.GeODinXtn.Data.IRow
            CreateIRow = New GeoJSONXRow(geometry, properties, id)
        End Function

        Public Function XColumns() As List(Of XColumn)
            ' Columns from all rows are grouped by name and type, and each group keeps its largest
            ' length: Depth/Double with lengths 8 and 12 in two rows gives one column of length
            ' 12, while the same name with another type stays a separate column.
            XColumns = GJRowList.SelectMany(Function(R) DirectCast(R, GeoJSONXRow).Columns).GroupBy(Function(C) New With {Key C.Name, Key C.Type},
                                                                                          Function(C) C,
                                                                                          Function(e, cgrp) New With {e.Name, e.Type, .CGrp = cgrp}).Select(
                Function(e) New XColumn(e.Name, e.Type, e.CGrp.Max(Function(V) V.Length))).ToList
            For Each C In XColumns
            Next
        End Function

        ''' <summary>
        ''' Table field name mapping from GeoJSON Column to IField.
        ''' </summary>
        Public Property FieldsMapping As New Dictionary(Of String, String) Implements IXRowCollection.FieldsMapping

        Public Function FieldsForWorkspace(Workspace As IWorkspace, ByRef FieldMapping As Dictionary(Of String, String)) As IFields2 Implements IXRowCollection.FieldsForWorkspace
            ' The map is cleared first so that a second call does not fail on duplicate keys when
            ' it is filled again.
            FieldsMapping.Clear()
            Dim newFields As IFieldsEdit = New Fields
            For Each XColumn In XColumns()
                newFields.AddField(XColumn.Field)
            Next

            Dim pError As IEnumFieldError = Nothing
            Dim pFields As IFields = Nothing

            Dim fieldChecker As IFieldChecker = New FieldChecker
            fieldChecker.ValidateWorkspace = Workspace
            ' The checker tests the proposed fields against the workspace's rules. It fills pError
            ' with any problems and pFields with a corrected set, whose names can differ from the
            ' originals.
            fieldChecker.Validate(newFields, pError, pFields)

            ' Errors are only written to the console, and the method goes on with the corrected
            ' fields.
            If Not pError Is Nothing Then
                pError.Reset()
                Dim pFError As IFieldError = pError.Next
                Do Until pFError Is Nothing
                    Dim pField As IField = newFields.Field(pFError.FieldIndex)
                    Console.WriteLine("Field '{0}': Error '{1}'", pField.Name, pFError.FieldError)
                    pFError = pError.Next
                Loop
            End If

            ' This assumes the corrected set keeps the count and order of newFields, so index i
            ' pairs each corrected name with its original column name.
            For i = 0 To newFields.FieldCount - 1
                FieldsMapping.Add(pFields.Field(i).Name, newFields.Field(i).Name)
            Next

            FieldMapping = FieldsMapping
            Return pFields
        End Function

        Public Function ShapeField(Optional ByRef SpatialReference As ISpatialReference = Nothing) As IField Implements IXRowCollection.ShapeField

            ' Through ByRef, the caller gets back either the CloneMe result for its reference or,
            ' when none was passed, the unknown coordinate system used for the field.
            If Not SpatialReference Is Nothing Then
                SpatialReference = TELVIRIX.telvirixCommon.CloneMe(SpatialReference)
            Else
                SpatialReference = TELVIRIX.telvirixCommon.UnknownCoordinateSystem()
            End If

            Dim geometryDef As IGeometryDefEdit = New GeometryDef
            With geometryDef
                ' Only point geometry is handled, and any other GeometryType throws
                ' NotSupportedException before a field is built.
                Select Case GeometryType
                    Case GeoJSONGeometryType.Point
                        .GeometryType_2 = esriGeometryType.esriGeometryPoint

                    Case Else
                        Throw New NotSupportedException(String.Format("{0} type is not currently supported.", GeometryType.ToString))
                End Select

                ' === Set GeometryDef Options
                .HasZ_2 = True
                .SpatialReference_2 = SpatialReference
                .GridCount_2 = 1
                .GridSize_2(0) = 1000
            End With


            Dim field As IFieldEdit = New Field
            With field
                .Name_2 = "SHAPE"
                .Type_2 = esriFieldType.esriFieldTypeGeometry
                .GeometryDef_2 = geometryDef
            End With

            ShapeField = field
        End Function

        ''' <summary>
        ''' Yields each stored row lazily as IXRow, relying on the row factories above.
        ''' </summary>
        Public Iterator Function XRows() As IEnumerable(Of IXRow) Implements IXRowCollection.XRows
            For Each R In GJRowList
                Yield DirectCast(R, IXRow)
            Next
        End Function
#End Region

    End Class

End Namespace
