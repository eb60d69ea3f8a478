' Stands in for ArcObjects' namespace ESRI.ArcGIS.CatalogUI, written from this project's calls:
' the catalog dialog (open a file or a geodatabase folder, or save under a name) asking its
' object filters, and the spatial reference dialog.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.CatalogUI

    Public Interface IGxDialog
        Property AllowMultiSelect As Boolean
        Property RememberLocation As Boolean
        Property Title As String
        Property ObjectFilter As IGxObjectFilter
        ReadOnly Property InternalCatalog As IGxCatalog
        ReadOnly Property FinalLocation As IGxObject
        Property Name As String
        Property StartingLocation As Object
        Function DoModalOpen(parentWindow As Integer, ByRef Selection As IEnumGxObject) As Boolean
        Function DoModalSave(parentWindow As Integer) As Boolean
    End Interface

    ''' <summary>Opens files or folders through the WinForms dialogs. The object filters decide:
    ''' a choice that no filter can choose is refused with a message and the dialog shows again.</summary>
    <Runtime.InteropServices.ComVisible(True), Runtime.InteropServices.Guid("EAB9CE2A-E777-11D1-AEE7-080009EC734B")>
    Public Class GxDialog
        Implements IGxDialog, IGxObjectFilterCollection

        Private Shared s_lastLocation As String
        Private ReadOnly m_catalog As New GxCatalog()
        Private ReadOnly m_filters As New List(Of IGxObjectFilter)
        Private m_finalLocation As IGxObject

        Public Property AllowMultiSelect As Boolean Implements IGxDialog.AllowMultiSelect
        Public Property RememberLocation As Boolean Implements IGxDialog.RememberLocation
        Public Property Title As String = "" Implements IGxDialog.Title
        Public Property Name As String = "" Implements IGxDialog.Name
        Public Property StartingLocation As Object Implements IGxDialog.StartingLocation

        Public Property ObjectFilter As IGxObjectFilter Implements IGxDialog.ObjectFilter
            Get
                Return If(m_filters.Count = 0, Nothing, m_filters(0))
            End Get
            Set(value As IGxObjectFilter)
                m_filters.Clear()
                If value IsNot Nothing Then m_filters.Add(value)
            End Set
        End Property

        Public ReadOnly Property InternalCatalog As IGxCatalog Implements IGxDialog.InternalCatalog
            Get
                Return m_catalog
            End Get
        End Property

        Public ReadOnly Property FinalLocation As IGxObject Implements IGxDialog.FinalLocation
            Get
                Return m_finalLocation
            End Get
        End Property

        Public Sub AddFilter(filter As IGxObjectFilter, defaultFilter As Boolean) Implements IGxObjectFilterCollection.AddFilter
            If defaultFilter Then m_filters.Insert(0, filter) Else m_filters.Add(filter)
        End Sub

        Public Sub RemoveAllFilters() Implements IGxObjectFilterCollection.RemoveAllFilters
            m_filters.Clear()
        End Sub

        Private Function StartLocation() As String
            If StartingLocation IsNot Nothing Then Return CStr(StartingLocation)
            Return If(RememberLocation, s_lastLocation, Nothing)
        End Function

        Private Function CanChoose(item As IGxObject) As Boolean
            If m_filters.Count = 0 Then Return True
            For Each filter As IGxObjectFilter In m_filters
                Dim result As esriDoubleClickResult = esriDoubleClickResult.esriDCRDefault
                If filter.CanChooseObject(item, result) Then Return True
            Next
            Return False
        End Function

        Private Function ChoosesFolders() As Boolean
            If m_filters.Count = 0 Then Return False
            For Each filter As IGxObjectFilter In m_filters
                If Not TypeOf filter Is GxFilterFileGeodatabases Then Return False
            Next
            Return True
        End Function

        Private Function FileDialogFilter() As String
            Dim catalogFilter As GxFileFilter = CType(m_catalog.FileFilter, GxFileFilter)
            Dim parts As New List(Of String)
            For i As Integer = 0 To catalogFilter.FileTypeCount - 1
                Dim fileType As String() = catalogFilter.FileType(i)
                parts.Add(String.Format("{0} (*.{1})|*.{1}", fileType(1), fileType(0)))
            Next
            parts.Add("*.*|*.*")
            Return String.Join("|", parts)
        End Function

        ''' <summary>
        ''' The parentWindow handle is ignored, so the WinForms dialogs open without that window as
        ''' owner, unlike ArcObjects, which shows the dialog over the window whose handle is passed.
        ''' </summary>
        Public Function DoModalOpen(parentWindow As Integer, ByRef Selection As IEnumGxObject) As Boolean Implements IGxDialog.DoModalOpen
            Do
                Dim chosen As New EnumGxObject()
                Dim items As New List(Of IGxObject)
                ' This stub picks either a folder browser or a file dialog, so one dialog cannot
                ' show files and folders together, unlike the ArcObjects GxDialog, which browses
                ' both in a single catalog view.
                If ChoosesFolders() Then
                    Using dialog As New FolderBrowserDialog()
                        dialog.Description = Title
                        dialog.SelectedPath = StartLocation()
                        If dialog.ShowDialog() <> DialogResult.OK Then Return False
                        items.Add(New GxFolder(dialog.SelectedPath))
                        s_lastLocation = IO.Path.GetDirectoryName(dialog.SelectedPath)
                    End Using
                Else
                    Using dialog As New OpenFileDialog()
                        dialog.Title = Title
                        dialog.Multiselect = AllowMultiSelect
                        dialog.Filter = FileDialogFilter()
                        dialog.InitialDirectory = StartLocation()
                        If dialog.ShowDialog() <> DialogResult.OK Then Return False
                        For Each path As String In dialog.FileNames
                            Dim file As GxFile = If(path.EndsWith(".lyr", StringComparison.OrdinalIgnoreCase), New GxLayer(), New GxFile())
                            file.Path = path
                            items.Add(file)
                        Next
                        s_lastLocation = IO.Path.GetDirectoryName(dialog.FileName)
                    End Using
                End If
                ' The filters are only asked CanChooseObject once the user has picked, and
                ' CanDisplayObject is never called, unlike ArcObjects, which uses the filters to
                ' decide what the dialog lists.
                If items.TrueForAll(AddressOf CanChoose) Then
                    items.ForEach(AddressOf chosen.Add)
                    Selection = chosen
                    Return True
                End If
                MessageBox.Show("The chosen item cannot be opened here.", Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Loop
        End Function

        ''' <summary>
        ''' As in DoModalOpen, the parentWindow handle is ignored, and no filter's CanSaveObject is
        ''' asked before the name is accepted, unlike ArcObjects, which checks the chosen location
        ''' and name against the object filter.
        ''' </summary>
        Public Function DoModalSave(parentWindow As Integer) As Boolean Implements IGxDialog.DoModalSave
            Using dialog As New SaveFileDialog()
                dialog.Title = Title
                dialog.FileName = Name
                dialog.Filter = FileDialogFilter()
                dialog.OverwritePrompt = False
                dialog.InitialDirectory = StartLocation()
                If dialog.ShowDialog() <> DialogResult.OK Then Return False
                Dim folder As String = IO.Path.GetDirectoryName(dialog.FileName)
                m_finalLocation = New GxFolder(folder)
                Name = IO.Path.GetFileName(dialog.FileName)
                s_lastLocation = folder
                Return True
            End Using
        End Function
    End Class

    Public Interface ISpatialReferenceDialog2
        Function DoModalEdit(spatialReference As ISpatialReference, isNew As Boolean, allowXY As Boolean, allowZ As Boolean, allowM As Boolean, showXYTolerance As Boolean, showZTolerance As Boolean, showMTolerance As Boolean, hWnd As Integer) As ISpatialReference
    End Interface

    ''' <summary>Edits the name and factory code of a copy of a spatial reference; gives the copy
    ''' on OK and Nothing on Cancel.</summary>
    Public Class SpatialReferenceDialog
        Implements ISpatialReferenceDialog2

        ''' <summary>
        ''' Only the name and factory code can be edited here, and every allow, show-tolerance and
        ''' hWnd argument is ignored, unlike the ArcObjects dialog, which edits the whole coordinate
        ''' system and follows those flags.
        ''' </summary>
        Public Function DoModalEdit(spatialReference As ISpatialReference, isNew As Boolean, allowXY As Boolean, allowZ As Boolean, allowM As Boolean, showXYTolerance As Boolean, showZTolerance As Boolean, showMTolerance As Boolean, hWnd As Integer) As ISpatialReference Implements ISpatialReferenceDialog2.DoModalEdit
            Dim edited As Geometry.SpatialReference = TryCast(spatialReference, Geometry.SpatialReference)
            If edited Is Nothing Then edited = New UnknownCoordinateSystem()
            edited = CType(edited.Clone(), Geometry.SpatialReference)
            Using form As New Form(), nameBox As New TextBox(), codeBox As New NumericUpDown(), ok As New Button(), cancel As New Button()
                form.Text = "Spatial Reference Properties"
                form.FormBorderStyle = FormBorderStyle.FixedDialog
                form.ClientSize = New System.Drawing.Size(320, 110)
                nameBox.SetBounds(10, 10, 300, 22)
                nameBox.Text = edited.Name
                codeBox.SetBounds(10, 40, 120, 22)
                codeBox.Maximum = Integer.MaxValue
                codeBox.Value = edited.FactoryCode
                ok.Text = "OK" : ok.DialogResult = DialogResult.OK : ok.SetBounds(150, 75, 75, 25)
                cancel.Text = "Cancel" : cancel.DialogResult = DialogResult.Cancel : cancel.SetBounds(235, 75, 75, 25)
                form.Controls.AddRange(New Control() {nameBox, codeBox, ok, cancel})
                form.AcceptButton = ok
                form.CancelButton = cancel
                If form.ShowDialog() <> DialogResult.OK Then Return Nothing
                edited.Name = nameBox.Text
                edited.FactoryCode = CInt(codeBox.Value)
            End Using
            Return edited
        End Function
    End Class

End Namespace
