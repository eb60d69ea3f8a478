' Shows and edits a spatial reference in a property grid whose selected object implements
' ICPropertySet. The converter turns the reference into grid text: the reference's name, or
' "<Default SpatialReference>" while the owner's HasSpatialReference flag is False. The editor
' opens the ArcGIS spatial reference dialog on a clone of the current value. When the dialog
' returns a reference, the editor takes it as the new value and sets HasSpatialReference to True,
' so from then on the converter shows the real name instead of the placeholder.
Imports System.ComponentModel
Imports ArcMapClassGeODin.TELVIRIX.CPropertyUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Drawing.Design

Public Class FgSpatialReferenceConverter
    Inherits TypeConverter

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reports ISpatialReference as a supported target type; any other target type is left to the
    ''' base TypeConverter check.
    ''' </summary>
    Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
        If (destinationType Is GetType(ISpatialReference)) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    '  Der Wert, der im Eigenschaftsseichstextfeld (Grid) angezeigt wird
    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As Type) As Object
        If (destinationType Is GetType(System.String) AndAlso TypeOf value Is ISpatialReference) Then

            Dim pSpatRef As ISpatialReference = CType(value, ISpatialReference)

            ' With no owning instance there is no HasSpatialReference flag to consult, so the name
            ' is shown directly.
            If (Not context Is Nothing AndAlso Not context.Instance Is Nothing) Then
                ' Casts the grid's selected object to ICPropertySet, so this converter only works
                ' on properties of objects that implement that interface.
                If CType(context.Instance, ICPropertySet).HasSpatialReference Then
                    Return pSpatRef.Name
                Else
                    Return "<Default SpatialReference>"
                End If
            Else
                Return pSpatRef.Name
            End If
        End If

        ' Every other value/target pair is left to the base TypeConverter.
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

End Class 'FGSpatialRerefrenceConverter

Public Class FgSpatialReferenceEditor
    Inherits UITypeEditor

    Private mService As System.Windows.Forms.Design.IWindowsFormsEditorService


    Public Sub New()
    End Sub

    ''' <summary>
    ''' Expects value to be a spatial reference that also implements IClone. Returns the dialog's
    ''' reference when the user accepts, otherwise the unchanged input, because base
    ''' UITypeEditor.EditValue hands back the value it is given.
    ''' </summary>
    Public Overrides Overloads Function EditValue(context As ITypeDescriptorContext, provider As System.IServiceProvider, value As Object) As Object
        If (Not context Is Nothing AndAlso Not context.Instance Is Nothing AndAlso Not provider Is Nothing) Then
            ' Access the property browser's UI display service, which is used to display UI.
            mService = CType(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)
            ' Display the UI editor.
            If (Not mService Is Nothing) Then
                Dim myPsCP As ICPropertySet
                myPsCP = CType(context.Instance, ICPropertySet)

                Dim pSpatRefDialog As ISpatialReferenceDialog2 = New SpatialReferenceDialog()
                Dim newSpatRef As ISpatialReference

                Dim pSpatRef As ISpatialReference = CType(value, ISpatialReference)
                ' The dialog edits a clone, so edits made before a cancel never reach the object
                ' still held by the property.
                Dim pClone As IClone = pSpatRef
                newSpatRef = pSpatRefDialog.DoModalEdit(pClone.Clone(), True, True, True, False, False, False, False, 0)

                ' Save changes after SpatialRefrenceDialog
                If (Not newSpatRef Is Nothing) Then
                    value = newSpatRef
                    ' Flipping the owner's flag switches the converter's display from the
                    ' placeholder to the reference name.
                    myPsCP.HasSpatialReference = True
                End If
            End If
        End If
        Return MyBase.EditValue(context, provider, value)

    End Function

    ''' <summary>
    ''' Modal style makes the grid show a "..." button; without a context instance the base style
    ''' applies and no button is shown.
    ''' </summary>
    Public Overrides Overloads Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
        If (Not context Is Nothing AndAlso Not context.Instance Is Nothing) Then
            Return UITypeEditorEditStyle.Modal
        End If
        Return MyBase.GetEditStyle(context)
    End Function
End Class 'FGSpatialRerefrenceEditor
