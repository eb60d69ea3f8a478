' Defines the ArcMap dockable window that hosts the GeODin Explorer, a WinForms user control
' exposed to COM. ArcMap reads its caption, internal name, window handle and 16-pixel image
' through the framework interfaces. The COM register and unregister functions add the class to and
' remove it from the dockable-window component category. The nested NodeSorter orders tree nodes
' by the type and value of each node's Tag.
Option Compare Text
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports log4net

<ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9"), _
 ProgId("ArcMapClassGeODin.GeODinDockableWindow")> _
Partial Public Class GeODinDockableWindow
	Inherits System.Windows.Forms.UserControl
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef, ESRI.ArcGIS.Framework.IDockableWindowImageDef, IXtnExplorer

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()
    End Sub

#Region "IDockableWindowDef Implementations"

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
		Get
            Return "GeODin Explorer"
        End Get
	End Property

	''' <summary>
	''' Accessing Handle forces creation of the control's window, so ArcMap always receives a valid
	''' handle to embed.
	''' </summary>
	ReadOnly Property ChildHWND as Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
		Get
            Return Me.Handle.ToInt32()
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
		Get
            Return "GeODinExplorer"
        End Get
	End Property

    Public ReadOnly Property UserData() As System.Array Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
		Get
            ' No extra user data is passed to ArcMap.
            Return Nothing
		End Get
	End Property
#End Region

#Region "IDockableWindowImageDef Member"
	Public ReadOnly Property Image16() As IPictureDisp Implements ESRI.ArcGIS.Framework.IDockableWindowImageDef.Image16
		Get
            ' Converts the embedded logo resource to an IPictureDisp on every read, as the COM
            ' interface requires.
            Return AxHostHelper.GetIPictureFromImage(My.Resources.Res_Logos.GeODin_logo)
        End Get
	End Property
#End Region

#Region "Component Category Registration"
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration and adds this class's registry key to the ArcMap
    ''' dockable-window category. Shadows hides any inherited member with the same name.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
    Public Shadows Shared Sub Register(ByVal regKey As String)
        MxDockableWindows.Register(regKey)
    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    Public Shadows Shared Sub Unregister(ByVal regKey As String)
        MxDockableWindows.Unregister(regKey)
    End Sub
#End Region
#End Region

#Region "Class Members"
    ''' <summary>
    ''' Orders nodes by Tag. Nodes with no Tag go last. Tags of the same type are compared by value.
    ''' Across types, class-database images come first, then projects, and the Unknown dummy node
    ''' comes last.
    ''' </summary>
    Public Class NodeSorter
        Implements System.Collections.IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim tx As TreeNode = x
            Dim ty As TreeNode = y

            ' Or and And evaluate both sides, which is harmless here because both are plain
            ' Nothing checks.
            If tx.Tag Is Nothing Or ty.Tag Is Nothing Then
                Return IIf(tx.Tag Is Nothing And ty.Tag Is Nothing, 0, IIf(tx.Tag Is Nothing, 1, -1))
            ElseIf tx.Tag.GetType() Is ty.Tag.GetType Then
                If TypeOf tx.Tag Is GeODinQuery.EnumDesc Then
                    ' Enum tags compare by numeric difference. For example, values 2 and 5 give
                    ' -3, so 2 sorts first.
                    Return CInt(tx.Tag) - CInt(ty.Tag)
                ElseIf TypeOf tx.Tag Is GeODinQuery Then
                    ' A location-type query with an empty Desc sorts ahead of every other query.
                    If CType(tx.Tag, GeODinQuery).QryDesc = GeODinQuery.EnumDesc.LocGType AndAlso CType(tx.Tag, GeODinQuery).Desc = "" Then
                        Return IIf(CType(ty.Tag, GeODinQuery).QryDesc = GeODinQuery.EnumDesc.LocGType AndAlso CType(ty.Tag, GeODinQuery).Desc = "", 0, -1)
                    ElseIf CType(ty.Tag, GeODinQuery).QryDesc = GeODinQuery.EnumDesc.LocGType AndAlso CType(ty.Tag, GeODinQuery).Desc = "" Then
                        Return +1
                    ElseIf CType(tx.Tag, GeODinQuery).QryDesc <> CType(ty.Tag, GeODinQuery).QryDesc Then
                        ' Queries of different kinds sort by their QryDesc enum value.
                        Return CType(tx.Tag, GeODinQuery).QryDesc - CType(ty.Tag, GeODinQuery).QryDesc
                    Else
                        ' Queries of the same kind fall back to the LabelOrder string.
                        Return String.Compare(CType(tx.Tag, IGeODinTreeNode).LabelOrder, CType(ty.Tag, IGeODinTreeNode).LabelOrder)
                    End If

                Else
                    Return String.Compare(CType(tx.Tag, IGeODinTreeNode).LabelOrder, CType(ty.Tag, IGeODinTreeNode).LabelOrder)
                End If
            ElseIf TypeOf tx.Tag Is ImgGeODin_16 AndAlso CType(tx.Tag, ImgGeODin_16) = ImgGeODin_16.ImgClsDb Then
                Return -1
            ElseIf TypeOf ty.Tag Is ImgGeODin_16 AndAlso CType(ty.Tag, ImgGeODin_16) = ImgGeODin_16.ImgClsDb Then
                Return 1
            ElseIf TypeOf tx.Tag Is GeODinProject Then
                Return -1
            ElseIf TypeOf ty.Tag Is GeODinProject Then
                Return 1
            ElseIf TypeOf tx.Tag Is GeODinQuery.EnumDesc AndAlso CType(tx.Tag, GeODinQuery.EnumDesc) = GeODinQuery.EnumDesc.Unknown Then
                Return 1 ' dummy-node always last
            ElseIf TypeOf ty.Tag Is GeODinQuery.EnumDesc AndAlso CType(ty.Tag, GeODinQuery.EnumDesc) = GeODinQuery.EnumDesc.Unknown Then
                Return -1 ' dummy-node always last
            End If
        End Function
    End Class


#End Region
End Class
