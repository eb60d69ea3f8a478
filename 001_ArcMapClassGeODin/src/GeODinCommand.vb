Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework, ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI

Public Class GeODinBase

    Public Sub New(ByRef hook As Object)
    End Sub

	''' <summary>
	''' Registration elements for GeODin.
	''' </summary>
	Friend Class Reg_SZ

		''' <summary>
		''' Main registration path of gdPS
		''' </summary>
        Friend Const System As String = "Software\GeODin-System"

        Friend Const SystemBin As String = System & "\System"
        Friend Const SystemCOM As String = System & "\ComServer"
        Friend Const SystemDatabase As String = System & "\Database"

        ''' <summary>
        ''' Registration path of the ArcGis extension
        ''' </summary>
        Friend Const Extension As String = System & "\Extension\ArcGeODin"
        ''' <summary>
        ''' Settings are stored under the same key as the extension itself.
        ''' </summary>
        Friend Const ExtensionSettings As String = Extension

    End Class

    ''' <summary>
    ''' References to registered items.
    ''' </summary>
    Public Class Item
        Friend Const DockWindow As String = "ArcMapClassGeODin.GeODinDockableWindow"
        Friend Const Extension As String = "ArcMapClassGeODin.GeODinExtension"
        Friend Const ResTerms As String = "ArcMapClassGeODin.GeODinBaseTerms"

        ''' <summary>
        ''' Returns a new UID on every read, so a caller changing it never affects another caller.
        ''' </summary>
        Friend Shared ReadOnly Property DockWindowUID() As UID
            Get
                Dim oUID As New UIDClass
				oUID.Value = DockWindow
                Return oUID
            End Get
		End Property

        Friend Shared ReadOnly Property ExtensionUID() As UID
            Get
                Dim oUID As New UIDClass
				oUID.Value = Extension
                Return oUID
            End Get
        End Property

        ''' <summary>
        ''' Get the complete path to the helpfile of current language.
        ''' </summary>
        Friend Shared ReadOnly Property HelpFile() As String
            Get
				' Looks up the ResTerms resources in this assembly. A culture without its own
				' entry falls back through parent cultures to the neutral resources.
				Dim Resources As New Resources.ResourceManager(ResTerms, GetType(GeODinBase).Assembly)

                Dim Fi As New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly.Location)

                Dim DName As String = Fi.DirectoryName
                ' Walks up from the assembly folder to the nearest ancestor named bin, whatever
                ' its letter case, or stays in the assembly folder if there is none.
                While DName IsNot Nothing AndAlso IO.Path.GetFileName(DName).ToLower <> "bin".ToLower
                    DName = IO.Path.GetDirectoryName(DName)
                End While
                If DName Is Nothing Then DName = Fi.DirectoryName

                Dim gD As System.Globalization.CultureInfo
                ' If reading the application culture throws for any reason, the thread culture is
                ' used instead, so the help path is still built.
                Try
                    gD = gGeODin.CurrentCulture
                Catch Ex As Exception
                    gD = System.Threading.Thread.CurrentThread.CurrentCulture
                End Try

                ' The sysHelpFile text is combined with the bin folder and normalised. For
                ' example, bin C:\App\Bin plus ..\Help\x.chm gives C:\App\Help\x.chm. If
                ' sysHelpFile is missing, Combine gets Nothing and throws.
                Return System.IO.Path.GetFullPath(System.IO.Path.Combine(DName, Resources.GetString("sysHelpFile", gD)))

            End Get
        End Property

	End Class
End Class

''' <summary>
''' This class provides the command that opens the GeODin Explorer window.
''' </summary>
''' <remarks>Must be registered with the entries in the Category 'ESRI Commands' ! </remarks>
<ComClass(GeODinCommand.ClassId, GeODinCommand.InterfaceId, GeODinCommand.EventsId)> _
<ProgId("ArcMapClassGeODin.GeODinCommand")> _
Partial Public NotInheritable Class GeODinCommand
    Inherits BaseCommand

    ''' <summary>
    ''' These IDs are the COM identity of the command. Changing them needs a new registration.
    ''' </summary>
    Public Const ClassId As String = "8e5780c4-2b05-4f85-9443-a46207ec2f92"
    Public Const InterfaceId As String = "629ee573-fd85-4d59-9c88-6fbd28b001d2"
    Public Const EventsId As String = "b6868c87-02d2-4d54-b96b-618da8d87d51"

    Private mApplication As IApplication
    Private mGdExtension As GeODinExtension

    ''' <summary>
    ''' Registers the command class as an esri ArcGIS MxCommand.
    ''' </summary>
    ''' <param name="registerType"></param>
    <ComRegisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ArcGISCategoryRegistration(registerType)

    End Sub

    ''' <summary>
    '''  Unregister the command class from the esri ArcGIS MxCommand category.
    ''' </summary>
    ''' <param name="registerType"></param>
    <ComUnregisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        ArcGISCategoryUnregistration(registerType)

    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The tripled braces put literal braces around the GUID, giving
        ' HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub
#Region "Methods"


    ''' <summary>
    ''' Initializes the command.
    ''' </summary>
    Public Sub New()
        Const Category As String = "GeODin"

        m_category = Category
        m_caption = "GeODin Explorer"
        m_message = "Open the GeODin Explorer window."
        m_toolTip = "Open the GeODin Explorer window."
        m_name = "GeODin_cmdXtnExplorer"

        Try
            ' A bitmap failure is only traced, so the command is still created without an icon.
            m_bitmap = New Bitmap(My.Resources.cmdXtnExplorer_16)

            m_bitmap.MakeTransparent()
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub


    ''' <summary>
    ''' ArcMap polls Enabled often, so the extension is looked up lazily and cached.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The following line allows us to access the extension without
            'declaring globals
            'Long winded...needed to minimize coupling with extension
            If Me.mGdExtension Is Nothing Then
				Me.mGdExtension = GeODinExtension.GetGeODinExtension
            End If

            Dim DockWindowEnabled As Boolean

            If Me.mGdExtension IsNot Nothing AndAlso Me.mGdExtension.State = esriExtensionState.esriESEnabled Then
                DockWindowEnabled = True
            Else
                ' While the extension is not enabled, every poll hides the explorer window. The
                ' window therefore cannot stay open with the extension off.
                If GeODinModule.gGeODin IsNot Nothing AndAlso GeODinModule.gGeODin.DockWin IsNot Nothing Then GeODinModule.gGeODin.IDockableWindow.Show(False)
                DockWindowEnabled = False
            End If

            'Return the appropriate value based on the state and visibility
            Return DockWindowEnabled

        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)

        mApplication = CType(hook, IApplication)
        '' The following line allows us to access the extension without
        'declaring globals
        'Long winded...needed to minimize coupling with extension
		Me.mGdExtension = CType(mApplication.FindExtensionByCLSID(GeODinBase.Item.ExtensionUID), GeODinExtension)

        ' m_enabled is only set when a hook is given. Hosts other than ArcMap get a disabled
        ' command.
        If Not hook Is Nothing Then

            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub


    Public Overrides Sub OnClick()

		' This always shows the window and never toggles it. gGeODin must already be set when the
		' command is clicked.
		GeODinModule.gGeODin.IDockableWindow.Show(True)

	End Sub
#End Region

End Class
