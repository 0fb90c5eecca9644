<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmInputRemPref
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
    Me.Label1 = New System.Windows.Forms.Label()
    Me.BtnCancel = New System.Windows.Forms.Button()
    Me.BtnOk = New System.Windows.Forms.Button()
    Me.TxbInput = New System.Windows.Forms.TextBox()
    Me.SuspendLayout()
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(12, 28)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(145, 13)
    Me.Label1.TabIndex = 7
    Me.Label1.Text = "Prefijo para Remisiones"
    '
    'BtnCancel
    '
    Me.BtnCancel.Location = New System.Drawing.Point(320, 46)
    Me.BtnCancel.Name = "BtnCancel"
    Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
    Me.BtnCancel.TabIndex = 6
    Me.BtnCancel.Text = "Cancel"
    Me.BtnCancel.UseVisualStyleBackColor = True
    '
    'BtnOk
    '
    Me.BtnOk.Location = New System.Drawing.Point(320, 14)
    Me.BtnOk.Name = "BtnOk"
    Me.BtnOk.Size = New System.Drawing.Size(75, 23)
    Me.BtnOk.TabIndex = 5
    Me.BtnOk.Text = "OK"
    Me.BtnOk.UseVisualStyleBackColor = True
    '
    'TxbInput
    '
    Me.TxbInput.Location = New System.Drawing.Point(12, 81)
    Me.TxbInput.Name = "TxbInput"
    Me.TxbInput.Size = New System.Drawing.Size(383, 20)
    Me.TxbInput.TabIndex = 4
    '
    'FrmInputRemPref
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
    Me.Name = "FrmInputRemPref"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Prefijo Remisiones"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents Label1 As Label
  Friend WithEvents BtnCancel As Button
  Friend WithEvents BtnOk As Button
  Friend WithEvents TxbInput As TextBox
End Class
