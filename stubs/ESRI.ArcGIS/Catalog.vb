' Stands in for ArcObjects' namespace ESRI.ArcGIS.Catalog, written from this project's calls:
' catalog objects for files, folders and layer files, the file-type list of a catalog, and the
' object filters a dialog asks what to show and what may be chosen.
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.Catalog

    Public Enum esriDoubleClickResult
        esriDCRDefault = 0
        esriDCRChooseAndDismiss = 1
        esriDCRShowChildren = 2
    End Enum

#Region "Catalog objects"

    Public Interface IGxObject
        ReadOnly Property Name As String
        ReadOnly Property FullName As String
    End Interface

    Public Interface IGxFile
        Property Path As String
    End Interface

    Public Interface IGxLayer
        Property Layer As ILayer
    End Interface

    Public Interface IEnumGxObject
        Function [Next]() As IGxObject
        Sub Reset()
    End Interface

    ''' <summary>A file on disk.</summary>
    Public Class GxFile
        Implements IGxObject, IGxFile

        Private m_path As String = ""

        Public Property Path As String Implements IGxFile.Path
            Get
                Return m_path
            End Get
            Set(value As String)
                m_path = value
            End Set
        End Property

        Public ReadOnly Property Name As String Implements IGxObject.Name
            Get
                Return IO.Path.GetFileName(m_path)
            End Get
        End Property

        Public ReadOnly Property FullName As String Implements IGxObject.FullName
            Get
                Return m_path
            End Get
        End Property
    End Class

    ''' <summary>A folder on disk (a file geodatabase is a folder too).</summary>
    Public Class GxFolder
        Implements IGxObject

        Private ReadOnly m_path As String

        ''' <summary>
        ''' This constructor takes the path and the class does not implement IGxFile, unlike
        ''' ArcObjects, where a GxFolder is created with no arguments and is given its path through
        ''' IGxFile.Path.
        ''' </summary>
        Public Sub New(path As String)
            m_path = path
        End Sub

        Public ReadOnly Property Name As String Implements IGxObject.Name
            Get
                Return IO.Path.GetFileName(m_path.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
            End Get
        End Property

        Public ReadOnly Property FullName As String Implements IGxObject.FullName
            Get
                Return m_path
            End Get
        End Property
    End Class

    ''' <summary>A layer file: the layer is read from the file when first asked for.</summary>
    Public Class GxLayer
        Inherits GxFile
        Implements IGxLayer

        Private m_layer As ILayer

        Public Property Layer As ILayer Implements IGxLayer.Layer
            Get
                If m_layer Is Nothing AndAlso Not String.IsNullOrEmpty(Path) Then
                    Dim file As New LayerFile()
                    If file.IsLayerFile(Path) Then
                        file.Open(Path)
                        m_layer = file.Layer
                    End If
                End If
                Return m_layer
            End Get
            Set(value As ILayer)
                m_layer = value
            End Set
        End Property
    End Class

    Public Class EnumGxObject
        Implements IEnumGxObject

        Private ReadOnly m_items As New List(Of IGxObject)
        Private m_position As Integer

        Public Sub Add(item As IGxObject)
            m_items.Add(item)
        End Sub

        Public Function [Next]() As IGxObject Implements IEnumGxObject.Next
            If m_position >= m_items.Count Then Return Nothing
            m_position += 1
            Return m_items(m_position - 1)
        End Function

        Public Sub Reset() Implements IEnumGxObject.Reset
            m_position = 0
        End Sub
    End Class

#End Region

