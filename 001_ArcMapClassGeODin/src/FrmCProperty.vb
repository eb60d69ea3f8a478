''' <summary>
''' Shows a property set of type ICPropertySet in a property grid and lets the user apply or discard
''' edits. Show stores the set and fills the grid. Each handler then sets Apply and Cancel enabled
''' from the set's IsChanged, or disabled when there is no set.
''' </summary>
Public Class FrmCProperty

  ''' <summary>Refernece auf das agregierte Property-Object</summary>
  Private _CPropSet As TELVIRIX.CPropertyUI.ICPropertySet

  Private Sub BtnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnApply.Click
    If _CPropSet Is Nothing Then
      Me.BtnApply.Enabled = False
      Me.BtnCancel.Enabled = False
    Else
      ' IsChanged is read here before Apply runs.
      Me.BtnApply.Enabled = _CPropSet.IsChanged
      Me.BtnCancel.Enabled = _CPropSet.IsChanged

      Call _CPropSet.Apply()
    End If
  End Sub

  Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
    If _CPropSet Is Nothing Then
      Me.BtnApply.Enabled = False
      Me.BtnCancel.Enabled = False
    Else
      ' Refresh discards pending edits, and the buttons are then updated from the refreshed state.
      Call _CPropSet.Refresh()
      Me.BtnApply.Enabled = _CPropSet.IsChanged
      Me.BtnCancel.Enabled = _CPropSet.IsChanged
    End If
  End Sub

  Private Sub PropGrid_PropertyValueChanged(ByVal s As System.Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles PropGrid.PropertyValueChanged
    Call _CPropSet.OnPropertyValueChanged(s, e)
    Me.BtnApply.Enabled = _CPropSet.IsChanged
    Me.BtnCancel.Enabled = _CPropSet.IsChanged
  End Sub

  Public Overloads Sub Show(ByRef aPropSet As TELVIRIX.CPropertyUI.ICPropertySet)
    _CPropSet = aPropSet


    If _CPropSet Is Nothing Then
      Me.LabTitle.Text = ""
      Me.BtnApply.Enabled = False
      Me.BtnCancel.Enabled = False

    Else
      Me.LabTitle.Text = _CPropSet.ObjTitle
      Me.BtnApply.Enabled = _CPropSet.IsChanged
      Me.BtnCancel.Enabled = _CPropSet.IsChanged

    End If
    ' The grid edits the set directly, and PropertyValueChanged passes every edit back to it.
    Me.PropGrid.SelectedObject = _CPropSet
    Me.PropGrid.Refresh()
    MyBase.Show()
  End Sub

  Public Sub New()
    ' The UI culture is set before InitializeComponent, so the form's resources load in the GeODin
    ' culture.
    System.Threading.Thread.CurrentThread.CurrentUICulture = gGeODin.CurrentCulture
    InitializeComponent()
  End Sub

  Private Sub FrmCProperty_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

  End Sub

  Private Sub PropGrid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PropGrid.Click

  End Sub
End Class
