Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Answers the modal dialogs the code under test shows (forms and message boxes), as a user
''' would: each answer gets the next dialog and closes it, e.g. by pressing a button.
''' </summary>
Public Module ModalDialogs

    Public Sub AnswerNext(Answer As Action(Of Form))
        Dim Before As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim Poll As New Timer With {.Interval = 50}
        AddHandler Poll.Tick,
            Sub()
                Dim Dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(F) Not Before.Contains(F) AndAlso F.Visible)
                If Dialog IsNot Nothing Then
                    Poll.Stop()
                    Poll.Dispose()
                    Answer(Dialog)
                End If
            End Sub
        Poll.Start()
    End Sub

    ''' <summary>Answers the next dialogs in turn; returns each one's title and the texts it showed.</summary>
    Public Function AnswerInTurn(ParamArray Answers() As Action(Of Form)) As List(Of String)
        Dim Texts As New List(Of String)
        Dim AnswerAt As Action(Of Integer) = Nothing
        AnswerAt = Sub(I)
                       AnswerNext(Sub(Dialog)
                                      Texts.Add(Dialog.Text)
                                      Texts.AddRange(AllTexts(Dialog))
                                      If I + 1 < Answers.Length Then AnswerAt(I + 1)
                                      Answers(I)(Dialog)
                                  End Sub)
                   End Sub
        AnswerAt(0)
        Return Texts
    End Function

    ''' <summary>Closes the next dialog with the given result; returns its title and texts.</summary>
    Public Function Answer(Result As DialogResult) As List(Of String)
        Return AnswerInTurn(Press(Result))
    End Function

    Public Function Press(Result As DialogResult) As Action(Of Form)
        Return Sub(Dialog)
                   Dialog.DialogResult = Result
                   Dialog.Close()
               End Sub
    End Function

    ''' <summary>Answers a file dialog (under Mono a form): types the path into its file name box
    ''' and presses Open/Save, or presses Cancel for Nothing.</summary>
    Public Function FileName(Path As String) As Action(Of Form)
        Return Sub(Dialog)
                   Dim Controls = AllControls(Dialog).ToList()
                   If Path Is Nothing Then
                       Controls.OfType(Of Button).First(Function(B) B.Text.Replace("&", "") = "Cancel").PerformClick()
                       Return
                   End If
                   Controls.OfType(Of ComboBox).First(Function(C) C.DropDownStyle <> ComboBoxStyle.DropDownList).Text = Path
                   Controls.OfType(Of Button).First(Function(B) B.Text.Replace("&", "") = "Open" OrElse B.Text.Replace("&", "") = "Save").PerformClick()
               End Sub
    End Function

    Private Iterator Function AllControls(Parent As Control) As IEnumerable(Of Control)
        For Each Child As Control In Parent.Controls
            Yield Child
            For Each Grandchild In AllControls(Child)
                Yield Grandchild
            Next
        Next
    End Function

    Private Function AllTexts(Parent As Control) As List(Of String)
        Dim Texts As New List(Of String)
        ' Mono's message box draws its text itself: it is in the form's field msgbox_text.
        Dim MsgText = Parent.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If MsgText IsNot Nothing Then Texts.Add(CStr(MsgText.GetValue(Parent)))
        For Each Child As Control In Parent.Controls
            If Not String.IsNullOrEmpty(Child.Text) Then Texts.Add(Child.Text)
            Texts.AddRange(AllTexts(Child))
        Next
        Return Texts
    End Function

End Module
