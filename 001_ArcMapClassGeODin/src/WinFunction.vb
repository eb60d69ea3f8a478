' Path helpers. GetRelativePath requires both paths to exist, reduces each one's attributes to
' directory or normal, and asks the shlwapi PathRelativePathTo API for a relative path, returning
' a default when none exists. GetAbsolutePath resolves a path against a base URI and returns its
' local form.
Option Explicit On
Option Strict On

Imports System.IO

Public Class WinFunction
    Private Declare Function GetForegroundWindow Lib "User32" () As IntPtr
    Private Declare Function SetForegroundWindow Lib "User32" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Function ShowWindow Lib "User32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean

    ''' <summary>
    ''' The API writes its result into pszPath, which must already hold at least MAX_PATH (260)
    ''' characters.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("shlwapi.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
    Public Shared Function PathRelativePathTo(
      ByVal pszPath As System.Text.StringBuilder,
      ByVal pszFrom As String, ByVal dwAttrFrom As Integer,
      ByVal pszTo As String, ByVal dwAttrTo As Integer) As Boolean
    End Function

    Public Shared Function GetRelativePath(aFromPath As String, aToPath As String, Optional aDefaultPath As String = Nothing) As String
        ' Capacity 260 is the MAX_PATH buffer that PathRelativePathTo writes into.
        Dim Path As New System.Text.StringBuilder(260)

        ' Nothing and empty strings both raise ArgumentNullException.
        If String.IsNullOrEmpty(aFromPath) Then
            Throw New ArgumentNullException("aFromPath")
        End If

        If String.IsNullOrEmpty(aToPath) Then
            Throw New ArgumentNullException("aToPath")
        End If

        Dim FromAttribute As FileAttribute
        Try
            ' GetAttr fails for a path that does not exist, so a missing path surfaces as
            ' ArgumentException carrying only the path text.
            FromAttribute = GetAttr(aFromPath)
            ' Only the directory bit matters to the API. For example, Directory plus ReadOnly
            ' becomes Directory, and any file becomes Normal.
            If (FromAttribute And FileAttribute.Directory) = FileAttribute.Directory Then
                FromAttribute = FileAttribute.Directory
            Else
                FromAttribute = FileAttribute.Normal
            End If
        Catch ex As Exception
            Throw New ArgumentException("aFromPath: " & aFromPath)
        End Try

        Dim ToAttribute As FileAttribute
        Try
            ToAttribute = GetAttr(aToPath)
            If (ToAttribute And FileAttribute.Directory) = FileAttribute.Directory Then
                ToAttribute = FileAttribute.Directory
            Else
                ToAttribute = FileAttribute.Normal
            End If
        Catch ex As Exception
            Throw New ArgumentException("aToPath: " & aToPath)
        End Try

        ' For example, from directory C:\a\b to C:\a\c\d.txt the result is ..\c\d.txt. Paths on
        ' different drives have no relative form, so the function returns aDefaultPath, which
        ' defaults to Nothing.
        If PathRelativePathTo(Path, aFromPath, FromAttribute, aToPath, ToAttribute) Then
            GetRelativePath = Path.ToString
        Else
            GetRelativePath = aDefaultPath
        End If
    End Function

    Public Shared Function GetAbsolutePath(basePath As String, absoluteOrRelativePath As String) As String
        Dim baseUri = New Uri(basePath)
        Dim absoluteUri As Uri = baseUri
        ' The path is resolved against baseUri: with base C:\data\ and ..\x.txt, the result is
        ' C:\x.txt. Without a trailing slash, base C:\data\proj and x.txt give C:\data\x.txt. An
        ' absolute second argument replaces the base entirely.
        Uri.TryCreate(baseUri, absoluteOrRelativePath, absoluteUri)

        ' Gives the unescaped local form, e.g. C:\a b\ stays C:\a b\, a usable Windows path.
        Return absoluteUri.LocalPath
    End Function
End Class
