<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmOrdenesCompra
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
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.LblVer = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.ChkEntSal = New System.Windows.Forms.CheckBox()
        Me.TxbUriEntSal = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TxbTokenEntSal = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.ChkCatalogs = New System.Windows.Forms.CheckBox()
        Me.TxbUriCat = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TxbTokenCat = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.TxbUriOco = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxbTokenOco = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxbAño = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxbSucursal = New System.Windows.Forms.TextBox()
        Me.TxbSvrSql = New System.Windows.Forms.TextBox()
        Me.TxbSvrLic = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.BtnDiasAnt = New System.Windows.Forms.Button()
        Me.BtnSend = New System.Windows.Forms.Button()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.TxbTask = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.BtnCrear = New System.Windows.Forms.Button()
        Me.NUpDw = New System.Windows.Forms.NumericUpDown()
        Me.BGWOrdenesCompra = New System.ComponentModel.BackgroundWorker()
        Me.GroupBox10.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.NUpDw, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox10
        '
        Me.GroupBox10.Controls.Add(Me.LblVer)
        Me.GroupBox10.Controls.Add(Me.GroupBox3)
        Me.GroupBox10.Controls.Add(Me.GroupBox2)
        Me.GroupBox10.Controls.Add(Me.GroupBox1)
        Me.GroupBox10.Controls.Add(Me.TxbAño)
        Me.GroupBox10.Controls.Add(Me.Label6)
        Me.GroupBox10.Controls.Add(Me.Label1)
        Me.GroupBox10.Controls.Add(Me.TxbSucursal)
        Me.GroupBox10.Controls.Add(Me.TxbSvrSql)
        Me.GroupBox10.Controls.Add(Me.TxbSvrLic)
        Me.GroupBox10.Controls.Add(Me.Label5)
        Me.GroupBox10.Controls.Add(Me.BtnDiasAnt)
        Me.GroupBox10.Controls.Add(Me.BtnSend)
        Me.GroupBox10.Controls.Add(Me.BtnSave)
        Me.GroupBox10.Controls.Add(Me.TxbTask)
        Me.GroupBox10.Controls.Add(Me.Label2)
        Me.GroupBox10.Controls.Add(Me.Label30)
        Me.GroupBox10.Controls.Add(Me.Label29)
        Me.GroupBox10.Controls.Add(Me.BtnCrear)
        Me.GroupBox10.Controls.Add(Me.NUpDw)
        Me.GroupBox10.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.Size = New System.Drawing.Size(556, 463)
        Me.GroupBox10.TabIndex = 132
        Me.GroupBox10.TabStop = False
        '
        'LblVer
        '
        Me.LblVer.Location = New System.Drawing.Point(448, 449)
        Me.LblVer.Name = "LblVer"
        Me.LblVer.Size = New System.Drawing.Size(100, 13)
        Me.LblVer.TabIndex = 136
        Me.LblVer.Text = "v1.0.12345.123"
        Me.LblVer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.ChkEntSal)
        Me.GroupBox3.Controls.Add(Me.TxbUriEntSal)
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Controls.Add(Me.TxbTokenEntSal)
        Me.GroupBox3.Controls.Add(Me.Label10)
        Me.GroupBox3.Location = New System.Drawing.Point(5, 155)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(464, 95)
        Me.GroupBox3.TabIndex = 40
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "URL/Token Entradas/Salidas"
        '
        'ChkEntSal
        '
        Me.ChkEntSal.AutoSize = True
        Me.ChkEntSal.Location = New System.Drawing.Point(57, 18)
        Me.ChkEntSal.Name = "ChkEntSal"
        Me.ChkEntSal.Size = New System.Drawing.Size(164, 17)
        Me.ChkEntSal.TabIndex = 8
        Me.ChkEntSal.Text = "Enviar Entradas/Salidas"
        Me.ChkEntSal.UseVisualStyleBackColor = True
        '
        'TxbUriEntSal
        '
        Me.TxbUriEntSal.Location = New System.Drawing.Point(57, 39)
        Me.TxbUriEntSal.Name = "TxbUriEntSal"
        Me.TxbUriEntSal.Size = New System.Drawing.Size(391, 20)
        Me.TxbUriEntSal.TabIndex = 4
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(25, 42)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(31, 13)
        Me.Label9.TabIndex = 5
        Me.Label9.Text = "URI:"
        '
        'TxbTokenEntSal
        '
        Me.TxbTokenEntSal.Location = New System.Drawing.Point(57, 65)
        Me.TxbTokenEntSal.Name = "TxbTokenEntSal"
        Me.TxbTokenEntSal.Size = New System.Drawing.Size(391, 20)
        Me.TxbTokenEntSal.TabIndex = 6
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(13, 68)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(43, 13)
        Me.Label10.TabIndex = 7
        Me.Label10.Text = "Token:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.ChkCatalogs)
        Me.GroupBox2.Controls.Add(Me.TxbUriCat)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.TxbTokenCat)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Location = New System.Drawing.Point(5, 256)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(464, 95)
        Me.GroupBox2.TabIndex = 39
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "URL/Token Catalogos"
        '
        'ChkCatalogs
        '
        Me.ChkCatalogs.AutoSize = True
        Me.ChkCatalogs.Location = New System.Drawing.Point(57, 18)
        Me.ChkCatalogs.Name = "ChkCatalogs"
        Me.ChkCatalogs.Size = New System.Drawing.Size(122, 17)
        Me.ChkCatalogs.TabIndex = 8
        Me.ChkCatalogs.Text = "Enviar Catalogos"
        Me.ChkCatalogs.UseVisualStyleBackColor = True
        '
        'TxbUriCat
        '
        Me.TxbUriCat.Location = New System.Drawing.Point(57, 39)
        Me.TxbUriCat.Name = "TxbUriCat"
        Me.TxbUriCat.Size = New System.Drawing.Size(391, 20)
        Me.TxbUriCat.TabIndex = 4
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(25, 42)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(31, 13)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "URI:"
        '
        'TxbTokenCat
        '
        Me.TxbTokenCat.Location = New System.Drawing.Point(57, 65)
        Me.TxbTokenCat.Name = "TxbTokenCat"
        Me.TxbTokenCat.Size = New System.Drawing.Size(391, 20)
        Me.TxbTokenCat.TabIndex = 6
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(13, 68)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(43, 13)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "Token:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.TxbUriOco)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.TxbTokenOco)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 64)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(464, 87)
        Me.GroupBox1.TabIndex = 38
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "URL/Token Ordenes de Compra"
        '
        'TxbUriOco
        '
        Me.TxbUriOco.Location = New System.Drawing.Point(57, 21)
        Me.TxbUriOco.Name = "TxbUriOco"
        Me.TxbUriOco.Size = New System.Drawing.Size(391, 20)
        Me.TxbUriOco.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(25, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(31, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "URI:"
        '
        'TxbTokenOco
        '
        Me.TxbTokenOco.Location = New System.Drawing.Point(57, 47)
        Me.TxbTokenOco.Name = "TxbTokenOco"
        Me.TxbTokenOco.Size = New System.Drawing.Size(391, 20)
        Me.TxbTokenOco.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(13, 50)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(43, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Token:"
        '
        'TxbAño
        '
        Me.TxbAño.Location = New System.Drawing.Point(408, 12)
        Me.TxbAño.MaxLength = 6
        Me.TxbAño.Name = "TxbAño"
        Me.TxbAño.Size = New System.Drawing.Size(45, 20)
        Me.TxbAño.TabIndex = 32
        Me.TxbAño.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.TxbAño.Visible = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(378, 15)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(31, 13)
        Me.Label6.TabIndex = 33
        Me.Label6.Text = "Año:"
        Me.Label6.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(47, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(61, 13)
        Me.Label1.TabIndex = 31
        Me.Label1.Text = "Sucursal:"
        '
        'TxbSucursal
        '
        Me.TxbSucursal.Location = New System.Drawing.Point(108, 12)
        Me.TxbSucursal.Name = "TxbSucursal"
        Me.TxbSucursal.Size = New System.Drawing.Size(26, 20)
        Me.TxbSucursal.TabIndex = 30
        '
        'TxbSvrSql
        '
        Me.TxbSvrSql.Location = New System.Drawing.Point(108, 38)
        Me.TxbSvrSql.Name = "TxbSvrSql"
        Me.TxbSvrSql.Size = New System.Drawing.Size(234, 20)
        Me.TxbSvrSql.TabIndex = 2
        '
        'TxbSvrLic
        '
        Me.TxbSvrLic.Location = New System.Drawing.Point(408, 38)
        Me.TxbSvrLic.MaxLength = 6
        Me.TxbSvrLic.Name = "TxbSvrLic"
        Me.TxbSvrLic.Size = New System.Drawing.Size(45, 20)
        Me.TxbSvrLic.TabIndex = 28
        Me.TxbSvrLic.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(348, 41)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(61, 13)
        Me.Label5.TabIndex = 29
        Me.Label5.Text = "Licencia:"
        '
        'BtnDiasAnt
        '
        Me.BtnDiasAnt.Location = New System.Drawing.Point(475, 91)
        Me.BtnDiasAnt.Name = "BtnDiasAnt"
        Me.BtnDiasAnt.Size = New System.Drawing.Size(75, 20)
        Me.BtnDiasAnt.TabIndex = 27
        Me.BtnDiasAnt.Text = "------"
        Me.BtnDiasAnt.UseVisualStyleBackColor = True
        '
        'BtnSend
        '
        Me.BtnSend.Location = New System.Drawing.Point(475, 42)
        Me.BtnSend.Name = "BtnSend"
        Me.BtnSend.Size = New System.Drawing.Size(75, 47)
        Me.BtnSend.TabIndex = 26
        Me.BtnSend.Text = "Generar y Enviar Archivos"
        Me.BtnSend.UseVisualStyleBackColor = True
        '
        'BtnSave
        '
        Me.BtnSave.Location = New System.Drawing.Point(475, 11)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(75, 23)
        Me.BtnSave.TabIndex = 8
        Me.BtnSave.Text = "Grabar."
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'TxbTask
        '
        Me.TxbTask.Location = New System.Drawing.Point(5, 357)
        Me.TxbTask.Multiline = True
        Me.TxbTask.Name = "TxbTask"
        Me.TxbTask.ReadOnly = True
        Me.TxbTask.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxbTask.Size = New System.Drawing.Size(544, 90)
        Me.TxbTask.TabIndex = 22
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(103, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Instancia BDOpe:"
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(475, 159)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(73, 13)
        Me.Label30.TabIndex = 25
        Me.Label30.Text = "Enviar cada"
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(521, 177)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(31, 13)
        Me.Label29.TabIndex = 24
        Me.Label29.Text = "Mins"
        '
        'BtnCrear
        '
        Me.BtnCrear.Location = New System.Drawing.Point(475, 117)
        Me.BtnCrear.Name = "BtnCrear"
        Me.BtnCrear.Size = New System.Drawing.Size(75, 34)
        Me.BtnCrear.TabIndex = 10
        Me.BtnCrear.Text = "Crear Tarea"
        Me.BtnCrear.UseVisualStyleBackColor = True
        '
        'NUpDw
        '
        Me.NUpDw.Location = New System.Drawing.Point(478, 175)
        Me.NUpDw.Maximum = New Decimal(New Integer() {180, 0, 0, 0})
        Me.NUpDw.Name = "NUpDw"
        Me.NUpDw.Size = New System.Drawing.Size(40, 20)
        Me.NUpDw.TabIndex = 23
        Me.NUpDw.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'BGWOrdenesCompra
        '
        Me.BGWOrdenesCompra.WorkerReportsProgress = True
        Me.BGWOrdenesCompra.WorkerSupportsCancellation = True
        '
        'FrmOrdenesCompra
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(580, 476)
        Me.Controls.Add(Me.GroupBox10)
        Me.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmOrdenesCompra"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ordenes de Compra POST"
        Me.GroupBox10.ResumeLayout(False)
        Me.GroupBox10.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.NUpDw, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox10 As GroupBox
    Friend WithEvents BtnDiasAnt As Button
    Friend WithEvents BtnSend As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents BtnSave As Button
    Friend WithEvents TxbTask As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents TxbSvrSql As TextBox
    Friend WithEvents Label30 As Label
    Friend WithEvents TxbTokenOco As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label29 As Label
    Friend WithEvents TxbUriOco As TextBox
    Friend WithEvents BtnCrear As Button
    Friend WithEvents NUpDw As NumericUpDown
    Friend WithEvents Label5 As Label
    Friend WithEvents TxbSvrLic As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents TxbSucursal As TextBox
    Friend WithEvents TxbAño As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents BGWOrdenesCompra As System.ComponentModel.BackgroundWorker
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents TxbUriCat As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents TxbTokenCat As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents ChkCatalogs As CheckBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents ChkEntSal As CheckBox
    Friend WithEvents TxbUriEntSal As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents TxbTokenEntSal As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents LblVer As Label
End Class
