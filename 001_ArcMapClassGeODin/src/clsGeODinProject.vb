' Keeps an in-memory model of the GeODin projects of one database and shows each one as a node in
' a WinForms tree. Each GeODinProject holds its identity fields and a bit-flag state, and works
' with its GeODinDatabase to read project rows, create GeODinQuery entries in the shared
' Database.Queries list, and remove itself from Database.Projects. Tree events (OnBeforeExpand,
' GetNode) drive the state changes, and Collection.update merges freshly read rows into existing
' instances so that their tree nodes and flags survive. Option Compare Text makes every string =
' in this file, including ID, Desc and PrjID matches, ignore letter case.
Option Compare Text

Imports ES= ESRI.ArcGIS
Imports ESS= ESRI.ArcGIS.SystemUI
Imports mtf= ESRI.ArcGIS.esriSystem.esriSystemMessageTypes

Imports dbg
Imports agc= ArcMapClassGeODin.TELVIRIX.telvirixCommon

Imports System.Windows.Forms
Imports System.Drawing.Design
Imports ARX= ArcMapClassGeODin.TELVIRIX.CPropertyUI

Imports ArcMapClassGeODin.TELVIRIX.gpAddOutput

''' <summary>
''' Generic type entry identified by the pair Kind and Desc; Name and Opt are payload that can be
''' overwritten from a matching entry.
''' </summary>
Friend Class GeODinGenType
   Implements System.IEquatable(Of GeODinGenType)
   Friend Kind As GeODinGenTypeEnum
   Friend Desc As String
   Friend Name As String
   Friend Opt As Long

   ''' <summary>
   ''' Only Kind and Desc decide equality, so two entries with different Name or Opt still count as
   ''' equal.
   ''' </summary>
   Public Overloads Function Equals(ByVal other As GeODinGenType) As Boolean Implements IEquatable(Of GeODinGenType).Equals
      If Kind = other.Kind And Desc = other.Desc Then Return True Else Return False
   End Function
   ''' <summary>
   ''' A Nothing argument falls through to Object.Equals and yields False; any object that is not a
   ''' GeODinGenType raises InvalidCastException instead of returning False.
   ''' </summary>
   Public Overrides Function Equals(ByVal obj As Object) As Boolean
      If obj Is Nothing Then
         Return MyBase.Equals(obj)
      End If
      If Not TypeOf obj Is GeODinGenType Then
         Throw New InvalidCastException("The 'obj' argument is not a GeODinGenType object.")
      Else
         Return Equals(DirectCast(obj, GeODinGenType))
      End If
   End Function
   ''' <summary>
   ''' The hash is built from the enum name and Desc joined with "::", so it covers the same two
   ''' fields that Equals compares.
   ''' </summary>
   Public Overrides Function GetHashCode() As Integer
      Return (Kind.ToString & "::" & Desc).GetHashCode
   End Function
   Public Shared Operator =(ByVal GenType1 As GeODinGenType, ByVal GenType2 As GeODinGenType) As Boolean
      Return GenType1.Equals(GenType2)
   End Operator
   Public Shared Operator <>(ByVal GenType1 As GeODinGenType, ByVal GenType2 As GeODinGenType) As Boolean
      Return Not GenType1.Equals(GenType2)
   End Operator

   Public Sub New(aKind As GeODinGenTypeEnum, aDesc As String, aName As String, aOpt As Long)
      Kind = aKind
      Desc = aDesc
      Name = aName
      Opt = aOpt
   End Sub

   ''' <summary>
   ''' Copies Name and Opt only when the other entry has the same Kind and Desc; otherwise nothing
   ''' changes.
   ''' </summary>
   Friend Sub overwrite(ByRef GenType As GeODinGenType)
      If Equals(GenType) Then
         Name = GenType.Name
         Opt = GenType.Opt
      End If
   End Sub

   ''' <summary>
   ''' Predicate for List searches such as Find or FindAll that keeps only LocType entries.
   ''' </summary>
   Public Shared Function findLocType(aGenType As GeODinGenType) As Boolean
      If aGenType.Kind = GeODinGenTypeEnum.LocType Then Return True Else Return False
   End Function
End Class

Public Class GeODinProject
   Implements System.IEquatable(Of GeODinProject)
   Implements IGeODinTreeNode

   ''' <summary>
   ''' Bit flags combined with Or and tested with And; PrjUnknown is 2 and PrjOpen is 4, and the
   ''' refresh flags sit in high bits.
   ''' </summary>
   Public Enum StateEnum
      PrjUnknown = 1 << 1
      PrjOpen = 1 << 2
      XtnClassRefreshed = 1 << 25
      AdcClassRefreshed = 1 << 24
      MesClassRefreshed = 1 << 26
      LocClassRefreshed = 1 << 27
      ''' <summary>
      ''' Combines the Mes and Loc refresh bits, so it overlaps LocClassRefreshed and
      ''' MesClassRefreshed rather than being a separate bit.
      ''' </summary>
      PrjDefsRefreshed = 1 << 27 Or 1 << 26
      PrjNodeRefreshed = 1 << 28
      DBCNodeRefreshed = 1 << 29
   End Enum
   ''' <summary>
   ''' Builds a project with an empty path and takes only the PrjUnknown bit from aOption.
   ''' </summary>
   Public Sub New(ByRef aDatabase As GeODinDatabase, aID As String, aName As String, aAlias As String, aUser As String, aDate As Date, Optional aOption As StateEnum = Nothing)
      _ID = aID
      _NAME = aName
      _ALIAS = aAlias
      _USER = aUser
      _DATE = aDate
      _PATH = ""
      mDesc = New String() {_ID, _NAME, _ALIAS, "", "", _USER, _DATE.ToShortDateString}
      ' For example, aOption = PrjOpen Or PrjUnknown (6) gives _State = 2, so PrjOpen is dropped,
      ' and the default Nothing gives 0.
      _State = aOption And StateEnum.PrjUnknown
      _Database = aDatabase
   End Sub
   Private _ID As String
   Public ReadOnly Property ID As String
      Get
         Return _ID
      End Get
   End Property

   Private _NAME As String
   Public Property Name As String
      Get
         Return _NAME
      End Get
      Private Set(value As String)
         _NAME = value
      End Set
   End Property

   Private _ALIAS As String
   Private _USER As String
   Private _DATE As Date
   Private _PATH As String

   Private mDesc As String()
   Private _TNode As TreeNode

   Private _State As StateEnum
   Public ReadOnly Property State As StateEnum
      Get
         Return _State
      End Get
   End Property

   ''' <summary>
   ''' Returns a new list on every call, so a caller that changes it does not affect other callers.
   ''' </summary>
   Public ReadOnly Property QryDescList() As List(Of GeODinQuery.EnumDesc)
      Get
         Return New List(Of GeODinQuery.EnumDesc) From _
         {GeODinQuery.EnumDesc.LocNode, _
          GeODinQuery.EnumDesc.MesNode, _
          GeODinQuery.EnumDesc.XtnQuery}
      End Get
   End Property

   ''' <summary>
   ''' True when at least one query in the shared database list belongs to this project, is COM
   ''' based, and has its FClassExists state set.
   ''' </summary>
   Public Function ExistsComQryWithFClass() As Boolean
      Dim lComQueryIndex As Integer
      lComQueryIndex = Me.Database.Queries.FindIndex(Function(qry As GeODinQuery) qry.PrjID = ID AndAlso qry.IsComBased AndAlso qry.State(GeODinQuery.EnumState.FClassExists))
      Return lComQueryIndex > -1
   End Function

   Private _Database As GeODinDatabase

   Private _SpatialReference As ES.Geometry.ISpatialReference
   Private _HasSpatialReference As Boolean
   ''' <summary>
   ''' When no project-level reference is stored, the getter falls back to the database's reference.
   ''' </summary>
   Public Property SpatialReference As ES.Geometry.ISpatialReference
      Get
         If _HasSpatialReference Then
            Return _SpatialReference
         Else
            Return Me._Database.SpatialReference
         End If
      End Get
      Set(ByVal value As ES.Geometry.ISpatialReference)
         ' AndAlso binds tighter than OrElse, so the value is stored when it clears an existing
         ' reference or when CompareSpatialReferences reports a difference.
         If value Is Nothing AndAlso Not _SpatialReference Is Nothing OrElse _
            Not agc.CompareSpatialReferences(value, _SpatialReference) Then
            _SpatialReference = value
         End If
         ' Setting Nothing removes the override, so later reads return the database reference
         ' again.
         _HasSpatialReference = Not _SpatialReference Is Nothing
      End Set
   End Property

   ''' <summary>
   ''' Projects are equal when their IDs match; this is what List.IndexOf in Collection relies on.
   ''' </summary>
   Public Overloads Function Equals(ByVal other As GeODinProject) As Boolean Implements IEquatable(Of GeODinProject).Equals
      If _ID = other._ID Then Return True Else Return False
   End Function
   ''' <summary>
   ''' A Nothing argument returns False, and a non-project argument throws InvalidCastException.
   ''' </summary>
   Public Overrides Function Equals(ByVal obj As Object) As Boolean
      If obj Is Nothing Then
         Return MyBase.Equals(obj)
      End If
      If Not TypeOf obj Is GeODinProject Then
         Throw New InvalidCastException("The 'obj' argument is not a GeODinProject object.")
      Else
         Return Equals(DirectCast(obj, GeODinProject))
      End If
   End Function
   Public Overrides Function GetHashCode() As Integer
      Return _ID.GetHashCode
   End Function
   Public Shared Operator =(ByVal Porject1 As GeODinProject, ByVal Porject2 As GeODinProject) As Boolean
      Return Porject1.Equals(Porject2)
   End Operator
   Public Shared Operator <>(ByVal Porject1 As GeODinProject, ByVal Porject2 As GeODinProject) As Boolean
      Return Not Porject1.Equals(Porject2)
   End Operator

   ''' <summary>
   ''' Re-reads the project from the database, creates GType queries if PrjOpen is requested, and
   ''' then sets the requested flags. PrjUnknown cannot be set through aState because it is masked
   ''' out.
   ''' </summary>
   Public Sub setState(aState As StateEnum)
      With Me
         Dim lState As StateEnum = aState And Not StateEnum.PrjUnknown
         Dim lQryS2Create() As GeODinQuery.EnumDesc = {GeODinQuery.EnumDesc.LocGType, GeODinQuery.EnumDesc.MesGType}
         'State flags added first will be cleared. 
         ._State = .State Or StateEnum.PrjUnknown
         Database.ReadDBProjects(_ID)
         ' Opening a project first creates one GeODinQuery for each LocGType and MesGType entry
         ' that the database returns for this project.
         If lState And StateEnum.PrjOpen Then
            For Each itm In lQryS2Create
               For Each lDbQry In Database.ReadDbGTypes(_ID, itm)
                  ' A query counts as existing when PrjID, QryDesc and Desc all match, so calling
                  ' this again adds no duplicates; new entries get -1 as their last argument.
                  If Not Database.Queries.Exists( _
                     Function(qry As GeODinQuery) _
                     qry.PrjID = _ID And _
                     qry.QryDesc = itm And _
                     qry.Desc = lDbQry.Key) Then
                     Database.Queries.Add(New GeODinQuery(_Database, _ID, itm, lDbQry.Key, lDbQry.Value, -1))
                  End If
               Next lDbQry
            Next itm
            ' The project's stored queries are read only after the GType entries exist in
            ' Database.Queries.
            Database.ReadDBQueries(ID)
         End If
         'State flags added later will not be cleared.
         ._State = ._State Or lState
      End With
   End Sub
   ''' <summary>
   ''' Re-reads the project in the same way as setState, then clears the requested flags; PrjUnknown
   ''' is masked out and cannot be cleared here.
   ''' </summary>
   Public Sub resetState(aState As StateEnum)
      Dim lState As StateEnum = aState And Not StateEnum.PrjUnknown
      With Me
         'State flags added first will be cleared. 
         ._State = .State Or StateEnum.PrjUnknown
         Database.ReadDBProjects(_ID)
         ._State = ._State And Not lState
      End With
   End Sub
   ''' <summary>
   ''' Merges a freshly built instance into this one, so the existing tree node, query links and
   ''' non-PrjUnknown flags are kept.
   ''' </summary>
   Public Sub update(ByRef updPrj As GeODinProject)
      With Me
         ._ID = updPrj._ID
         ._NAME = updPrj._NAME
         ._ALIAS = updPrj._ALIAS
         ._USER = updPrj._USER
         ._DATE = updPrj._DATE
         ._PATH = updPrj._PATH
         ' Not binds tighter than And, and And tighter than Or: own flags minus PrjUnknown, plus
         ' PrjUnknown from updPrj. For example, 6 merged with an updPrj state of 0 gives 4, so
         ' PrjOpen stays and PrjUnknown is cleared.
         ._State = ._State And Not StateEnum.PrjUnknown Or updPrj._State And StateEnum.PrjUnknown
         GetNode()
         'PrjID kann nicht verändert werden
         For Each qry In Database.Queries.FindAll(Function(q As GeODinQuery) q.PrjID = PrjID)
            qry.PrjName = Name
         Next qry
      End With
   End Sub
   ''' <summary>
   ''' Reads the project's rows unless aCount is 0; passing 0 skips the read and goes straight to
   ''' removal. A null result becomes -1.
   ''' </summary>
   Public Function Refresh(Optional ByVal aCount As Integer = -1) As Integer
      Dim lQryCount As Integer
      Dim lPrjRows As List(Of PrjRow)

      If aCount <> 0 Then
         lPrjRows = Database.ReadDBPrjRows(PrjID)
         If lPrjRows Is Nothing Then
            aCount = -1
         Else
            aCount = lPrjRows.Count
         End If
      End If
      
      ' Only exactly one row keeps the project and refreshes it from that row; no rows, a failed
      ' read or two or more rows all lead to TryRemove.
      Select Case aCount
         Case 0
            TryRemove()
         Case 1
            'Preserve PrjState.
            Refresh(lPrjRows(0))
         Case Else
            'lPrjRows is Nothing
            TryRemove()
      End Select

      Return lQryCount
   End Function
   ''' <summary>
   ''' Applies name, alias and user from a row with the same ID (the date is not taken), clears
   ''' PrjUnknown, then refreshes the queries and the tree node. A row with a different ID raises
   ''' ArgumentException.
   ''' </summary>
   Public Function Refresh(aRow As PrjRow) As Integer
      If aRow.PRJ_ID = _ID Then
         _NAME = aRow.PRJ_NAME
         _ALIAS = aRow.PRJ_ALIAS
         _USER = aRow.PRJ_USER
         _State = _State And Not StateEnum.PrjUnknown

         Database.Refresh_Queries(PrjID)
         GetNode()
      Else
         Throw New ArgumentException("PRJ_ID ist nicht identisch!")
      End If
      ' Nothing converts to 0 for an Integer result.
      Return Nothing
   End Function
   ''' <summary>
   ''' Removes the project only if all of its queries can be removed; otherwise it marks the project
   ''' PrjUnknown and redraws its node with the exception icon. Returns True when the project was
   ''' removed.
   ''' </summary>
   Friend Function TryRemove() As Boolean
      Dim lRetVal As Integer
      Dim lQryList As List(Of GeODinQuery) = Enumerable.ToList( _
            Database.Queries.FindAll( _
            Function(qry As GeODinQuery) _
               qry.PrjID = PrjID))
      Dim lResult As Boolean
      'Try removing network tree nodes.
      lResult = True
      For Each qry In lQryList
         ' And does not short-circuit, so TryRemove runs on every query even after one fails. The
         ' loop walks a separate list, so changes to Database.Queries do not disturb it.
         lResult = lResult And qry.TryRemove()
      Next qry
      ' A single failed query keeps the project in Database.Projects.
      If lResult Then
         'All associated query defs are removed from collection.
         Database.Projects.Remove(Me)
         lRetVal = 0
      Else
         _State = _State Or StateEnum.PrjUnknown
         GetNode()
         lRetVal = -1
      End If
      Return lRetVal = 0
   End Function
   ''' <summary>
   ''' Removes every query of this project unconditionally and then the project itself; with no
   ''' Return, the Integer result is 0.
   ''' </summary>
   Public Function Remove() As Integer
      For Each qry In Database.Queries.FindAll(Function(q As GeODinQuery) q.PrjID = ID)
         qry.Remove()
      Next qry
      Database.Projects.Remove(Me)
   End Function

   Public ReadOnly Property PrjID As String Implements IGeODinTreeNode.PrjID
      Get
         Return _ID
      End Get
   End Property

   Public ReadOnly Property Label As String Implements IGeODinTreeNode.Label
      Get
         ' Fills the database's format string with placeholders 0 to 6: ID, name, alias, two empty
         ' slots, user and the short date. For example, a format of "{1} ({0})" yields "Name
         ' (ID)".
         Return String.Format(Database.PrjListVisual, _ID, _NAME, _ALIAS, "", "", _USER, _DATE.ToShortDateString)
      End Get
   End Property
   Public ReadOnly Property LabelOrder As String Implements IGeODinTreeNode.LabelOrder
      Get
         Return String.Format(Database.PrjListOrder, _ID, _NAME, _ALIAS, "", "", _USER, _DATE.ToShortDateString)
      End Get
   End Property

   Public ReadOnly Property Database As GeODinDatabase Implements IGeODinTreeNode.Database
      Get
         Return _Database
      End Get
   End Property

   ''' <summary>
   ''' These are the same three classes for which GetNode creates child nodes.
   ''' </summary>
   Public ReadOnly Property QrySubTrees As IList(Of GeODinQuery.EnumDesc) Implements IGeODinTreeNode.QrySubTrees
      Get
         Return Array.AsReadOnly(Of GeODinQuery.EnumDesc)( _
         {GeODinQuery.EnumDesc.LocClass, _
          GeODinQuery.EnumDesc.MesClass, _
          GeODinQuery.EnumDesc.XtnClass})
      End Get
   End Property

   ''' <summary>
   ''' Wraps this project in a Settings adapter and shows it in the shared property form.
   ''' </summary>
   Public Sub ShowFrmProperty() Implements IGeODinTreeNode.ShowFrmProperty
      With GeODinModule.gGeODin.FrmProp
         .ShowPropSet(New Settings(Me))
      End With
   End Sub

   Public Sub OnAppSelectLocation() Implements IGeODinTreeNode.OnAppSelectLocation
      Dim lRetVal As Integer
      ' A return value of 0 means success and brings the COM application to the front; any other
      ' value shows the application's exception message.
      lRetVal = GeODinModule.gGeODin.App.SelectLocation(Me._Database, _ID, -1)
      Select Case lRetVal
         Case 0
            ' "Successful function execution."
            GeODinModule.gGeODin.App.ComObjectToTop()
         Case Else
            ' "Function execution with failure."
            MsgBox(GeODinModule.gGeODin.App.ExceptionMsg, _
                   MsgBoxStyle.Exclamation, "GeODin Error")
      End Select
   End Sub
#Region "  AddIn specific functions "

   ''' <summary>
   ''' Needs _TNode, so GetNode must already have built the node. Children are collapsed before the
   ''' queries are refreshed, and the project node is then expanded if it was collapsed.
   ''' </summary>
   Public Sub OnReload()
      For Each itm In _TNode.Nodes
         DirectCast(itm, TreeNode).Collapse()
      Next
      Database.Refresh_Queries(PrjID)
      If Not _TNode.IsExpanded Then _TNode.Expand()
   End Sub

   ''' <summary>
   ''' Builds the project node with its three class children once and caches it in _TNode. Every
   ''' call then refreshes the text, the icon and the class nodes from the current state.
   ''' </summary>
   Public Function GetNode() As TreeNode Implements IGeODinTreeNode.GetNode
      If GeODinModule.gGeODin.DockWin Is Nothing Then
         'Splashscreen is open by Call File -> Open -> Table of ArcGIS during ArcMap Load Event.
         Return Nothing
      End If
      Dim lImgIndex As Integer = ImgGeODin_16.GoProject
      Dim lMouseOverText As String
      Dim lPrjNode As TreeNode
      ' The node is keyed by ID and tagged with this project, so tree handlers can get back to the
      ' instance.
      If _TNode Is Nothing Then
         lPrjNode = New TreeNode(Label, lImgIndex, _
                                 lImgIndex)
         lPrjNode.Name = ID
         lPrjNode.Tag = Me
         lPrjNode.ContextMenuStrip = GeODinModule.gGeODin.DockWin.ConMenProject
         _TNode = lPrjNode
         Dim itm As GeODinQuery.EnumDesc
         Dim lTNodeFiNa As String
         Dim lTNodeName As String
         For Each itm In {GeODinQuery.EnumDesc.LocClass, _
                          GeODinQuery.EnumDesc.MesClass, _
                          GeODinQuery.EnumDesc.XtnClass}

            lTNodeFiNa = GeODinModule.gGeODin.GetResTerm("dbsTNode" & itm.ToString)
            ' Child keys are the ID, then "::", then the integer value of the class enum, for
            ' example "P1::" followed by CInt(LocClass). The Tag holds the enum value itself.
            lTNodeName = ID & "::" & CStr(CInt(itm))
            Select Case itm
               Case GeODinQuery.EnumDesc.LocClass
                  lImgIndex = ImgGeODin_16.ObjectClass
               Case GeODinQuery.EnumDesc.MesClass
                  lImgIndex = ImgGeODin_16.MPointClass
               Case GeODinQuery.EnumDesc.XtnClass
                  lImgIndex = ImgGeODin_16.MXDFile
            End Select
            lPrjNode.Nodes.Add(lTNodeName, lTNodeFiNa, lImgIndex, _
                               lImgIndex)
            lPrjNode.Nodes(lTNodeName).Tag = itm
            lPrjNode.Nodes(lTNodeName).ContextMenuStrip = _
            GeODinModule.gGeODin.DockWin.ConMenQuery
         Next
      Else
         lPrjNode = _TNode
      End If

      ' PrjUnknown selects the exception icon and is passed on to Refresh_GoClassNodes as True.
      If (_State And StateEnum.PrjUnknown) = StateEnum.PrjUnknown Then
         lImgIndex = ImgGeODin_16.GoProject_Exception
         lMouseOverText = ""
         Database.Refresh_GoClassNodes(lPrjNode, True)
      Else
         lImgIndex = ImgGeODin_16.GoProject
         lMouseOverText = ""
         Database.Refresh_GoClassNodes(lPrjNode, False)
      End If
      lPrjNode.Text = Label
      lPrjNode.ToolTipText = lMouseOverText
      lPrjNode.ImageIndex = lImgIndex
      lPrjNode.SelectedImageIndex = lImgIndex

      Return lPrjNode
   End Function
   ''' <summary>
   ''' Returns 0 to allow expansion. An already open project returns at once; otherwise the project
   ''' is opened through setState and its subtree and query tree are filled before returning.
   ''' </summary>
   Public Function OnBeforeExpand(ByRef aNode As TreeNode) As Integer Implements IGeODinTreeNode.OnBeforeExpand
      If (State And StateEnum.PrjOpen) Then
         Return 0
      End If

      ' setState re-reads the project and creates the GType queries before the PrjOpen bit is set.
      setState(StateEnum.PrjOpen)
      If ((State And StateEnum.PrjOpen) <> 0) Then
         aNode.ImageIndex = IIf( _
            ((State And StateEnum.PrjUnknown) <> 0), _
            ImgGeODin_16.GoProject_Exception, _
            ImgGeODin_16.GoProject)
         aNode.SelectedImageIndex = aNode.ImageIndex
         UpdateSubTree(aNode)
         Call GeODinModule.gGeODin.DockWin.TVwDatabases_UpdateQryTree(aNode, GeODinQuery.EnumDesc.None)
         Return 0
      Else
         aNode.ImageIndex = IIf( _
         ((State And StateEnum.PrjUnknown) <> 0), _
         ImgGeODin_16.GoProject_Exception, _
         ImgGeODin_16.GoProject)
         aNode.SelectedImageIndex = aNode.ImageIndex
         Return 1
      End If
   End Function

   Public Sub OnClick(ByRef Node As TreeNode) Implements IGeODinTreeNode.OnClick
      ' NOP
   End Sub

   Public Sub OnDoubleClick(ByRef Node As TreeNode) Implements IGeODinTreeNode.OnDoubleClick
      ' NOP
   End Sub
#End Region

   ''' <summary>
   ''' Ensures that GType queries exist for the given class, or for all three classes when no class
   ''' is given. It uses the same duplicate check as setState.
   ''' </summary>
   Friend Sub UpdateSubTree(ByRef aNode As TreeNode, _
                            Optional aQryDesc As GeODinQuery.EnumDesc = Nothing)
      Dim lDescList As New List(Of GeODinQuery.EnumDesc)
      ' The default Nothing equals 0 (EnumDesc.None), which selects all classes; any other value
      ' is first reduced with ClsMask.
      If (aQryDesc = Nothing) Then
         lDescList.Add(GeODinQuery.EnumDesc.LocClass)
         lDescList.Add(GeODinQuery.EnumDesc.MesClass)
         lDescList.Add(GeODinQuery.EnumDesc.XtnClass)
      Else
         lDescList.Add(aQryDesc And GeODinQuery.EnumDesc.ClsMask)
      End If

      Dim lQryS2Create() As GeODinQuery.EnumDesc = {GeODinQuery.EnumDesc.LocGType, GeODinQuery.EnumDesc.MesGType}
      For Each itm In lQryS2Create
         ' A GType is read only when some listed class shares at least one flag bit with it.
         If -1 < lDescList.FindIndex(Function(cls As GeODinQuery.EnumDesc) (cls And itm) <> 0) Then
            'ReadDbGTypes is called to create instances of GeoDinQuery without Version assignment. Thatsway the entry
            'query node will be created in deep GeoDin blue. (Otherwise no TvwDatabases:GoTree:GoNode wille be shown.)
            For Each lDbQry In _Database.ReadDbGTypes(_ID, itm)
               If Not _Database.Queries.Exists( _
                  Function(qry As GeODinQuery) _
                  qry.PrjID = _ID And _
                  qry.QryDesc = itm And _
                  qry.Desc = lDbQry.Key) _
                  Then _Database.Queries.Add(New GeODinQuery(_Database, _ID, itm, lDbQry.Key, lDbQry.Value, -1))
            Next lDbQry
         End If
      Next itm
   End Sub

   ''' <summary>
   ''' Adapter that shows read-only database and project fields in the property grid; the editable
   ''' SpatialReference writes through to the project.
   ''' </summary>
   Public Class Settings : Implements ARX.ICPropertySet
      Private _ObjTag As GeODinProject
      <System.ComponentModel.DisplayName("Name"), _
       System.ComponentModel.Category("GeODin Database"), _
       System.ComponentModel.Description("Database Connection Name")> _
      Public ReadOnly Property Name As String
         Get
            Return _ObjTag.Database.Name
         End Get
      End Property
      <System.ComponentModel.DisplayName("User"), _
       System.ComponentModel.Category("GeODin Database"), _
       System.ComponentModel.Description("Database User"), _
       System.ComponentModel.Browsable(False)> _
      Public ReadOnly Property DbUsr As String
         Get
            Return _ObjTag.Database.DbUsr
         End Get
      End Property
      <System.ComponentModel.DisplayName("Spatial Reference"), _
       System.ComponentModel.Category("GeODin Database"), _
       System.ComponentModel.Description("Default ESRI Spatial Reference for Queries")> _
      Public ReadOnly Property DbSpatialReference As String
         Get
            ' Shows the database's reference name, not the project override.
            Return _ObjTag.Database.SpatialReference.Name
         End Get
      End Property

      <System.ComponentModel.DisplayName("Project ID"), _
       System.ComponentModel.Category("GeODin Project"), _
       System.ComponentModel.Description("Project ID")> _
      Public ReadOnly Property PrjID As String
         Get
            Return _ObjTag.ID
         End Get
      End Property
      <System.ComponentModel.DisplayName("Project Name"), _
       System.ComponentModel.Category("GeODin Project"), _
       System.ComponentModel.Description("Project Name")> _
      Public ReadOnly Property PrjName As String
         Get
            Return _ObjTag.Name
         End Get
      End Property
      <System.ComponentModel.DisplayName("SpatialReference"), _
       System.ComponentModel.Category("Extension"), _
       System.ComponentModel.Description("ESRI SpatialReference"), _
       System.ComponentModel.TypeConverterAttribute(GetType(FgSpatialReferenceConverter)), _
       System.ComponentModel.Editor(GetType(FgSpatialReferenceEditor), GetType(UITypeEditor)), _
       System.ComponentModel.Browsable(False)> _
      Public Property SpatialReference As ES.Geometry.ISpatialReference Implements ARX.ICPropertySet.SpatialReference
         Get
            ' Reads and writes go through the project property, so the database fallback and the
            ' change check apply here too.
            Return _ObjTag.SpatialReference
         End Get
         Set(ByVal value As ES.Geometry.ISpatialReference)
            _ObjTag.SpatialReference = value
         End Set
      End Property
      <System.ComponentModel.Browsable(False)> _
      Public Property HasSpatialReference As Boolean Implements ARX.ICPropertySet.HasSpatialReference
      ''' <summary>
      ''' Keeps a reference to the project rather than copying its fields, so the displayed values
      ''' follow later changes.
      ''' </summary>
      Public Sub New(ByRef aFromObjcet As GeODinProject)
         _ObjTag = aFromObjcet
         Me.Refresh()
      End Sub
      Private _IsChanged As Boolean
      <System.ComponentModel.Browsable(True)> _
      Public ReadOnly Property IsChanged As Boolean Implements ARX.ICPropertySet.IsChanged
         Get
            Return _IsChanged
         End Get
      End Property
      <System.ComponentModel.Browsable(False)> _
      Public ReadOnly Property ObjTag() As Object Implements ARX.ICPropertySet.ObjTag
         Get
            Return _ObjTag
         End Get
      End Property

      <System.ComponentModel.Browsable(False)> _
      Public ReadOnly Property ObjTitle As String Implements ARX.ICPropertySet.ObjTitle
         Get
            Return GeODinModule.gGeODin.GetResTitle("prjPropTitle")
         End Get
      End Property
      <System.ComponentModel.Browsable(False)> _
      Public ReadOnly Property HlpKeyword As String Implements ARX.ICPropertySet.HlpKeyword
         Get
            Return ""
         End Get
      End Property
      ''' <summary>
      ''' Refresh and Apply only reset the change flag.
      ''' </summary>
      Public Sub Refresh() Implements ARX.ICPropertySet.Refresh
         _IsChanged = False
      End Sub
      Public Sub Apply() Implements ARX.ICPropertySet.Apply
         _IsChanged = False
      End Sub
      Public Sub OnPropertyValueChanged(ByVal s As Object, ByVal e As PropertyValueChangedEventArgs) Implements ARX.ICPropertySet.OnPropertyValueChanged
      End Sub
   End Class
   ''' <summary>
   ''' List of projects in which update either adds a new project or merges into the existing
   ''' instance with the same ID.
   ''' </summary>
   Public Class Collection : Inherits List(Of GeODinProject)
      Public Sub update(ByRef aDatabase As GeODinDatabase, aID As String, aName As String, aAlias As String, aUser As String, aDate As Date, Optional aOption As StateEnum = Nothing)
         Dim lNewPrj As New GeODinProject(aDatabase, aID, aName, aAlias, aUser, aDate, aOption)
         ' IndexOf uses the IEquatable Equals, so the match is by ID alone, ignoring letter case.
         Dim lPrjIndex As Long = IndexOf(lNewPrj)
         If -1 = lPrjIndex Then
            Add(lNewPrj)
         Else
            ' Merging keeps the existing object, so its tree node and open state survive; only its
            ' fields and the PrjUnknown bit from aOption are taken.
            Me(CInt(lPrjIndex)).update(lNewPrj)
         End If
      End Sub
      Public Sub update(ByRef aDatabase As GeODinDatabase, ByRef aPrjDesc As PrjRow, Optional aOption As StateEnum = Nothing)
         Dim lNewPrj As New GeODinProject(aDatabase, aPrjDesc.PRJ_ID, aPrjDesc.PRJ_NAME, aPrjDesc.PRJ_ALIAS, aPrjDesc.PRJ_USER, aPrjDesc.PRJ_DATE, aOption)
         Dim lPrjIndex As Long = IndexOf(lNewPrj)
         If -1 = lPrjIndex Then
            Add(lNewPrj)
         Else
            Me(CInt(lPrjIndex)).update(lNewPrj)
         End If
      End Sub
   End Class
End Class
