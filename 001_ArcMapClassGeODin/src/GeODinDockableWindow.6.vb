' Context-menu handlers for the dockable window's database tree. Each handler reads the object
' stored in TVwDatabases.SelectedNode.Tag and acts on it: a GeODinDatabase, a GeODinProject, a
' GeODinQuery.EnumDesc group value or a single GeODinQuery. The Opening handlers run before a menu
' shows and decide which items are visible and enabled. They base this on project state flags,
' query state, and whether a query-extent map exists. The Click handlers therefore mostly assume a
' tag of the matching type. Layer and extent updates walk the matching queries, collect each
' failure into one message string, and redraw the map with MxRefresh once at the end.
Option Compare Text
Option Explicit On
Imports ESRI.ArcGIS.Framework                   'IApplication,...
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem

Imports System.IO
Imports System.ComponentModel
Imports Drametix.GeODinXtn
Imports ArcMapClassGeODin.UI
Imports ArcMapClassGeODin.TELVIRIX
Imports ArcMapClassGeODin.GeODinXtn


Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements IDockableWindowDef            'IDockableWindowDef
    Implements IDockableWindowImageDef       'IDockableWindowImageDef  @Voraussetzung: ArcMap Version >= 10.4 ???
    Implements IXtnExplorer                  'Schnittstelle zu GeODinExtension


#Region "ContextMenu (ZMxD_GeODin - ArcMapClassGeODin)"