#Region "Catalog and file types"

    Public Interface IGxFileFilter
        ReadOnly Property FileTypeCount As Integer
        Sub AddFileType(extension As String, description As String, imagePath As String)
        Function FindFileType(extension As String) As Integer
        Sub DeleteFileType(index As Integer)
    End Interface

    Public Interface IGxCatalog
        ReadOnly Property FileFilter As IGxFileFilter
    End Interface

    ''' <summary>The file types a catalog shows, by extension (without case).</summary>
    Public Class GxFileFilter
        Implements IGxFileFilter

        Private ReadOnly m_types As New List(Of String())

        Public ReadOnly Property FileTypeCount As Integer Implements IGxFileFilter.FileTypeCount
            Get
                Return m_types.Count
            End Get
        End Property

        ''' <summary>Extension, description and image path of the file type at index.</summary>
        Public ReadOnly Property FileType(index As Integer) As String()
            Get
                Return CType(m_types(index).Clone(), String())
            End Get
        End Property

        Public Sub AddFileType(extension As String, description As String, imagePath As String) Implements IGxFileFilter.AddFileType
            m_types.Add({extension, description, imagePath})
        End Sub

        Public Function FindFileType(extension As String) As Integer Implements IGxFileFilter.FindFileType
            Return m_types.FindIndex(Function(t) String.Equals(t(0), extension, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub DeleteFileType(index As Integer) Implements IGxFileFilter.DeleteFileType
            m_types.RemoveAt(index)
        End Sub
    End Class

    Public Class GxCatalog
        Implements IGxCatalog

        Private ReadOnly m_fileFilter As New GxFileFilter()

        Public ReadOnly Property FileFilter As IGxFileFilter Implements IGxCatalog.FileFilter
            Get
                Return m_fileFilter
            End Get
        End Property
    End Class

#End Region

#Region "Object filters"

    Public Interface IGxObjectFilter
        ReadOnly Property Name As String
        ReadOnly Property Description As String
        Function CanChooseObject([object] As IGxObject, ByRef result As esriDoubleClickResult) As Boolean
        Function CanDisplayObject([object] As IGxObject) As Boolean
        Function CanSaveObject(Location As IGxObject, newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean
    End Interface

    Public Interface IGxObjectFilterCollection
        Sub AddFilter(filter As IGxObjectFilter, defaultFilter As Boolean)
        Sub RemoveAllFilters()
    End Interface

    ''' <summary>Shows folders (so that a dialog can browse); chooses nothing.</summary>
    <Runtime.InteropServices.ComVisible(True), Runtime.InteropServices.Guid("52F78821-299B-11D3-9F5B-00C04F6BC69E")>
    Public Class GxFilterBasicTypes
        Implements IGxObjectFilter

        Public ReadOnly Property Name As String Implements IGxObjectFilter.Name
            Get
                Return "Basic Types"
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IGxObjectFilter.Description
            Get
                Return "Folders"
            End Get
        End Property

        Public Function CanChooseObject([object] As IGxObject, ByRef result As esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
            Return False
        End Function

        Public Function CanDisplayObject([object] As IGxObject) As Boolean Implements IGxObjectFilter.CanDisplayObject
            Return TypeOf [object] Is GxFolder
        End Function

        Public Function CanSaveObject(Location As IGxObject, newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements IGxObjectFilter.CanSaveObject
            Return False
        End Function
    End Class

    ''' <summary>Shows folders and chooses file geodatabases (folders named *.gdb).</summary>
    <Runtime.InteropServices.ComVisible(True), Runtime.InteropServices.Guid("2A76401E-E2FB-4732-A7F1-AC8216383315")>
    Public Class GxFilterFileGeodatabases
        Implements IGxObjectFilter

        Public ReadOnly Property Name As String Implements IGxObjectFilter.Name
            Get
                Return "File Geodatabases"
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IGxObjectFilter.Description
            Get
                Return "File Geodatabases (*.gdb)"
            End Get
        End Property

        Public Function CanChooseObject([object] As IGxObject, ByRef result As esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
            Return TypeOf [object] Is GxFolder AndAlso [object].Name.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function CanDisplayObject([object] As IGxObject) As Boolean Implements IGxObjectFilter.CanDisplayObject
            Return TypeOf [object] Is GxFolder
        End Function

        Public Function CanSaveObject(Location As IGxObject, newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements IGxObjectFilter.CanSaveObject
            objectAlreadyExists = IO.Directory.Exists(IO.Path.Combine(Location.FullName, newObjectName))
            Return newObjectName.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

#End Region

End Namespace
