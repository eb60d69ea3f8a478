' Shared helpers for the extension's commands: a lazily created logger and message box, a cached
' lookup of the explorer dock window, and routines that refresh the map and set the
' table-of-contents selection. Log must exist before MsgBox, because the message box is built
' around it. XtnExplorer goes through the cached dock window, whose UserData carries the explorer
' object. All state lives in Shared fields, so every command in the process sees the same
' instances.
Imports Drametix.GeODinXtn
Imports System.Runtime.InteropServices.Marshal

''' <summary>Static Module with reference to new Extension Class <see cref="GeODinExtension"/></summary>
''' <remarks>Ensure Class Element Names are NEVER identical to Module Element Names.</remarks>
Public Class XtnControls
    Private Shared s_Log As log4net.ILog
    Private Shared s_MsgBox As Drametix.GeODinXtn.MessageBox
    Private Shared s_XtnExplorerDockWindow As ESRI.ArcGIS.Framework.IDockableWindow

    Public Shared ReadOnly Property Category As String
        Get
            Return "GeODinXtn"
        End Get
    End Property

    Friend Shared ReadOnly Property Log As log4net.ILog
        Get
            If s_Log Is Nothing Then
                ' Logging is configured before the first logger is fetched, so this logger and
                ' later ones use that configuration; the logger is named after XtnControls.
                XtnClass.ConfigureLog()
                s_Log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
            End If
            Return s_Log
        End Get
    End Property
    Friend Shared ReadOnly Property MsgBox As Drametix.GeODinXtn.MessageBox
        Get
            If s_MsgBox Is Nothing Then
                s_MsgBox = New Drametix.GeODinXtn.MessageBox(Log)
            End If
            Return s_MsgBox
        End Get
    End Property

    Friend Shared Function XtnExplorerDockWindow() As ESRI.ArcGIS.Framework.IDockableWindow
        ' A failed lookup is not cached, so the next call retries until the window exists.
        If s_XtnExplorerDockWindow Is Nothing Then
            ' Retrieve the dock window by UID.
            s_XtnExplorerDockWindow = GetDockableWindow("{0dddcd61-3690-4517-a197-7511b3d61ac5}")
        End If
        Return s_XtnExplorerDockWindow
    End Function

    Friend Shared Function XtnExplorer() As IXtnExplorer
        If XtnExplorerDockWindow() Is Nothing Then
            Return Nothing
        Else
            Return s_XtnExplorerDockWindow.UserData
        End If
    End Function

    Friend Shared Function GetDockableWindow(ByVal Value As Object) As ESRI.ArcGIS.Framework.IDockableWindow
        ' The application object serves as the dock window manager; when XtnClass.Application is
        ' Nothing, every dock lookup returns Nothing.
        Dim MxDockableWindowManager As ESRI.ArcGIS.Framework.IDockableWindowManager = XtnClass.Application
        If MxDockableWindowManager IsNot Nothing Then
            Dim DockUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass
            CType(DockUID, ESRI.ArcGIS.esriSystem.IUID).Value = Value
            Return MxDockableWindowManager.GetDockableWindow(DockUID)
        Else
            Return Nothing
        End If
    End Function

    Friend Shared Sub AppRefresh()
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

        Dim MxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = XtnClass.Application().Document
        ' Contents are updated before the active view is redrawn, so the redraw reflects the
        ' refreshed table of contents.
        MxDoc.UpdateContents()

        ' Refresh
        MxDoc.ActiveView.Refresh()
    End Sub

    ''' <summary>Select DataSets to <see cref="ContentsView"/> Selected Items.</summary>
    ''' <param name="Query"></param>
    ''' <remarks><![CDATA[Problems if Selected Layers are added in a Group Layer or deeper]]></remarks>
    Friend Shared Sub ContentsViewSelect(ByRef Query As GeODinQuery)
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

        Dim MxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = XtnClass.Application().Document
        ' Keeps the current contents view if it is view 0 or 1; otherwise it switches to view 0 on
        ' reaching index 2. With three views and view 2 current, indexes 0 and 1 miss and index 2
        ' switches to view 0. With only two views and neither one current, nothing changes.
        For ContentsViewIndex As Integer = 0 To (MxDoc.ContentsViewCount - 1)
            If ContentsViewIndex > 1 Then
                MxDoc.CurrentContentsView = MxDoc.ContentsView(0)
                Exit For
            End If
            If MxDoc.ContentsView(ContentsViewIndex).Equals(MxDoc.CurrentContentsView) Then Exit For
        Next

        GetDockableWindow("{368131A0-F15F-11D3-A67E-0008C7DF97B9}").Show(True)
        With MxDoc.CurrentContentsView
            ' The earlier selection is cleared first, so only the layers that the query references
            ' end up selected.
            .SelectedItem = Nothing
            For Each LyrRef As GeODinQuery.MapLyrReference In Query.MapLyrRefCollection
                .AddToSelectedItems(LyrRef.Layer)
            Next
        End With
    End Sub

End Class
