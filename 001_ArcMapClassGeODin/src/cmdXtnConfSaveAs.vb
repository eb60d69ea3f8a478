' Saves the current user properties of the shared ocSettings instance under a file name the user
' chooses in the catalog save dialog. OnClick loops over the dialog, builds a path ending in
' .config, and asks before overwriting an existing file. Captions come from extension resource
' terms that replace literal defaults.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.CatalogUI
Imports System.IO
<ComClass(cmdXtnConfSaveAs.ClassId, cmdXtnConfSaveAs.InterfaceId, cmdXtnConfSaveAs.EventsId), _
 ProgId("ArcMapClassGeODin.cmdXtnConfSaveAs")> _
Partial Public NotInheritable Class cmdXtnConfSaveAs
    Inherits BaseCommand
    Private mGdExtension As GeODinExtension

#Region "COM GUIDs"
    Public Const ClassId As String = "32624924-c920-4c42-aa9b-e12a2eb219e7"
    Public Const InterfaceId As String = "9faad0d1-96e9-4a1e-999c-f17ee115d2a4"
    Public Const EventsId As String = "e5d20ff3-4c37-4996-b2b9-971cde4054a6"
#End Region

    Public Sub New()
        mGdExtension = GeODinExtension.GetGeODinExtension
        m_category = "GeODin"
        m_caption = "Config-File save as..."
        m_message = "to save the current configuration as new Config-File"
        m_toolTip = "Config-File save as..."
        m_caption = mGdExtension.GetResTerm("cmdXtnConfSaveAs_Caption")
        m_message = mGdExtension.GetResTerm("cmdXtnConfSaveAs_Message")
        m_toolTip = mGdExtension.GetResTerm("cmdXtnConfSaveAs_ToolTip")
        m_name = "GeODin_cmdXtnConfSaveAs"
    End Sub

    Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return GeODinExtension.IsEnabled
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)

    End Sub

    Public Overrides Sub OnClick()
        Dim td As GeODinXtn.ocSettings = GeODinXtn.ocSettings.GetSelf
        Dim gxdlg As IGxDialog = td.ConfFileGxDialog
        ' Result starts at No so that the loop body runs at least once. No from the overwrite
        ' prompt reopens the dialog, while Yes or Cancel ends the loop.
        Dim Result As MsgBoxResult = MsgBoxResult.No
        While Result = MsgBoxResult.No
            If gxdlg.DoModalSave(0) Then
                Dim location As ESRI.ArcGIS.Catalog.IGxObject = gxdlg.FinalLocation
                Dim fileName As String = gxdlg.Name
                fileName = IO.Path.Combine(location.FullName, fileName)
                ' Any extension is replaced and a missing one is appended. For example,
                ' D:\cfg\site.txt becomes D:\cfg\site.config, and D:\cfg\site also becomes
                ' D:\cfg\site.config.
                If IO.Path.HasExtension(fileName) Then
                    fileName = IO.Path.ChangeExtension(fileName, ".config")
                Else
                    fileName = String.Format("{0}{1}", fileName, ".config")
                End If
                If IO.File.Exists(fileName) Then
                    ' The resource term is formatted with a newline and the full path as its two
                    ' arguments.
                    Result = MsgBox(String.Format(mGdExtension.GetResTerm("dlgMsg_Conifg_SaveAs_e001"), vbNewLine, fileName), vbExclamation + vbYesNoCancel, _
                                    mGdExtension.GetResTitle("dlgTitle_Config", ""))
                Else
                    Result = MsgBoxResult.Yes
                End If
                If Result = MsgBoxResult.Yes Then
                    td.Save(fileName, td.UserProperties)
                End If
            Else
                ' Cancelling the dialog itself sets Cancel, which leaves the loop without saving.
                Result = MsgBoxResult.Cancel
            End If
        End While
    End Sub

End Class
