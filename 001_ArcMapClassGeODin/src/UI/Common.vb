' Asks the GeODin application whether objects in a database can be selected. On failure it shows
' an Abort/Retry/Ignore warning and repeats the check until it passes or the user stops retrying.
' On success it fires the databases' connection-toggled notification with the current COM state.
' The second variant runs only when the database has a COM query with a feature class.
Imports System.Windows.Forms
Imports Drametix
Imports Drametix.GeODinXtn

Namespace UI
  Public Class Common
    ''' <summary>
    ''' Returns None for a null database and OK once CanSelectObject returns 0. Otherwise it returns
    ''' the pressed button: Abort or Ignore end the loop, while Retry checks again. For example, one
    ''' failure, then Retry, then success yields OK.
    ''' </summary>
    Public Shared Function IsComQueryUpdatable(aDatabase As GeODinDatabase, Caption As String) As DialogResult
      If aDatabase Is Nothing Then Return DialogResult.None

      ' Starting at Retry with lReturn at -1 makes the loop run at least once.
      IsComQueryUpdatable = DialogResult.Retry
      Dim lReturn As Integer = -1
      Do While lReturn <> 0 AndAlso IsComQueryUpdatable = DialogResult.Retry
        lReturn = gGeODin.App.CanSelectObject(aDatabase)
        If lReturn <> 0 Then
          ' The message combines the GeODin app's exception value and exception message through a
          ' resource term.
          IsComQueryUpdatable = System.Windows.Forms.MessageBox.Show(
                                          gGeODin.GetResTerm(Drametix.GeODinXtn.DCL.ExcCode.eStringWithLabel, gGeODin.App.ExceptionValue.ToString, gGeODin.App.ExceptionMsg),
                                          Caption,
                                          MessageBoxButtons.AbortRetryIgnore,
                                          MessageBoxIcon.Warning
                                          )
        Else
          IsComQueryUpdatable = DialogResult.OK
          gGeODin.Databases.OnGeODinCnnToggeld(gGeODin.App.ComState)
        End If
      Loop
    End Function

    ''' <summary>
    ''' Same loop as IsComQueryUpdatable, but the caption comes from sender, which must be a
    ''' ToolStripItem. None is returned when no COM query with a feature class exists.
    ''' </summary>
    Public Shared Function IsComQueryUpdatable_01(sender As Object, aDatabase As GeODinDatabase) As DialogResult
      If aDatabase Is Nothing Then Return DialogResult.None

      If aDatabase.ExistsComQryWithFClass Then
        Dim lReturn As Integer = -1
        IsComQueryUpdatable_01 = DialogResult.Retry
        Do While lReturn <> 0 AndAlso IsComQueryUpdatable_01 = DialogResult.Retry
          lReturn = gGeODin.App.CanSelectObject(aDatabase)
          If lReturn <> 0 Then
            IsComQueryUpdatable_01 = System.Windows.Forms.MessageBox.Show(
                                            gGeODin.GetResTerm(Drametix.GeODinXtn.DCL.ExcCode.eStringWithLabel, gGeODin.App.ExceptionValue.ToString, gGeODin.App.ExceptionMsg),
                                            gGeODin.GetResTitle("", CType(sender, ToolStripItem).Text),
                                            MessageBoxButtons.AbortRetryIgnore,
                                            MessageBoxIcon.Warning
                                            )
          Else
            IsComQueryUpdatable_01 = DialogResult.OK
            gGeODin.Databases.OnGeODinCnnToggeld(gGeODin.App.ComState)
          End If
        Loop
      Else 'Es existiert keine ComQuery --> es wird deshalb kein Update durchgeführt
        IsComQueryUpdatable_01 = DialogResult.None
      End If
    End Function

    ''' <summary>
    ''' Shows a warning only for non-empty text. Nothing is assigned to the result, so the function
    ''' always returns DialogResult.None.
    ''' </summary>
    Public Shared Function showExceptionMsgBox(Text As String, Caption As String) As DialogResult
      If String.IsNullOrEmpty(Text) = False Then
        System.Windows.Forms.MessageBox.Show(Text, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
      End If
    End Function

  End Class
End Namespace
