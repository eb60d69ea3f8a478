' A dialog edits the SQL of the GeODinQuery held in Tag, using a visual query builder bound to
' that query's database connection and a rich text box that shows the same SQL with keywords
' colored blue. Load picks the metadata provider, applies the database's object and schema masks
' and loads the current SQL. Accept takes the first SELECT, runs the query's required-field and
' row-count checks, then writes the SQL back and closes. Leaving the text box pushes typed SQL
' into the builder, and the syntax provider is disposed on closing.
Imports System.Text.RegularExpressions
Imports Drametix.GeODinXtn
Imports System.Reflection
Imports ActiveDatabaseSoftware
Imports ActiveDatabaseSoftware.ActiveQueryBuilder
Imports ActiveDatabaseSoftware.ActiveQueryBuilder.QueryBuilder

Public Class GeODinSqlQueryBuilder

   ''' <summary>
   ''' Paints text with a specified color when searching for a pattern.
   ''' </summary>
   ''' <param name="Pattern">The pattern to be searched for</param>
   ''' <param name="HighlightColor">Highlight color</param>
   '''  <param name="rtb">The RichTextBox</param>
   ''' <param name="RemovePreviousHighlight">Shows whether replacement of previous highlighting is required</param>
   Private Sub SearchRichTextBox(ByVal Pattern As String, ByVal HighlightColor As Color, _
                                          ByVal rtb As RichTextBox, Optional ByVal RemovePreviousHighlight As Boolean = True)

      ' Stops on a null or empty pattern or an empty box, so nothing is selected or recolored.
      If String.IsNullOrEmpty(Pattern) OrElse rtb.TextLength = 0 Then Exit Sub

      If HighlightColor = Color.Empty Then HighlightColor = Color.Yellow

      ' Selecting each match moves the caret, so its start is saved here and restored at the end.
      ' Any selection length is lost.
      Dim lngPos As Integer = rtb.SelectionStart

      ' Remove previous highlight (color)
      If RemovePreviousHighlight Then
         ' Turning all text black first clears colors left from earlier keywords that were since
         ' edited away.
         rtb.SelectAll()
         rtb.SelectionColor = Color.Black
      End If

      ' The pattern is a regular expression, not literal text, and case is ignored, so "Select"
      ' and "SELECT" both match.
      Dim reg As New Regex(Pattern, RegexOptions.IgnoreCase)

      For Each match As Match In reg.Matches(rtb.Text)
         rtb.Select(match.Index, match.Length)
         rtb.SelectionColor = HighlightColor
      Next

      ' A zero-length selection at the saved position puts the caret back without leaving colored
      ' text selected.
      rtb.Select(lngPos, 0)

   End Sub

   Private Sub GeODinSqlQueryBuilder_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

      If CtrQueryBuilder.SyntaxProvider IsNot Nothing Then
         CtrQueryBuilder.SyntaxProvider.Dispose()
      End If

   End Sub

   Private Sub GeODinSqlQueryBuilder_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

      Dim CtrUniversalSyntaxProvider As UniversalSyntaxProvider = New UniversalSyntaxProvider()

      Try

         ' The caller must put a GeODinQuery in Tag. Any other value makes this cast throw, which
         ' is handled below.
         Dim CtrGeODinQuery = DirectCast(Me.Tag, GeODinQuery)

         Dim CtrMetadataProvider As ActiveDatabaseSoftware.ActiveQueryBuilder.BaseMetadataProvider
         If CtrGeODinQuery.Database.DbTyp = GeODinDatabase.EnumDbTyp.ODBC Then
            CtrMetadataProvider = New ActiveDatabaseSoftware.ActiveQueryBuilder.ODBCMetadataProvider
         Else
            CtrMetadataProvider = New ActiveDatabaseSoftware.ActiveQueryBuilder.OLEDBMetadataProvider
         End If
         CtrMetadataProvider.Connection = CtrGeODinQuery.Database.DbCnn

         CtrQueryBuilder.MetadataProvider = CtrMetadataProvider
         CtrQueryBuilder.SyntaxProvider = CtrUniversalSyntaxProvider

         ' With Exclude set to False, this filter includes only objects matching the database's
         ' object and schema masks.
         With CtrQueryBuilder.MetadataFilter.Add()
            .Exclude = False
            .ObjectMask = CtrGeODinQuery.Database.ObjectMask
            .SchemaMask = CtrGeODinQuery.Database.SchemaMask
         End With

         CtrQueryBuilder.SQL = CtrGeODinQuery.SQL
         CtrQueryBuilder.RefreshMetadata()


      Catch ex As Exception
         ' On any failure the provider is disposed and the message and stack trace are shown, but
         ' the form still opens.
         CtrUniversalSyntaxProvider.Dispose()
         MsgBox(String.Concat("Fehlermeldung: ", ex.Message, vbNewLine, "Fehlerort: ", ex.StackTrace), _
                MsgBoxStyle.Critical, "Fehler")
      End Try

   End Sub

   Private Sub BtnFrmCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FrmBtnCancel.Click

   End Sub

   Private Sub BtnFrmAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FrmBtnAccept.Click

      Dim frm As GeODinQuery = Nothing
      Dim ControlSQL As String
      Dim DlgReturn As DialogResult
      Dim Message As String
      Dim QueryUpdateException As GoQueryUpdateException = Nothing
      Dim CheckException As Exception = Nothing

      Try

         '' neuen Query in das Objekt zurückspeichern
         '' SQL - Anweisung prüfen

         frm = DirectCast(Me.Tag, GeODinQuery)
         ' Only the first SELECT of the built query is used.
         ControlSQL = DirectCast(CtrQueryBuilder.Query, ActiveDatabaseSoftware.ActiveQueryBuilder.SubQuery).FirstSelect.SQL.ToString
         ' Quotes next to '#' are dropped, so '#x#' becomes #x#.
         ControlSQL = ControlSQL.Replace("'#", "#").Replace("#'", "#")
         ' The row-count check runs only when the required-field check returns OK.
         DlgReturn = frm.SqlRequiredFieldChecker(ControlSQL)
         If DlgReturn = vbOK Then
            DlgReturn = frm.SqlRowCountChecker(ControlSQL)
         End If


      Catch ex As Exception
         ' None falls through to Case Else, which logs the error and rethrows it as the inner
         ' exception.
         DlgReturn = DialogResult.None
         CheckException = ex
      End Try

      Select Case DlgReturn
         Case vbOK, vbIgnore
            ' SQL-Anweisung übergeben
            Try
               ControlSQL = DirectCast(CtrQueryBuilder.Query, ActiveDatabaseSoftware.ActiveQueryBuilder.SubQuery).FirstSelect.SQL.ToString
               ControlSQL = ControlSQL.Replace("'#", "#").Replace("#'", "#")
               frm.SQL = ControlSQL
            Catch exUpdate As GoQueryUpdateException
               ' Only this exception type is kept and shown after the form closes. Any other
               ' exception leaves the handler before the dialog result is set.
               QueryUpdateException = exUpdate
            End Try

            ' The caller redraws the map only for OK.
            Me.DialogResult = DialogResult.OK
            Me.Close()

            If QueryUpdateException IsNot Nothing Then
               MsgBox(QueryUpdateException.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxSetForeground, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
            End If

         Case vbCancel, vbAbort
            '''''''''''''''''''''''''''''''
            'wenn Abfrage abgebrochen wird
            Me.Close()
         ' Retry does nothing, so the form stays open for further edits.
         Case vbRetry
         Case Else
            Message = String.Format("Unknown return value »{2}« by {1}.", vbNewLine, "GeODinQuery.SqlRequiredFieldChecker", DlgReturn.ToString)
            ' A caught check exception replaces the generic unknown-value text.
            If CheckException IsNot Nothing Then Message = CheckException.Message
            gGeODin.Log.Critical(String.Format("{1} - {2}", vbNewLine, MethodBase.GetCurrentMethod.Name, Message))
            MsgBox(String.Format("{1}...{0}{2}", vbNewLine, MethodBase.GetCurrentMethod.Name, Message), vbOKOnly + vbCritical, "GeODin")
            Throw New ApplicationException(Message, CheckException)

      End Select


   End Sub

   Private Sub CtrPlainTextSqlBuilder_SQLUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles CtrPlainTextSqlBuilder.SQLUpdated
      ' Setting Text raises TextChanged, so the mirrored SQL is recolored at once.
      RtfSQL.Text = CtrPlainTextSqlBuilder.SQL
   End Sub

   Private Sub RtfSQL_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles RtfSQL.Leave

      Try
         ' If parsing fails, the builder keeps its previous query and the typed text stays in the
         ' box.
         CtrQueryBuilder.SQL = RtfSQL.Text

      Catch ex As Exception
         MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Parsing error")
      End Try
   End Sub


   ''' <summary>
   ''' Word boundaries stop "or" from matching inside "order". Two-word keywords match only with a
   ''' single space between the words.
   ''' </summary>
   Private _SqlKeyWords As String = _
      "\b(select|from|where|and|or|order by|group by|on|as" _
              & "|drop|delete|insert|update|inner|join|outer)\b"

   ' Description:
   ' Colorize words in the TextChanged event of a RichTextBox
   Private Sub RtfSQL_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RtfSQL.TextChanged
      ' Every change recolors the whole text from black.
      SearchRichTextBox(_SqlKeyWords, Color.Blue, RtfSQL)
   End Sub

End Class
