' Handles help lookup, property commands and map-scale commands for the GeODin database tree, and
' supplies the comparer that orders its nodes. Each tree handler reads
' TVwDatabases.SelectedNode.Tag, and the tag's runtime type decides what happens. Enum tags mark
' fixed folder and command nodes, while database, project and query objects carry their own
' behaviour through IGeODinTreeNode. The database, query and project menus all route property
' requests through ShowFrmProperty, which falls back to the global gGeODin form when the tag is
' not a node object. The min-scale handlers share m_settings.QryMinScale: one stores it from the
' map and another applies it back.
Option Compare Text
Option Explicit On

Imports log4net
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports Drametix.GeODinXtn_Utility

Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef
    Implements ESRI.ArcGIS.Framework.IDockableWindowImageDef
    Implements IXtnExplorer

    ''' <summary>
    ''' The help target is first reset to the table of contents with no keyword, so a node without
    ''' its own topic doesn't keep the topic of an earlier node. The branches below replace it with
    ''' a topic id and exit.
    ''' </summary>
    Private Sub TVwDatabases_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles TVwDatabases.HelpRequested
        HelpProvider1.SetHelpNavigator(TVwDatabases, HelpNavigator.TableOfContents)
        HelpProvider1.SetHelpKeyword(TVwDatabases, "")
        If TVwDatabases.SelectedNode Is Nothing OrElse TVwDatabases.SelectedNode.Tag Is Nothing Then Exit Sub
        ' Dispatches on the full type name as text. A nested type's name contains a plus sign,
        ' which is why the query enum is matched as GeODinQuery+EnumDesc.
        Select Case TVwDatabases.SelectedNode.Tag.GetType.ToString
            Case "ArcMapClassGeODin.ImgGeODin_16"
                ' The Databases folder keeps the table-of-contents default; only the add-database
                ' node gets its own topic.
                Select Case TVwDatabases.SelectedNode.Tag
                    Case ImgGeODin_16.Databases
                    Case ImgGeODin_16.DatabaseAdd
                        HelpProvider1.SetHelpNavigator(TVwDatabases, HelpNavigator.TopicId)
                        HelpProvider1.SetHelpKeyword(TVwDatabases, CStr(2002))
                        Exit Sub
                End Select
            Case "ArcMapClassGeODin.GeODinDatabase"
                HelpProvider1.SetHelpNavigator(TVwDatabases, HelpNavigator.TopicId)
                HelpProvider1.SetHelpKeyword(TVwDatabases, CStr(2000))
                Exit Sub
            Case "ArcMapClassGeODin.GeODinQuery+EnumDesc"
                Select Case CType(TVwDatabases.SelectedNode.Tag, GeODinQuery.EnumDesc)
                    Case GeODinQuery.EnumDesc.XtnQuery
                        HelpProvider1.SetHelpNavigator(TVwDatabases, HelpNavigator.TopicId)
                        HelpProvider1.SetHelpKeyword(TVwDatabases, CStr(4000))
                        Exit Sub
                End Select
            Case "ArcMapClassGeODin.GeODinQuery"
                ' A query object is classed by its QryDesc. Only extension queries get a topic,
                ' and other queries keep the default.
                Select Case CType(TVwDatabases.SelectedNode.Tag, GeODinQuery).QryDesc
                    Case GeODinQuery.EnumDesc.XtnQuery
                        HelpProvider1.SetHelpNavigator(TVwDatabases, HelpNavigator.TopicId)
                        HelpProvider1.SetHelpKeyword(TVwDatabases, CStr(4002))
                End Select
        End Select
    End Sub

    Private Sub TSItemDatabaseRootAppSelLoc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemDatabaseRootAppSelLoc.Click
        ' Acts only when GeODinObject.Startup is 0. It clears GeODin's object selection and brings
        ' its window to the front.
        If GeODinObject.Startup = 0 Then
            gGeODin.App.SelectObject(Nothing, 0, "", "")
            gGeODin.App.ComObjectToTop()
        End If
    End Sub

    Private Sub TSItemProps_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemProps.Click
        gGeODin.ShowFrmProperty()
    End Sub

    Private Sub TSItemDatabaseProps_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemDatabaseProps.Click
        ShowFrmProperty()
    End Sub

    Private Sub TSItemQueryProps_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemQueryProps.Click
        ShowFrmProperty()
    End Sub

    Private Sub ShowFrmProperty()
        Try
            ' CType throws when the tag is not an IGeODinTreeNode, as with the enum tags of folder
            ' nodes, and the Catch below handles those nodes.
            Dim aNode As IGeODinTreeNode = CType(TVwDatabases.SelectedNode.Tag, IGeODinTreeNode)
            If aNode IsNot Nothing Then
                aNode.ShowFrmProperty()
            End If
        Catch ex As Exception
            ' The Databases folder opens the global property form, and any other non-node tag
            ' shows an empty property set.
            If TVwDatabases.SelectedNode.Tag.GetType.ToString = "ArcMapClassGeODin.ImgGeODin_16" Then
                If TVwDatabases.SelectedNode.Tag = ImgGeODin_16.Databases Then
                    gGeODin.ShowFrmProperty()
                Else
                    gGeODin.FrmProp.ShowPropSet(Nothing)
                End If
            Else
                gGeODin.FrmProp.ShowPropSet(Nothing)
            End If
        End Try
    End Sub

    Private Sub TSItemProjectProps_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSItemProjectProps.Click
        ShowFrmProperty()
    End Sub

    Private Sub TSItemDatabaseRootMinScaleSet_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Needs a map view from the extension; without one the user is warned and nothing is
        ' stored.
        Dim aMap As IMap = CType(m_extension.GetMapView, IMap)
        If aMap Is Nothing Then
            MsgBox("Select MapView To set Query MinScale", MsgBoxStyle.Exclamation, "Set Query MinScale")
            Exit Sub
        End If
        Try
            Dim aScale As Double = aMap.MapScale
            ' If reading MapScale throws before the view is ready, the stored minimum keeps its
            ' previous value.
            m_settings.QryMinScale = aMap.MapScale
        Catch ex As Exception
            MsgBox("MapScale of ActiveView is not yet available!", MsgBoxStyle.Exclamation, "Set Query MinScale")
        End Try
    End Sub

    Private Sub TSItemDatabaseRootMinScaleClear_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        m_settings.QryMinScale = 0
    End Sub

    Private Sub TSItemDatabaseRootMinScaleZoom_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim aMap As IMap = CType(m_extension.GetMapView, IMap)
        If aMap Is Nothing Then
            MsgBox("Select MapView To Zoom To Query MinScale", MsgBoxStyle.Exclamation, "Set Query MinScale")
            Exit Sub
        End If
        Try
            Dim aScale As Double = aMap.MapScale
            ' Applies the stored minimum as the map's scale and refreshes the view so the change
            ' is drawn. A failure gives the same message as setting the scale.
            aMap.MapScale = m_settings.QryMinScale
            CType(aMap, IActiveView).Refresh()
        Catch ex As Exception
            MsgBox("MapScale of ActiveView is not yet available!", MsgBoxStyle.Exclamation, "Set Query MinScale")
        End Try
    End Sub

    Private Sub labelPlaceholder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles labelPlaceholder.Click
    End Sub

    ''' <summary>
    ''' Orders tree nodes by their Tag. A negative result puts x first and a positive one puts y
    ''' first. Any pair that matches no branch gives 0 and counts as equal.
    ''' </summary>
    Public Class NodeSorter
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim tx As TreeNode = CType(x, TreeNode)
            Dim ty As TreeNode = CType(y, TreeNode)
            Dim result As Integer
            ' Nodes without a tag sort after tagged ones.
            If tx.Tag Is Nothing AndAlso ty.Tag Is Nothing Then
                result = 0
            ElseIf tx.Tag Is Nothing Or ty.Tag Is Nothing Then
                result = CInt(IIf(tx.Tag Is Nothing, 1, -1))
            ElseIf tx.Tag.GetType Is ty.Tag.GetType Then
                ' Two query-kind enum tags compare by numeric value; for example, values 2 and 5
                ' give -3, so the first sorts first.
                If TypeOf tx.Tag Is GeODinQuery.EnumDesc Then
                    result = CInt(tx.Tag) - CInt(ty.Tag)
                ElseIf TypeOf tx.Tag Is GeODinQuery Then
                    ' A LocGType query with an empty Desc comes before every other query, and two
                    ' such queries count as equal.
                    If CType(tx.Tag, GeODinQuery).QryDesc = GeODinQuery.EnumDesc.LocGType AndAlso CType(tx.Tag, GeODinQuery).Desc = "" Then
                        result = If(CType(ty.Tag, GeODinQuery).QryDesc = GeODinQuery.EnumDesc.LocGType AndAlso CType(ty.Tag, GeODinQuery).Desc = "", 0, -1)
                    ElseIf CType(ty.Tag, GeODinQuery).QryDesc = GeODinQuery.EnumDesc.LocGType AndAlso CType(ty.Tag, GeODinQuery).Desc = "" Then
                        result = 1
                    ElseIf CType(tx.Tag, GeODinQuery).QryDesc <> CType(ty.Tag, GeODinQuery).QryDesc Then
                        result = CInt(CType(tx.Tag, GeODinQuery).QryDesc) - CInt(CType(ty.Tag, GeODinQuery).QryDesc)
                    Else
                        result = String.Compare(CType(tx.Tag, IGeODinTreeNode).LabelOrder, CType(ty.Tag, IGeODinTreeNode).LabelOrder)
                    End If
                Else
                    ' Any other tags of the same type are cast to IGeODinTreeNode for LabelOrder,
                    ' so such tags must implement it or the cast throws.
                    result = String.Compare(CType(tx.Tag, IGeODinTreeNode).LabelOrder, CType(ty.Tag, IGeODinTreeNode).LabelOrder)
                End If
            ElseIf TypeOf tx.Tag Is ImgGeODin_16 AndAlso CInt(tx.Tag) = ImgGeODin_16.DatabaseAdd Then
                result = -1
            ElseIf TypeOf ty.Tag Is ImgGeODin_16 AndAlso CInt(ty.Tag) = ImgGeODin_16.DatabaseAdd Then
                result = 1
            ElseIf TypeOf tx.Tag Is GeODinProject Then
                result = -1
            ElseIf TypeOf ty.Tag Is GeODinProject Then
                result = 1
            ElseIf TypeOf tx.Tag Is GeODinQuery.EnumDesc AndAlso CInt(tx.Tag) = GeODinQuery.EnumDesc.XtnClass Then
                result = 1
            ElseIf TypeOf ty.Tag Is GeODinQuery.EnumDesc AndAlso CInt(ty.Tag) = GeODinQuery.EnumDesc.XtnClass Then
                result = -1
            End If
            Return result
        End Function
    End Class
End Class
