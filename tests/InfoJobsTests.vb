Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports Xunit

''' <summary>
''' Help, support text and the about box, run from the GeODin menu.
''' </summary>
<Collection("Host")>
Public Class InfoJobsTests

    ''' <summary>
    ''' Fixture shared by the "Host" collection; its App is the running host and its Extension the
    ''' GeODin extension instance that the menu commands reach.
    ''' </summary>
    Private ReadOnly Host As HostFixture

    Public Sub New(Host As HostFixture)
        Me.Host = Host
    End Sub

    ''' <summary>
    ''' Runs a command as a menu click would: the item is looked up by its full id (prefix included)
    ''' in the document's command bars and executed.
    ''' </summary>
    Private Sub Run(id As String)
        Host.App.Document.CommandBars.Find(id).Execute()
    End Sub

    ''' <summary>Mono's WinForms opens help with the viewer that MONO_HELP_VIEWER names; here a
    ''' script that notes what it was given.</summary>
    <Fact>
    Public Sub HelpOpensThePageInTheBinFolderThatNamesTheMenuCommands()
        Dim Folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "i4a-viewer")).FullName
        Dim Viewer = Path.Combine(Folder, "viewer")
        Dim Shown = Path.Combine(Folder, "shown.txt")
        ' Removed first so that a file left by an earlier run cannot end the wait below early.
        File.Delete(Shown)
        ' The script writes its first argument to a ".part" file and then renames it, so shown.txt
        ' only appears once its content is complete.
        File.WriteAllText(Viewer, "#!/bin/sh" & vbLf & "printf '%s\n' ""$1"" > """ & Shown & ".part"" && mv """ & Shown & ".part"" """ & Shown & """" & vbLf)
        ' The script must be executable before the help command can start it.
        Process.Start(New ProcessStartInfo("chmod", "+x " & Viewer) With {.UseShellExecute = False}).WaitForExit()
        ' Kept so the Finally block restores the variable and later tests see the environment
        ' unchanged.
        Dim OldViewer = Environment.GetEnvironmentVariable("MONO_HELP_VIEWER")
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", Viewer)
        Try
            Run("ArcMapClassGeODin.cmdXtnHelp")
            ' The viewer runs as its own process; this waits up to 100 × 50 ms, about 5 seconds,
            ' for its output. If it never comes, ReadAllText below throws.
            For i = 1 To 100
                If File.Exists(Shown) Then Exit For
                Threading.Thread.Sleep(50)
            Next
        Finally
            Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", OldViewer)
        End Try

        ' GetResHelp walks up from the assembly (bin/Debug/net48) to the folder named "bin".
        Dim Bin = Path.GetDirectoryName(Path.GetDirectoryName(Path.GetDirectoryName(GetType(GeODinExtension).Assembly.Location)))
        Dim HelpFile = Path.Combine(Bin, "GeODinXtn.html")
        ' TrimEnd drops the newline that printf appended after the argument.
        Assert.Equal("file://" & HelpFile, File.ReadAllText(Shown).TrimEnd(ChrW(10)))
        Dim Page = File.ReadAllText(HelpFile)
        ' Each of the six command ids, suffixed with "_Caption", is looked up as a resource term,
        ' and that caption must occur in the help page.
        For Each Id In {"cmdQryMinScale", "cmdQryMinScaleClear", "cmdQryMinScaleZoom", "cmdXtnHelp", "cmdXtnSupport", "cmdXtnInfo"}
            Assert.Contains(Host.Extension.GetResTerm(Id & "_Caption"), Page)
        Next
    End Sub

    ''' <summary>Holding Shift while clicking Support shows the text instead of mailing it.</summary>
    <Fact>
    Public Sub SupportWithShiftShowsTheLicenceTexts()
        Dim Xtn = Host.Extension
        ' The X11 driver's keyboard object holds key_state_table, the byte array of key states
        ' that the Shift check reads.
        Dim Keyboard = Type.GetType("System.Windows.Forms.XplatUIX11, System.Windows.Forms").GetField("Keyboard", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim KeyStates = CType(Keyboard.GetType().GetField("key_state_table", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Keyboard), Byte())
        ' The list is filled with the dialog's texts: the first entry is the caption and the
        ' second the message.
        Dim Shown = ModalDialogs.Answer(DialogResult.OK)
        ' The high bit marks Shift as held; the Finally block clears it so that Shift does not
        ' stay pressed for later tests.
        KeyStates(Keys.ShiftKey) = &H80
        Try
            Run("ArcMapClassGeODin.cmdXtnSupport")
        Finally
            KeyStates(Keys.ShiftKey) = 0
        End Try

        Dim Licences = String.Join(vbCrLf, TELVIRIX.ArcGisModul.GetArcGisLicenceInfo(), "GeODin (Software is installed)", GeODinExtension.GetLicenceInfo())
        ' Arguments of the prompt in order: CRLF, tab, mail address, subject, then the CRLF-joined
        ' licence lines.
        Dim Expected = String.Format(Xtn.GetResTerm("cmdXtnSupport_Prompt"), vbCrLf, vbTab, Xtn.GetResTerm("cmdXtnSupport_MailTo"), Xtn.GetResTerm("cmdXtnSupport_Subject"), Licences)
        Assert.Equal("Support", Shown(0))
        Assert.Equal(Expected, Shown(1))
        Assert.StartsWith("ArcGIS (Build ", TELVIRIX.ArcGisModul.GetArcGisLicenceInfo())
    End Sub

    <Fact>
    Public Sub AboutBoxShowsNameVersionAndLinks()
        ' OK is queued for the about box, and its texts are collected for the checks below.
        Dim Texts = ModalDialogs.Answer(DialogResult.OK)
        Run("ArcMapClassGeODin.cmdXtnInfo")
        Assert.Equal("About the GeODin Extension", Texts(0))
        Assert.Contains(ArcMapClassGeODin.GeODinXtn.ocSettings.AppVersion, Texts)
        Assert.Contains("www.drametix.de", Texts)
        Assert.Contains("www.productsite.example", Texts)
    End Sub

End Class
