<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmList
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
        Me.DgvOco = New System.Windows.Forms.DataGridView()
        Me.BtnDel = New System.Windows.Forms.Button()
        Me.TxbOcoFilter = New System.Windows.Forms.TextBox()
        Me.LblCount = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.BtnInfo = New System.Windows.Forms.Button()
        Me.LblOco = New System.Windows.Forms.Label()
        Me.BtnDesc = New System.Windows.Forms.Button()
        Me.TxbRFCFilter = New System.Windows.Forms.TextBox()
        Me.ChkFilterRFCDesc = New System.Windows.Forms.CheckBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        CType(Me.DgvOco, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DgvOco
        '
        Me.DgvOco.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvOco.Location = New System.Drawing.Point(12, 12)
        Me.DgvOco.Name = "DgvOco"
        Me.DgvOco.Size = New System.Drawing.Size(764, 352)
        Me.DgvOco.TabIndex = 2
        '
        'BtnDel
        '
        Me.BtnDel.Location = New System.Drawing.Point(482, 370)
        Me.BtnDel.Name = "BtnDel"
        Me.BtnDel.Size = New System.Drawing.Size(70, 45)
        Me.BtnDel.TabIndex = 3
        Me.BtnDel.Text = "Marcar / Desmarcar"
        Me.BtnDel.UseVisualStyleBackColor = True
        '
        'TxbOcoFilter
        '
        Me.TxbOcoFilter.Location = New System.Drawing.Point(12, 370)
        Me.TxbOcoFilter.Name = "TxbOcoFilter"
        Me.TxbOcoFilter.Size = New System.Drawing.Size(85, 20)
        Me.TxbOcoFilter.TabIndex = 4
        '
        'LblCount
        '
        Me.LblCount.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblCount.Location = New System.Drawing.Point(729, 370)
        Me.LblCount.Name = "LblCount"
        Me.LblCount.Size = New System.Drawing.Size(47, 18)
        Me.LblCount.TabIndex = 5
        Me.LblCount.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(28, 395)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(69, 20)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "BDOpe"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(103, 370)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(69, 45)
        Me.Button2.TabIndex = 7
        Me.Button2.Text = "Ordenes enviadas"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'BtnInfo
        '
        Me.BtnInfo.Location = New System.Drawing.Point(704, 376)
        Me.BtnInfo.Name = "BtnInfo"
        Me.BtnInfo.Size = New System.Drawing.Size(83, 38)
        Me.BtnInfo.TabIndex = 8
        Me.BtnInfo.Text = "Ver Informacion"
        Me.BtnInfo.UseVisualStyleBackColor = True
        '
        'LblOco
        '
        Me.LblOco.AutoSize = True
        Me.LblOco.Location = New System.Drawing.Point(9, 428)
        Me.LblOco.Name = "LblOco"
        Me.LblOco.Size = New System.Drawing.Size(0, 13)
        Me.LblOco.TabIndex = 9
        '
        'BtnDesc
        '
        Me.BtnDesc.Location = New System.Drawing.Point(323, 370)
        Me.BtnDesc.Name = "BtnDesc"
        Me.BtnDesc.Size = New System.Drawing.Size(69, 45)
        Me.BtnDesc.TabIndex = 10
        Me.BtnDesc.Text = "RFC's A Descartar"
        Me.BtnDesc.UseVisualStyleBackColor = True
        '
        'TxbRFCFilter
        '
        Me.TxbRFCFilter.Location = New System.Drawing.Point(562, 370)
        Me.TxbRFCFilter.Name = "TxbRFCFilter"
        Me.TxbRFCFilter.Size = New System.Drawing.Size(91, 20)
        Me.TxbRFCFilter.TabIndex = 11
        '
        'ChkFilterRFCDesc
        '
        Me.ChkFilterRFCDesc.AutoSize = True
        Me.ChkFilterRFCDesc.Location = New System.Drawing.Point(562, 397)
        Me.ChkFilterRFCDesc.Name = "ChkFilterRFCDesc"
        Me.ChkFilterRFCDesc.Size = New System.Drawing.Size(152, 17)
        Me.ChkFilterRFCDesc.TabIndex = 12
        Me.ChkFilterRFCDesc.Text = "Filtrar RFC Descartar"
        Me.ChkFilterRFCDesc.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(395, 370)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(83, 45)
        Me.Button3.TabIndex = 13
        Me.Button3.Text = "Prefijo p/Remision"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(175, 370)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(75, 45)
        Me.Button4.TabIndex = 14
        Me.Button4.Text = "Remisiones enviadas"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(254, 370)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(65, 45)
        Me.Button5.TabIndex = 15
        Me.Button5.Text = "Ent/Sal enviadas"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'FrmList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(799, 423)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.LblCount)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.ChkFilterRFCDesc)
        Me.Controls.Add(Me.TxbRFCFilter)
        Me.Controls.Add(Me.BtnDesc)
        Me.Controls.Add(Me.LblOco)
        Me.Controls.Add(Me.BtnInfo)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.TxbOcoFilter)
        Me.Controls.Add(Me.BtnDel)
        Me.Controls.Add(Me.DgvOco)
        Me.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmList"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Marcar para reenvio de Orden de Compra"
        CType(Me.DgvOco, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DgvOco As DataGridView
    Friend WithEvents BtnDel As Button
    Friend WithEvents TxbOcoFilter As TextBox
    Friend WithEvents LblCount As Label
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents BtnInfo As Button
    Friend WithEvents LblOco As Label
    Friend WithEvents BtnDesc As Button
    Friend WithEvents TxbRFCFilter As TextBox
    Friend WithEvents ChkFilterRFCDesc As CheckBox
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Button5 As Button
End Class
