Imports System.Windows.Forms

''' <summary>
''' Answers the next modal dialog the code under test shows (a form or a message box), as a user
''' would: the action gets the dialog and closes it, e.g. by setting its DialogResult.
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

    ''' <summary>Closes the next dialog with the given result; returns the texts it showed.</summary>
    Public Function Answer(Result As DialogResult) As List(Of String)
        Dim Texts As New List(Of String)
        AnswerNext(Sub(Dialog)
                       Texts.Add(Dialog.Text)
                       Texts.AddRange(AllControls(Dialog).Select(Function(C) C.Text).Where(Function(T) Not String.IsNullOrEmpty(T)))
                       Dialog.DialogResult = Result
                       Dialog.Close()
                   End Sub)
        Return Texts
    End Function

    Private Iterator Function AllControls(Parent As Control) As IEnumerable(Of Control)
        For Each Child As Control In Parent.Controls
            Yield Child
            For Each Grandchild In AllControls(Child)
                Yield Grandchild
            Next
        Next
    End Function

End Module
