''' <summary>
''' Modal property-grid editor that lets the user pick a GeODin INI file in an ArcGIS catalog dialog
''' and returns the folder that holds it. EditValue needs a context with an instance and a provider,
''' and it gets the Windows Forms editor service. Only when that service exists does it call
''' Execute, which replaces the value by reference. A cancelled dialog leaves the value unchanged.
''' </summary>
Public Class OcGeODinRootEditor
  Inherits Drawing.Design.UITypeEditor

  Private service As Windows.Forms.Design.IWindowsFormsEditorService

  Public Overloads Overrides Function EditValue(ByVal context As ComponentModel.ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
    If context IsNot Nothing AndAlso context.Instance IsNot Nothing AndAlso provider IsNot Nothing Then
      service = CType(provider.GetService(GetType(Windows.Forms.Design.IWindowsFormsEditorService)), Windows.Forms.Design.IWindowsFormsEditorService)
      Dim lDiag As ESRI.ArcGIS.CatalogUI.GxDialog = New ESRI.ArcGIS.CatalogUI.GxDialog
      If service IsNot Nothing Then Execute(value)
    End If
    Return value
  End Function

  Public Overloads Overrides Function GetEditStyle(context As ComponentModel.ITypeDescriptorContext) As Drawing.Design.UITypeEditorEditStyle
    Dim lResult As Drawing.Design.UITypeEditorEditStyle
    lResult = Drawing.Design.UITypeEditorEditStyle.Modal
    Return lResult
  End Function

  Public Sub Execute(ByRef value As Object)
    Dim lDiag As New ESRI.ArcGIS.CatalogUI.GxDialog
    Dim lRoot As String
    Dim lFilter As ESRI.ArcGIS.Catalog.IGxObjectFilter = New GxFilterFileGeODinINI
    Dim lEnumItems As ESRI.ArcGIS.Catalog.IEnumGxObject = Nothing
    Dim lGxObjectINI As ESRI.ArcGIS.Catalog.IGxObject
    Dim lFileFilter As ESRI.ArcGIS.Catalog.IGxFileFilter
    lFileFilter = lDiag.InternalCatalog.FileFilter
    ' Any INI file type that is already registered is removed and lIdx reset, so the type is
    ' always added again below with this filter's name and icon.
    Dim lIdx As Integer = lFileFilter.FindFileType("INI")
    If lIdx <> -1 Then
      lFileFilter.DeleteFileType(lIdx)
      lIdx = -1
    End If
    If lIdx < 0 Then
      ' AddFileType takes an image path, so the icon resource is written to a fixed file name in
      ' the temp folder and overwritten on each run.
      Dim lFile = IO.Path.Combine(IO.Path.GetTempPath(), "GxFilterFileGeODinINI.bmp")
      Using lBmp As Drawing.Bitmap = My.Resources.cmdComToolLayout_16
        lBmp.Save(lFile)
      End Using
      lFileFilter.AddFileType("ini", lFilter.Name, lFile)
    End If
    lDiag.ObjectFilter = lFilter
    lDiag.RememberLocation = True
    lDiag.AllowMultiSelect = False
    lDiag.Title = "GeODin-Konfigurationsdatei"

    If lDiag.DoModalOpen(0, lEnumItems) Then
      Dim lFI As IO.FileInfo
      lGxObjectINI = lEnumItems.Next
      lFI = New IO.FileInfo((lGxObjectINI.FullName))
      ' Multi-select is off, so only the first selected item is read, and the value becomes its
      ' parent directory.
      lRoot = My.Computer.FileSystem.GetParentPath(lFI.FullName)
      value = lRoot
    End If
  End Sub

End Class
