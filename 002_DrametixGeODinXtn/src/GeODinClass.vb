' Shared helpers that raise the process named "geodin" to the foreground and let the caller
' restore the previously active window afterwards, plus a busy-wait delay.
Imports System.Data.OleDb
Imports Drametix.GeODinXtn.Exceptions
Imports log4net

Public Class GeODinClass

#Region "SIMPLE-TEST"
  Public Shared Function GeODinToTop() As System.IntPtr
    Dim vWindowHnd As System.IntPtr = System.IntPtr.Zero
    Try
      vWindowHnd = Windows.GetForegroundWindow()
      Dim prc As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("geodin")
      ' prc(0) throws when no such process runs; the empty Catch swallows that, so the earlier
      ' foreground handle is still returned.
      Windows.ShowWindow(prc(0).MainWindowHandle, 9L)
      Windows.SetForegroundWindow(prc(0).MainWindowHandle)
    Catch exc As Exception

    End Try
    Return vWindowHnd
  End Function

  Public Shared Function GetForegroundWindow() As System.IntPtr
    Return Windows.GetForegroundWindow()
  End Function
  Public Shared Sub SetForegroundWindow(ByRef hWnd As System.IntPtr)
    If hWnd <> System.IntPtr.Zero Then
      Windows.SetForegroundWindow(hWnd)
    End If
  End Sub

  Private Shared Function Delay(ByVal aSeconds As Integer) As Integer
    Dim vTime = System.DateTime.Now
    Dim vTimeSpan As TimeSpan

    ' Spins without sleeping until the elapsed time reaches aSeconds; zero or less exits after one
    ' pass.
    Do
      vTimeSpan = System.DateTime.Now.Subtract(vTime)
    Loop Until vTimeSpan.TotalSeconds() >= aSeconds

    vTimeSpan = System.DateTime.Now.Subtract(vTime)
    Return CInt(vTimeSpan.TotalSeconds())
  End Function

#End Region '"SIMPLE - TEST"


End Class
