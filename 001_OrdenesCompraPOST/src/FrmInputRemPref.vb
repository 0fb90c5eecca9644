''' <summary>
''' Works like the RFC prompt but is prefilled from mStrRemisionesPrefijo, and writes to the same
''' shared mstrInputBoxResponse and mBolInputBoxCancel, so a caller must read them before opening
''' another such dialog.
''' </summary>
Public Class FrmInputRemPref

  Private Sub FrmInputRemPref_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    mBolInputBoxCancel = False
    With TxbInput
      .Text = mStrRemisionesPrefijo
      .Select(0, 0)
      .Focus()
      ' The caret goes to the end of the prefilled prefix, so typing adds to it.
      .SelectionStart = .Text.Length
    End With
  End Sub

  Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
    Ok()
  End Sub

  Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
    Cancel()
  End Sub

#Region " Subs "
  Sub Cancel()
    mBolInputBoxCancel = True
    Me.Close()
  End Sub

  Sub Ok()
    mstrInputBoxResponse = Me.TxbInput.Text.Trim
    Me.Close()
  End Sub

#End Region

  Private Sub TxbInput_KeyDown(sender As Object, e As KeyEventArgs) Handles TxbInput.KeyDown
    If e.KeyCode = Keys.Enter Then Ok()
  End Sub

End Class
