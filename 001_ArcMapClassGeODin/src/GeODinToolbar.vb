Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

'Define the CLSID and names of this toolbar.
<ComClass(GeODinToolbar.ClassId, GeODinToolbar.InterfaceId, GeODinToolbar.EventsId), _
   ProgId("ArcMapClassGeODin.GeODinToolbar")> _
Public NotInheritable Class GeODinToolbar
   Inherits BaseCommandBar
   Implements IToolBarDef

#Region "COM GUIDs"
   ''' <summary>
   ''' These must match the ComClass attribute. Changing them creates a different COM
   ''' registration.
   ''' </summary>
   Public Const ClassId As String = "1F7D282C-96E5-471E-948C-AF3B99C3412C"
   Public Const InterfaceId As String = "F55657C3-7549-4F32-AA6F-9EE165560ABD"
   Public Const EventsId As String = "B113C7CF-50AA-437A-B6AB-ADAD74D9D1A1"
#End Region

   '
   ' Toolbar definition. Each class implementing IToolBarDef defines a toolbar and the order in which
   ' commands appear on it.  Each command is referred to by its ProgID and a boolean indicating
   ' whether the item is to be started in a new group. (Start a new group places a separator before
   ' the tool.)
   '
   ' Supply the toolbar name in the Name property and the caption in the Caption property.
   ' The number of items in the toolbar is supplied via the ItemCount property, and the details
   ' of each item are supplied in the GetItemInfo method.
   '
   Private mItemLst As List(Of KeyValuePair(Of String, Boolean))
   Private mMnuMain As mnuXtnMain

   ''' <summary>
   ''' Runs during COM registration and adds this class to the ArcMap command bar category.
   ''' </summary>
   <ComRegisterFunction(), ComVisible(False)> _
   Public Shared Sub RegisterFunction(registerType As Type)
      ' Add any code that performs registration for your command here

      ArcGISCategoryRegistration(registerType)
   End Sub

   <ComUnregisterFunction(), ComVisible(False)> _
   Public Shared Sub UnregisterFunction(registerType As Type)
      ' Add any code that performs unregistration for your command

      ArcGISCategoryUnregistration(registerType)
   End Sub

#Region "ArcGIS Component Category Registrar generated code"
   Private Shared Sub ArcGISCategoryRegistration(registerType As Type)
      ' Doubled braces are literal, so this gives HKEY_CLASSES_ROOT\CLSID\{1F7D282C-...}.
      Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      MxCommandBars.Register(regKey)
   End Sub
   Private Shared Sub ArcGISCategoryUnregistration(registerType As Type)
      Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      MxCommandBars.Unregister(regKey)
   End Sub

#End Region
   Public Sub New()
      MyBase.New()

      mItemLst = New List(Of KeyValuePair(Of String, Boolean))
      mItemLst.Clear()

      ' List order is toolbar order. True puts a separator before the item. Each key must be the
      ' ProgID of a registered command.
      mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassGeODin.mnuXtnMain", False))
      mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassGeODin.GeODinCommand", False))
      mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassGeODin.cmdQryExtentUpdate", False))
      mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassGeODin.GeODinCommandApp", True))
      mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassGeODin.cboComTools", False))
      mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassGeODin.cmdComToolLayout", False))
      mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassGeODin.cmdComToolSelection", False))
      mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassGeODin.cmdBaseIdentify", False))
   End Sub

   ReadOnly Property Caption() As String Implements IToolBarDef.Caption
      Get
         Return "GeODin Toolbar"
      End Get
   End Property

   ReadOnly Property Name() As String Implements IToolBarDef.Name
      Get
         Return "GeODinToolbar"
      End Get
   End Property


   ''' <summary>
   ''' pos is zero-based and runs from 0 to ItemCount - 1. Any other value makes the list indexer
   ''' throw.
   ''' </summary>
   Public Sub GetItemInfo(pos As Integer, itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IToolBarDef.GetItemInfo
      itemDef.ID = mItemLst(pos).Key
      itemDef.Group = mItemLst(pos).Value

   End Sub

   ''' <summary>
   ''' This must stay equal to the list size so that GetItemInfo is asked only for existing
   ''' positions.
   ''' </summary>
   ReadOnly Property ItemCount() As Integer Implements IToolBarDef.ItemCount
      Get
         Return mItemLst.Count
      End Get
   End Property
End Class
