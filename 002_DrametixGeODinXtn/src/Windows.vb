''' <summary>
''' Declares User32 functions, callable as shared members, for getting, activating, focusing and
''' showing windows by handle.
''' </summary>
Public Class Windows

	Public Declare Function GetForegroundWindow Lib "User32" () As IntPtr
	Public Declare Function SetForegroundWindow Lib "User32" (hWnd As IntPtr) As Boolean
	Public Declare Function SetFocus Lib "User32" (hWnd As IntPtr) As IntPtr
	Public Declare Function ShowWindow Lib "User32" (hWnd As IntPtr, nCmdShow As Integer) As Boolean
End Class
