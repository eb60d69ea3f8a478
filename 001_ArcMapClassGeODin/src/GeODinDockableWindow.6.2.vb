' Context-menu and help handlers for the dockable window's database TreeView, each acting on the
' node the user selected. A handler reads TVwDatabases.SelectedNode.Tag, which is a GeODinQuery, a
' GeODinQuery.EnumDesc group value, a database, a project or an ImgGeODin_16 value. Group handlers
' also read the parent node's Tag to find the owning GeODinDatabase and project ID, then remove,
' reload, update or re-extent the matching queries. Afterwards they refresh ArcMap through
' UpdateContents or MxRefresh, and the batch handlers gather per-query errors into one string
' shown once. The scale handlers store the active map scale in m_settings.QryMinScale or zoom back
' to it.
Option Compare Text
Option Explicit On
Option Infer On

Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto

Imports XtnControls
Imports Drametix.GeODinXtn
Imports ArcMapClassGeODin.UI
Imports ArcMapClassGeODin.UI.Common


<ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9"), _
Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated(), _
ProgId("ArcMapClassGeODin.GeODinDockableWindow")> _
Partial Public Class GeODinDockableWindow
	Inherits UserControl
	Implements IDockableWindowDef
	Implements IDockableWindowImageDef

	Implements IXtnExplorer


	''' <summary>
	''' Removes the one query on the selected node after the user confirms. The Tag must be a
	''' GeODinQuery, otherwise the CType inside the Try throws and the Catch reports it.
	''' </summary>
	Private Sub TSItemQueryRm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

		' The document is taken before any change so that UpdateContents can redraw the table of
		' contents once the query's layers are gone.
		Dim pMxDoc As IMxDocument = CType(gGeODin.Application.Document, IMxDocument)


		Try

            'Grundeinstellungen
            Dim qry As GeODinQuery = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery)
            ' The layer references decide whether the warning lists affected layers, and their
            ' count picks the singular or plural resource text.
            Dim qryLyr As List (Of GeODinQuery.MapLyrReference) = qry.MapLyrRefCollection

            Dim MBoxTxt As String = ""
            Dim MBoxCaption As String = Me.TSItemQueryRm.Text
            Dim MBoxButton As System.Windows.Forms.MessageBoxButtons = MessageBoxButtons.OKCancel
            
            '================================
            '== Löschvorgang vorbereiten
            MBoxTxt = String.Format(gGeODin.GetResTerm("dlgMessRemove_Query"), vbNewLine, MBoxTxt, qry.Name)
            ' Each resource term gets vbNewLine as {0} and the text so far as {1}. With two
            ' references, each is appended as its own bullet line in the form map name followed by
            ' »layer name«.
            If qryLyr.Count > 0 Then
                ' IIf chooses the resource key: exactly one layer uses the "_1" text, and any
                ' other count uses the "_N" text.
                MBoxTxt = String.Format(gGeODin.GetResTerm(IIf(qryLyr.Count = 1, "dlgMessRemove_Layer_1", "dlgMessRemove_Layer_N")), vbNewLine, MBoxTxt)
                For Each lyr As GeODinQuery.MapLyrReference In qry.MapLyrRefCollection
                    MBoxTxt = String.Format("{1}{0} •  {2}  »{3}«", vbNewLine, MBoxTxt, lyr.Map.Name, lyr.Layer.Name)
                Next
            End If


            ' Button2 (Cancel) is the default button, so pressing Enter does not delete anything.
            Dim MBResult As DialogResult = System.Windows.Forms.MessageBox.Show _
                (Me, MBoxTxt, MBoxCaption, MBoxButton, _
                 MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)

            ' The dialog is modal, so SelectedNode still points at the same query node here.
            ' Removal order: the query object first, then its tree node, then the contents
            ' refresh.
            If MBResult = DialogResult.OK Then
                qry.Remove()
                TVwDatabases.SelectedNode.Remove()
                pMxDoc.UpdateContents()
            End If

        Catch ex As Exception
            ' Any failure lands here and is shown against this window, including a Tag of the
            ' wrong type and a failure in qry.Remove.
            MsgBox.Except(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every query of one kind under a database or project node. The selected node's Tag is
    ''' the EnumDesc group, and the parent's Tag gives the scope.
    ''' </summary>
    Private Sub TSItemQueryRmAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim pMxDoc As IMxDocument = CType(gGeODin.Application.Document, IMxDocument)

        Try

            '================================
            '== Parameter Analysieren
            Dim qryDesc As GeODinQuery.EnumDesc = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)

            Dim db As GeODinDatabase
            Dim  qryPrjID As String
            Dim  qryPrjName As String
            ' A database parent scopes the removal to the database's own PrjID. A project parent
            ' uses the project's ID and its database.
            If TypeOf Me.TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase Then
                db = CType(Me.TVwDatabases.SelectedNode.Parent.Tag, GeODinDatabase)
                qryPrjID = db.PrjID
                qryPrjName = ""
            ElseIf TypeOf Me.TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject Then
                Dim prj As GeODinProject = CType(Me.TVwDatabases.SelectedNode.Parent.Tag, GeODinProject)
                db = prj.Database
                qryPrjID = prj.ID
                qryPrjName = prj.Name
            Else
                db = Nothing
                qryPrjID = ""
                qryPrjName = ""
            End If

            ' An empty project ID matches every query of the same QryDesc in the database. For
            ' example, qryPrjID "" selects all queries of that kind, while a project ID selects
            ' only that project's queries of that kind.
            Dim qryColl As List(Of GeODinQuery) = db.Queries.FindAll(Function(qry) (qry.PrjID = qryPrjID OrElse String.IsNullOrEmpty(qryPrjID)) AndAlso qry.QryDesc = qryDesc)

			Dim MBoxTxt As String = ""
			Dim MBoxCaption As String = Me.TSItemQueryRmAll.Text
			Dim MBoxButton As MessageBoxButtons = System.Windows.Forms.MessageBoxButtons.OKCancel

			'================================
			'== Löschvorgang vorbereiten
			MBoxTxt = String.Format(gGeODin.GetResTerm(IIf(qryColl.Count=1,"dlgMessRemove_Query_1","dlgMessRemove_Query_N")), "", MBoxTxt)
            ' Each query name is appended as a bullet line after the singular or plural header
            ' chosen by the match count.
            For Each qry As GeODinQuery In qryColl
                MBoxTxt = String.Format("{1}{0} •  »{2}«", vbNewLine, MBoxTxt, qry.Name)
            Next
            ' The bullet list becomes argument {1} of the layer-removal text, so the warning wraps
            ' the query list.
            MBoxTxt = String.Format(gGeODin.GetResTerm("dlgMessRemove_Layers"), vbNewLine, MBoxTxt)

				' As with the single removal, Cancel is the default button.
				Dim MBResult As DialogResult = System.Windows.Forms.MessageBox.Show _
				(Me, MBoxTxt, MBoxCaption, MBoxButton, _
				 MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)

				If MBResult = DialogResult.OK Then
                ' All matched queries are removed before the group's child nodes are cleared. The
                ' group node itself stays in the tree.
                For Each qry As GeODinQuery In qryColl
                    qry.Remove()
                Next
                    Me.TVwDatabases.SelectedNode.Nodes.Clear()
                    pMxDoc.UpdateContents()
				End If
        Catch ex As Exception
            MsgBox.Except(Me, ex)
        End Try
	End Sub

	''' <summary>
	''' Rebuilds the query subtree of the selected group. This handler has no Try, so a Tag that is
	''' not an EnumDesc raises out of the handler.
	''' </summary>
	Private Sub TSItemQueryUpdAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim qryDesc As GeODinQuery.EnumDesc = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)

        '================================
        '== Parameter Analysieren
        Dim db As GeODinDatabase
        Dim  qryPrjID As String
        Dim  qryPrjName As String
        If TypeOf Me.TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase Then
            db = CType(Me.TVwDatabases.SelectedNode.Parent.Tag, GeODinDatabase)
            qryPrjID = db.PrjID
            qryPrjName = ""
        ElseIf TypeOf Me.TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject Then
            Dim prj As GeODinProject = CType(Me.TVwDatabases.SelectedNode.Parent.Tag, GeODinProject)
            db = prj.Database
            qryPrjID = prj.ID
            qryPrjName = prj.Name
        Else
            db = Nothing
            qryPrjID = ""
            qryPrjName = ""
        End If


        Select Case qryDesc
            '== eine Query ersetzen
			Case GeODinQuery.EnumDesc.XtnQuery
			Case GeODinQuery.EnumDesc.LocNode
			Case GeODinQuery.EnumDesc.MesNode

        End Select

        ' The parent node and the group's EnumDesc tell TVwDatabases_UpdateQryTree which part of
        ' the tree to rebuild.
        TVwDatabases_UpdateQryTree(Me.TVwDatabases.SelectedNode.Parent, CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc))

    End Sub

    ''' <summary>
    ''' Re-runs the feature-class update of the single selected query and keeps only the error
    ''' message for display at the end.
    ''' </summary>
    Private Sub TSItemQueryLyrUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim oldMouse As Object = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

        Dim hwnd As IntPtr = IntPtr.Zero
        Dim sErrMsg As String = ""

        Dim qry As GeODinQuery = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery)

		Try

			' hwnd stays IntPtr.Zero unless the query is COM based. In that case it holds what
			' GeODinToTop returns, and that value is later passed to SetForegroundWindow.
			If qry.IsComBased then
				hWnd = GeODinClass.GeODinToTop()
			End If
            ' Any exception from the update is reduced to its message, so the window and cursor
            ' steps below still run.
            qry.FClassUpdate(False)
        Catch ex As Exception
            sErrMsg = ex.Message
        End Try

        ' Runs whether or not the update failed, handing the captured handle back to
        ' SetForegroundWindow.
        GeODinClass.SetForegroundWindow(hwnd)

        oldMouse = Nothing
        MxRefresh()
        ' The caption comes from the clicked menu item through getResCaption(sender), and the
        ' collected message is passed along even when it is empty.
        showExceptionMsgBox(sErrMsg, gGeODin.getResCaption(sender))


    End Sub


    ''' <summary>
    ''' Selects the layers of the chosen query in the contents view. The method name is logged first
    ''' for tracing.
    ''' </summary>
    Private Sub TSItemQueryLyrSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        
		Try
            Log.Debug(String.Format("{0}.{1}", Me.GetType.Name, Reflection.MethodBase.GetCurrentMethod.Name))

            Dim qry As GeODinQuery = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery)


			ContentsViewSelect(qry)
		Catch ex As Exception
			MsgBox.Except(me, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads all queries of a group from the database, but only for LocClass or MesClass groups
    ''' whose parent resolved to a database.
    ''' </summary>
    Private Sub TSItemQueryReloadAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim qryDesc As GeODinQuery.EnumDesc = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)

        '================================
        '== Parameter Analysieren
        Dim db As GeODinDatabase
        Dim  qryPrjID As String
        If TypeOf Me.TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase Then
            db = CType(Me.TVwDatabases.SelectedNode.Parent.Tag, GeODinDatabase)
            qryPrjID = db.PrjID
        ElseIf TypeOf Me.TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject Then
            Dim prj As GeODinProject = CType(Me.TVwDatabases.SelectedNode.Parent.Tag, GeODinProject)
            db = prj.Database
            qryPrjID = prj.ID
        Else
            db = Nothing
            qryPrjID = ""
        End If

		'== mehrere Queries ersetzen
		If db IsNot Nothing AndAlso (qryDesc = GeODinQuery.EnumDesc.LocClass OrElse qryDesc = GeODinQuery.EnumDesc.MesClass) Then
			' Refresh_Queries replaces the group's queries for this project scope. The subtree is
			' rebuilt afterwards so the tree matches the new set.
			db.Refresh_Queries(qryPrjID, qryDesc)

			TVwDatabases_UpdateQryTree(Me.TVwDatabases.SelectedNode.Parent, CType(qryDesc, GeODinQuery.EnumDesc))
			MxRefresh()
		End If
	End Sub

    ''' <summary>
    ''' Updates the feature classes of every query in the selected group that has feature classes.
    ''' </summary>
    Private Sub TSItemQueryLyrUpdateAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim hwnd As IntPtr = IntPtr.Zero
		Dim qryDesc As GeODinQuery.EnumDesc = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)

        '================================
        '== Parameter Analysieren

        Dim db As GeODinDatabase
        Dim  qryPrjID As String
        If TypeOf Me.TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase Then
            db = CType(Me.TVwDatabases.SelectedNode.Parent.Tag, GeODinDatabase)
            qryPrjID = db.PrjID
        ElseIf TypeOf Me.TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject Then
            Dim prj As GeODinProject = CType(Me.TVwDatabases.SelectedNode.Parent.Tag, GeODinProject)
            db = prj.Database
            qryPrjID = prj.ID
        Else
           db = Nothing
            qryPrjID = ""
        End If
		If db IsNot Nothing Then

			Dim qryMBagain As DialogResult = DialogResult.None

            Dim oldMouse As Object

            '== existieren COM Based FeatureClasses innerhalb einer Query
            If db.Queries.ExistsComQryWithFClass(qryPrjID, qryDesc) Then

                ' The result drives what follows. OK saves the foreground window and raises the
                ' external application. Abort skips the whole update. Any other result, including
                ' the initial None when no COM query exists, updates without touching windows.
                qryMBagain = IsComQueryUpdatable(db, gGeODin.getResCaption(sender))
                If qryMBagain = DialogResult.OK Then

                    ' The current foreground window is captured before raising the other
                    ' application, so it can be restored after the loop.
                    hwnd = GeODinClass.GetForegroundWindow
                    GeODinClass.GeODinToTop()


                End If
            End If

            Dim sErrMsg As String

            If qryMBagain <> DialogResult.Abort Then

				oldMouse = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

                sErrMsg = ""
                ' Only GoQueryUpdateException is caught per query, so one failing query does not
                ' stop the rest. Two failures produce a newline, message A, a newline and message
                ' B.
                For Each Query As GeODinQuery In db.Queries.findQryWihtFClasses(qryPrjID, qryDesc)
                    Try
                        Query.FClassUpdate(False)
                    Catch ex As GoQueryUpdateException
                        sErrMsg = String.Format("{0}{1}{2}", sErrMsg, vbNewLine, ex.Message)
                    End Try
                Next

                ' Restores the window saved before the loop. When no COM query was confirmed, hwnd
                ' is still IntPtr.Zero here.
                GeODinClass.SetForegroundWindow(hwnd)

                oldMouse = Nothing
                MxRefresh()
                showExceptionMsgBox(sErrMsg, gGeODin.getResCaption(sender))

            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the selected query's extent to the map's current extent.
    ''' </summary>
    Private Sub TSItemQueryExtentCurrent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim oldMouse As Object = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

        Dim qry As GeODinQuery = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery)

        ' Holds the caught exception object, not a string, so its Message can be shown after the
        ' refresh.
        Dim sErrMsg As GoQueryUpdateException = Nothing

        Try
            With qry
                ' No explicit extent object is passed; the extent type argument selects which
                ' extent is used.
                .SetQueryExtent(Nothing, geodinQueryExtentType.CurrentExtent)
            End With
        Catch ex As GoQueryUpdateException
            sErrMsg = ex
        End Try

        ' The map is refreshed before any error dialog, so it reflects whatever state the query
        ' reached.
        MxRefresh()

        '== Fehleraustritt
        If sErrMsg IsNot Nothing Then
            ' MsgBoxHelp adds a Help button to the geometry-error dialog.
            Microsoft.VisualBasic.MsgBox(sErrMsg.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the current-extent handler, but with the fixed extent type.
    ''' </summary>
    Private Sub TSItemQueryExtentFixed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim oldMouse As Object = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

        Dim qry As GeODinQuery = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery)

        Dim sErrMsg As GoQueryUpdateException = Nothing

        Try
            With qry
                ' Only GoQueryUpdateException is caught; any other exception leaves the handler.
                .SetQueryExtent(Nothing, geodinQueryExtentType.FixedExtent)
            End With


        Catch ex As GoQueryUpdateException
            sErrMsg = ex

        End Try
        MxRefresh()

        '== Fehleraustritt
        If sErrMsg IsNot Nothing Then
            Microsoft.VisualBasic.MsgBox(sErrMsg.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End If
    End Sub

    ''' <summary>
    ''' Same flow again, with the full extent type.
    ''' </summary>
    Private Sub TSItemQueryExtentFull_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim oldMouse As Object = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

        Dim qry As GeODinQuery = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery)
        Dim sErrMsg As GoQueryUpdateException = Nothing


        Try
            With qry
                .SetQueryExtent(Nothing, geodinQueryExtentType.FullExtent)
            End With


        Catch ex As GoQueryUpdateException
            sErrMsg = ex
        End Try
        MxRefresh()

        '== Fehleraustritt
        If sErrMsg IsNot Nothing Then
            Microsoft.VisualBasic.MsgBox(sErrMsg.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End If
    End Sub

    ''' <summary>
    ''' Re-applies the current map extent to every query in the selected group that uses the current
    ''' extent.
    ''' </summary>
    Private Sub TSItemQueryExtentUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim oldMouse As Object
        Dim db As GeODinDatabase
        Dim sErrMsg As String = ""
		Dim qryDesc As GeODinQuery.EnumDesc = CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)

        '================================
        '== Parameter Analysieren
        Dim  qryPrjID As String
        If TypeOf Me.TVwDatabases.SelectedNode.Parent.Tag Is GeODinDatabase Then
            db = CType(Me.TVwDatabases.SelectedNode.Parent.Tag, GeODinDatabase)
            qryPrjID = db.PrjID
        ElseIf TypeOf Me.TVwDatabases.SelectedNode.Parent.Tag Is GeODinProject Then
            Dim prj As GeODinProject = CType(Me.TVwDatabases.SelectedNode.Parent.Tag, GeODinProject)
            db = prj.Database
            qryPrjID = prj.ID
        Else
            db = Nothing
            qryPrjID = ""
        End If

        If db IsNot Nothing Then
            oldMouse = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)
            ' findQryWihtCurrentExtent limits the loop to queries of this project scope and
            ' EnumDesc kind that use the current extent.
            For Each Query As GeODinQuery In db.Queries.findQryWihtCurrentExtent(qryPrjID, qryDesc)
                Try
                    With Query
                        .SetQueryExtent(Nothing, geodinQueryExtentType.CurrentExtent)
                    End With
                Catch ex As GoQueryUpdateException
                    ' Failures are collected so that every query is still attempted; the dialog
                    ' below shows them all at once.
                    sErrMsg = String.Format("{0}{1}{2}", sErrMsg, vbNewLine, ex.Message)
                End Try
            Next
            MxRefresh()

            '== Fehleraustritt
            If Not String.IsNullOrEmpty(sErrMsg) Then
                ' The dialog is shown only when at least one query raised GoQueryUpdateException.
                Microsoft.VisualBasic.MsgBox(sErrMsg, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a fixed English message box whose Help button points at the named help file. The 0
    ''' passes no MessageBoxOptions.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MessageBox.Show(Nothing, "Message with Help file and Help navigator with additional parameter.", "Help Caption", _
            MessageBoxButtons.OK, MessageBoxIcon.Question, _
            MessageBoxDefaultButton.Button1, 0, "mspaint.chm")
    End Sub
    ''' <summary>
    ''' Sets the help target for the tree. It starts from the table of contents with an empty
    ''' keyword, then switches to a numeric topic id for recognised nodes.
    ''' </summary>
    Private Sub TVwDatabases_HelpRequested(ByVal sender As System.Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs)
        HelpProvider1.SetHelpNavigator(Me.TVwDatabases, System.Windows.Forms.HelpNavigator.TableOfContents)
        HelpProvider1.SetHelpKeyword(Me.TVwDatabases, "")

        ' With no selection or an untagged node, the table-of-contents default stays in place.
        If Me.TVwDatabases.SelectedNode Is Nothing OrElse Me.TVwDatabases.SelectedNode.Tag Is Nothing Then Exit Sub
        ' Matching uses the full type name as a string. A nested enum appears with "+"
        ' (GeODinQuery+EnumDesc), so renaming a namespace or type silently drops to the default
        ' help.
        Select Case Me.TVwDatabases.SelectedNode.Tag.GetType.ToString

            Case "ArcMapClassGeODin.ImgGeODin_16"
                ' The Databases root keeps the table of contents; only DatabaseAdd gets a topic
                ' id.
                Select Case Me.TVwDatabases.SelectedNode.Tag
                    Case ImgGeODin_16.Databases
                    Case ImgGeODin_16.DatabaseAdd
                        HelpProvider1.SetHelpNavigator(Me.TVwDatabases, System.Windows.Forms.HelpNavigator.TopicId)
                        HelpProvider1.SetHelpKeyword(Me.TVwDatabases, CStr(2002))
                End Select
            Case "ArcMapClassGeODin.GeODinDatabase"
                HelpProvider1.SetHelpNavigator(Me.TVwDatabases, System.Windows.Forms.HelpNavigator.TopicId)
                HelpProvider1.SetHelpKeyword(Me.TVwDatabases, CStr(2000))
            Case "ArcMapClassGeODin.GeODinQuery+EnumDesc"
                ' For group nodes, only the XtnQuery group has its own topic.
                Select Case CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)
                    Case GeODinQuery.EnumDesc.XtnQuery
                        HelpProvider1.SetHelpNavigator(Me.TVwDatabases, System.Windows.Forms.HelpNavigator.TopicId)
                        HelpProvider1.SetHelpKeyword(Me.TVwDatabases, CStr(4000))
                End Select
            Case "ArcMapClassGeODin.GeODinQuery"
                ' For single queries, the topic depends on the query's QryDesc, and only XtnQuery
                ' has one.
                Select Case CType(Me.TVwDatabases.SelectedNode.Tag, GeODinQuery).QryDesc
                    Case GeODinQuery.EnumDesc.XtnQuery
                        HelpProvider1.SetHelpNavigator(Me.TVwDatabases, System.Windows.Forms.HelpNavigator.TopicId)
                        HelpProvider1.SetHelpKeyword(Me.TVwDatabases, CStr(4002))
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Opens object selection in the external application and brings it to the front, but only
    ''' while GeODinObject.Startup is 0.
    ''' </summary>
    Private Sub TSItemDatabaseRootAppSelLoc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		If GeODinObject.Startup = 0 Then
            gGeODin.App.SelectObject(Nothing, 0, "", "")
            gGeODin.App.ComObjectToTop()
        End If
    End Sub

    Private Sub TSItemProps_Click(sender As System.Object, e As System.EventArgs)
        gGeODin.ShowFrmProperty()
    End Sub
	''' <summary>
	''' Database, query and project items all share ShowFrmProperty, which dispatches on the node's
	''' Tag.
	''' </summary>
	Private Sub TSItemDatabaseProps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ShowFrmProperty()
    End Sub
    Private Sub TSItemQueryProps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ShowFrmProperty()
    End Sub
    ''' <summary>
    ''' A Tag implementing IGeODinTreeNode shows its own property form. A Nothing Tag casts to
    ''' Nothing and shows nothing.
    ''' </summary>
    Private Sub ShowFrmProperty()
        Try
            Dim ele As IGeODinTreeNode = CType(Me.TVwDatabases.SelectedNode.Tag, IGeODinTreeNode)
            If ele IsNot Nothing Then
                ele.ShowFrmProperty()
            End If
        Catch ex As Exception
            ' Reached when the cast fails or the node's own ShowFrmProperty throws. It falls back
            ' to the global property form for the Databases root, or an empty property set
            ' otherwise.
            Select Case Me.TVwDatabases.SelectedNode.Tag.GetType.ToString
                Case "ArcMapClassGeODin.ImgGeODin_16"
                    Select Case Me.TVwDatabases.SelectedNode.Tag
                        Case ImgGeODin_16.Databases
                            gGeODin.ShowFrmProperty()
                        Case Else
                            gGeODin.FrmProp.ShowPropSet(Nothing)
                    End Select
                Case Else
                    gGeODin.FrmProp.ShowPropSet(Nothing)
            End Select
        End Try
    End Sub
    Private Sub TSItemProjectProps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ShowFrmProperty()
    End Sub

    ''' <summary>
    ''' Stores the active map's current scale as the query minimum scale in m_settings.
    ''' </summary>
    Private Sub TSItemDatabaseRootMinScaleSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


        ' GetMapView can return Nothing when no map view is active, which is checked before
        ' reading the scale.
        Dim mxAV As ESRI.ArcGIS.Carto.IMap = CType(m_extension.GetMapView, IMap)
		If mxAV Is Nothing Then
			Microsoft.VisualBasic.MsgBox("Select MapView To set Query MinScale", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Set Query MinScale")
        Else
			Try

				Dim ms As Double = mxAV.MapScale
				m_settings.QryMinScale = mxAV.MapScale

			Catch ex As Exception
				' Reading MapScale can throw, and that case is reported as "not yet available".
				Microsoft.VisualBasic.MsgBox("MapScale of ActiveView is not yet available!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Set Query MinScale")
			End Try
        End If
    End Sub
    Private Sub TSItemDatabaseRootMinScaleClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' A value of 0 is what this handler writes to clear the stored minimum scale.
        m_settings.QryMinScale = 0
    End Sub
    ''' <summary>
    ''' Zooms the active map to the stored minimum scale, then refreshes it through its IActiveView.
    ''' </summary>
    Private Sub TSItemDatabaseRootMinScaleZoom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim mxAV As IActiveView
        Dim mxMap As IMap = CType(m_extension.GetMapView, IMap)
		If mxMap Is Nothing Then
			Microsoft.VisualBasic.MsgBox("Select MapView To Zoom To Query MinScale", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Set Query MinScale")
		Else
			Try

				Dim ms As Double = mxMap.MapScale
				' The stored value is written as the new map scale; setting or refreshing can
				' throw, which the Catch reports.
				mxMap.MapScale = m_settings.QryMinScale
				mxAV = CType(mxMap, IActiveView)
				mxAV.Refresh()

			Catch ex As Exception
				Microsoft.VisualBasic.MsgBox("MapScale of ActiveView is not yet available!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Set Query MinScale")
			End Try
		End If
	End Sub

	Private Sub labelPlaceholder_Click(sender As System.Object, e As System.EventArgs)

	End Sub

	#Region "NodeSorter"
	Partial Public Class NodeSorter
		Implements IComparer

		
	End Class
#End Region

End Class
