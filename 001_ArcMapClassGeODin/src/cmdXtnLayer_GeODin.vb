' Context-menu command for ArcMap layers that hands a layer's GeODin query over to the GeODin
' application. When the menu opens, OnPopup reads the selected layer and extracts its query into
' m_Qry; Enabled then allows the item only inside ArcMap and only when a query was found. OnClick
' starts GeODin through GeODinObject.Startup and, when that returns 0, calls OnAppSelectLocation
' on the stored query. Caption, message and tooltip come from the extension's resources keyed by
' the class name, and the shared register functions add the class to the ArcMap command category.
Option Strict On
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices


<ComClass(cmdXtnLayer_GeODin.ClassId, cmdXtnLayer_GeODin.InterfaceId, cmdXtnLayer_GeODin.EventsId), _
 ProgId("ArcMapClassGeODin.cmdXtnLayer_GeODin")> _
Partial Public NotInheritable Class cmdXtnLayer_GeODin
  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
  Implements IMenuItem

#Region "COM GUIDs"
  ' These  GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "d9003ac2-026b-4ebf-b78e-4aa76843bf4a"
  Public Const InterfaceId As String = "4af717ba-9e23-4e44-bb85-788dce49fe57"
  Public Const EventsId As String = "3891348d-6f54-4916-8ea8-f7b7da798c7e"
#End Region

#Region "COM Registration Function(s)"
  <ComRegisterFunction(), ComVisible(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)
  End Sub

  <ComUnregisterFunction(), ComVisible(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)
  End Sub

  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As System.Type)
    ' The tripled braces emit literal braces, so the GUID appears wrapped in braces as CLSID
    ' registry keys expect.
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    MxCommands.Register(regKey)

  End Sub

  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As System.Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    MxCommands.Unregister(regKey)

  End Sub

#End Region

#Region "Overridden Class Properties and Methods with Initialization from Resources"

  Private m_application As IApplication

  Private m_Qry As GeODinQuery
  Private m_Lyr As ESRI.ArcGIS.Carto.ILayer2
  ''' <summary>
  ''' Field initializers run before the constructor body, so m_Cls and m_Xtn are ready for the
  ''' resource lookups there.
  ''' </summary>
  Private m_Cls As String = Me.GetType.Name
  Private m_Xtn As GeODinExtension = GeODinExtension.GetGeODinExtension()

  Public Sub New()
    m_Lyr = Nothing
    m_Qry = Nothing

    m_category = XtnControls.Category

    ' Keys are the class name plus a suffix, e.g. "cmdXtnLayer_GeODin_Caption"; the command name
    ' becomes the category, an underscore and the class name.
    m_caption = m_Xtn.GetResTerm(m_Cls & "_Caption")
    m_message = m_Xtn.GetResTerm(m_Cls & "_Message")
    m_toolTip = m_Xtn.GetResTerm(m_Cls & "_ToolTip")
    m_name = String.Format("{0}_{1}", m_category, m_Cls)

    Try
      m_bitmap = My.Resources.GeODin_16
    Catch ex As Exception
      System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
    End Try

  End Sub

  Public Overrides ReadOnly Property Enabled As Boolean
    Get
      ' m_Qry is set only in OnPopup, so the item stays disabled until a popup has found a query
      ' for the selected layer.
      Return m_enabled AndAlso (m_Qry IsNot Nothing)
    End Get
  End Property

  Public Overrides ReadOnly Property Tooltip As String
    Get
      ' Returns the base value, which carries the resource tooltip set in the constructor.
      Return MyBase.Tooltip
    End Get
  End Property

  Public Overrides Sub OnCreate(ByVal hook As Object)
    If Not hook Is Nothing Then
      ' The hook is kept for any host, but only an ArcMap application enables the command.
      m_application = CType(hook, IApplication)

      'Disable if it is not ArcMap
      If TypeOf hook Is IMxApplication Then
        m_enabled = True
      Else
        m_enabled = False
      End If

    End If
  End Sub
#End Region

  Public Overrides Sub OnClick()
    Try
      XtnControls.Log.Debug(String.Format("{0}.{1}", m_Cls, System.Reflection.MethodInfo.GetCurrentMethod.Name))

      ' Only a Startup result of 0 leads on to the query call; any other result ends the click
      ' without a message.
      If GeODinObject.Startup() = 0 Then
        m_Qry.OnAppSelectLocation()
      End If

    Catch ex As Exception
      ' Any failure is reported through the extension's message box instead of propagating to
      ' ArcMap.
      XtnControls.MsgBox.Except(Me, ex)
    End Try
  End Sub

  Public Sub OnPopup(ByVal pParentMenu As ESRI.ArcGIS.Framework.ICommandBar) Implements ESRI.ArcGIS.Framework.IMenuItem.OnPopup
    XtnControls.Log.Debug(String.Format("{0}.{1}", m_Cls, System.Reflection.MethodInfo.GetCurrentMethod.Name))
    ' Runs each time the context menu opens, so m_Lyr and m_Qry reflect the layer selected at that
    ' moment; m_Qry may be Nothing, which Enabled checks.
    m_Lyr = CType(FW.XtnQueryLayer.TrySelectedItem(), ILayer2)
    m_Qry = FW.XtnQueryLayer.TryExtractQuery(m_Lyr)
  End Sub

  Public Sub OnClose() Implements ESRI.ArcGIS.Framework.IMenuItem.OnClose

  End Sub
End Class
