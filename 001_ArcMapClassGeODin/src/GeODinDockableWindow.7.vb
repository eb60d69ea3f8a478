' Runs the context-menu commands of the TVwDatabases tree in this dockable window. Most handlers
' read the selected node's Tag: a GeODinQuery on a query node, or a GeODinQuery.EnumDesc class
' kind on a class node. For class nodes, the handler gets the database and project id from the
' parent node's Tag, which is either a GeODinDatabase or a GeODinProject. The commands create,
' copy, rename, remove, reload or re-extent queries and build or update their feature classes and
' map layers. Each one ends by rebuilding the tree branch through TVwDatabases_UpdateQryTree, by
' repainting through MxRefresh, or by both. For COM-based queries, the external application's
' window is raised first and a saved window handle is given the foreground afterwards.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Desktop

Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements IDockableWindowDef, IDockableWindowImageDef, IXtnExplorer

    ''' <summary>
    ''' Builds the selected query's feature class if it is missing, then creates its map layer
    ''' through CreateFLayer. The clicked menu item's Tag names the target and is passed on
    ''' unchanged. There is no Handles clause, so this runs only when the handler is attached with
    ''' AddHandler.
    ''' </summary>
    Private Sub DropDownLyrs_Click(sender As Object, e As EventArgs)
        Dim ObjToolStripMenuItem As ToolStripMenuItem
        Dim CurrentQuery As GeODinQuery
        Dim act_map_layer_name As String
        ' Stays Nothing unless FClassUpdate fails. The failure is kept rather than rethrown, so
        ' layer creation is still attempted and the message appears only after that.
        Dim ObjException As GoQueryUpdateException = Nothing
        ' Stays IntPtr.Zero for queries that are not COM-based, and that zero is what gets passed
        ' to SetForegroundWindow.
        Dim hwnd As IntPtr = IntPtr.Zero

        ObjToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

        ' The selected node must be a query node whose Tag holds a GeODinQuery.
        CurrentQuery = TVwDatabases.SelectedNode.Tag

        ' A menu item with no Tag gives an empty layer name rather than Nothing.
        If (ObjToolStripMenuItem.Tag Is Nothing) Then
            act_map_layer_name = String.Empty
        Else
            act_map_layer_name = CType(ObjToolStripMenuItem.Tag, String)
        End If

        Try

            ' Only these kinds get a layer: any LocGType, GlqGType, MesGType or XtnQuery query,
            ' plus LocNode and MesNode queries whose GeoJSON state is set. VB binds And tighter
            ' than Or, and these operators do not short-circuit, so every term is evaluated.
            If (CurrentQuery.QryDesc = GeODinQuery.EnumDesc.LocGType) Or
                (CurrentQuery.QryDesc = GeODinQuery.EnumDesc.LocNode And CurrentQuery.State(GeODinQuery.EnumState.GeoJSON)) Or
                (CurrentQuery.QryDesc = GeODinQuery.EnumDesc.GlqGType) Or
                (CurrentQuery.QryDesc = GeODinQuery.EnumDesc.MesGType) Or
                (CurrentQuery.QryDesc = GeODinQuery.EnumDesc.MesNode And CurrentQuery.State(GeODinQuery.EnumState.GeoJSON)) Or
                (CurrentQuery.QryDesc = GeODinQuery.EnumDesc.XtnQuery) Then

                ' An existing feature class is reused as is; only a missing one is built, with
                ' FClassUpdate(True).
                If Not (CurrentQuery.State(GeODinQuery.EnumState.FClassExists)) Then
                    ' The external application is raised only for COM-based queries, and its
                    ' returned handle is kept for the restore below.
                    If (CurrentQuery.IsComBased = True) Then
                        hwnd = Drametix.GeODinXtn.GeODinClass.GeODinToTop()
                    End If
                    Try
                        ' A GoQueryUpdateException is caught here so the foreground restore still
                        ' runs. Any other exception skips the restore and reaches the outer Catch.
                        CurrentQuery.FClassUpdate(True)
                    Catch ex As GoQueryUpdateException
                        ObjException = ex
                    End Try
                    Drametix.GeODinXtn.GeODinClass.SetForegroundWindow(hwnd)
                End If

                ' The state is checked again after the update because FClassUpdate may have
                ' created the class. If it still does not exist, no layer is made, and only the
                ' stored error is shown.
                If (CurrentQuery.State(GeODinQuery.EnumState.FClassExists)) Then Call CurrentQuery.CreateFLayer(act_map_layer_name)

                If Not ObjException Is Nothing Then
                    MsgBox(ObjException.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, GeODinModule.gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
                End If

            End If

        Catch exApp As Exception
            ' Unexpected failures are only logged as critical. The user sees no message.
            GeODinModule.gGeODin.Log.Critical("DropDownLyrs_Click ....", exApp.Message, exApp.StackTrace)
        End Try

    End Sub

    ' Select Menu Query All
    Private Sub TSItemQueryAppSelLocAll_Click(sender As Object, e As EventArgs) Handles TSItemQueryAppSelLocAll.Click
        ' Class kind of the selected node, translated below into the integer code that
        ' SelectObject expects.
        Dim GeObjectFType As GeODinQuery.EnumDesc
        Dim GeObjectGlqFType As Integer


        If GeODinObject.Startup <> 0 Then Exit Sub

        ' get the object type
        GeObjectFType = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)
        ' LocClass maps to 1, MesClass to 2 and every other kind to 0. For example, a MesClass
        ' node selects with code 2.
        Select Case GeObjectFType
            Case GeODinQuery.EnumDesc.LocClass
                GeObjectGlqFType = 1
            Case GeODinQuery.EnumDesc.MesClass
                GeObjectGlqFType = 2
            Case Else
                GeObjectGlqFType = 0
        End Select

        ' The parent node decides the scope. A GeODinDatabase parent means the main project, with
        ' its id from PrjID(). A GeODinProject parent gives a sub project, with its Database and
        ' ID.
        Dim CurrDatabase As GeODinDatabase
        Dim PrjId As String
        ' Get Query Type
        If (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase) Then
            ' Main Project
            CurrDatabase = TVwDatabases.SelectedNode.Parent.Tag
            PrjId = CurrDatabase.PrjID()
        ElseIf (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject) Then
            ' Sub Projects
            Dim GeODinPrj As GeODinProject = TVwDatabases.SelectedNode.Parent.Tag
            CurrDatabase = GeODinPrj.Database
            PrjId = GeODinPrj.ID
        Else
            CurrDatabase = Nothing
            PrjId = ""
        End If

        ' A parent of any other type leaves nothing to select, so the handler returns silently.
        If CurrDatabase Is Nothing Then Exit Sub

        ' Select Object from (external) GeODin Application and switch to current program object (if other instance of GeODin program is loaded (ComObject))
        If GeODinModule.gGeODin.App.SelectObject(CurrDatabase, GeObjectGlqFType, PrjId, "") = 0 Then
            ' A zero return from SelectObject counts as success, and the COM object is raised. Any
            ' other value shows App.ExceptionMsg under a fixed caption.
            GeODinModule.gGeODin.App.ComObjectToTop()
        Else
            MsgBox(GeODinModule.gGeODin.App.ExceptionMsg, MsgBoxStyle.Exclamation, "GeODin Error")
        End If
    End Sub

    ' Select Menu Query App Sel Loc
    Private Sub TSItemQueryAppSelLoc_Click(sender As Object, e As EventArgs) Handles TSItemQueryAppSelLoc.Click
        ' Like the select-all command, this does nothing while GeODinObject.Startup is nonzero.
        If GeODinObject.Startup <> 0 Then Exit Sub
        Call CType(TVwDatabases.SelectedNode.Tag, GeODinQuery).OnAppSelectLocation()
    End Sub

    ' Select Menu Query Reload
    Private Sub TSItemQueryReload_Click(sender As Object, e As EventArgs) Handles TSItemQueryReload.Click
        ' Reloads the selected query with Refresh(-1), then repaints the map so redrawn layers
        ' show the reloaded data.
        Call CType(TVwDatabases.SelectedNode.Tag, GeODinQuery).Refresh(-1)
        Call MxRefresh()
    End Sub

    ' Select Menu Query Copy
    Private Sub TSItemQueryCopy_Click(sender As Object, e As EventArgs) Handles TSItemQueryCopy.Click
        Dim CurrentQuery As GeODinQuery
        Dim NewQuery As GeODinQuery

        Try
            CurrentQuery = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
            ' The copy is built from the current query by the copy constructor. Its tree node is
            ' looked up only after the rebuild below, through GetNode.
            NewQuery = New GeODinQuery(CurrentQuery)
            ' The copy is an XtnQuery, whatever kind the source query is: the grandparent's
            ' Extension Queries class node is rebuilt and the copy's node selected there.
            Call TVwDatabases_UpdateQryTree(TVwDatabases.SelectedNode.Parent.Parent, GeODinQuery.EnumDesc.XtnClass)
            Call TVwDatabases.SelectedNode.Expand()
            TVwDatabases.SelectedNode = NewQuery.GetNode()
        Catch exApp As Exception
            ' Any failure, including a selected node whose Tag is not a GeODinQuery, is reported
            ' through XtnControls.MsgBox.Except.
            XtnControls.MsgBox.Except(Me, exApp)
        End Try
    End Sub

    ' Select Menu Query New
    Private Sub TSItemQueryNew_Click(sender As Object, e As EventArgs) Handles TSItemQueryNew.Click
        ' The selected node is a class node, and its parent supplies the database and project. For
        ' a sub project, the project name also goes to the new query; for the main project, the
        ' name is empty.
        Dim CurrDatabase As GeODinDatabase
        Dim PrjId, PrjName As String
        Dim NewQuery As GeODinQuery

        ' Get Query Type
        If (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase) Then
            ' Main Project
            CurrDatabase = TVwDatabases.SelectedNode.Parent.Tag
            PrjId = CurrDatabase.PrjID()
            PrjName = ""
        ElseIf (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject) Then
            ' Sub Projects
            Dim GeODinPrj As GeODinProject = TVwDatabases.SelectedNode.Parent.Tag
            CurrDatabase = GeODinPrj.Database
            PrjId = GeODinPrj.ID        ' PrjId field is GeODin DB
            PrjName = GeODinPrj.Name
        Else
            CurrDatabase = Nothing
            PrjId = ""
            PrjName = ""
        End If
        ' New queries are always created as XtnQuery, whatever class node the command was started
        ' from.
        NewQuery = New GeODinQuery(CurrDatabase, PrjId, PrjName, GeODinQuery.EnumDesc.XtnQuery)

        ' Rebuilds the class branch, using the selected node's Tag as the class kind, so the new
        ' query gets its child node.
        Call TVwDatabases_UpdateQryTree(TVwDatabases.SelectedNode.Parent, TVwDatabases.SelectedNode.Tag)
        Call TVwDatabases.SelectedNode.Expand()
        ' Selects the new query by looking up its GUID as the node key among the rebuilt children.
        ' This depends on the rebuild keying query nodes by GUID.
        TVwDatabases.SelectedNode = TVwDatabases.SelectedNode.Nodes.Item(NewQuery.GUID)
    End Sub

    ' Select Menu Query Edt
    Private Sub TSItemQueryEdt_Click(sender As Object, e As EventArgs) Handles TSItemQueryEdt.Click
        Dim doc As IMxDocument = CType(gGeODin.Application.Document, IMxDocument)

        Try
            Dim CurrentQuery As GeODinQuery
            ' The query builder is placed at the top-left corner of the active map view rectangle.
            Dim rect As Rectangle = gGeODin.GetActiveViewRectangle()
            CurrentQuery = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)

            Dim ObjfrmSqlQueryMdl As New GeODinSqlQueryBuilder()

            ' Manual start position is required; otherwise WinForms ignores the Left and Top
            ' values set next.
            ObjfrmSqlQueryMdl.StartPosition = FormStartPosition.Manual

            ObjfrmSqlQueryMdl.Left = rect.Left
            ObjfrmSqlQueryMdl.Top = rect.Top

            ObjfrmSqlQueryMdl.Text = TSItemQueryEdt.Text & " - " & CurrentQuery.Name
            ' The builder receives the query object through its Tag, not through a constructor
            ' argument.
            ObjfrmSqlQueryMdl.Tag = TVwDatabases.SelectedNode.Tag

            If (ObjfrmSqlQueryMdl.ShowDialog() = DialogResult.OK) Then
                ' Only an OK result repaints the active view, and with no rectangle given. Cancel
                ' leaves the display untouched.
                Call doc.ActiveView.ScreenDisplay.Invalidate(Nothing, True, CShort(False))
            End If
            ' A form shown with ShowDialog is not disposed when it closes, so it is released
            ' explicitly.
            ObjfrmSqlQueryMdl.Dispose()

        Catch exApp As Exception
            XtnControls.MsgBox.Except(Me, exApp)
        End Try
    End Sub

    ' Select Menu Query Lyr
    Private Sub TSItemQueryLyr_Click(sender As Object, e As EventArgs) Handles TSItemQueryLyr.Click
        Try
            TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)
            Dim ObjQuery As GeODinQuery
            ObjQuery = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
            ' Reuses the query's double-click behaviour, so this menu command acts exactly like
            ' double-clicking the node.
            ObjQuery.OnDoubleClick(TVwDatabases.SelectedNode)
        Catch ex As Exception
            GeODinModule.gGeODin.Log.Critical("TSItemQueryLyr_Click ....", ex.Message, ex.StackTrace)
        End Try
    End Sub

    ' Select Menu Query Rename 
    Private Sub TSItemQueryRename_Click(sender As Object, e As EventArgs) Handles TSItemQueryRename.Click
        Dim CurrentQuery As GeODinQuery
        Try
            CurrentQuery = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
            ' Only XtnQuery nodes can be renamed; for other kinds the command does nothing.
            If (CurrentQuery.QryDesc = GeODinQuery.EnumDesc.XtnQuery) Then
                ' LabelEdit must be True before BeginEdit, because TreeView refuses to start
                ' editing otherwise.
                TVwDatabases.LabelEdit = True
                Call TVwDatabases.SelectedNode.BeginEdit()
            End If
        Catch exApp As Exception
            ' On any failure, label editing is switched back off so other nodes cannot be renamed
            ' by accident.
            TVwDatabases.LabelEdit = False
        End Try
    End Sub

    ' Select Menu Query Remove 
    Private Sub TSItemQueryRm_Click(sender As Object, e As EventArgs) Handles TSItemQueryRm.Click
        Dim doc As IMxDocument = CType(gGeODin.Application.Document, IMxDocument)
        Dim pCaption As String = ""
        Dim pText As String = TSItemQueryRm.Text
        Dim pButtonsEnum As MessageBoxButtons = MessageBoxButtons.OKCancel
        Dim pResult As DialogResult
        Try
            Dim CurrentQuery As GeODinQuery
            Dim ListMapLyrRef As List(Of GeODinQuery.MapLyrReference)

            CurrentQuery = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
            ' Map/layer pairs that show this query. They are listed in the confirmation so the
            ' user sees which layers go away.
            ListMapLyrRef = CurrentQuery.MapLyrRefCollection

            ' Message text
            pCaption = String.Format(gGeODin.GetResTerm("dlgMessRemove_Query"), vbNewLine, pCaption, CurrentQuery.Name)

            ' Each String.Format pass puts the text built so far in {1} and appends a new line.
            ' For two layers, the caption gets the "dlgMessRemove_Layer_N" text and then two lines
            ' shaped like "•  MapName  »LayerName«".
            If ListMapLyrRef.Count > 0 Then
                pCaption = String.Format(gGeODin.GetResTerm(IIf(ListMapLyrRef.Count = 1, "dlgMessRemove_Layer_1", "dlgMessRemove_Layer_N")), vbNewLine, pCaption)

                For Each item In CurrentQuery.MapLyrRefCollection
                    pCaption = String.Format("{1}{0} •  {2}  »{3}«", vbNewLine, pCaption, item.Map.Name, item.Layer.Name)
                Next item
            End If

            ' Button2 (Cancel) is the default, so pressing Enter does not delete.
            pResult = MessageBox.Show(Me, pCaption, pText, pButtonsEnum, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)

            If pResult = DialogResult.OK Then

                ' The query is removed before its tree node, and the document contents are then
                ' updated so the table of contents drops the removed layers.
                Call CurrentQuery.Remove()
                Call TVwDatabases.SelectedNode.Remove()
                Call doc.UpdateContents()
            End If
        Catch exApp As Exception
            XtnControls.MsgBox.Except(Me, exApp)
        End Try
    End Sub

    ' Select Menu Query Remove All
    Private Sub TSItemQueryRmAll_Click(sender As Object, e As EventArgs) Handles TSItemQueryRmAll.Click
        Dim doc As IMxDocument = CType(gGeODin.Application.Document, IMxDocument)
        Dim CurrDatabase As GeODinDatabase
        Dim CurrGeODinPrj As GeODinProject
        Dim CurrentQuery As GeODinQuery
        Dim ObjColQuery As List(Of GeODinQuery)

        Dim pCaption As String = ""
        Dim pText As String = TSItemQueryRmAll.Text
        Dim pButtonsEnum As MessageBoxButtons = MessageBoxButtons.OKCancel
        Dim pResult As DialogResult
        Try
            ' Get Database
            Dim itemGeODinType As GeODinQuery.EnumDesc = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)
            Dim pPrjId As String
            If (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase) Then
                ' Main Project
                CurrDatabase = TVwDatabases.SelectedNode.Parent.Tag
                pPrjId = CurrDatabase.PrjID()
            ElseIf (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject) Then
                ' Sub Projects
                CurrGeODinPrj = CType(TVwDatabases.SelectedNode.Parent.Tag, GeODinProject)
                CurrDatabase = CurrGeODinPrj.Database
                pPrjId = CurrGeODinPrj.ID        ' PrjId field is GeODin DB
                Dim pPrjName As String = CurrGeODinPrj.Name
            Else
                ' Database
                CurrDatabase = Nothing
                pPrjId = ""
            End If

            ' Get Query Refrence
            ObjColQuery = CurrDatabase.Queries.FindAll(Function(X As GeODinQuery) ((X.QryDesc And GeODinQuery.EnumDesc.ClsMask) = itemGeODinType And X.PrjID = pPrjId))

            ' Queries were chosen by masking QryDesc with ClsMask and matching both the class kind
            ' and the project id. The singular text is used only for exactly one query, so zero or
            ' several get the "_N" text.
            pCaption = String.Format(gGeODin.GetResTerm(IIf(ObjColQuery.Count = 1, "dlgMessRemove_Query_1", "dlgMessRemove_Query_N")), "", pCaption)

            ' Adds one bullet line with the quoted name for each matched query.
            For Each CurrentQuery In ObjColQuery
                pCaption = String.Format("{1}{0} •  »{2}«", vbNewLine, pCaption, CurrentQuery.Name)
            Next CurrentQuery
            ' The list is then wrapped in the "dlgMessRemove_Layers" text, with a new line as
            ' argument {0}.
            pCaption = String.Format(gGeODin.GetResTerm("dlgMessRemove_Layers"), vbNewLine, pCaption)

            pResult = MessageBox.Show(Me, pCaption, pText, pButtonsEnum, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)

            If pResult = DialogResult.OK Then

                ' Every matched query is removed. The class node's children are then cleared in
                ' one step instead of being rebuilt.
                For Each CurrentQuery In ObjColQuery
                    Call CurrentQuery.Remove()
                Next CurrentQuery
                Call TVwDatabases.SelectedNode.Nodes.Clear()
                Call doc.UpdateContents()
            End If
        Catch exApp As Exception
            XtnControls.MsgBox.Except(Me, exApp)
        End Try
    End Sub

    ' Select Menu Query Update All
    Private Sub TSItemQueryUpdAll_Click(sender As Object, e As EventArgs) Handles TSItemQueryUpdAll.Click
        ' The selected node is a class node. Its Tag, the class kind, is what finally goes to
        ' TVwDatabases_UpdateQryTree together with the parent node to rebuild the branch.
        Dim itemGeODinType As GeODinQuery.EnumDesc = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)

        ' Get Database and PrjID
        If (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase) Then
            Dim PrjId As String = CType(TVwDatabases.SelectedNode.Parent.Tag, GeODinDatabase).PrjID
        ElseIf (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject) Then
            Dim GeODinPrj As GeODinProject = TVwDatabases.SelectedNode.Parent.Tag
            Dim CurrentDatabase As GeODinDatabase = GeODinPrj.Database
            Dim PrjID As String = GeODinPrj.ID
            Dim PrjName As String = GeODinPrj.Name
        End If

        Select Case itemGeODinType
            Case GeODinQuery.EnumDesc.LocNode
            Case GeODinQuery.EnumDesc.MesNode
        End Select

        ' Update Tree
        Call TVwDatabases_UpdateQryTree(TVwDatabases.SelectedNode.Parent, TVwDatabases.SelectedNode.Tag)
    End Sub

    ' Select Menu Query Lyr Update
    Private Sub TSItemQueryLyrUpdate_Click(sender As Object, e As EventArgs) Handles TSItemQueryLyrUpdate.Click
        TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)
        Dim ObjQuery As GeODinQuery
        Dim String_TelvirixException As String = ""
        Dim hwnd As IntPtr = IntPtr.Zero
        ' The cast runs before the Try, so the selected node must hold a GeODinQuery.
        ObjQuery = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)

        Try
            ' COM-based queries raise the external application before the update, keeping its
            ' handle for the restore.
            If ObjQuery.IsComBased Then
                hwnd = Drametix.GeODinXtn.GeODinClass.GeODinToTop()
            End If
            ' Rebuilds the existing query's feature class. Unlike the layer drop-down, this passes
            ' False.
            Call ObjQuery.FClassUpdate(False)
        Catch ex As Exception
            ' Any exception's text is kept. On success the string stays empty.
            String_TelvirixException = ex.Message
        End Try
        Drametix.GeODinXtn.GeODinClass.SetForegroundWindow(hwnd)
        Call MxRefresh()
        ' Called even after success, with an empty string, using the menu item's resource caption
        ' as title.
        UI.Common.showExceptionMsgBox(String_TelvirixException, CStr(gGeODin.getResCaption(sender)))
    End Sub

    ' Select Menu View Select
    Private Sub TSItemQueryLyrSelect_Click(sender As Object, e As EventArgs) Handles TSItemQueryLyrSelect.Click
        Try
            ' Writes a debug entry made of this class's name and this method's name.
            XtnControls.Log.Debug(String.Format("{0}.{1}", Me.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name))
            Dim ObjQuery As GeODinQuery
            ObjQuery = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
            ' Hands the query to XtnControls.ContentsViewSelect.
            XtnControls.ContentsViewSelect(ObjQuery)

        Catch ex As Exception
            XtnControls.MsgBox.Except(Me, ex)
        End Try
    End Sub


    ' Select Menu Reload All
    Private Sub TSItemQueryReloadAll_Click(sender As Object, e As EventArgs) Handles TSItemQueryReloadAll.Click
        ' The selected node is a class node; its Tag tells which class of queries to reload.
        Dim itemGeODinType As GeODinQuery.EnumDesc = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)

        ' Get Database and PrjID
        Dim CurrDatabase As GeODinDatabase
        Dim pPrjId As String
        If (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase) Then
            ' Main Project
            CurrDatabase = TVwDatabases.SelectedNode.Parent.Tag
            pPrjId = CurrDatabase.PrjID
        ElseIf (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject) Then
            ' Sub Projects
            Dim GeODinPrj As GeODinProject = TVwDatabases.SelectedNode.Parent.Tag
            CurrDatabase = GeODinPrj.Database
            pPrjId = GeODinPrj.ID        ' PrjId field is GeODin DB
        Else
            CurrDatabase = Nothing
            pPrjId = ""
        End If
        If CurrDatabase Is Nothing Then Exit Sub

        ' Only LocClass and MesClass nodes reload. Any other class kind makes the command do
        ' nothing.
        Select Case itemGeODinType
            Case GeODinQuery.EnumDesc.LocClass, GeODinQuery.EnumDesc.MesClass
                ' Reload all Query and Location
                Call CurrDatabase.Refresh_Queries(pPrjId, itemGeODinType)

                ' Update Tree
                Call TVwDatabases_UpdateQryTree(TVwDatabases.SelectedNode.Parent, itemGeODinType)
                ' The queries are reloaded, the branch is rebuilt and the map is repainted, in
                ' that order, so the tree and the layers show the reloaded queries.
                Call MxRefresh()
        End Select
    End Sub

    ' Select Menu Query Lyr Update All
    Private Sub TSItemQueryLyrUpdateAll_Click(sender As Object, e As EventArgs) Handles TSItemQueryLyrUpdateAll.Click
        ' Class kind from the selected node. It restricts the update to this project's queries of
        ' that class.
        Dim itemGeODinType As GeODinQuery.EnumDesc = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)
        Dim CurrDatabase As GeODinDatabase
        Dim pPrjId As String
        ' Get Database and PrjID
        If (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase) Then
            ' Main Project
            CurrDatabase = TVwDatabases.SelectedNode.Parent.Tag
            pPrjId = CurrDatabase.PrjID
        ElseIf (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject) Then
            ' Sub Projects
            Dim GeODinPrj As GeODinProject = TVwDatabases.SelectedNode.Parent.Tag
            CurrDatabase = GeODinPrj.Database
            pPrjId = GeODinPrj.ID
        Else
            CurrDatabase = Nothing
            pPrjId = ""
        End If

        If Not (CurrDatabase Is Nothing) Then

            ' Starts as None, so with no COM query that has a feature class, the update runs
            ' without any prompt.
            Dim result = DialogResult.None
            Dim hwnd As IntPtr = IntPtr.Zero
            If (CurrDatabase.Queries.ExistsComQryWithFClass(pPrjId, itemGeODinType) = True) Then
                ' The user is asked only when such COM queries exist. OK raises the external
                ' application, Abort cancels everything, and any other answer still updates
                ' without raising it.
                result = UI.Common.IsComQueryUpdatable(CurrDatabase, CStr(gGeODin.getResCaption(sender)))
                If (result = DialogResult.OK) Then
                    ' The window that is in front now is saved before raising the external
                    ' application, so it can be restored afterwards.
                    hwnd = Drametix.GeODinXtn.GeODinClass.GetForegroundWindow()
                    Drametix.GeODinXtn.GeODinClass.GeODinToTop()
                End If
            End If

            If Not (result = DialogResult.Abort) Then

                TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

                Dim String_QueryExceptions As String = ""
                Dim ActiveQuery As GeODinQuery
                ' Each query of this project and class that has a feature class is rebuilt in
                ' turn.
                For Each ActiveQuery In CurrDatabase.Queries.findQryWihtFClasses(pPrjId, itemGeODinType)
                    Try
                        Call ActiveQuery.FClassUpdate(False)
                    Catch excp As GoQueryUpdateException
                        ' A failing query does not stop the loop. Its message is appended after a
                        ' new line, so two failures A and B give a new line, then A, a new line,
                        ' then B.
                        String_QueryExceptions = String.Format("{0}{1}{2}", String_QueryExceptions, vbNewLine, excp.Message)
                    End Try
                Next
                ' The handle is still zero unless the OK branch saved one.
                Drametix.GeODinXtn.GeODinClass.SetForegroundWindow(hwnd)
                Call MxRefresh()
                Call UI.Common.showExceptionMsgBox(String_QueryExceptions, CStr(gGeODin.getResCaption(sender)))

            End If


        End If

    End Sub

    ' convert to Current Extent
    Private Sub TSItemQueryExtentCurrent_Click(sender As Object, e As EventArgs) Handles TSItemQueryExtentCurrent.Click
        Dim ObjException As GoQueryUpdateException = Nothing
        Call TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)
        Dim ObjQuery As GeODinQuery
        ' The cast runs before the Try, so the selected node must hold a GeODinQuery.
        ObjQuery = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
        Try
            ' Switches the query to the current-extent type. Only a GoQueryUpdateException is
            ' caught, and it is shown after the repaint.
            ObjQuery.SetQueryExtent(Nothing, oxModul.geodinQueryExtentType.CurrentExtent)
        Catch ex As GoQueryUpdateException
            ObjException = ex
        End Try

        Call MxRefresh()

        If Not ObjException Is Nothing Then
            MsgBox(ObjException.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, GeODinModule.gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End If
    End Sub

    ' convert to Fixed Extent
    Private Sub TSItemQueryExtentFixed_Click(sender As Object, e As EventArgs) Handles TSItemQueryExtentFixed.Click
        Dim ObjException As GoQueryUpdateException = Nothing
        Call TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)
        Dim ObjQuery As GeODinQuery
        ObjQuery = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
        Try
            ' Same flow as the current-extent command, but it switches the query to the
            ' fixed-extent type.
            ObjQuery.SetQueryExtent(Nothing, oxModul.geodinQueryExtentType.FixedExtent)
        Catch ex As GoQueryUpdateException
            ObjException = ex
        End Try

        Call MxRefresh()

        If Not ObjException Is Nothing Then
            MsgBox(ObjException.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, GeODinModule.gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End If
    End Sub

    ' convert to full extent
    Private Sub TSItemQueryExtentFull_Click(sender As Object, e As EventArgs) Handles TSItemQueryExtentFull.Click
        Dim ObjException As GoQueryUpdateException = Nothing
        Call TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)
        Dim ObjQuery As GeODinQuery
        ObjQuery = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery)
        Try
            ' Same flow again, switching the query to the full-extent type. The error dialog
            ' appears only after the map has been repainted.
            ObjQuery.SetQueryExtent(Nothing, oxModul.geodinQueryExtentType.FullExtent)
        Catch ex As GoQueryUpdateException
            ObjException = ex
        End Try

        Call MxRefresh()

        If Not ObjException Is Nothing Then
            MsgBox(ObjException.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, GeODinModule.gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End If
    End Sub

    ' update all queries with current extent
    Private Sub TSItemQueryExtentUpdate_Click(sender As Object, e As EventArgs) Handles TSItemQueryExtentUpdate.Click
        Dim String_QueryExceptions As String = ""
        Dim ObjQuery As GeODinQuery

        ' Class kind from the selected class node. It picks which current-extent queries to
        ' refresh.
        Dim TypeGeODinQuery As GeODinQuery.EnumDesc = CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)

        ' Get Database and PrjID
        Dim PrjId As String
        Dim CurrDatabase As GeODinDatabase
        If (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase) Then
            ' Main Project
            CurrDatabase = TVwDatabases.SelectedNode.Parent.Tag
            PrjId = CurrDatabase.PrjID
        ElseIf (TypeOf TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject) Then
            ' Sub Projects
            Dim GeODinPrj As GeODinProject = TVwDatabases.SelectedNode.Parent.Tag
            CurrDatabase = GeODinPrj.Database
            PrjId = GeODinPrj.ID        ' PrjId field is GeODin DB
        Else
            CurrDatabase = Nothing
            PrjId = ""
        End If

        If Not CurrDatabase Is Nothing Then

            TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

            ' Each current-extent query of this project and class is re-extented. Failures are
            ' collected so the rest are still processed.
            For Each ObjQuery In CurrDatabase.Queries.findQryWihtCurrentExtent(PrjId, TypeGeODinQuery)
                Try
                    ObjQuery.SetQueryExtent(Nothing, oxModul.geodinQueryExtentType.CurrentExtent)
                Catch excp As GoQueryUpdateException
                    String_QueryExceptions = String.Format("{0}{1}{2}", String_QueryExceptions, vbNewLine, excp.Message)
                End Try
            Next
            Call MxRefresh()

            ' Unlike the layer update commands, a message appears only when at least one query
            ' failed.
            If Not String.IsNullOrEmpty(String_QueryExceptions) Then
                MsgBox(String_QueryExceptions, MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, GeODinModule.gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a fixed question box with an OK button. Passing a help file path gives the box a Help
    ''' button as well. There is no Handles clause, so it runs only if attached with AddHandler.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs)
        MessageBox.Show(Nothing, "Message with Help file and Help navigator with additional parameter.", "Help Caption", MessageBoxButtons.OK, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), "mspaint.chm")

    End Sub
End Class
