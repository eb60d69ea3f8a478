' Support command that gathers the ArcGIS, GeODin and extension licence texts and either opens a
' pre-filled e-mail through the default mail handler or, with Shift held during the click, shows
' them in a message box. Address, subject and prompt come from the extension's resources, and the
' shared register functions add the class to the ArcMap command category.
Option Explicit On
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports System.Runtime.InteropServices

<ComClass(cmdXtnSupport.ClassId, cmdXtnSupport.InterfaceId, cmdXtnSupport.EventsId), _
  ProgId("ArcMapClassGeODin.cmdXtnSupport")> _
Public NotInheritable Class cmdXtnSupport
  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Brocker GUIDs"
  Public Const ClassId As String = "32a945fa-e8ef-4d87-9975-9aa875dc9ea5"
  Public Const InterfaceId As String = "0edd54d1-080c-46a3-96f9-2067e021f92c"
  Public Const EventsId As String = "89431a26-ce04-41d5-b198-a5a0df34d923"
#End Region

#Region "Local variables"
  Private mApplication As ESRI.ArcGIS.Framework.IApplication
#End Region

#Region "Com Registration Function"
  <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ArcGISCategoryRegistration(registerType)
  End Sub
  <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ArcGISCategoryUnregistration(registerType)
  End Sub
  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    Dim regKey As String
    ' The tripled braces emit literal braces, so the GUID appears wrapped in braces as CLSID
    ' registry keys expect.
    regKey = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
  End Sub
  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String
    regKey = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
  End Sub
#End Region

#Region "Constructor"
  Private mGdExtension As GeODinExtension = GeODinExtension.GetGeODinExtension
  Public Sub New()

    ' Category and name are fixed strings here rather than built from the class name as in the
    ' layer commands.
    m_category = "GeODin"

    m_caption = mGdExtension.GetResTerm("cmdXtnSupport_Caption")
    m_message = mGdExtension.GetResTerm("cmdXtnSupport_Message")
    m_toolTip = mGdExtension.GetResTerm("cmdXtnSupport_ToolTip")
    m_name = "GeODin_cmdXtnSupport"

    Try
      ' The bitmap is read as an embedded resource named after the class, here
      ' "cmdXtnSupport.bmp", looked up relative to this type's namespace; a missing resource is
      ' only written to the trace.
      Dim bitmapResourceName As String = Me.GetType().Name & ".bmp"
      m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
    Catch ex As Exception
      System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
    End Try

  End Sub
#End Region

#Region "Public Methods"
  Enum enumVirtualKey As Long
    LBUTTON = &H1
    RBUTTON = &H2
    CANCEL = &H3
    MBUTTON = &H4
    SHIFT = &H10
    CONTROL = &H11
    MENU = &H12
  End Enum
  Declare Function GetAsyncKeyState Lib "user32.dll" (ByVal vKey As Integer) As Short
#End Region

#Region "Overridden Class Methods"
  Public Overrides Sub OnCreate(ByVal hook As Object)
    If Not hook Is Nothing Then
      mApplication = CType(hook, IApplication)
      If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
        m_enabled = True
      Else
        m_enabled = False
      End If
    End If
  End Sub

  Public Overrides Sub OnClick()
    Dim MailTo As String
    Dim Subject As String
    Dim MsgText As String
    Dim ShiftDown As Boolean
    Dim Ex As System.Exception

    Try
      ' Shift held down while clicking shows the text. If the call fails, e-mail mode is used.
      ShiftDown = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    Catch Ex
      ShiftDown = False
    End Try

    MailTo = mGdExtension.GetResTerm("cmdXtnSupport_MailTo")
    Subject = mGdExtension.GetResTerm("cmdXtnSupport_Subject")

    ' The first Format leaves literal "{0}" markers between the three licence texts, e.g.
    ' "A{0}B{0}C", so a second Format can choose the separator for each mode.
    MsgText = String.Format("{1}{0}{2}{0}{3}", "{0}", TELVIRIX.ArcGisModul.GetArcGisLicenceInfo(), GeODin.ocGeODinApplication.getLicenceText(), GeODinExtension.GetLicenceInfo())
    If ShiftDown = False Then
      ' In mail mode each marker becomes the URL-encoded line break %0D%0A, and question marks are
      ' encoded so they cannot be read as the start of a query part.
      MsgText = String.Format(MsgText, "%0D%0A").Replace("?", "%3F")
      ' Spaces are encoded after the whole URL is assembled, so address, subject and body are all
      ' covered; Process.Start passes the mailto URL to the system's default mail handler.
      System.Diagnostics.Process.Start(String.Format("mailto:{0}?subject={1}&body={2}", MailTo, Subject, MsgText).Replace(" ", "%20"))
    Else
      MsgText = String.Format(MsgText, vbCrLf)

      Dim Prompt As String = mGdExtension.GetResTerm("cmdXtnSupport_Prompt")
      ' The prompt resource receives the line break as {0}, a tab as {1}, the address as {2}, the
      ' subject as {3} and the licence text as {4}; the command's Caption titles the box.
      MsgBox(String.Format(Prompt, vbCrLf, vbTab, MailTo, Subject, MsgText), , Caption)

    End If
  End Sub
#End Region

End Class
