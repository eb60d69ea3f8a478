' Stands in for ArcObjects' namespace ESRI.ArcGIS.DataSourcesGDB, written from this project's
' calls: workspace factories whose workspaces keep their feature classes in memory for the life
' of the process.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB

    ''' <summary>Opens a file geodatabase by path; the same path gives the same workspace.</summary>
    <ComVisible(True), Guid("71FE75F0-EA0C-4406-873E-B7D53748AE7E"), ProgId("esriDataSourcesGDB.FileGDBWorkspaceFactory")>
    Public Class FileGDBWorkspaceFactory
        Implements IWorkspaceFactory2

        Private Shared ReadOnly s_workspaces As New Dictionary(Of String, Workspace)(StringComparer.OrdinalIgnoreCase)

        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Dim fullName As String = IO.Path.GetFullPath(fileName)
            SyncLock s_workspaces
                Dim result As Workspace = Nothing
                If Not s_workspaces.TryGetValue(fullName, result) Then
                    result = New Workspace(fullName)
                    s_workspaces.Add(fullName, result)
                End If
                Return result
            End SyncLock
        End Function
    End Class

    ''' <summary>Makes a new scratch workspace, named by a fresh path in the temp folder.</summary>
    <ComVisible(True), Guid("D9652A31-6B85-480D-8637-91A7DBA2FE28"), ProgId("esriDataSourcesGDB.FileGDBScratchWorkspaceFactory")>
    Public Class FileGDBScratchWorkspaceFactory
        Implements IScratchWorkspaceFactory2

        Private Shared s_default As IWorkspace

        Public Function CreateNewScratchWorkspace() As IWorkspace Implements IScratchWorkspaceFactory.CreateNewScratchWorkspace
            Return New Workspace(IO.Path.Combine(IO.Path.GetTempPath(), "scratch" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".gdb"))
        End Function

        Public ReadOnly Property DefaultScratchWorkspace As IWorkspace Implements IScratchWorkspaceFactory.DefaultScratchWorkspace
            Get
                If s_default Is Nothing Then s_default = CreateNewScratchWorkspace()
                Return s_default
            End Get
        End Property
    End Class

End Namespace
