' Hides catalog dialog entries so that only .glo layout files can be picked, while a basic types
' filter still decides what else is shown. The dialog asks CanDisplayObject about each entry and
' CanChooseObject about the selection. Both methods test the extension of the object's Name, and
' Option Compare Text makes string comparisons case-insensitive here.
Option Compare Text
Imports ESRI.ArcGIS.Catalog
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.VisualBasic


Public Class GxFilterFileGeODinLayouts
    Implements IGxObjectFilter
    ''' <summary>
    ''' Created once in the constructor and asked first on every display check.
    ''' </summary>
    Private mBasicFilter As IGxObjectFilter

    Public Sub New()
        mBasicFilter = New GxFilterBasicTypes
    End Sub

    ''' <summary>
    ''' Only IGxFile objects can be chosen, and only by extension: "Boring1.GLO" gives ".GLO", which
    ''' lowers to ".glo" and is accepted. The result argument is never set.
    ''' </summary>
    Public Function CanChooseObject(ByVal [object] As IGxObject, ByRef result As esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
        Dim bOK As Boolean = False

        If TypeOf [object] Is IGxFile Then
            Dim fi As New System.IO.FileInfo([object].Name)
            bOK = fi.Extension.ToLower() = ".glo"

        End If

        Return bOK
    End Function

    Public Function CanDisplayObject(ByVal [object] As IGxObject) As Boolean Implements IGxObjectFilter.CanDisplayObject
        Dim bOK As Boolean = False

        Try
            ' Whatever the basic filter shows stays visible, and .glo files are added on top. Any
            ' exception is shown in a message box and the entry is hidden.
            If mBasicFilter.CanDisplayObject([object]) = True Then
                bOK = True
            Else
                If TypeOf [object] Is IGxFile Then
                    Dim fi As New System.IO.FileInfo([object].Name)
                    bOK = fi.Extension.ToLower() = ".glo"
                End If
            End If

        Catch ex As Exception
            MsgBox("IGxObjectFilter_CanDisplayObject - " & Err.Description)
        End Try

        Return bOK
    End Function

    Public Function CanSaveObject(ByVal Location As IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements IGxObjectFilter.CanSaveObject

    End Function

    Public ReadOnly Property Description() As String Implements IGxObjectFilter.Description
        Get
            Description = "GeODin Layouts (*.glo)"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IGxObjectFilter.Name
        Get
            Name = "GeODin Layout"
        End Get
    End Property
End Class
