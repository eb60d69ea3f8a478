' Wraps Windows Forms message boxes and log4net logging so an error is shown and logged in one
' call. Except takes a caption from the sender's Caption property. An AppException has its log
' level mapped to an icon and is shown with optional help, then logged if that level is enabled.
' Any other exception gets a generic critical-error box and a Fatal log entry.
Imports log4net
Imports System.Windows.Forms

''' <summary>
''' Die MessageBox ist besser, da klar geregelt wird, welcher Level (unterschiedlicher Icon) aktiviert ist.
''' Exceptions und AppExceptions werden integriert abgewickelt.
''' </summary>
Public Class MessageBox
	Private _Log As ILog
	Sub New(ILog As ILog)
		_Log = ILog
	End Sub
	''' <summary>
	''' Maps a log level to an icon: Info gives Information, Warn gives Exclamation, and null or
	''' every other level gives Error.
	''' </summary>
	Private Function CMessageBoxIcon(ByRef Level As log4net.Core.Level) As MessageBoxIcon
		If Level Is Nothing Then Return MessageBoxIcon.Error
		Select Case Level
			Case log4net.Core.Level.Info
				Return MessageBoxIcon.Information
			Case log4net.Core.Level.Warn
				Return MessageBoxIcon.Exclamation
			Case log4net.Core.Level.Error
				Return MessageBoxIcon.Error
			Case log4net.Core.Level.Fatal
				Return MessageBoxIcon.Error
			Case Else
				Return MessageBoxIcon.Error
		End Select
	End Function
	Public Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon, Optional helpFilePath As String = Nothing, Optional keyword As String = Nothing) As System.Windows.Forms.DialogResult
		Dim Defbutton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1
		Dim Options As MessageBoxOptions = 0
		' The help-file overload is used only when a path is given, so keyword is ignored without
		' one.
		If String.IsNullOrEmpty(helpFilePath) Then
			Return System.Windows.Forms.MessageBox.Show(text, caption, buttons, icon)
		Else
			Return System.Windows.Forms.MessageBox.Show(text, caption, buttons, icon, Defbutton, Options, helpFilePath, keyword)
		End If
	End Function
	Public Function [Except](sender As Object, ex As Exception) As System.Windows.Forms.DialogResult
		Dim cls = sender.GetType.Name
		Dim Caption As String
		' A missing Caption property or a null value throws here, and the sender then gets a
		' placeholder caption built from its type name.
		Try
			Caption = sender.GetType.GetProperty("Caption").GetValue(sender, Nothing).ToString
		Catch ex1 As Exception
			Caption = cls & ".Caption unkown"
		End Try
		If TypeOf ex Is Exceptions.AppException Then
			Dim AEx As Exceptions.AppException = CType(ex, Exceptions.AppException)
			Dim Level = AEx.LogLevel()
			Dim DR = Show(String.Format("{1}{0}{0}{2}", Environment.NewLine, Caption, ex.Message), _
							   "GeODinXtn", _
							   MessageBoxButtons.OK, _
							   CMessageBoxIcon(Level), _
							   AEx.HelpFilePath, _
							   AEx.HelpKeyword)
			' The log entry starts with the sender's type name, not its caption.
			If _Log.Logger.IsEnabledFor(Level) Then _Log.Logger.Log(Nothing, Level, String.Format("{1}{0}{2}", Environment.NewLine, cls, ex.Message), Nothing)
			Return DR
		End If
		' For exceptions other than AppException the box hides the exception's message, which
		' reaches only the Fatal log.
		Dim D = Show(String.Format("{1}{0}{0}{2}", Environment.NewLine, Caption, "Kritischer Fehler"), _
						  "GeODinXtn", _
						  MessageBoxButtons.OK, _
						  MessageBoxIcon.Error, _
						  Nothing, _
						  Nothing)
		_Log.Fatal(cls, ex)
		Return D
	End Function

End Class
