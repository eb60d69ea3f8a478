' Handles the context-menu actions of the GeODin dockable window's database tree, where each
' node's Tag holds the object a menu item acts on: a GeODinProject, a GeODinDatabase, a
' GeODinQuery, or a GeODinQuery.EnumDesc value for a group node. ConMenQuery_Opening reads the
' selected node's Tag, and for group nodes its parent's Tag, to decide which query items are shown
' and enabled. Each click handler then reads that same selected node again. The layer-file submenu
' is rebuilt on every opening, and picking an entry creates the feature class if needed before
' adding a layer. Option Compare Text makes this file's string comparisons, such as project-ID
' equality, case-insensitive.
Option Compare Text

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto

<ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9")> _
<Runtime.InteropServices.ProgId("ArcMapClassGeODin.GeODinDockableWindow")> _
Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef
    Implements ESRI.ArcGIS.Framework.IDockableWindowImageDef
    Implements IXtnExplorer

#Region "Eigene Kontextmenü-Ereignisse"
    'MenItem-Projekt
    ' Alle abhängigen Queries auf "Nach aktuellem Kartenausschnitt" setzen
    Private Sub TSItemProjectExtentUpdate_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' Collects the message of every query that fails, each one prefixed with a newline, so all
        ' failures appear in a single dialog; if it stays empty, no dialog is shown.
        Dim pStrMsg As String = String.Empty
        Dim pEnv As IMap

        Try
            ' When no query-extent map is available, no query is touched, nothing is refreshed and
            ' no message appears.
            pEnv = m_extension.GetQueryExtentMap(True)
            If Not pEnv Is Nothing Then

                Dim aProjekt As GeODinProject

                ' Assumes the selected node's Tag is a GeODinProject; any other Tag raises a cast
                ' exception, which the outer Catch logs without telling the user.
                aProjekt = DirectCast(TVwDatabases.SelectedNode.Tag, GeODinProject)
                Dim tmpObj As Object = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

                ' A query that fails is collected and skipped, so the remaining queries still
                ' update.
                For Each aQry As GeODinQuery In aProjekt.Database.Queries.findQryWihtCurrentExtent(aProjekt.ID)
                    Try
                        ' Only queries that findQryWihtCurrentExtent returns for this project ID
                        ' are updated.
                        aQry.SetQueryExtent(pEnv, oxModul.geodinQueryExtentType.NotSpecified)
                    Catch ex As GoQueryUpdateException
                        ' The GoQueryUpdateException catch comes first because the general
                        ' Exception catch below would otherwise take it; both append the message
                        ' in the same way.
                        pStrMsg = String.Format("{0}{1}{2}", pStrMsg, vbNewLine, ex.Message)
                    Catch ex As Exception
                        pStrMsg = String.Format("{0}{1}{2}", pStrMsg, vbNewLine, ex.Message)
                    End Try
                Next
                ' The map refreshes once after the loop, even if some queries failed.
                MxRefresh()
            End If
            If Not String.IsNullOrEmpty(pStrMsg) Then
                ' The combined messages appear in one exclamation box with a help button, whose
                ' title comes from a resource key.
                MsgBox(pStrMsg, vbExclamation Or vbMsgBoxHelp, GeODinModule.gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
            End If
        Catch ex As Exception
            ' Any other failure, for example when no node is selected, is only logged as critical.
            GeODinModule.gGeODin.Log.Critical("TSItemProjectExtentUpdate_Click ....", New String() {ex.Message, ex.StackTrace})
        End Try
    End Sub

    'COM-Bereich
    'MenItem-Projekt
    Private Sub TSItemProjectComSelLoc_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Runs only when GeODinObject.Startup() returns 0; any other result does nothing.
        If 0 = GeODinObject.Startup() Then
            Dim aODTN As IGeODinTreeNode
            ' TryCast makes a Tag that does not implement IGeODinTreeNode a silent no-op instead
            ' of an exception.
            aODTN = TryCast(TVwDatabases.SelectedNode.Tag, IGeODinTreeNode)
            If Not aODTN Is Nothing Then
                aODTN.OnAppSelectLocation()
            End If
        End If
    End Sub

#End Region

#Region "MenuEreignisse"

    'OnInitialize! ImageList und Images aus 
    Private Sub ConMenQuery_Initialize()

        ' The ImageList has to be assigned before the ImageIndex values below can resolve against
        ' dbsTImgList.
        Me.ConMenQuery.ImageList = Me.dbsTImgList

        ' Items with matching actions share an image: both select-location items use 16, reload
        ' and update-all use 3, and both remove items use 4.
        Me.ConMenQuery.Items("TSItemQueryAppSelLocAll").ImageIndex = 16
        Me.ConMenQuery.Items("TSItemQueryAppSelLoc").ImageIndex = 16
        Me.ConMenQuery.Items("TSItemQueryReload").ImageIndex = 3
        Me.ConMenQuery.Items("TSItemQueryReloadAll").ImageIndex = 3

        Me.ConMenQuery.Items("TSItemQueryLyrUpdate").ImageIndex = 43
        Me.ConMenQuery.Items("TSItemQueryLyrSelect").ImageIndex = 44
        Me.ConMenQuery.Items("TSItemQueryLyrUpdateAll").ImageIndex = 43

        Me.ConMenQuery.Items("TSItemQueryNew").ImageIndex = 31
        Me.ConMenQuery.Items("TSItemQueryRename").ImageIndex = 5
        Me.ConMenQuery.Items("TSItemQueryEdt").ImageIndex = 41
        Me.ConMenQuery.Items("TSItemQueryLyr").ImageIndex = 42
        Me.ConMenQuery.Items("TSItemQueryRm").ImageIndex = 4
        Me.ConMenQuery.Items("TSItemQueryRmAll").ImageIndex = 4
        Me.ConMenQuery.Items("TSItemQueryUpdAll").ImageIndex = 3

        ' The extent items are reached through their fields. Update and current share image 45,
        ' fixed uses 46 and full uses 47.
        Me.TSItemQueryExtentUpdate.ImageIndex = 45
        Me.TSItemQueryExtentCurrent.ImageIndex = 45
        Me.TSItemQueryExtentFixed.ImageIndex = 46
        Me.TSItemQueryExtentFull.ImageIndex = 47

        Me.TSItemQueryLyrSelect.ToolTipText = m_extension.GetResTerm("mitQryLayerSelect_ToolTip")

    End Sub

    ''' <summary>
    ''' Every item starts hidden, except the layer separator, and the branch that matches the
    ''' selected Tag turns items back on, so no state carries over from an earlier opening. Any new
    ''' menu item must be reset here as well.
    ''' </summary>
    Private Sub ConMenQuery_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim agdbs As GeODinDatabase
        Dim aPrjID As String
        Dim isconnected As Boolean
        Dim aPrj As GeODinProject
        Dim aGConn As Boolean
        Dim aqd As GeODinQuery

        'Alle Optionen zunächst einmal auf off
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
        ' The layer dropdown is cleared on each opening so that DropDownLyrs_Add does not append a
        ' second set of entries.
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

        ' Group node: connection and project come from the parent. A database parent counts as
        ' connected, a project parent counts as connected unless PrjUnknown is set, and any other
        ' parent leaves agdbs as Nothing and disconnected.
        If TypeOf TVwDatabases.SelectedNode.Tag Is GeODinQuery.EnumDesc Then
            'Funktionaläten für All-Nodes Seperator entsprechend berücksichtigen!
            If TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase Then
                agdbs = DirectCast(TVwDatabases.SelectedNode.Parent.Tag, GeODinDatabase)
                aPrjID = agdbs.PrjID
                isconnected = True
            ElseIf TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject Then
                aPrj = DirectCast(TVwDatabases.SelectedNode.Parent.Tag, GeODinProject)
                agdbs = aPrj.Database
                aPrjID = aPrj.ID
                ' Bitwise flag test: if State contains the PrjUnknown bit together with other
                ' bits, isconnected is still False.
                isconnected = Not ((aPrj.State And GeODinProject.StateEnum.PrjUnknown) = GeODinProject.StateEnum.PrjUnknown)
            Else
                agdbs = Nothing
                aPrjID = ""
                isconnected = False
            End If

            TSItemQueryLyrUpdateAll.Available = True

            TSItemQueryExtentUpdate.Available = True
            TSItemQuerySeparator.Available = True

            TSItemQueryAppSelLocAll.Available = True
            TSItemQueryAppSelLocAll.Enabled = isconnected

            Select Case CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)

                Case GeODinQuery.EnumDesc.XtnClass, GeODinQuery.EnumDesc.XtnQuery
                    ' AndAlso short-circuits, so when the group is not connected, the query lookup
                    ' is never evaluated.
                    TSItemQueryLyrUpdateAll.Enabled = (isconnected AndAlso agdbs.Queries.findQryWihtFClasses(aPrjID, GeODinQuery.EnumDesc.XtnQuery).Count > 0)
                    ' The extent update needs three things: a connection, an available
                    ' query-extent map, and at least one query of this project in current-extent
                    ' mode.
                    TSItemQueryExtentUpdate.Enabled = (isconnected AndAlso Not m_extension.GetQueryExtentMap(False) Is Nothing AndAlso agdbs.Queries.findQryWihtCurrentExtent(aPrjID, GeODinQuery.EnumDesc.XtnQuery).Count > 0)
                    TSItemQueryNew.Available = True
                    TSItemQueryNew.Enabled = isconnected
                    TSItemQueryRmAll.Available = True
                    TSItemQueryRmAll.Enabled = True
                    TSItemQueryUpdAll.Available = False

                ' All other group types offer reload-all, remove-all and update-all, filtered by
                ' the group's own descriptor.
                Case Else

                    TSItemQueryReloadAll.Available = True
                    TSItemQueryReloadAll.Enabled = isconnected

                    TSItemQueryRmAll.Available = True
                    ' Remove-all requires the group to be disconnected, while update-all requires
                    ' it to be connected, so both are never enabled together.
                    TSItemQueryRmAll.Enabled = (Not isconnected AndAlso agdbs.Queries.findQryWihtFClasses(aPrjID, CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)).Count > 0)
                    TSItemQueryUpdAll.Enabled = (isconnected AndAlso agdbs.Queries.findQryWihtFClasses(aPrjID, CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)).Count > 0)
                    TSItemQueryExtentUpdate.Enabled = (isconnected AndAlso Not m_extension.GetQueryExtentMap(False) Is Nothing AndAlso agdbs.Queries.findQryWihtCurrentExtent(aPrjID, CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)).Count > 0)
            End Select

            'Query, Node Konfiguration
        ElseIf TypeOf TVwDatabases.SelectedNode.Tag Is GeODinQuery Then
            ' A single query node: its own Available state is used instead of the parent's
            ' connection.
            aqd = DirectCast(TVwDatabases.SelectedNode.Tag, GeODinQuery)

            isconnected = aqd.State(GeODinQuery.EnumState.Available)

            ' aGConn is True when the query belongs to its database's own project. Otherwise the
            ' project is looked up by ID, and aGConn is False if that project is missing or
            ' flagged PrjUnknown.
            If aqd.PrjID = aqd.Database.PrjID Then
                aGConn = True
            Else
                aPrj = aqd.Database.Projects.Find(Function(aP As GeODinProject) aP.ID = aqd.PrjID)
                aGConn = Not (aPrj Is Nothing OrElse (aPrj.State And GeODinProject.StateEnum.PrjUnknown) = GeODinProject.StateEnum.PrjUnknown)
            End If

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

            ' Without a map view, every extent item stays disabled whatever the query state.
            If Not m_extension.GetMapView() Is Nothing Then

                Dim qryExtentAvl As Boolean
                qryExtentAvl = (isconnected AndAlso Not m_extension.GetQueryExtentMap(False) Is Nothing)

                ' Extent update applies only to queries already in CurrentExtent mode, and full
                ' extent needs nothing more than a connection.
                TSItemQueryExtentUpdate.Enabled = (qryExtentAvl AndAlso aqd.QryExtent = oxModul.geodinQueryExtentType.CurrentExtent)
                TSItemQueryExtentCurrent.Enabled = qryExtentAvl
                TSItemQueryExtentFixed.Enabled = qryExtentAvl
                TSItemQueryExtentFull.Enabled = isconnected
            Else
                TSItemQueryExtentUpdate.Enabled = False
                TSItemQueryExtentCurrent.Enabled = False
                TSItemQueryExtentFixed.Enabled = False
                TSItemQueryExtentFull.Enabled = False
            End If
            TSItemQueryAppSelLoc.Enabled = isconnected

            Select Case aqd.QryDesc

                ' User-defined queries can always be edited and removed, and can never be
                ' reloaded.
                Case GeODinQuery.EnumDesc.XtnQuery
                    TSItemQueryLyrUpdate.Enabled = (isconnected AndAlso aqd.State(GeODinQuery.EnumState.FClassExists))
                    TSItemQueryLyrSelect.Enabled = (isconnected AndAlso aqd.MapLyrRefCollection.Count > 0)
                    TSItemQueryCopy.Enabled = isconnected
                    TSItemQueryEdt.Enabled = True
                    TSItemQueryLyr.Enabled = isconnected
                    TSItemQueryLyrWith.Enabled = isconnected
                    TSItemQueryRename.Enabled = isconnected
                    TSItemQueryRm.Enabled = True

                    TSItemQueryReload.Enabled = False

                    ' The dropdown is filled only for query types that enable layer creation with
                    ' a chosen file.
                    DropDownLyrs_Add(TSItemQueryLyrWith)

                ' Type-level queries cannot be edited or renamed and can be removed only while
                ' disconnected. Reload is offered only for GlqGType, and only when aGConn holds.
                Case GeODinQuery.EnumDesc.LocGType, _
                     GeODinQuery.EnumDesc.GlqGType, _
                     GeODinQuery.EnumDesc.MesGType

                    TSItemQueryLyrUpdate.Enabled = (isconnected AndAlso aqd.State(GeODinQuery.EnumState.FClassExists))
                    TSItemQueryLyrSelect.Enabled = (isconnected AndAlso aqd.MapLyrRefCollection.Count > 0)
                    TSItemQueryCopy.Enabled = isconnected
                    TSItemQueryEdt.Enabled = False
                    TSItemQueryLyr.Enabled = isconnected
                    TSItemQueryLyrWith.Enabled = isconnected
                    TSItemQueryRename.Enabled = False
                    TSItemQueryRm.Enabled = Not isconnected

                    TSItemQueryReload.Enabled = (aGConn AndAlso aqd.QryDesc = GeODinQuery.EnumDesc.GlqGType)

                    DropDownLyrs_Add(TSItemQueryLyrWith)

                ' Node queries base their layer items on the Executable state instead of the
                ' connection. The extent and copy settings below override the map-view block
                ' above, so this ordering matters.
                Case GeODinQuery.EnumDesc.LocNode, GeODinQuery.EnumDesc.MesNode

                    TSItemQueryLyrUpdate.Enabled = (aqd.State(GeODinQuery.EnumState.Executable) AndAlso aqd.State(GeODinQuery.EnumState.FClassExists))
                    TSItemQueryLyrSelect.Enabled = (aqd.State(GeODinQuery.EnumState.Executable) AndAlso aqd.MapLyrRefCollection.Count > 0)
                    TSItemQueryEdt.Enabled = False
                    TSItemQueryLyr.Enabled = (isconnected AndAlso (aqd.State(GeODinQuery.EnumState.Executable) OrElse aqd.State(GeODinQuery.EnumState.FClassExists)))
                    TSItemQueryLyrWith.Enabled = (isconnected AndAlso (aqd.State(GeODinQuery.EnumState.Executable) OrElse aqd.State(GeODinQuery.EnumState.FClassExists)))
                    TSItemQueryRename.Enabled = False
                    TSItemQueryRm.Enabled = Not isconnected
                    TSItemQueryReload.Enabled = aGConn

                    TSItemQueryExtentCurrent.Enabled = False
                    TSItemQueryExtentFixed.Enabled = False
                    TSItemQueryExtentFull.Enabled = False
                    TSItemQueryCopy.Enabled = False

                    DropDownLyrs_Add(TSItemQueryLyrWith)

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Builds the layer submenu: first a Default entry with no file, then a separator and the
    ''' configured layer files, then a separator and the user layer files. Example: two configured
    ''' files and no user files give Default, separator, and two entries.
    ''' </summary>
    Private Sub DropDownLyrs_Add(ByRef aTSItem As ToolStripMenuItem)
        With aTSItem.DropDownItems
            ' aFInfo starts as Nothing so the first entry becomes Default; it is then reused as
            ' the loop variable.
            Dim aFInfo As System.IO.FileInfo = Nothing
            'default dd
            .Add(DropDownLyr(aFInfo, My.Resources.QueryLyrFile_None_16))

            'Layer-Dateien
            Dim aLyrFiles As System.IO.FileInfo() = GeODinXtn.ocSettings.GetConfLyrFiles()
            ' A separator is added only in front of a group that has files, so empty groups leave
            ' no stray separators.
            If aLyrFiles.Count > 0 Then
                aTSItem.DropDownItems.Add(New ToolStripSeparator)
                For Each aFInfo In aLyrFiles
                    .Add(DropDownLyr(aFInfo, My.Resources.QueryLyrFile_Conf_16))
                Next
            End If

            Dim aUserLyrFiles As System.IO.FileInfo() = GeODinXtn.ocSettings.GetUserLyrFiles()
            If aUserLyrFiles.Count > 0 Then
                aTSItem.DropDownItems.Add(New ToolStripSeparator)
                For Each aFInfo In aUserLyrFiles
                    .Add(DropDownLyr(aFInfo, My.Resources.QueryLyrFile_User_16))
                Next
            End If

        End With

    End Sub

    ''' <summary>
    ''' Makes one submenu entry. Its Tag holds the file's full path, or Nothing for Default, and
    ''' DropDownLyrs_Click reads the Tag to choose the layer file.
    ''' </summary>
    Private Function DropDownLyr(ByRef aFileInfo As System.IO.FileInfo, ByRef aImage As Image) As ToolStripItem

        Dim aTmpItem As ToolStripItem
        aTmpItem = New ToolStripMenuItem

        aTmpItem.Image = aImage
        If aFileInfo Is Nothing Then
            aTmpItem.Text = "Default"
            aTmpItem.ToolTipText = "<Standard ohne Layer-File>"
            aTmpItem.Tag = Nothing
        Else
            ' The label is the file name without its extension, so Wells.lyr shows as Wells; the
            ' tooltip shows the full path.
            aTmpItem.Text = System.IO.Path.GetFileNameWithoutExtension(aFileInfo.Name)
            aTmpItem.ToolTipText = aFileInfo.FullName
            aTmpItem.Tag = aFileInfo.FullName
        End If
        ' Every entry shares one click handler and is told apart only by its Tag.
        AddHandler aTmpItem.Click, AddressOf DropDownLyrs_Click
        DropDownLyr = aTmpItem

    End Function

    ''' <summary>
    ''' Adds a layer for the selected query using the chosen layer file, creating the query's
    ''' feature class first if it does not exist yet.
    ''' </summary>
    Private Sub DropDownLyrs_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim aGUID As IntPtr = IntPtr.Zero
        Dim pStrLf As String
        Dim aqd As GeODinQuery
        Dim atmi As System.Windows.Forms.ToolStripMenuItem
        Dim tmpObj As Object
        Dim exQry As GoQueryUpdateException = Nothing

        atmi = TryCast(sender, System.Windows.Forms.ToolStripMenuItem)

        tmpObj = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

        aqd = DirectCast(TVwDatabases.SelectedNode.Tag, GeODinQuery)
        ' A Nothing Tag becomes an empty path, which is what the Default entry passes to
        ' CreateFLayer.
        If atmi.Tag Is Nothing Then
            pStrLf = String.Empty
        Else
            pStrLf = CStr(atmi.Tag)
        End If

        Try

            ' And binds tighter than Or here, so LocNode and MesNode qualify only with the GeoJSON
            ' state, while the other four types always qualify. Any other query type does nothing.
            If aqd.QryDesc = GeODinQuery.EnumDesc.LocGType Or _
                aqd.QryDesc = GeODinQuery.EnumDesc.LocNode And aqd.State(GeODinQuery.EnumState.GeoJSON) Or _
                aqd.QryDesc = GeODinQuery.EnumDesc.GlqGType Or _
                aqd.QryDesc = GeODinQuery.EnumDesc.MesGType Or _
                aqd.QryDesc = GeODinQuery.EnumDesc.MesNode And aqd.State(GeODinQuery.EnumState.GeoJSON) Or _
                aqd.QryDesc = GeODinQuery.EnumDesc.XtnQuery Then
                ' Only a missing feature class triggers an update. For COM-based queries GeODin is
                ' brought to the front first, and SetForegroundWindow is later called with the
                ' handle that call returned; otherwise it is called with IntPtr.Zero.
                If Not aqd.State(GeODinQuery.EnumState.FClassExists) Then
                    If aqd.IsComBased Then aGUID = Drametix.GeODinXtn.GeODinClass.GeODinToTop()
                    Try
                        ' The update exception is stored rather than thrown, so a layer is still
                        ' added if the class exists afterwards, and only then is the message
                        ' shown.
                        aqd.FClassUpdate(True)
                    Catch ex As GoQueryUpdateException
                        exQry = ex
                    End Try
                    Drametix.GeODinXtn.GeODinClass.SetForegroundWindow(aGUID)
                End If
                ' The state is checked again after the update attempt, because the update may or
                ' may not have produced the class.
                If aqd.State(GeODinQuery.EnumState.FClassExists) Then
                    aqd.CreateFLayer(pStrLf)
                End If
                If Not exQry Is Nothing Then
                    MsgBox(exQry.Message, vbExclamation Or vbMsgBoxHelp, GeODinModule.gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
                End If

            End If

        Catch ex As Exception
            'Klasse exisitiert noch nicht, ggf. Refresh notwendig!
            GeODinModule.gGeODin.Log.Critical("DropDownLyrs_Click ....", New String() {ex.Message, ex.StackTrace})
        End Try

    End Sub


    ''' <summary>
    ''' Maps the group descriptor to a type code for SelectObject: 1 for LocClass, 2 for MesClass
    ''' and 0 for everything else. The database and project ID come from the parent node, resolved
    ''' the same way as in ConMenQuery_Opening.
    ''' </summary>
    Private Sub TSItemQueryAppSelLocAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        If 0 = GeODinObject.Startup() Then

            Dim agdbs As GeODinDatabase
            Dim [type] As Integer

            Select Case CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)
                Case GeODinQuery.EnumDesc.LocClass
                    [type] = 1
                Case GeODinQuery.EnumDesc.MesClass
                    [type] = 2
                Case Else
                    [type] = 0
            End Select

            Dim aPrjID As String
            If TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase Then
                agdbs = DirectCast(TVwDatabases.SelectedNode.Parent.Tag, GeODinDatabase)
                aPrjID = agdbs.PrjID
            ElseIf TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject Then
                Dim aPrj As GeODinProject = CType(TVwDatabases.SelectedNode.Parent.Tag, GeODinProject)
                agdbs = aPrj.Database
                aPrjID = aPrj.ID
            Else
                agdbs = Nothing
                aPrjID = ""
            End If

            ' If the parent is neither a database nor a project, nothing happens.
            If Not agdbs Is Nothing Then
                ' A result of 0 brings the GeODin COM object to the front; any other result shows
                ' the application's exception message.
                Dim lRes As Integer = GeODinModule.gGeODin.App.SelectObject(agdbs, [type], aPrjID, "")
                If lRes = 0 Then
                    GeODinModule.gGeODin.App.ComObjectToTop()
                Else
                    MsgBox(GeODinModule.gGeODin.App.ExceptionMsg, MsgBoxStyle.Exclamation, "GeODin Error")
                End If
            End If

        End If
    End Sub


    Private Sub TSItemQueryAppSelLoc_Click(ByVal sender As Object, ByVal e As EventArgs)
        If 0 = GeODinObject.Startup() Then
            Dim aqd As GeODinQuery
            aqd = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)

            aqd.OnAppSelectLocation()
        End If

    End Sub


    ''' <summary>
    ''' Reloads the selected query and then redraws the map.
    ''' </summary>
    Private Sub TSItemQueryReload_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim aqd As GeODinQuery
        aqd = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
        aqd.Refresh(-1)
        MxRefresh()

    End Sub


    Private Sub TSItemQueryCopy_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim aQry, aNew As GeODinQuery
        Try
            aQry = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)

            ' The copy is built from the selected query, and its GUID is later used as the tree
            ' key to select its node.
            aNew = New GeODinQuery(aQry)

            ' The XtnQuery branch below the grandparent is rebuilt whatever the source query's
            ' type, and the copy is then found by its GUID as node key. Failures are logged.
            TVwDatabases_UpdateQryTree(TVwDatabases.SelectedNode.Parent.Parent, GeODinQuery.EnumDesc.XtnQuery)
            ' Expands the selected node and moves the selection to the copy's node, looked up by
            ' GUID.
            TVwDatabases.SelectedNode.Expand()
            TVwDatabases.SelectedNode = TVwDatabases.SelectedNode.Nodes(aNew.GUID)
        Catch ex As Exception
            GeODinModule.gGeODin.Log.Critical("TSItemQueryCopy_Click ....", New String() {ex.Message, ex.StackTrace})
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new user-defined query under the selected group. A database parent supplies its
    ''' PrjID and an empty name, while a project parent supplies its ID and name.
    ''' </summary>
    Private Sub TSItemQueryNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim db As GeODinDatabase
        Dim aprj As GeODinProject
        Dim aID, aName As String

        If TypeOf (TVwDatabases.SelectedNode.Parent.Tag) Is GeODinDatabase Then
            db = DirectCast(TVwDatabases.SelectedNode.Parent.Tag, GeODinDatabase)
            aID = db.PrjID
            aName = ""
        ElseIf TypeOf (TVwDatabases.SelectedNode.Parent.Tag) Is GeODinProject Then
            aprj = DirectCast(TVwDatabases.SelectedNode.Parent.Tag, GeODinProject)
            db = aprj.Database
            aID = aprj.ID
            aName = aprj.Name
        Else
            db = Nothing
            aID = ""
            aName = ""
        End If

        ' db can be Nothing here when the parent is neither a database nor a project.
        Dim aQry As New GeODinQuery(db, aID, aName, GeODinQuery.EnumDesc.XtnQuery)

        ' The tree is rebuilt for the selected group's descriptor, and then the new query's node
        ' is selected by its GUID.
        TVwDatabases_UpdateQryTree(TVwDatabases.SelectedNode.Parent, CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc))
        TVwDatabases.SelectedNode.Expand()
        TVwDatabases.SelectedNode = TVwDatabases.SelectedNode.Nodes(aQry.GUID)

    End Sub


    Private Sub TSItemQueryEdt_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' The document is obtained before the dialog opens so the map can be redrawn after OK.
        Dim pMxDoc As IMxDocument = CType(GeODinModule.gGeODin.Application.Document, IMxDocument)

        Try

            Dim aform As GeODinSqlQueryBuilder
            Dim aqry As GeODinQuery
            Dim adlgresult As DialogResult
            Dim rect As Rectangle = GeODinModule.gGeODin.GetActiveViewRectangle()

            aqry = DirectCast(TVwDatabases.SelectedNode.Tag, GeODinQuery)

            aform = New GeODinSqlQueryBuilder
            ' Manual start position is needed for Left and Top to take effect, which places the
            ' dialog at the active view's top-left corner.
            aform.StartPosition = FormStartPosition.Manual
            aform.Left = rect.Left
            aform.Top = rect.Top

            aform.Text = TSItemQueryEdt.Text & " - " & aqry.Name
            ' The query builder receives the query through its Tag.
            aform.Tag = TVwDatabases.SelectedNode.Tag

            adlgresult = aform.ShowDialog()
            ' The form is disposed right after ShowDialog, and only the result is kept.
            aform.Dispose()

            If adlgresult = DialogResult.OK Then

                ' Nothing as the rectangle invalidates the whole screen display, with erase set
                ' and cache 0, so the edited query shows up on the map.
                pMxDoc.ActiveView.ScreenDisplay.Invalidate(Nothing, True, 0)

            End If

        Catch ex As Exception
            GeODinModule.gGeODin.Log.Critical("TSItemQueryEdt_Click ....", New String() {ex.Message, ex.StackTrace})
        End Try

    End Sub

    ''' <summary>
    ''' Behaves exactly like double-clicking the query node.
    ''' </summary>
    Private Sub TSItemQueryLyr_Click(ByVal sender As Object, ByVal e As EventArgs)

        Try
            Dim qd As GeODinQuery

            Dim tmp As Object = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

            qd = DirectCast(TVwDatabases.SelectedNode.Tag, GeODinQuery)
            'Doubleclick on query node
            qd.OnDoubleClick(TVwDatabases.SelectedNode)
        Catch ex As Exception
            GeODinModule.gGeODin.Log.Critical("TSItemQueryLyr_Click ....", New String() {ex.Message, ex.StackTrace})
        End Try

    End Sub

    ''' <summary>
    ''' Rename applies only to user-defined queries: label editing is turned on and editing of the
    ''' selected node starts. If that fails, label editing is switched off again.
    ''' </summary>
    Private Sub TSItemQueryRename_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim aqd As GeODinQuery
            aqd = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
            If aqd.QryDesc = GeODinQuery.EnumDesc.XtnQuery Then
                TVwDatabases.LabelEdit = True
                TVwDatabases.SelectedNode.BeginEdit()
            End If
        Catch ex As Exception
            TVwDatabases.LabelEdit = False
        End Try

    End Sub


#End Region

End Class
