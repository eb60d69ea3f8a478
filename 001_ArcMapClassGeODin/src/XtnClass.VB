Option Explicit On
Option Strict On

Imports System.Reflection
Imports System.Xml.Serialization
Imports System.ComponentModel

Public Class XtnClass
    Inherits Drametix.GeODinXtn.XtnBase

    Private Shared s_IsLogConfigured As Boolean
    Private Shared s_Log As log4net.ILog
    Private Shared s_Application As ESRI.ArcGIS.Framework.IApplication

    Public Shared Sub ConfigureLog()
        If s_IsLogConfigured = False Then
            ' Load the configuration from the assembly's .config file
            log4net.Config.XmlConfigurator.Configure(New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location & ".config"))

            ' Set flag that we dont reconfigure
            s_IsLogConfigured = True
        End If
    End Sub
    Private Shared ReadOnly Property Log As log4net.ILog
        Get
            If s_Log Is Nothing Then
                ConfigureLog()
                s_Log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)
            End If
            Return s_Log
        End Get
    End Property

    Public Shared ReadOnly Property UID() As String
        Get
            Return GeODinBase.Item.ExtensionUID.Value.ToString
        End Get
    End Property

    Public Shared Sub Startup()
    End Sub
    Public Shared Sub Shutdown()
    End Sub
    Public Shared Function Application() As ESRI.ArcGIS.Framework.IApplication
        If s_Application Is Nothing Then
            s_Application = CType(CreateObject("esriFramework.AppRef"), ESRI.ArcGIS.Framework.IApplication)
        End If
        Return s_Application
    End Function
End Class
