' Property-grid editor that lets the user pick a file geodatabase in the ArcGIS catalog browse
' dialog and stores the chosen full path as the property's value. EditValue shows the dialog only
' when the grid supplies a context instance and the editor service. A cancelled dialog keeps the
' old value.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Public Class FgFileGDBEditor
    Inherits System.Drawing.Design.UITypeEditor

    Private service As System.Windows.Forms.Design.IWindowsFormsEditorService

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function EditValue( _
    ByVal context As System.ComponentModel.ITypeDescriptorContext, _
    ByVal provider As System.IServiceProvider, _
    ByVal value As Object) _
    As Object

        ' The editor service is used only to check that a property-grid host is present before
        ' opening the dialog.
        If (Not context Is Nothing AndAlso Not context.Instance Is Nothing AndAlso Not provider Is Nothing) Then
            ' Access the property browser's UI display service, which is used to display UI.
            service = CType(provider.GetService( _
            GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)),
            System.Windows.Forms.Design.IWindowsFormsEditorService)

            ' Display the UI editor.
            If (Not service Is Nothing) Then
                Dim selectedPath As String = Excute()
                ' Excute returns Nothing on cancel, so the earlier value stays in place.
                If selectedPath IsNot Nothing Then value = selectedPath
            End If
        End If
        Return value
    End Function


    Public Overrides Function GetEditStyle( _
    ByVal context As System.ComponentModel.ITypeDescriptorContext) _
    As System.Drawing.Design.UITypeEditorEditStyle

        ' Always modal, whatever the context, so the grid always offers a "..." button for this
        ' property.
        Return System.Drawing.Design.UITypeEditorEditStyle.Modal

    End Function

    ''' <summary>
    ''' Returns the full path of the chosen geodatabase, or Nothing when the dialog is cancelled,
    ''' because the function then reaches its end without a Return.
    ''' </summary>
    Function Excute() As String
        Dim pGxDialog As GxDialog = New GxDialog
        Dim pGxObjectFilter As IGxObjectFilter = New GxFilterFileGeodatabases
        Dim pEnumGxObject As IEnumGxObject = Nothing
        ' Passing True makes the file geodatabase filter the dialog's default filter.
        CType(pGxDialog, IGxObjectFilterCollection).AddFilter(pGxObjectFilter, True)
        pGxDialog.RememberLocation = True
        pGxDialog.AllowMultiSelect = False
        pGxDialog.Title = "GeODin - FileGDB"
        If pGxDialog.DoModalOpen(0, pEnumGxObject) Then
            ' Multi-select is off, so only the first object from the enumeration is used.
            Dim pGxObject As IGxObject = pEnumGxObject.Next
            ' Passing the path through FileInfo turns it into an absolute, normalized full path.
            Dim fInfo As IO.FileInfo = New IO.FileInfo(pGxObject.FullName)
            Dim fileGdbPath As String = fInfo.FullName
            Return fileGdbPath
        End If
    End Function

End Class
