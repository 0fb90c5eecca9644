''' <summary>
''' Prompts for a text value prefilled from mStrRFCDescartar. OK or Enter stores the trimmed text in
''' mstrInputBoxResponse, Cancel sets mBolInputBoxCancel, and callers read both shared variables
''' after the form closes.
''' </summary>
Public Class FrmInput

#Region " Subs "
  Sub OK()
    mstrInputBoxResponse = Me.TxbInput.Text.Trim
    Me.Close()
  End Sub

  Sub Cancel()
    mBolInputBoxCancel = True
    Me.Close()
  End Sub


#End Region

#Region " Eventos "

  Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
    Cancel()
  End Sub

  Private Sub FrmInput_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    ' Reset on every load, because the shared flag may still hold True from an earlier cancel.
    mBolInputBoxCancel = False
    With TxbInput
      .Text = mStrRFCDescartar
      .Select(0, 0)
      .Focus()
      .SelectionStart = .Text.Length
    End With
  End Sub

  Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
    OK()
  End Sub

  Private Sub TxbInput_KeyDown(sender As Object, e As KeyEventArgs) Handles TxbInput.KeyDown
    If e.KeyCode = Keys.Enter Then OK()
  End Sub

#End Region

End Class
