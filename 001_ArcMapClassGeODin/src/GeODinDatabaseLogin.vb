' Dialog that collects login credentials for the GeODinDatabase object the caller places in the
' form's Tag. On load it shows that database's name and stored user and leaves the password empty.
' OK writes the typed user and password back onto the same object and closes with DialogResult.OK.
' Cancel closes with DialogResult.Cancel and leaves the object unchanged. Tag must hold a
' GeODinDatabase before the form is shown.
Option Explicit On
Option Strict On

Imports Drametix.GeODinXtn
Imports System.Data.Common

Public Class GeODinDatabaseLogin

    Private mCnnStrBuilder As DbConnectionStringBuilder
    Private mCnnKeyUsr As String
    Private mCnnKeyPwd As String

    '-------------------------------------------------------------------------------
    '   constructor
    '-------------------------------------------------------------------------------
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    '-------------------------------------------------------------------------------
    '   fill form
    '-------------------------------------------------------------------------------
    Private Sub GeODinDatabaseLogin_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' DirectCast throws if Tag holds another type; if Tag is Nothing, reading Name on the next
        ' line throws instead.
        Dim mGDDatabase As GeODinDatabase = DirectCast(Me.Tag, GeODinDatabase)

        Me.txtName.Text = mGDDatabase.Name
        Me.txtUsr.Text = mGDDatabase.DbUsr
        ' The password is never prefilled, so it is typed again each time the dialog opens.
        Me.txtPwd.Text = ""

    End Sub

    '-------------------------------------------------------------------------------
    '   return from form
    '-------------------------------------------------------------------------------
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        Try
            Dim mGDDatabase As GeODinDatabase = DirectCast(Me.Tag, GeODinDatabase)

            mGDDatabase.DbUsr = txtUsr.Text
            mGDDatabase.DbPwd = txtPwd.Text

        Catch ex As Exception
            ' Errors while writing back are logged, not rethrown, and the dialog still closes with
            ' OK.
            gGeODin.Log.Critical(ex.Message, ex.StackTrace)
        End Try

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
