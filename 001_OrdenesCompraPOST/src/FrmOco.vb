' Shows purchase orders in a grid that is fed from one of two sources: a local SQLite table of
' orders carrying a statusSent flag, or a join of order, warehouse and supplier tables read from
' SQL Server. Both loads bind their DataTable through the shared BindingSource bsOco, and bolOco
' records which source is on screen. When it is True (SQLite), the order-number box filters the
' rows and the selected rows can have their flag toggled. When it is False (SQL Server), the RFC
' box and an exclusion list filter the rows. Row colours follow statusSent, and the exclusion
' clause is kept in filt so that OcoFilter can append it on every filter change.
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Text

Public Class FrmOco
    Dim dtOco As New DataTable()
    Dim bsOco As New BindingSource()
    ''' <summary>
    ''' True while SQLite data is shown and False while SQL Server data is shown. The two filter
    ''' handlers use it to decide which of them may touch bsOco.Filter.
    ''' </summary>
    Dim bolOco As Boolean = False
    Dim bolDebug As Boolean = True
    ''' <summary>
    ''' Exclusion clause appended to the RFC filter. It is rebuilt only when the check box changes
    ''' state, and it is either empty or starts with " AND".
    ''' </summary>
    Dim filt As String
    ''' <summary>
    ''' The RFC controls start hidden because the first load is the SQLite view. The delete button
    ''' stays disabled until ReadOco finishes and enables it.
    ''' </summary>
    Private Sub FrmOco_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BtnInfo.Visible = False
        BtnDel.Enabled = False
        TxbRFCFilter.Visible = False
        ChkFilterRFCDesc.Visible = False
        ChkFilterRFCDesc.Checked = False
        ReadOco()
    End Sub
    ''' <summary>
    ''' Reloads the SQLite orders sorted by order number, clears any filter and recolours the rows.
    ''' The count label shows the rows that are visible after the reload.
    ''' </summary>
    Public Sub ReadOco()
        dtOco = ReadOrdenDeCompraSQLite(1)
        bsOco.DataSource = dtOco
        bsOco.Sort = "ordenDeCompra"
        DgvOco.DataSource = Nothing
        bsOco.Filter = Nothing
        ' On this first call the grid is unbound, so only the grid-wide settings take effect. The
        ' per-column settings need the second call, which runs after binding.
        DgvFormat(DgvOco)
        DgvOco.DataSource = bsOco
        DgvFormat(DgvOco)
        DGVColors(DgvOco)
        BtnDel.Enabled = True
        ' Turning this on lets the order-number box filter. It also makes OcoFilter ignore the RFC
        ' box.
        bolOco = True
        LblCount.Text = bsOco.Count
    End Sub
    ''' <summary>
    ''' Toggles statusSent for every selected row, using parameterized UPDATEs, then reloads the
    ''' grid. A row at 0 is set to 1, and a row with any other value is set to 0.
    ''' </summary>
    Public Sub MarcarOrdenes()
        Try
            If DgvOco.SelectedRows.Count > 0 Then
                Dim iCount0 As Integer = 0
                Dim iCount1 As Integer = 0
                Dim sKey As String
                Dim strUpdateMarcar As String = "UPDATE ordenesDeCompra SET statusSent = '0' WHERE ordenDeCompra IN ("
                Dim strUpdateEnviar As String = "UPDATE ordenesDeCompra SET statusSent = '1' WHERE ordenDeCompra IN ("
                Dim sbMarcar As StringBuilder = New StringBuilder()
                Dim sbEnviar As StringBuilder = New StringBuilder()
                Dim lstMarcar As New List(Of String)()
                Dim lstEnviar As New List(Of String)()

                ' The builders hold the opposite statements from their names: sbEnviar gets the
                ' statement that writes '0' and sbMarcar gets the one that writes '1'. Each row's
                ' current value picks the builder that flips it.
                sbEnviar.Append(strUpdateMarcar)
                sbMarcar.Append(strUpdateEnviar)

                For Each dgvr As DataGridViewRow In DgvOco.SelectedRows
                    sKey = dgvr.Cells("ordenDeCompra").Value.trim
                    ' Rows at 0 go to the statement that writes '1'. Rows at 1, 2, 3 or any other
                    ' value go to the statement that writes '0'.
                    If dgvr.Cells("statusSent").Value = 0 Then
                        ' For example, two rows at 0 give "... IN (@m0,@m1,". The step below then
                        ' turns the trailing comma into ")".
                        sbMarcar.Append("@m" & iCount1 & ",")
                        lstMarcar.Add(sKey)
                        iCount1 += 1
                    Else
                        sbEnviar.Append("@e" & iCount0 & ",")
                        lstEnviar.Add(sKey)
                        iCount0 += 1
                    End If
                Next

                ' A closing bracket replaces the last comma only when a placeholder was added, and
                ' the statement is only executed under the same count check.
                If iCount0 > 0 Then
                    sbEnviar(sbEnviar.Length - 1) = ")"
                End If
                If iCount1 > 0 Then
                    sbMarcar(sbMarcar.Length - 1) = ")"
                End If

                Dim sqlEnviar = sbEnviar.ToString()
                Dim sqlMarcar = sbMarcar.ToString()

                ' The two UPDATEs use separate connections with no shared transaction. If the
                ' second one fails, the first one stays applied.
                If iCount0 > 0 Then
                    Using sqlConSent0 = New SQLiteConnection(mStrSQLiteConnString)
                        Using sqlcmdSent0 As SQLiteCommand = New SQLiteCommand(sqlEnviar, sqlConSent0)
                            For i As Integer = 0 To lstEnviar.Count - 1
                                sqlcmdSent0.Parameters.AddWithValue("@e" & i, lstEnviar(i))
                            Next
                            sqlConSent0.Open()
                            sqlcmdSent0.ExecuteNonQuery()
                            sqlConSent0.Close()
                        End Using
                    End Using
                End If
                If iCount1 > 0 Then
                    Using sqlConSent1 = New SQLiteConnection(mStrSQLiteConnString)
                        Using sqlcmdSent1 As SQLiteCommand = New SQLiteCommand(sqlMarcar, sqlConSent1)
                            For i As Integer = 0 To lstMarcar.Count - 1
                                sqlcmdSent1.Parameters.AddWithValue("@m" & i, lstMarcar(i))
                            Next
                            sqlConSent1.Open()
                            sqlcmdSent1.ExecuteNonQuery()
                            sqlConSent1.Close()
                        End Using
                    End Using
                End If
                ' The grid is reloaded so that the new flags and their colours show.
                Call ReadOco()
                ' Both log lines report only the rows that were set back to '0' (iCount0 and
                ' lstEnviar).
                Call WriteActivityLog("Se marcaron " & iCount0 & " Ordenes.", 1, Nothing)
                Call WriteActivityLog("Ordenes: " & String.Join(",", lstEnviar) & ".", 1, Nothing)
            End If
        Catch ex As Exception
            ' Any failure is logged at level 2 and shown in a message box. No rows are rolled
            ' back.
            WriteActivityLog("MarcarOrdenes - " + ex.Message, 2, ex)
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Applies the fixed look of the grid, then sizes and formats the known columns by matching
    ''' their names without regard to case. Columns it does not know keep their defaults, and any
    ''' exception is caught and ignored.
    ''' </summary>
    Public Sub DgvFormat(dgv As DataGridView)
        Try
            dgv.ReadOnly = True
            dgv.AllowUserToAddRows = False
            dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            dgv.MultiSelect = True
            dgv.AllowUserToResizeColumns = True
            dgv.AllowUserToResizeRows = False
            dgv.AdvancedCellBorderStyle.Left = DataGridViewAdvancedCellBorderStyle.Single
            dgv.AdvancedCellBorderStyle.Right = DataGridViewAdvancedCellBorderStyle.Single
            dgv.AdvancedCellBorderStyle.Bottom = DataGridViewAdvancedCellBorderStyle.None
            dgv.AdvancedCellBorderStyle.Top = DataGridViewAdvancedCellBorderStyle.None

            dgv.RowTemplate.ReadOnly = True
            dgv.RowTemplate.Height = 20
            dgv.RowTemplate.Resizable = DataGridViewTriState.False
            dgv.RowsDefaultCellStyle.Font = New Font("Consolas", 8.0!, FontStyle.Regular)
            dgv.RowHeadersDefaultCellStyle.Font = New Font("Consolas", 8.0!, FontStyle.Regular)
            dgv.RowHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dgv.RowHeadersVisible = False
            dgv.RowHeadersWidth = "55"
            dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            dgv.ColumnHeadersVisible = True

            ' Each column is tested against every name in turn, so at most one group of settings
            ' applies to each column.
            For Each dgc As DataGridViewColumn In dgv.Columns
                If dgc.Name.ToLower = "ordendecompra" Then dgc.Width = 79
                If dgc.Name.ToLower = "ordendecompra" Then dgc.HeaderText = "OrCompra"
                If dgc.Name.ToLower = "fecha" Then dgc.Width = 75
                If dgc.Name.ToLower = "fecha" Then dgc.ValueType = GetType(DateTime)
                If dgc.Name.ToLower = "fecha" Then dgc.DefaultCellStyle.Format = "yyyy/MM/dd"
                If dgc.Name.ToLower = "fecha" Then dgc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                If dgc.Name.ToLower = "subtotal" Then dgc.Width = 82
                If dgc.Name.ToLower = "subtotal" Then dgc.ValueType = GetType(Decimal)
                If dgc.Name.ToLower = "subtotal" Then dgc.DefaultCellStyle.Format = "N2"
                If dgc.Name.ToLower = "subtotal" Then dgc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                If dgc.Name.ToLower = "total" Then dgc.Width = 82
                If dgc.Name.ToLower = "total" Then dgc.ValueType = GetType(Decimal)
                If dgc.Name.ToLower = "total" Then dgc.DefaultCellStyle.Format = "N2"
                If dgc.Name.ToLower = "total" Then dgc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                If dgc.Name.ToLower = "itemscount" Then dgc.Width = 30
                If dgc.Name.ToLower = "itemscount" Then dgc.HeaderText = "Ic"
                If dgc.Name.ToLower = "itemscount" Then dgc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                If dgc.Name.ToLower = "facturas" Then dgc.Width = 146
                If dgc.Name.ToLower = "status" Then dgc.Width = 70
                If dgc.Name.ToLower = "sucursal" Then dgc.Width = 30
                If dgc.Name.ToLower = "sucursal" Then dgc.HeaderText = "suc"
                If dgc.Name.ToLower = "datesent" Then dgc.Width = 130
                If dgc.Name.ToLower = "datesent" Then dgc.HeaderText = "FechaEnvio"
                If dgc.Name.ToLower = "datesent" Then dgc.ValueType = GetType(DateTime)
                If dgc.Name.ToLower = "datesent" Then dgc.DefaultCellStyle.Format = "yyyy/MM/dd HH:mm:ss"
                If dgc.Name.ToLower = "datesent" Then dgc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                If dgc.Name.ToLower = "statussent" Then dgc.Width = 20
                If dgc.Name.ToLower = "statussent" Then dgc.HeaderText = "S"
                If dgc.Name.ToLower = "statussent" Then dgc.ValueType = GetType(Integer)
                If dgc.Name.ToLower = "statussent" Then dgc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                ' Only the SQL Server result has this column, so only that view gets its columns
                ' auto-sized to their content.
                If dgc.Name.ToLower = "opeoco_cve" Then dgv.AutoResizeColumns()
            Next
            dgv.ClearSelection()
            dgv.Refresh()
            dgv.ClearSelection()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Paints whole rows by statusSent: 0 is yellow, 1 is white, 2 is light salmon and 3 is plum.
    ''' Any other value leaves the row's colours unchanged.
    ''' </summary>
    Public Sub DGVColors(dgv As DataGridView)

        For ro As Integer = 0 To dgv.Rows.Count - 1
            If dgv.Rows(ro).Cells("statusSent").Value = 0 Then
                For cr As Integer = 0 To dgv.Rows(ro).Cells.Count - 1
                    dgv.Rows(ro).Cells(cr).Style.BackColor = Color.Yellow
                Next
            ElseIf dgv.Rows(ro).Cells("statusSent").Value = 1 Then
                For cr As Integer = 0 To dgv.Rows(ro).Cells.Count - 1
                    dgv.Rows(ro).Cells(cr).Style.BackColor = Color.White
                Next
            ElseIf dgv.Rows(ro).Cells("statusSent").Value = 2 Then
                For cr As Integer = 0 To dgv.Rows(ro).Cells.Count - 1
                    dgv.Rows(ro).Cells(cr).Style.BackColor = Color.LightSalmon
                Next
            ElseIf dgv.Rows(ro).Cells("statusSent").Value = 3 Then
                For cr As Integer = 0 To dgv.Rows(ro).Cells.Count - 1
                    dgv.Rows(ro).Cells(cr).Style.BackColor = Color.Plum
                Next
            End If
        Next
        dgv.ClearSelection()
    End Sub
    Private Sub BtnDel_Click(sender As Object, e As EventArgs) Handles BtnDel.Click
        MarcarOrdenes()
    End Sub
    ''' <summary>
    ''' Works only in the SQLite view. The colours are applied again because a new filter changes
    ''' which rows the grid shows.
    ''' </summary>
    Private Sub TxbOcoFilter_TextChanged(sender As Object, e As EventArgs) Handles TxbOcoFilter.TextChanged
        If bolOco = True Then
            ' Quotes are doubled and brackets escaped as [[] and []], so they match literally.
            bsOco.Filter = "ordenDeCompra LIKE '%" + RegularExpressions.Regex.Replace(TxbOcoFilter.Text.Trim.Replace("'", "''"), "[\[\]]", "[$0]") + "%'"
            DGVColors(DgvOco)
        End If
    End Sub
    ''' <summary>
    ''' Switches back to the SQLite view and hides the RFC controls.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        bolOco = True
        bsOco.Sort = Nothing
        bsOco.DataSource = Nothing
        DgvOco.DataSource = Nothing
        bsOco.Filter = Nothing
        LblOco.Text = ""
        Call ReadOco()
        TxbRFCFilter.Visible = False
        ChkFilterRFCDesc.Visible = False
        ' Unchecking the box raises CheckedChanged, which clears filt. OcoFilter then changes
        ' nothing, because bolOco is already True.
        ChkFilterRFCDesc.Checked = False
    End Sub
    ''' <summary>
    ''' Loads orders from SQL Server with each order's supplier name and RFC and its warehouse
    ''' description. The rows are not coloured, because this result has no statusSent column.
    ''' </summary>
    Public Sub ReadBDOpe()
        Dim tbOco As New DataTable
        DgvOco.DataSource = Nothing
        bsOco.Filter = Nothing


        ' The LEFT JOINs keep orders that have no matching warehouse or supplier, with those
        ' columns left empty.
        strSQLQuery = "
SELECT
    OpeOco.OpeOco_Con,
    OpeOco.OpeOco_Cve,
    OpeOco.OpeOco_Num,
    OpePrv.OpePrv_Nom,
    OpePrv.OpePrv_Rfc,
    OpeOco.OpeOco_Fec,
    OpeOco.OpeOco_Tca,
    OpeOco.OpeOco_Piv,
    OpeOco.OpeOco_Iva,
    OpeOco.OpeOco_Mon,
    OpeOco.OpeOco_Tiv,
    OpeOco.OpeOco_Sta,
    OpeOco.OpeOco_Sfa,
    OpeOco.OpeOco_Alm,
    OpeAlm.OpeAlm_Desc
FROM
    dbo.OpeOco
    LEFT JOIN dbo.OpeAlm ON OpeOco.OpeOco_Alm = OpeAlm.OpeAlm_Clave
    LEFT JOIN dbo.OpePrv ON OpeOco.OpeOco_Num = OpePrv.OpePrv_Cve"

        Using sqlCon As New SqlConnection(mStrBDOpeConn)
            Using sqlcmd As New SqlCommand(strSQLQuery, sqlCon)
                sqlcmd.CommandType = CommandType.Text
                Using SDA = New SqlDataAdapter(sqlcmd)
                    SDA.Fill(tbOco)
                End Using
            End Using
        End Using

        tbOco = Trim_Datatable(tbOco)

        bsOco.Sort = Nothing
        bsOco.DataSource = Nothing
        bsOco.DataSource = tbOco
        DgvOco.DataSource = Nothing
        bsOco.Filter = Nothing
        Call DgvFormat(DgvOco)
        DgvOco.DataSource = bsOco
        Call DgvFormat(DgvOco)
        ' With this set to False, the RFC box and the exclusion check box control the filter, and
        ' the order-number box no longer does.
        bolOco = False
        LblCount.Text = bsOco.Count
    End Sub
    ''' <summary>
    ''' Switches to the SQL Server view. Deleting is disabled because MarcarOrdenes works only on
    ''' SQLite rows that have a statusSent flag.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        bolOco = False
        BtnDel.Enabled = False
        DgvOco.DataSource = Nothing
        bsOco.Filter = Nothing
        LblOco.Text = ""
        Call ReadBDOpe()
        TxbRFCFilter.Visible = True
        ChkFilterRFCDesc.Visible = True
        ' ReadBDOpe has already set bolOco to False. That lets the CheckedChanged event raised
        ' here apply the exclusion filter to the freshly loaded data. A box that was already
        ' checked raises no event, so the filter that ReadBDOpe cleared is applied again here.
        If ChkFilterRFCDesc.Checked Then OcoFilter()
        ChkFilterRFCDesc.Checked = True
    End Sub
    Private Sub BtnInfo_Click(sender As Object, e As EventArgs) Handles BtnInfo.Click
        ShowOcoInfo()
    End Sub
    Public Sub ShowOcoInfo()
    End Sub
    ''' <summary>
    ''' Lets the user edit the exclusion list of RFCs. If the dialog reports a cancel, the old list
    ''' is put back. The list is then saved to the INI file in either case. The new list only
    ''' affects the grid the next time the check box changes state, because that is when filt is
    ''' rebuilt.
    ''' </summary>
    Private Sub BtnDesc_Click(sender As Object, e As EventArgs) Handles BtnDesc.Click
        Dim tRfc As String = mStrRFCDescartar
        Dim dInput = New FrmInput()

        dInput.ShowDialog()

        If mBolInputBoxCancel Then
            mStrRFCDescartar = tRfc
        Else
            mStrRFCDescartar = mstrInputBoxResponse
        End If

        SaveIniFile(mPathINIFile, True)
    End Sub
    Private Sub TxbRFCFilter_TextChanged(sender As Object, e As EventArgs) Handles TxbRFCFilter.TextChanged
        OcoFilter()
    End Sub

    ''' <summary>
    ''' Builds filt from the comma-separated exclusion list while the box is checked and clears it
    ''' when the box is unchecked, then reapplies the filter.
    ''' </summary>
    Private Sub ChkFilterRFCDesc_CheckedChanged(sender As Object, e As EventArgs) Handles ChkFilterRFCDesc.CheckedChanged
        If ChkFilterRFCDesc.Checked Then
            Dim cstrRFC As String = String.Empty
            Dim boltemp As Boolean = False
            ' For example, a list of "A, B" produces " AND OpePrv_Rfc NOT IN ('A','B')". The list
            ' entries are trimmed and their quotes doubled.
            For Each s As String In mStrRFCDescartar.Split(",")
                cstrRFC += "'" + s.Trim.Replace("'", "''") + "',"
                boltemp = True
            Next
            ' The final comma is removed before the list is wrapped in NOT IN.
            If boltemp Then
                cstrRFC = cstrRFC.Substring(0, cstrRFC.Length - 1)
                filt = " AND OpePrv_Rfc NOT IN (" + cstrRFC + ")"
            Else
                filt = String.Empty
            End If
        Else
            filt = String.Empty
        End If

        OcoFilter()
    End Sub
    ''' <summary>
    ''' Joins the RFC text match with the exclusion clause. It runs only in the SQL Server view, so
    ''' calls made while SQLite data is shown have no effect.
    ''' </summary>
    Public Sub OcoFilter()
        If bolOco = False Then
            ' For example, the text XA with filt " AND OpePrv_Rfc NOT IN ('B')" gives "OpePrv_Rfc
            ' LIKE '%XA%' AND OpePrv_Rfc NOT IN ('B')".
            bsOco.Filter = "OpePrv_Rfc LIKE '%" + RegularExpressions.Regex.Replace(TxbRFCFilter.Text.Trim.Replace("'", "''"), "[\[\]]", "[$0]") + "%'" + filt
            DgvOco.ClearSelection()
            DgvOco.Refresh()
            DgvOco.ClearSelection()

        End If
    End Sub
End Class