#Region "Database"

    ''' <summary>
    ''' Refreshes the feature classes of every query in the selected database that has one. When the
    ''' database holds COM queries with feature classes, the user is asked first. Abort cancels
    ''' everything, OK also brings GeODin to the front for the run, and any other answer runs the
    ''' updates without switching windows. Exceptions outside the per-query loop are swallowed
    ''' without a message.
    ''' </summary>
    Private Sub TSItemDatabaseLyrUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemDatabaseLyrUpdate.Click
        Try
            Dim db As GeODinDatabase
            Dim qry As GeODinQuery

            db = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)

            Dim lErr As String
            Dim lRet As DialogResult = System.Windows.Forms.DialogResult.None
            Dim lHF As IntPtr = IntPtr.Zero
            ' lRet stays None when no such query exists, so the update then runs without any
            ' prompt.
            If db.ExistsComQryWithFClass Then
                lRet = Common.IsComQueryUpdatable(db, gGeODin.getResCaption(sender))
                If lRet = System.Windows.Forms.DialogResult.OK Then
                    ' The current foreground window is saved before GeODin is raised so it can be
                    ' given back after the loop. Without an OK answer lHF stays IntPtr.Zero.
                    lHF = GeODinClass.GetForegroundWindow
                    GeODinClass.GeODinToTop()
                End If
            End If

            ' Only Abort stops the run; None, OK and every other dialog result proceed to the
            ' updates.
            If (lRet <> System.Windows.Forms.DialogResult.Abort) Then
                TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

                lErr = ""
                ' A failing query only records its message, so it does not stop the others. Each
                ' message is prefixed with a line break: failures "A" and "B" give
                ' vbCrLf & "A" & vbCrLf & "B".
                For Each qry In db.Queries.findQryWihtFClasses
                    Try
                        qry.FClassUpdate(False)
                    Catch ex As GoQueryUpdateException
                        lErr = String.Format("{0}{1}{2}", lErr, vbCrLf, ex.Message)
                    Catch ex As Exception
                        lErr = String.Format("{0}{1}{2}", lErr, vbCrLf, ex.Message)
                    End Try
                Next
                ' Gives the foreground back to the window saved above, then redraws the map once
                ' for all queries rather than after each one.
                GeODinClass.SetForegroundWindow(lHF)
                MxRefresh()

                ' All collected messages go to one box titled with the caption of the clicked menu
                ' item.
                Common.showExceptionMsgBox(lErr, gGeODin.getResCaption(sender))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites the stored extent of each query in the selected database whose extent follows the
    ''' view, using the map returned by GetQueryExtentMap(True). When no map is returned the handler
    ''' exits silently before anything changes.
    ''' </summary>
    Private Sub TSItemDatabaseExtentUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemDatabaseExtentUpdate.Click
        Dim lExt As String = ""
        Try
            'Aktuelle Ausdehnung der GeODin-Abfragen mit aktueller Ausdehung der Ansicht überschreiben
            'QueryExtent := getCurViewExtent

            Dim lMxD As IMap
            lMxD = m_extension.GetQueryExtentMap(True)
            If (lMxD Is Nothing) Then Exit Sub

            Dim db As GeODinDatabase
            Dim qry As GeODinQuery


            db = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)

            TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

            ' Only queries whose extent follows the current view are overwritten. Messages of the
            ' failing queries are collected and shown together in one box with a help
            ' button.
            For Each qry In db.Queries.findQryWihtCurrentExtent
                Try
                    qry.SetQueryExtent(lMxD, oxModul.geodinQueryExtentType.NotSpecified)
                Catch ex As GoQueryUpdateException
                    lExt = String.Format("{0}{1}{2}", lExt, vbCrLf, ex.Message)
                Catch ex As Exception
                    lExt = String.Format("{0}{1}{2}", lExt, vbCrLf, ex.Message)
                End Try
            Next
            ' The map is redrawn even when every query in the loop failed.
            MxRefresh()

            ' The box appears only when at least one query failed. An empty lExt means every
            ' matching query succeeded or none matched.
            If Not (String.IsNullOrEmpty(lExt)) Then MsgBox(lExt, MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Reloads the selected database and rebuilds its tree. BeginUpdate suspends drawing so the
    ''' many node changes appear at once. EndUpdate sits in Finally so the tree draws again even
    ''' when a step throws.
    ''' </summary>
    Private Sub TSItemDatabaseUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemDatabaseUpdate.Click
        Dim db As GeODinDatabase
        Dim node As TreeNode
        Dim ItemNode As TreeNode

        Try
            TVwDatabases.BeginUpdate()
            db = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)
            ' The database is refreshed before its node and query tree are rebuilt, so the tree
            ' shows the reloaded data.
            db.Refresh()
            TVwDatabases_UpdateNode(db)

            With TVwDatabases
                'Update QueryNode, neue Projekte sichtbar machen, veraltete entfernen,
                'auch wenn DB-Node offen, kein Add/Remove ignorieren
                ItemNode = .SelectedNode
                ' The selected node is saved and set back after the query tree is rebuilt, so the
                ' loop below iterates the children of the database node itself.
                TVwDatabases_UpdateQryTree(ItemNode, GeODinQuery.EnumDesc.None)
                .SelectedNode = ItemNode
            End With

            For Each node In TVwDatabases.SelectedNode.Nodes
                ' Each child is collapsed before its own query and project subtree is rebuilt.
                node.Collapse()
                Call TVwDatabases_UpdateQryTree(node, GeODinQuery.EnumDesc.None)      'Nodes der Query- und Projektknoten
            Next

            MxRefresh()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "GeODin - TSItemDatabaseUpdate_Click")
        Finally
            TVwDatabases.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to the database's OnAppSelectLocation. Nothing happens when GeODinObject.Startup()
    ''' returns True.
    ''' </summary>
    Private Sub TSItemDatabaseAppSelLoc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemDatabaseAppSelLoc.Click
        If GeODinObject.Startup() Then Exit Sub

        CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase).OnAppSelectLocation()
    End Sub


#End Region


#Region "Project"

    ''' <summary>
    ''' Binds the project menu to dbsTImgList and picks icons by their position in that list. The
    ''' query menu uses the same numbers for the matching items: 3 for update, 4 for remove, 16 for
    ''' location selection, 43 for layer update and 45 for extent update.
    ''' </summary>
    Private Sub ConMenProject_Initialize()
        Dim lImgLst As ImageList

        lImgLst = dbsTImgList

        ConMenProject.ImageList = lImgLst
        ConMenProject.Items("TSItemProjectLyrUpdate").ImageIndex = 43
        ConMenProject.Items("TSItemProjectOpen").ImageIndex = 18
        ConMenProject.Items("TSItemProjectClose").ImageIndex = 17
        ConMenProject.Items("TSItemProjectUpdate").ImageIndex = 3
        ConMenProject.Items("TSItemProjectRemove").ImageIndex = 4
        ConMenProject.Items("TSItemProjectComSelLoc").ImageIndex = 16

        ' TSItemProjectExtentUpdate is set through its field rather than the Items lookup by name.
        TSItemProjectExtentUpdate.ImageIndex = 45

    End Sub

    ''' <summary>
    ''' Adjusts the project menu to the selected project before it shows, and stores the node's Name
    ''' and Tag on the menu itself. lPrjImport is True only when the PrjUnknown flag is clear. With
    ''' that flag set, (State And PrjUnknown) equals PrjUnknown, the comparison is True, and Not
    ''' turns it into False.
    ''' </summary>
    Private Sub ConMenProject_Opening(ByVal sender As System.Object, ByVal e As CancelEventArgs) Handles ConMenProject.Opening
        Dim lPrj As GeODinProject
        Dim lPrjImport As Boolean

        ConMenProject.Name = TVwDatabases.SelectedNode.Name
        ConMenProject.Tag = TVwDatabases.SelectedNode.Tag

        lPrj = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)
        lPrjImport = Not (lPrj.State And GeODinProject.StateEnum.PrjUnknown) = GeODinProject.StateEnum.PrjUnknown

        TSItemProjectLyrUpdate.Available = True
        TSItemProjectExtentUpdate.Available = TSItemProjectLyrUpdate.Available
        TSItemProjectLyrSeparator.Available = TSItemProjectLyrUpdate.Available

        ' Any nonzero result of the And means the PrjOpen bit is set, and it counts as True.
        If (lPrj.State And GeODinProject.StateEnum.PrjOpen) Then
            ' Layer update needs a known project and at least one query of this project ID with a
            ' feature class. Extent update also needs layer update enabled, a query-extent map and
            ' a query that follows the current extent. AndAlso stops at the first False, so
            ' GetQueryExtentMap(False) and the searches run only when the earlier conditions hold.
            TSItemProjectLyrUpdate.Enabled = lPrjImport AndAlso lPrj.Database.Queries.findQryWihtFClasses(lPrj.ID).Count > 0
            TSItemProjectExtentUpdate.Enabled = lPrjImport AndAlso TSItemProjectLyrUpdate.Enabled AndAlso m_extension.GetQueryExtentMap(False) IsNot Nothing AndAlso lPrj.Database.Queries.findQryWihtCurrentExtent(lPrj.ID).Count > 0
            ' Open and Close are hidden in both branches; only Update stays visible.
            TSItemProjectOpen.Available = False
            TSItemProjectClose.Available = False
            TSItemProjectUpdate.Available = True
            TSItemProjectUpdate.Enabled = True
        Else
            TSItemProjectLyrUpdate.Enabled = False
            TSItemProjectExtentUpdate.Enabled = False
            TSItemProjectOpen.Available = False
            TSItemProjectClose.Available = False
            ' This branch does not set TSItemProjectUpdate.Enabled, so it keeps its last value.
            TSItemProjectUpdate.Available = True
        End If

        ' Location selection and Remove are mutually exclusive. A known project can select
        ' locations but cannot be removed; an unknown one can only be removed.
        TSItemProjectComSelLoc.Enabled = lPrjImport
        TSItemProjectRemove.Enabled = Not (lPrjImport)
    End Sub

    Private Sub TSItemProjectOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemProjectOpen.Click
        TVwDatabases.SelectedNode.Expand()
    End Sub

    ''' <summary>
    ''' Reloads the selected project in a fixed order: Refresh(-1), then OnReload, then the PrjOpen
    ''' state is set. The tree is then rebuilt as for a database, except that children are not
    ''' collapsed and drawing is not suspended.
    ''' </summary>
    Private Sub TSItemProjectUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemProjectUpdate.Click
        Dim lPrj As GeODinProject
        Dim lNode As TreeNode
        Dim ItemNode As TreeNode

        Try
            lPrj = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)
            lPrj.Refresh(-1)
            lPrj.OnReload()
            lPrj.setState(GeODinProject.StateEnum.PrjOpen)

            With TVwDatabases
                'Update QueryNode, neue Projekte sichtbar machen, veraltete entfernen,
                'auch wenn DB-Node offen, kein Add/Remove ignorieren
                ItemNode = .SelectedNode
                ' The selection is restored after the rebuild so the loop below walks the project
                ' node's children.
                TVwDatabases_UpdateQryTree(ItemNode, GeODinQuery.EnumDesc.None)
                .SelectedNode = ItemNode
            End With

            For Each lNode In TVwDatabases.SelectedNode.Nodes
                TVwDatabases_UpdateQryTree(lNode, GeODinQuery.EnumDesc.None)    'Nodes der Query- und Projektknoten
            Next
            MxRefresh()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "GeODin - TSItemProjectUpdate_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Clears only the PrjOpen flag of the project, leaving its other state bits. It then updates
    ''' the project nodes through TVwDatabases_UpdatePrjNode. Errors are swallowed.
    ''' </summary>
    Private Sub TSItemProjectClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemProjectClose.Click
        Try
            Dim lPrj As GeODinProject = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)

            lPrj.resetState(GeODinProject.StateEnum.PrjOpen)

            Call TVwDatabases_UpdatePrjNode(Nothing)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes the project from its model first, then its tree node. If Remove throws, the node
    ''' stays in the tree and the message is shown. The project menu enables this item only for
    ''' projects with the PrjUnknown flag.
    ''' </summary>
    Private Sub TSItemProjectRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemProjectRemove.Click
        Dim lPrj As GeODinProject
        Dim lMxDoc As IMxDocument = CType(gGeODin.Application.Document, IMxDocument)

        Try
            lPrj = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)
            lPrj.Remove()

            TVwDatabases.SelectedNode.Remove()
            MxRefresh()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "GeODin - TSItemProjectRemove_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same sequence as the database layer update, limited to queries whose project ID
    ''' matches the selected project. The COM-query check uses the project itself, while the
    ''' confirmation dialog is asked for the project's database.
    ''' </summary>
    Private Sub TSItemProjectLyrUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemProjectLyrUpdate.Click
        Try
            'Layer im ACT aktualisieren und transformieren
            Dim lPrj As GeODinProject
            Dim qry As GeODinQuery

            lPrj = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)

            Dim lErr As String
            Dim lRet As DialogResult = System.Windows.Forms.DialogResult.None
            Dim lHF As IntPtr = IntPtr.Zero
            If lPrj.ExistsComQryWithFClass() Then
                lRet = Common.IsComQueryUpdatable(lPrj.Database, gGeODin.getResCaption(sender))
                If lRet = System.Windows.Forms.DialogResult.OK Then
                    lHF = GeODinClass.GetForegroundWindow
                    GeODinClass.GeODinToTop()
                End If
            End If

            If (lRet <> System.Windows.Forms.DialogResult.Abort) Then
                TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

                lErr = ""
                For Each qry In lPrj.Database.Queries.findQryWihtFClasses(lPrj.ID)
                    Try
                        qry.FClassUpdate(False)
                    Catch ex As GoQueryUpdateException
                        lErr = String.Format("{0}{1}{2}", lErr, vbCrLf, ex.Message)
                    Catch ex As Exception
                        lErr = String.Format("{0}{1}{2}", lErr, vbCrLf, ex.Message)
                    End Try
                Next
                ' lHF is still IntPtr.Zero here unless the user confirmed with OK.
                GeODinClass.SetForegroundWindow(lHF)
                Call MxRefresh()

                ' Each failure adds a line break and its message, exactly as in the database
                ' handler.
                Common.showExceptionMsgBox(lErr, gGeODin.getResCaption(sender))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Project version of the extent update. Unlike the database handler it does not exit when no
    ''' map is returned: the loop is skipped, lExt stays empty and no message appears.
    ''' </summary>
    Private Sub TSItemProjectExtentUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemProjectExtentUpdate.Click
        Dim lExt As String = ""
        Dim lMxD As IMap

        Try
            lMxD = m_extension.GetQueryExtentMap(True)
            If (lMxD IsNot Nothing) Then
                Dim lPrj As GeODinProject
                Dim qry As GeODinQuery

                lPrj = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)

                TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

                For Each qry In lPrj.Database.Queries.findQryWihtCurrentExtent(lPrj.ID)
                    Try
                        ' Each query of the project that follows the current extent takes the
                        ' map's extent. A failure is recorded and the next query is still tried.
                        qry.SetQueryExtent(lMxD, oxModul.geodinQueryExtentType.NotSpecified)
                    Catch ex As GoQueryUpdateException
                        lExt = String.Format("{0}{1}{2}", lExt, vbCrLf, ex.Message)
                    Catch ex As Exception
                        lExt = String.Format("{0}{1}{2}", lExt, vbCrLf, ex.Message)
                    End Try
                Next
                MxRefresh()
            End If

            If Not (String.IsNullOrEmpty(lExt)) Then MsgBox(lExt, MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only tags that implement IGeODinTreeNode receive OnAppSelectLocation; other tags are ignored
    ''' quietly. The same Startup() guard applies as in the database handler.
    ''' </summary>
    Private Sub TSItemProjectComSelLoc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemProjectComSelLoc.Click
        If GeODinObject.Startup() Then Exit Sub

        Dim node As IGeODinTreeNode
        node = TryCast(TVwDatabases.SelectedNode.Tag, IGeODinTreeNode)
        If node IsNot Nothing Then node.OnAppSelectLocation()
    End Sub


#End Region

#Region "Query"

    ''' <summary>
    ''' Binds the query menu to the same image list as the project menu. The extent choices get
    ''' their own icons: current extent shares 45 with extent update, fixed uses 46 and full uses
    ''' 47. The layer-selection tooltip comes from the extension's resource terms.
    ''' </summary>
    Private Sub ConMenQuery_Initialize()
        Dim lImgLst As ImageList

        lImgLst = dbsTImgList

        ConMenQuery.ImageList = lImgLst
        ConMenQuery.Items("TSItemQueryAppSelLocAll").ImageIndex = 16
        ConMenQuery.Items("TSItemQueryAppSelLoc").ImageIndex = 16
        ConMenQuery.Items("TSItemQueryReload").ImageIndex = 3
        ConMenQuery.Items("TSItemQueryReloadAll").ImageIndex = 3
        ConMenQuery.Items("TSItemQueryLyrUpdate").ImageIndex = 43
        ConMenQuery.Items("TSItemQueryLyrSelect").ImageIndex = 44
        ConMenQuery.Items("TSItemQueryLyrUpdateAll").ImageIndex = 43
        ConMenQuery.Items("TSItemQueryNew").ImageIndex = 31
        ConMenQuery.Items("TSItemQueryRename").ImageIndex = 5
        ConMenQuery.Items("TSItemQueryEdt").ImageIndex = 41
        ConMenQuery.Items("TSItemQueryLyr").ImageIndex = 42
        ConMenQuery.Items("TSItemQueryRm").ImageIndex = 4
        ConMenQuery.Items("TSItemQueryRmAll").ImageIndex = 4
        ConMenQuery.Items("TSItemQueryUpdAll").ImageIndex = 3

        TSItemQueryExtentUpdate.ImageIndex = 45
        TSItemQueryExtentCurrent.ImageIndex = 45
        TSItemQueryExtentFixed.ImageIndex = 46
        TSItemQueryExtentFull.ImageIndex = 47

        TSItemQueryLyrSelect.ToolTipText = m_extension.GetResTerm("mitQryLayerSelect_ToolTip")
    End Sub

    ''' <summary>
    ''' Builds the query menu for the selected node. Every item is hidden first and the layer-file
    ''' submenu is cleared, so nothing survives from the previous opening. Items are then shown
    ''' according to the tag type. A tag that is neither an EnumDesc group nor a GeODinQuery leaves
    ''' only TSItemQueryLyrSeparator visible.
    ''' </summary>
    Private Sub ConMenQuery_Opening(ByVal sender As System.Object, ByVal e As CancelEventArgs) Handles ConMenQuery.Opening
        Dim qry As GeODinQuery

        ConMenProject.Name = TVwDatabases.SelectedNode.Name
        ConMenProject.Tag = TVwDatabases.SelectedNode.Tag

        TSItemQueryLyrSelect.Available = False
        TSItemQueryLyrUpdate.Available = False
        TSItemQueryLyrUpdateAll.Available = False
        TSItemQueryExtentUpdate.Available = False
        TSItemQueryLyrSeparator.Available = True
        TSItemQueryAppSelLocAll.Available = False
        TSItemQueryAppSelLoc.Available = False
        TSItemQueryReload.Available = False
        TSItemQueryReloadAll.Available = False
        TSItemQueryCopy.Available = False
        TSItemQueryNew.Available = False
        TSItemQueryEdt.Available = False
        TSItemQueryLyr.Available = False
        TSItemQueryLyrWith.Available = False
        TSItemQueryLyrWith.DropDownItems.Clear()
        TSItemQueryRename.Available = False
        TSItemQueryRm.Available = False
        TSItemQueryRmAll.Available = False
        TSItemQueryUpdAll.Available = False
        TSItemQuerySeparator.Available = False
        TSItemQueryExtentCurrent.Available = False
        TSItemQueryExtentFixed.Available = False
        TSItemQueryExtentFull.Available = False
        TSItemQueryExtentSeparator.Available = False

        ' Group node: the tag is a GeODinQuery.EnumDesc value, and the parent's tag supplies the
        ' database and project ID. A database parent always counts as imported; a project parent
        ' uses the same PrjUnknown test as the project menu.
        If TypeOf TVwDatabases.SelectedNode.Tag Is GeODinQuery.EnumDesc Then
            Dim db As GeODinDatabase
            Dim prj As GeODinProject
            Dim PrjID As String
            Dim lPrjImport As Boolean
            Dim eDesc As GeODinQuery.EnumDesc

            If TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase Then
                db = CType(TVwDatabases.SelectedNode.Parent.Tag, GeODinDatabase)
                PrjID = db.PrjID
                lPrjImport = True
            ElseIf TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject Then
                prj = CType(TVwDatabases.SelectedNode.Parent.Tag, GeODinProject)
                db = prj.Database
                PrjID = prj.ID
                lPrjImport = Not (prj.State And GeODinProject.StateEnum.PrjUnknown) = GeODinProject.StateEnum.PrjUnknown
            Else
                db = Nothing
                PrjID = ""
                lPrjImport = False
            End If

            ' These four items are visible for every group; only their Enabled state depends on
            ' the kind of group.
            TSItemQueryLyrUpdateAll.Available = True
            TSItemQueryExtentUpdate.Available = True
            TSItemQuerySeparator.Available = True
            TSItemQueryAppSelLocAll.Available = True
            TSItemQueryAppSelLocAll.Enabled = lPrjImport


            eDesc = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)
            Select Case eDesc
                ' XtnClass and XtnQuery groups both count queries of kind XtnQuery for layer and
                ' extent updates, not queries of the group's own value. Remove-all is always
                ' enabled for them.
                Case GeODinQuery.EnumDesc.XtnClass, GeODinQuery.EnumDesc.XtnQuery
                    'Nur bei Object relevante Funktionen
                    TSItemQueryLyrUpdateAll.Enabled = lPrjImport AndAlso db.Queries.findQryWihtFClasses(PrjID, GeODinQuery.EnumDesc.XtnQuery).Count > 0
                    'MapView: vormals QueryExtent.copy(MapView.Extent)
                    TSItemQueryExtentUpdate.Enabled = lPrjImport AndAlso m_extension.GetQueryExtentMap(False) IsNot Nothing AndAlso db.Queries.findQryWihtCurrentExtent(PrjID, GeODinQuery.EnumDesc.XtnQuery).Count > 0
                    TSItemQueryNew.Available = True
                    TSItemQueryNew.Enabled = lPrjImport
                    TSItemQueryRmAll.Available = True
                    TSItemQueryRmAll.Enabled = True
                    TSItemQueryUpdAll.Available = False
                Case Else
                    ' For other groups, remove-all is enabled only for an unknown project that
                    ' still has queries of this kind with feature classes. This is the inverse of
                    ' layer update-all, which needs a known project.
                    TSItemQueryReloadAll.Available = True
                    TSItemQueryReloadAll.Enabled = lPrjImport
                    TSItemQueryRmAll.Available = True
                    TSItemQueryRmAll.Enabled = Not (lPrjImport) AndAlso db.Queries.findQryWihtFClasses(PrjID, eDesc).Count > 0
                    TSItemQueryLyrUpdateAll.Enabled = lPrjImport AndAlso db.Queries.findQryWihtFClasses(PrjID, eDesc).Count > 0
                    TSItemQueryExtentUpdate.Enabled = lPrjImport AndAlso m_extension.GetQueryExtentMap(False) IsNot Nothing AndAlso db.Queries.findQryWihtCurrentExtent(PrjID, eDesc).Count > 0
            End Select
        ElseIf TypeOf TVwDatabases.SelectedNode.Tag Is GeODinQuery Then
            ' Single query: lPrjImport here comes from the query's Available state, not from a
            ' project. lPrjFrom is True when the query belongs to the database's own project ID,
            ' or to a project in the database's list without the PrjUnknown flag. A project ID not
            ' found in that list gives False.
            qry = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
            Dim lPrjImport As Boolean = qry.State(GeODinQuery.EnumState.Available)
            Dim lPrjFrom As Boolean
            Dim prj As GeODinProject

            If qry.PrjID = qry.Database.PrjID Then
                lPrjFrom = True
            Else '' GUI-Abfragen sind auch nur im GUI-Projekt updatable
                prj = qry.Database.Projects.Find(Function(aPrj) aPrj.ID = qry.PrjID)
                lPrjFrom = prj IsNot Nothing AndAlso (Not (prj.State And GeODinProject.StateEnum.PrjUnknown) = GeODinProject.StateEnum.PrjUnknown)
            End If
            ' Extent, location, reload, layer, copy, edit, rename and remove items are shown for
            ' every query. TSItemQueryLyr stays hidden, although its Enabled state is still set
            ' below.
            TSItemQueryExtentCurrent.Available = True
            TSItemQueryExtentFixed.Available = True
            TSItemQueryExtentFull.Available = True
            TSItemQueryExtentSeparator.Available = True
            TSItemQueryAppSelLoc.Available = True
            TSItemQueryReload.Available = True
            TSItemQueryLyrUpdate.Available = True
            TSItemQueryLyrSelect.Available = True
            TSItemQueryCopy.Available = True
            TSItemQueryEdt.Available = True
            TSItemQueryLyr.Available = False
            TSItemQueryLyrWith.Available = True
            TSItemQueryRename.Available = True
            TSItemQueryRm.Available = True
            TSItemQuerySeparator.Available = True

            ' Without a map view every extent item is disabled. With one, extent update also needs
            ' the query's extent type to be CurrentExtent; current and fixed need a query-extent
            ' map; full needs only the Available state. Example: an Available query whose
            ' QryExtent is not CurrentExtent, with a map present, gets extent update disabled but
            ' current, fixed and full enabled.
            If m_extension.GetMapView() Is Nothing Then
                TSItemQueryExtentUpdate.Enabled = False
                TSItemQueryExtentCurrent.Enabled = False
                TSItemQueryExtentFixed.Enabled = False
                TSItemQueryExtentFull.Enabled = False
            Else
                Dim lQryMap As Boolean = lPrjImport AndAlso (m_extension.GetQueryExtentMap(False) IsNot Nothing)

                TSItemQueryExtentUpdate.Enabled = lQryMap AndAlso CBool(qry.QryExtent = oxModul.geodinQueryExtentType.CurrentExtent)
                TSItemQueryExtentCurrent.Enabled = lQryMap
                TSItemQueryExtentFixed.Enabled = lQryMap
                TSItemQueryExtentFull.Enabled = lPrjImport
            End If
            TSItemQueryAppSelLoc.Enabled = lPrjImport
            Select Case qry.QryDesc
                ' Type queries: reload only for GlqGType from a usable project. Edit and rename
                ' are always off, and remove is allowed only when the query is not Available.
                Case GeODinQuery.EnumDesc.LocGType, GeODinQuery.EnumDesc.GlqGType, GeODinQuery.EnumDesc.MesGType
                    TSItemQueryLyrUpdate.Enabled = lPrjImport AndAlso qry.State(GeODinQuery.EnumState.FClassExists)
                    TSItemQueryLyrSelect.Enabled = lPrjImport AndAlso qry.MapLyrRefCollection.Count > 0
                    TSItemQueryCopy.Enabled = lPrjImport
                    TSItemQueryEdt.Enabled = False
                    TSItemQueryLyr.Enabled = lPrjImport
                    TSItemQueryLyrWith.Enabled = lPrjImport
                    TSItemQueryRename.Enabled = False
                    TSItemQueryRm.Enabled = Not (lPrjImport)
                    TSItemQueryReload.Enabled = lPrjFrom AndAlso qry.QryDesc = GeODinQuery.EnumDesc.GlqGType
                    ' Fills the layer-with submenu. It was cleared at the top of this handler, so
                    ' each opening lists the files anew.
                    Me.DropDownLyrs_Add(TSItemQueryLyrWith)
                ' Node queries use the Executable and FClassExists states instead of Available for
                ' layer update and selection. They switch off every extent choice and copy.
                Case GeODinQuery.EnumDesc.LocNode, GeODinQuery.EnumDesc.MesNode
                    TSItemQueryLyrUpdate.Enabled = qry.State(GeODinQuery.EnumState.Executable) AndAlso qry.State(GeODinQuery.EnumState.FClassExists)
                    TSItemQueryLyrSelect.Enabled = qry.State(GeODinQuery.EnumState.Executable) AndAlso qry.MapLyrRefCollection.Count > 0

                    TSItemQueryEdt.Enabled = False
                    TSItemQueryLyr.Enabled = lPrjImport AndAlso (qry.State(GeODinQuery.EnumState.Executable) OrElse qry.State(GeODinQuery.EnumState.FClassExists))
                    TSItemQueryLyrWith.Enabled = lPrjImport AndAlso (qry.State(GeODinQuery.EnumState.Executable) OrElse qry.State(GeODinQuery.EnumState.FClassExists))
                    TSItemQueryRename.Enabled = False
                    TSItemQueryRm.Enabled = Not (lPrjImport)
                    TSItemQueryReload.Enabled = lPrjFrom
                    TSItemQueryExtentCurrent.Enabled = False
                    TSItemQueryExtentFixed.Enabled = False
                    TSItemQueryExtentFull.Enabled = False
                    TSItemQueryCopy.Enabled = False
                    Me.DropDownLyrs_Add(TSItemQueryLyrWith)
                ' XtnQuery: edit and remove are always enabled, and reload never is.
                Case GeODinQuery.EnumDesc.XtnQuery
                    TSItemQueryLyrUpdate.Enabled = lPrjImport AndAlso qry.State(GeODinQuery.EnumState.FClassExists)
                    TSItemQueryLyrSelect.Enabled = lPrjImport AndAlso qry.MapLyrRefCollection.Count > 0
                    TSItemQueryCopy.Enabled = lPrjImport
                    TSItemQueryEdt.Enabled = True
                    TSItemQueryLyr.Enabled = lPrjImport
                    TSItemQueryLyrWith.Enabled = lPrjImport
                    TSItemQueryRename.Enabled = lPrjImport
                    TSItemQueryRm.Enabled = True
                    TSItemQueryReload.Enabled = False
                    Me.DropDownLyrs_Add(TSItemQueryLyrWith)
            End Select
        End If

    End Sub


    ''' <summary>
    ''' Adds the layer-file choices to a menu item in a fixed order. The default entry without a
    ''' file comes first, then a separator and one entry per configured file, then a separator and
    ''' one entry per user file. A separator is added only before a non-empty group, so with no
    ''' files the submenu holds just the default entry. Each group has its own icon.
    ''' </summary>
    Private Sub DropDownLyrs_Add(ByRef aTSItem As ToolStripMenuItem)
        Dim getImg As Drawing.Image
        Dim lfi As System.IO.FileInfo
        Dim lfiA() As System.IO.FileInfo


        'Einfügen: Standard (Adw-Default-Darstellung)
        getImg = My.Resources.QueryLyrFile_None_16
        aTSItem.DropDownItems.Add(DropDownLyr(Nothing, getImg)) 'default (ohne Template)
        'Einfügen: Layerfiles: Standardauswahl der geConfLyrFiles
        lfiA = GeODinXtn.ocSettings.GetConfLyrFiles
        If lfiA.Count > 0 Then
            aTSItem.DropDownItems.Add(New ToolStripSeparator)
            For Each lfi In lfiA
                getImg = My.Resources.QueryLyrFile_Conf_16
                aTSItem.DropDownItems.Add(DropDownLyr(lfi, getImg))
            Next
        End If
        'Einfügen: Layerfiles: custom-Layerfiles, i.a. aus Mandantendatenbank,... 
        lfiA = GeODinXtn.ocSettings.GetUserLyrFiles
        If lfiA.Count > 0 Then
            aTSItem.DropDownItems.Add(New ToolStripSeparator)
            For Each lfi In lfiA
                getImg = My.Resources.QueryLyrFile_User_16
                aTSItem.DropDownItems.Add(DropDownLyr(lfi, getImg))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates one submenu entry. The default entry has a Nothing Tag. A file entry shows the file
    ''' name without extension as text and carries the full path as both tooltip and Tag; for
    ''' example, a file Boreholes.lyr gives the text "Boreholes". Every entry is wired to
    ''' DropDownLyrs_Click, which is the handler that reacts to a choice.
    ''' </summary>
    Private Function DropDownLyr(ByRef aFileInfo As FileInfo,
                                 ByRef aImage As Drawing.Image) As System.Windows.Forms.ToolStripItem
        Dim getItem As System.Windows.Forms.ToolStripItem 'es ist nicht nutzbar, auf der ToolStripMenuItem-Owner-Items zuzugreifen
        getItem = New ToolStripMenuItem
        getItem.Image = aImage

        If aFileInfo Is Nothing Then
            getItem.Text = "Default"
            getItem.ToolTipText = "<Standard ohne Layer-File>"
            getItem.Tag = Nothing
        Else
            getItem.Text = System.IO.Path.GetFileNameWithoutExtension(aFileInfo.Name)
            getItem.ToolTipText = aFileInfo.FullName
            getItem.Tag = aFileInfo.FullName
        End If
        AddHandler getItem.Click, AddressOf DropDownLyrs_Click

        DropDownLyr = getItem
    End Function

#End Region


#End Region

End Class
