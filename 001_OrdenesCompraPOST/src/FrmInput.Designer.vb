<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmInput
  Inherits System.Windows.Forms.Form

  'Form reemplaza a Dispose para limpiar la lista de componentes.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Requerido por el Diseñador de Windows Forms
  Private components As System.ComponentModel.IContainer

  'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
  'Se puede modificar usando el Diseñador de Windows Forms.  
  'No lo modifique con el editor de código.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.TxbInput = New System.Windows.Forms.TextBox()
    Me.BtnOk = New System.Windows.Forms.Button()
    Me.BtnCancel = New System.Windows.Forms.Button()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'TxbInput
    '
    Me.TxbInput.Location = New System.Drawing.Point(12, 79)
    Me.TxbInput.Name = "TxbInput"
    Me.TxbInput.Size = New System.Drawing.Size(383, 20)
    Me.TxbInput.TabIndex = 0
    '
    'BtnOk
    '
    Me.BtnOk.Location = New System.Drawing.Point(320, 12)
    Me.BtnOk.Name = "BtnOk"
    Me.BtnOk.Size = New System.Drawing.Size(75, 23)
    Me.BtnOk.TabIndex = 1
    Me.BtnOk.Text = "OK"
    Me.BtnOk.UseVisualStyleBackColor = True
    '
    'BtnCancel
    '
    Me.BtnCancel.Location = New System.Drawing.Point(320, 44)
    Me.BtnCancel.Name = "BtnCancel"
    Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
    Me.BtnCancel.TabIndex = 2
    Me.BtnCancel.Text = "Cancel"
    Me.BtnCancel.UseVisualStyleBackColor = True
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(12, 26)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(217, 13)
    Me.Label1.TabIndex = 3
    Me.Label1.Text = "RFC a descartar, separados por coma"
    '
    'FrmInput
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(407, 114)
    Me.ControlBox = False
    Me.Controls.Add(Me.Label1)
    Me.Controls.Add(Me.BtnCancel)
    Me.Controls.Add(Me.BtnOk)
    Me.Controls.Add(Me.TxbInput)
    Me.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.Name = "FrmInput"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Listado RFC"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents TxbInput As TextBox
  Friend WithEvents BtnOk As Button
  Friend WithEvents BtnCancel As Button
  Friend WithEvents Label1 As Label
End Class
