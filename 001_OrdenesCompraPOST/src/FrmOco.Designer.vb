<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmOco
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
        Me.BtnDel.Location = New System.Drawing.Point(477, 370)
        Me.BtnDel.Name = "BtnDel"
        Me.BtnDel.Size = New System.Drawing.Size(70, 38)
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
        Me.Button1.Location = New System.Drawing.Point(119, 370)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(69, 38)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "Ordenes en BDOpe"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(218, 370)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(69, 38)
        Me.Button2.TabIndex = 7
        Me.Button2.Text = "Ordenes enviadas"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'BtnInfo
        '
        Me.BtnInfo.Location = New System.Drawing.Point(388, 370)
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
        Me.BtnDesc.Location = New System.Drawing.Point(302, 370)
        Me.BtnDesc.Name = "BtnDesc"
        Me.BtnDesc.Size = New System.Drawing.Size(69, 38)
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
        'FrmOco
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(799, 417)
        Me.Controls.Add(Me.ChkFilterRFCDesc)
        Me.Controls.Add(Me.TxbRFCFilter)
        Me.Controls.Add(Me.BtnDesc)
        Me.Controls.Add(Me.LblOco)
        Me.Controls.Add(Me.BtnInfo)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.LblCount)
        Me.Controls.Add(Me.TxbOcoFilter)
        Me.Controls.Add(Me.BtnDel)
        Me.Controls.Add(Me.DgvOco)
        Me.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmOco"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Marcar para reenvio de Orden de Compra"
        CType(Me.DgvOco, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DgvOco As System.Windows.Forms.DataGridView
    Friend WithEvents BtnDel As System.Windows.Forms.Button
    Friend WithEvents TxbOcoFilter As System.Windows.Forms.TextBox
    Friend WithEvents LblCount As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents BtnInfo As System.Windows.Forms.Button
    Friend WithEvents LblOco As System.Windows.Forms.Label
    Friend WithEvents BtnDesc As System.Windows.Forms.Button
    Friend WithEvents TxbRFCFilter As System.Windows.Forms.TextBox
    Friend WithEvents ChkFilterRFCDesc As CheckBox
End Class
