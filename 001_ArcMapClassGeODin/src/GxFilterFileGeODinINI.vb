' Catalog browser filter that shows basic container types in a file dialog but lets the user pick
' only a file named geodin.ini. CanDisplayObject first defers to a GxFilterBasicTypes instance
' built in the constructor and otherwise shows matching files. CanChooseObject accepts only
' IGxFile objects with that name. Option Compare Text makes the "=" string comparisons
' case-insensitive.
Option Compare Text

Imports ESRI.ArcGIS.Catalog
Imports System.IO

Public Class GxFilterFileGeODinINI
    Implements IGxObjectFilter

    Private mBasicFilter As IGxObjectFilter

    Public Sub New()
        mBasicFilter = New GxFilterBasicTypes
    End Sub

    Public Function CanChooseObject(ByVal [object] As ESRI.ArcGIS.Catalog.IGxObject, ByRef result As ESRI.ArcGIS.Catalog.esriDoubleClickResult) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanChooseObject
        Dim bCanChoose As Boolean = False
        If TypeOf [object] Is IGxFile Then
            ' FileInfo strips any directory part from the object name, so only the bare file name
            ' is compared.
            Dim fileInfo = New FileInfo([object].Name)
            bCanChoose = (fileInfo.Name.ToLower = "geodin.ini")
        Else
            bCanChoose = False
        End If
        Return bCanChoose
    End Function

    Public Function CanDisplayObject(ByVal [object] As ESRI.ArcGIS.Catalog.IGxObject) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanDisplayObject
        Dim bCanDisplay As Boolean

        bCanDisplay = False
        Try
            ' Basic types such as folders stay visible so the user can still navigate to the file.
            If (mBasicFilter.CanDisplayObject([object])) Then
                bCanDisplay = True
            ElseIf (TypeOf [object] Is IGxFile) Then
                Dim fileInfo = New FileInfo([object].Name)
                bCanDisplay = (fileInfo.Name.ToLower = "geodin.ini")
            End If
        Catch ex As Exception
            ' An exception is reported in a message box, and the object is hidden because
            ' bCanDisplay is still False at that point.
            MsgBox("IGxObjectFilter_CanDisplayObject - " & Err.Description)
        End Try
        Return bCanDisplay


    End Function

    Public Function CanSaveObject(ByVal Location As ESRI.ArcGIS.Catalog.IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanSaveObject

    End Function

    Public ReadOnly Property Description() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Description
        Get
            Return "GeODin Initialisation File (geodin.ini)"
        End Get
    End Property

    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Name
        Get
            Return "GeODin Initialisation File"
        End Get
    End Property
End Class
