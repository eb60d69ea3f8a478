' Dialog that edits the settings of a ComToolGetImage. The tool arrives through the form's Tag,
' fills the text boxes on load, and gets values back only on Accept. Each text box validates
' itself when focus leaves it. frmErrorCheck re-checks every field, so Accept is enabled only
' while the layout file exists, the layer name is not blank and the numeric boxes convert. Nine
' anchor buttons act as one choice through GraAnchorPntSet, and a catalog dialog picks the layout
' file and can derive a default layer name. Option Compare Text makes every string comparison
' below case-insensitive, including the control-name Select Case and the default-name test.
Option Compare Text

Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework

Imports ArcMapClassGeODin.GeODinObject
Public Class frmComToolGetImage
  ''' <summary>
  ''' Background colours for the anchor buttons: mClrAnchor for unselected ones and
  ''' mClrAnchorSelected for the chosen one, both set on load.
  ''' </summary>
  Private mClrAnchorSelected As System.Drawing.Color
  Private mClrAnchor As System.Drawing.Color
  ''' <summary>
  ''' Number format used to show and normalise size and offsets, always with three decimals.
  ''' </summary>
  Private mDblFormat As String
  ''' <summary>
  ''' Tool whose settings the form edits; it is read from Tag on load and written to only on Accept.
  ''' </summary>
  Private mTool As ComToolGetImage

  ''' <summary>
  ''' Currently chosen anchor point. GraAnchorPntSet keeps it in step with the button highlight, and
  ''' Accept copies it to the tool.
  ''' </summary>
  Private mGraAnchorPnt As ESRI.ArcGIS.Carto.esriAnchorPointEnum
  ''' <summary>
  ''' The map's basic graphics layer, used to look up and delete graphics layers by name.
  ''' </summary>
  Private mBasicGraLyrs As ICompositeGraphicsLayer2


  Private Sub dlgComToolGetImage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    mDblFormat = "0.000"
    mClrAnchor = System.Drawing.Color.FromKnownColor(Drawing.KnownColor.Control)
    mClrAnchorSelected = System.Drawing.Color.FromKnownColor(Drawing.KnownColor.ActiveCaption)
    ' Any failure here, such as a Tag that is not a ComToolGetImage, is swallowed. The boxes left
    ' empty then fail frmErrorCheck, so Accept stays disabled.
    Try
      mTool = CType(MyBase.Tag, ComToolGetImage)
      mBasicGraLyrs = CType(mTool.Map.BasicGraphicsLayer, ICompositeGraphicsLayer2)

      txtQryName.Text = mTool.QryName
      txtGloFile.Text = mTool.Layout
      txtGlxScale.Text = mTool.ParamGlxScale
      txtGlxPageNo.Text = mTool.ParamGlxPageNo
      txtLyrName.Text = mTool.LyrName
      mGraAnchorPnt = CType(mTool.ParamGraAnchorPnt, ESRI.ArcGIS.Carto.esriAnchorPointEnum)
      txtGraSize.Text = mTool.ParamGraSize.ToString(mDblFormat)
      GraAnchorPntSet(mGraAnchorPnt)
      txtGraXOffset.Text = mTool.ParamGraXOffset.ToString(mDblFormat)
      txtGraYOffset.Text = mTool.ParamGraYOffset.ToString(mDblFormat)
    Catch ex As Exception
    End Try

    ' Handlers are attached after the boxes are filled. One shared handler validates whichever box
    ' loses focus, choosing the check by the box's Name.
    AddHandler txtGloFile.Leave, AddressOf txtDouble_Leave
    AddHandler txtGlxScale.Leave, AddressOf txtDouble_Leave
    AddHandler txtGlxPageNo.Leave, AddressOf txtDouble_Leave
    AddHandler txtLyrName.Leave, AddressOf txtDouble_Leave
    AddHandler txtGraSize.Leave, AddressOf txtDouble_Leave
    AddHandler txtGraXOffset.Leave, AddressOf txtDouble_Leave
    AddHandler txtGraYOffset.Leave, AddressOf txtDouble_Leave

    ' Each Tag holds its label text so that error messages can name the field.
    txtGloFile.Tag = labPropGloFile.Text
    txtGlxScale.Tag = labPropGlxScale.Text
    txtGlxPageNo.Tag = labPropGlxPageNo.Text
    txtLyrName.Tag = labPropLyrName.Text
    txtGraSize.Tag = labPropGraSize.Text
    txtGraXOffset.Tag = labPropGraXOffset.Text
    txtGraYOffset.Tag = labPropGraYOffset.Text

    ' Sets Accept's initial enabled state from the loaded values.
    frmErrorCheck()
 
  End Sub

  Private Sub btnAccept_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) _
    Handles btnAccept.Click
    Dim mgTmP As MsgBoxResult
    ' If a layer with the chosen name already exists, the user must confirm its deletion. Cancel
    ' keeps the form open and puts focus in the name box.
    Try
      If IsNothing(mBasicGraLyrs.FindLayer(txtLyrName.Text)) = False Then
        mgTmP = MsgBox(String.Format(gGeODin.GetResTerm("comToolMsg_0025002"), vbNewLine, txtLyrName.Text), vbOKCancel Or vbExclamation, gGeODin.GetResTitle(, mTool.Text))
        If mgTmP = MsgBoxResult.Ok Then
          mBasicGraLyrs.DeleteLayer(txtLyrName.Text)
        Else
          txtLyrName.Focus()
        End If
      End If
    Catch ex As Exception
      ' A lookup that raises an exception is treated like a confirmation, so the values are still
      ' saved.
      mgTmP = MsgBoxResult.Ok
    End Try

    ' Values are copied back only when mgTmP is Ok. The CDbl calls depend on frmErrorCheck having
    ' allowed Accept to be enabled.
    If mgTmP = MsgBoxResult.Ok Then
      mTool.Layout = txtGloFile.Text
      mTool.ParamGlxScale = txtGlxScale.Text
      mTool.ParamGlxPageNo = txtGlxPageNo.Text
      mTool.LyrName = txtLyrName.Text

      mTool.ParamGraSize = CDbl(txtGraSize.Text)
      mTool.ParamGraAnchorPnt = mGraAnchorPnt
      mTool.ParamGraXOffset = CDbl(txtGraXOffset.Text)
      mTool.ParamGraYOffset = CDbl(txtGraYOffset.Text)

      Me.DialogResult = System.Windows.Forms.DialogResult.OK
      Me.Close()
    End If

  End Sub

  Private Sub btnCanceln_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) _
    Handles btnCancel.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub

  ''' <summary>
  ''' Resets all nine buttons to the unselected colour, stores aValue, then highlights the matching
  ''' button. A value outside the nine cases is still stored, but no button is highlighted.
  ''' </summary>
  Private Sub GraAnchorPntSet(ByVal aValue As ESRI.ArcGIS.Carto.esriAnchorPointEnum)

    btnBottomLeftCorner.BackColor = mClrAnchor
    btnBottomMidPoint.BackColor = mClrAnchor
    btnBottomRightCorner.BackColor = mClrAnchor
    btnCenterPoint.BackColor = mClrAnchor
    btnLeftMidPoint.BackColor = mClrAnchor
    btnRightMidPoint.BackColor = mClrAnchor
    btnTopLeftCorner.BackColor = mClrAnchor
    btnTopMidPoint.BackColor = mClrAnchor
    btnTopRightCorner.BackColor = mClrAnchor

    mGraAnchorPnt = CType(aValue, ESRI.ArcGIS.Carto.esriAnchorPointEnum)

    Select Case mGraAnchorPnt
      Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomLeftCorner
        btnBottomLeftCorner.BackColor = mClrAnchorSelected
      Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomMidPoint
        btnBottomMidPoint.BackColor = mClrAnchorSelected
      Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomRightCorner
        btnBottomRightCorner.BackColor = mClrAnchorSelected
      Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriCenterPoint
        btnCenterPoint.BackColor = mClrAnchorSelected
      Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriLeftMidPoint
        btnLeftMidPoint.BackColor = mClrAnchorSelected
      Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriRightMidPoint
        btnRightMidPoint.BackColor = mClrAnchorSelected
      Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopLeftCorner
        btnTopLeftCorner.BackColor = mClrAnchorSelected
      Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopMidPoint
        btnTopMidPoint.BackColor = mClrAnchorSelected
      Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopRightCorner
        btnTopRightCorner.BackColor = mClrAnchorSelected
      Case Else
        'do nothing
    End Select

  End Sub

  ''' <summary>
  ''' Each anchor button passes its own enum value to GraAnchorPntSet.
  ''' </summary>
  Private Sub btnTopLeftCorner_Click(ByVal sender As System.Object, _
                                     ByVal e As System.EventArgs) _
      Handles btnTopLeftCorner.Click

    GraAnchorPntSet(ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopLeftCorner)

  End Sub

  Private Sub btnTopMidPoint_Click(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) _
      Handles btnTopMidPoint.Click

    GraAnchorPntSet(ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopMidPoint)

  End Sub

  Private Sub btnTopRightCorner_Click(ByVal sender As System.Object, _
                                      ByVal e As System.EventArgs) _
      Handles btnTopRightCorner.Click

    GraAnchorPntSet(ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopRightCorner)

  End Sub

  Private Sub btnLeftMidPoint_Click(ByVal sender As System.Object, _
                                    ByVal e As System.EventArgs) _
      Handles btnLeftMidPoint.Click

    GraAnchorPntSet(ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriLeftMidPoint)

  End Sub


  Private Sub btnCenterPoint_Click(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) _
      Handles btnCenterPoint.Click

    GraAnchorPntSet(ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriCenterPoint)

  End Sub

  Private Sub btnRightMidPoint_Click(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) _
    Handles btnRightMidPoint.Click

    GraAnchorPntSet(ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriRightMidPoint)

  End Sub

  Private Sub btnBottomLeftCorner_Click(ByVal sender As System.Object, _
                                        ByVal e As System.EventArgs) _
      Handles btnBottomLeftCorner.Click

    GraAnchorPntSet(ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomLeftCorner)

  End Sub

  Private Sub btnBottomMidPoint_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
      Handles btnBottomMidPoint.Click

    GraAnchorPntSet(ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomMidPoint)

  End Sub

  Private Sub btnBottomRightCorner_Click(ByVal sender As System.Object, _
                                         ByVal e As System.EventArgs) _
      Handles btnBottomRightCorner.Click

    GraAnchorPntSet(ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomRightCorner)

  End Sub

  ''' <summary>
  ''' Any exception shows a message naming the field from its Tag and disables Accept; this covers a
  ''' failed conversion or an ApplicationException thrown below. frmErrorCheck is then skipped, so
  ''' Accept stays off until a later check passes.
  ''' </summary>
  Private Sub txtDouble_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim mtxtCtrl As TextBox
    Dim mIntVal As Integer
    Dim mDblVal As Double
    Dim mStrNme As String

    mtxtCtrl = CType(sender, TextBox)

    Try
      mStrNme = mtxtCtrl.Name
      Select Case mStrNme
        Case txtGloFile.Name
          If txtGloFile.Text.Trim = "" Then
            ' A blank layout path is accepted only while the mouse is over the browse button.
            ' Leaving the box to click browse therefore raises no error.
            If Me.GetChildAtPoint(Me.PointToClient(MousePosition)).Name <> btnGloDialog.Name Then
              Throw New System.ApplicationException(String.Format("Error - Parameter {0} ", txtGloFile.Tag.ToString))
            End If
          Else
            Dim mFileInfo As FileInfo = New FileInfo(txtGloFile.Text)
            If mFileInfo.Exists = False Then
              Throw New System.ApplicationException(String.Format("Error - Parameter {0} ", txtGloFile.Tag.ToString))
            End If
          End If

        Case txtLyrName.Name

          ' The trimmed name is written back so the lookup and Accept both use the same text.
          txtLyrName.Text = txtLyrName.Text.Trim

          If txtLyrName.Text = "" Then
            Throw New System.ApplicationException(String.Format("Error - Parameter {0} ", txtLyrName.Tag.ToString))
          End If
          ' The information message appears only when the lookup returns without throwing. An
          ' exception from the lookup is ignored rather than treated as a validation failure.
          Try
            mBasicGraLyrs.FindLayer(txtLyrName.Text)
            MsgBox(String.Format(gGeODin.GetResTerm("comToolMsg_0025001"), vbNewLine, txtLyrName.Text), MsgBoxStyle.Information, gGeODin.GetResTitle(, mTool.Text))
          Catch ex As Exception

          End Try

        Case txtGlxScale.Name, txtGlxPageNo.Name
          ' Serves only as a conversion check; the converted value is not used.
          mIntVal = CType(mtxtCtrl.Text, Integer)
        Case txtGraSize.Name, txtGraXOffset.Name, txtGraYOffset.Name
          ' Normalises the entry in the current culture's format; for example, 2.5 is shown again
          ' as 2.500.
          mDblVal = CType(mtxtCtrl.Text, Double)
          mtxtCtrl.Text = mDblVal.ToString(mDblFormat)

      End Select
      frmErrorCheck()

    Catch ex As Exception
      MsgBox(String.Format(gGeODin.GetResTerm("comToolMsg_0025003"), vbNewLine, mtxtCtrl.Tag.ToString), _
             MsgBoxStyle.Exclamation, gGeODin.GetResTitle(, Me.Text))
      btnAccept.Enabled = False
    End Try

  End Sub

  ''' <summary>
  ''' Checks every field in one pass, and the first failure disables Accept. It runs on load, after
  ''' each successful Leave and after a file is picked.
  ''' </summary>
  Private Sub frmErrorCheck()
    Try
      Dim varTmp As Object
      ' The results are discarded; a throwing CInt or CDbl is the test itself.
      varTmp = CInt(txtGlxScale.Text)
      varTmp = CInt(txtGlxPageNo.Text)

      varTmp = CDbl(txtGraSize.Text)
      varTmp = CDbl(txtGraXOffset.Text)
      varTmp = CDbl(txtGraYOffset.Text)

      If txtLyrName.Text.Trim = "" Then
        Throw New System.ApplicationException(String.Format("Error - Parameter {0} ", txtLyrName.Tag.ToString))
      End If

      If txtGloFile.Text.Trim = "" Then
        Throw New System.ApplicationException(String.Format("Error - Parameter {0} ", txtGloFile.Tag.ToString))
      Else
        Dim mFileInfo As FileInfo = New FileInfo(txtGloFile.Text)
        If mFileInfo.Exists = False Then
          Throw New System.ApplicationException(String.Format("Error - Parameter {0} ", txtGloFile.Tag.ToString))
        End If
      End If

      btnAccept.Enabled = True
    Catch ex As Exception
      btnAccept.Enabled = False
    End Try
  End Sub

  Private Sub btnGloDialog_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGloDialog.Click
    Dim mGxDialog As IGxDialog = New GxDialog
    Dim mGxObjectFilter As IGxObjectFilter = New GxFilterFileGeODinLayouts
    Dim mEnmGxObject As IEnumGxObject = Nothing
    Dim mGxObject As ESRI.ArcGIS.Catalog.IGxObject
    Dim mGxFileFilter As IGxFileFilter
    Dim mIntNdx As Integer
    Dim mStrFle As String
    Dim mFleInfo As System.IO.FileInfo

    Dim mBlnDefault As Boolean
    Dim mCtlNext As Control

    'aktuellen Focus retten
    mCtlNext = Me.GetNextControl(btnGloDialog, False)

    'Suche den Index für einen Filterwert nach "GLO"
    mGxFileFilter = mGxDialog.InternalCatalog.FileFilter
    ' Any existing GLO entry in the catalog's file filter is removed and the index reset. As a
    ' result, the type is registered again on every browse with this filter's name and icon.
    mIntNdx = mGxFileFilter.FindFileType("GLO")

    If mIntNdx <> -1 Then
      mGxFileFilter.DeleteFileType(mIntNdx)
      mIntNdx = -1
    End If

    If mIntNdx < 0 Then
      ' The resource icon is written to a fixed temp file, overwritten each time, because
      ' AddFileType is given an image path.
      mStrFle = Path.Combine(Path.GetTempPath, "GxFilterFileGeODinLayouts.bmp")
      Using mImgRes As System.Drawing.Image = My.Resources.cmdComToolLayout_16
        mImgRes.Save(mStrFle)
      End Using
      mGxFileFilter.AddFileType("glo", mGxObjectFilter.Name, mStrFle)
    End If

    ' The layer name is replaced after a pick only if it is blank or still matches the derived
    ' pattern. Example: query Wells with C:\data\a.glo gives "Wells (a.glo)", and a hand-edited
    ' name is kept.
    mBlnDefault = txtLyrName.Text.Trim = ""
    If mBlnDefault = False Then
      If txtGloFile.Text.Trim <> "" Then
        mFleInfo = New System.IO.FileInfo(txtGloFile.Text)
        mBlnDefault = txtLyrName.Text = String.Format("{0} ({1})", txtQryName.Text, mFleInfo.Name)
      End If
    End If

    ' Restricts the dialog to layout files, with single selection and the last folder remembered.
    mGxDialog.ObjectFilter = mGxObjectFilter
    mGxDialog.RememberLocation = True
    mGxDialog.AllowMultiSelect = False
    mGxDialog.Title = "GeODin - Layout"

    ' On cancel nothing changes, and focus returns to the control before the browse button in tab
    ' order.
    If mGxDialog.DoModalOpen(0, mEnmGxObject) Then

      ' Only the first object is read, which is enough since multi-select is off.
      mGxObject = mEnmGxObject.Next
      mFleInfo = New System.IO.FileInfo(mGxObject.FullName)

      txtGloFile.Text = mGxObject.FullName

      If mBlnDefault Then
        txtLyrName.Text = String.Format("{0} ({1})", txtQryName.Text, mFleInfo.Name)
      End If

      mCtlNext = Me.GetNextControl(btnGloDialog, True)
      ' After a successful pick, focus moves on to the scale box.
      mCtlNext = txtGlxScale
      ' Re-checks all fields, since the new path may now allow Accept to be enabled.
      frmErrorCheck()

    End If

    ' Moves focus to the control chosen above, whichever branch ran.
    mCtlNext.Focus()

  End Sub

End Class
