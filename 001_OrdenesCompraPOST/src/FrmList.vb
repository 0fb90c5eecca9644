' Shows one of four record lists in the single grid DgvOco and lets the user flip the statusSent
' value of selected rows. ReadOco, ReadRem and ReadEnt each load a SQLite table (purchase orders,
' remisiones, entradas/salidas) into that list's own BindingSource. They then format the grid,
' colour it by statusSent and leave exactly one of bolOco, bolRem and bolEntSal True. Button1
' clears all three flags, and ReadBDOpe loads OpeOco rows from SQL Server. MarcarOrdenes reads the
' flags to pick the table, writes the new status with up to two UPDATE statements, reloads the
' same list and logs the change. In the OpeOco view, OcoFilter combines the RFC text box with the
' exclusion suffix filt, and dialogs edit the exclusion list and remision prefix that are saved to
' the INI file.
Imports System.Text

Public Class FrmList
    ''' <summary>
    ''' Each list keeps its own DataTable and BindingSource, but all of them are shown in DgvOco, so
    ''' every loader unbinds the grid before binding its own source.
    ''' </summary>
    Dim dtOco As New DataTable
    Dim bsOco As New BindingSource
    Dim dtRem As New DataTable
    Dim bsRem As New BindingSource
    Dim dtEnt As New DataTable
    Dim bsEnt As New BindingSource
    ''' <summary>
    ''' bolOco, bolRem and bolEntSal record which SQLite list is in the grid; MarcarOrdenes acts
    ''' only when one of them is True, and OcoFilter acts only while bolOco is False.
    ''' </summary>
    Dim bolOco As Boolean = False
    Dim bolRem As Boolean = False
    Dim bolDebug As Boolean = True
    ''' <summary>
    ''' Suffix that OcoFilter appends to the RFC filter: an AND NOT IN clause while the exclusion
    ''' box is checked, otherwise empty. It is rebuilt only in ChkFilterRFCDesc_CheckedChanged.
    ''' </summary>
    Dim filt As String
    Dim bolEntSal As Boolean = False

    ''' <summary>
    ''' BtnDel starts disabled and is enabled by ReadOco once the order list is bound; the RFC
    ''' filter controls stay hidden until Button1 opens the OpeOco view.
    ''' </summary>
    Private Sub FrmList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BtnInfo.Visible = False
        BtnDel.Enabled = False
        TxbRFCFilter.Visible = False
        ChkFilterRFCDesc.Visible = False
        ChkFilterRFCDesc.Checked = False

        ReadOco()
    End Sub

    ''' <summary>
    ''' Reloads the order table and rebinds it, which also drops any TxbOcoFilter filter, so the
    ''' grid and LblCount show all rows after each call. Errors are not caught here and go to the
    ''' caller.
    ''' </summary>
    Sub ReadOco()
        'Ordenes de Compra
        dtOco = ReadOrdenDeCompraSQLite(1)
        bsOco.DataSource = dtOco
        bsOco.Sort = "ordenDeCompra"
        ' Unbinding first makes the grid drop the columns of whichever list was shown before; the
        ' first DgvFormat call sets the grid-wide options and the second, after binding, formats
        ' the generated columns by name.
        DgvOco.DataSource = Nothing
        bsOco.Filter = Nothing
        DgvFormat(DgvOco)
        DgvOco.DataSource = bsOco
        DgvFormat(DgvOco)
        ' Colours are applied after binding because they are stored on the row cells, which exist
        ' only once the source is attached.
        DGVColors(DgvOco)

        BtnDel.Enabled = True
        bolOco = True
        bolRem = False
        bolEntSal = False
        LblCount.Text = bsOco.Count

    End Sub

    ''' <summary>
    ''' Same sequence as ReadOco for the remisiones table, sorted by remision, with bolRem the only
    ''' flag left True.
    ''' </summary>
    Sub ReadRem()
        'Remisiones
        dtRem = ReadRemisionesSQLite(1)
        bsRem.DataSource = dtRem
        bsRem.Sort = "remision"
        DgvOco.DataSource = Nothing
        bsRem.Filter = Nothing
        DgvFormat(DgvOco)
        DgvOco.DataSource = bsRem
        DgvFormat(DgvOco)
        DGVColors(DgvOco)

        BtnDel.Enabled = True
        bolOco = False
        bolRem = True
        bolEntSal = False
        LblCount.Text = bsRem.Count

    End Sub

    ''' <summary>
    ''' Same sequence as ReadOco for entradas/salidas, sorted by folio. Unlike the other two loaders
    ''' it catches its own errors and shows them in a message box, so when the read fails the flags
    ''' and LblCount keep their previous values.
    ''' </summary>
    Sub ReadEnt()
        'Entradas/Salidas
        Try
            dtEnt = ReadEntradasSalidasSQLite(1)
            bsEnt.DataSource = dtEnt
            bsEnt.Sort = "folio"
            DgvOco.DataSource = Nothing
            bsEnt.Filter = Nothing
            DgvFormat(DgvOco)
            DgvOco.DataSource = bsEnt
            DgvFormat(DgvOco)
            DGVColors(DgvOco)

            BtnDel.Enabled = True
            bolOco = False
            bolRem = False
            bolEntSal = True
            LblCount.Text = bsEnt.Count
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Toggles statusSent for the selected rows of whichever list the flags name: rows whose value
    ''' is 0 go to '1' and rows with any other value go back to '0'. With no selected rows, or in
    ''' the OpeOco view where all flags are False, nothing runs. Any exception is written with
    ''' WriteActivityLog and shown to the user.
    ''' </summary>
    Sub MarcarOrdenes()
        Try
            If DgvOco.SelectedRows.Count > 0 Then
                If bolOco Then
                    'Orden de Compra
                    Dim cntM As Integer = 0
                    Dim cntD As Integer = 0
                    ' cntD counts rows placed in sbMarcar, which sets '1', and cntM those placed
                    ' in sbDesmarcar, which sets '0'. Each key is appended quoted with a trailing
                    ' comma, so keys A1 and B2 at status 0 produce ... WHERE ordenDeCompra IN
                    ' ('A1','B2') once the last comma is replaced.
                    Dim filt0 As String = "UPDATE ordenesDeCompra SET statusSent = '0' WHERE ordenDeCompra IN ("
                    Dim filt1 As String = "UPDATE ordenesDeCompra SET statusSent = '1' WHERE ordenDeCompra IN ("
                    Dim sbMarcar As New StringBuilder
                    Dim sbDesmarcar As New StringBuilder
                    sbDesmarcar.Append(filt0)
                    sbMarcar.Append(filt1)

                    Dim oco As String
                    For Each dr As DataGridViewRow In DgvOco.SelectedRows
                        ' Keys are trimmed and single quotes doubled so they sit inside SQL string
                        ' literals; the cell values are read through late binding.
                        oco = dr.Cells("ordenDeCompra").Value.trim
                        If dr.Cells("statusSent").Value = 0 Then 'Desmarcar
                            sbMarcar.Append("'" & oco.Replace("'", "''") & "',")
                            cntD += 1
                        Else 'Marcar
                            sbDesmarcar.Append("'" & oco.Replace("'", "''") & "',")
                            cntM += 1
                        End If
                    Next
                    If cntM > 0 Then
                        ' The StringBuilder indexer overwrites the final comma in place. When a
                        ' count is 0 its statement keeps no closing parenthesis, but the checks
                        ' below never execute it.
                        sbDesmarcar(sbDesmarcar.Length - 1) = ")"
                    End If
                    If cntD > 0 Then
                        sbMarcar(sbMarcar.Length - 1) = ")"
                    End If
                    Dim SqlDesmarcar As String = sbDesmarcar.ToString
                    Dim SqlMarcar As String = sbMarcar.ToString

                    ' The reset to '0' runs before the set to '1', each on its own connection and
                    ' with no shared transaction, so if the second statement fails the first stays
                    ' applied.
                    If cntM > 0 Then
                        Using con As New SQLite.SQLiteConnection(mStrSQLiteConnString)
                            Using cmd As New SQLite.SQLiteCommand(SqlDesmarcar, con)
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                            End Using
                        End Using
                    End If
                    If cntD > 0 Then
                        Using con As New SQLite.SQLiteConnection(mStrSQLiteConnString)
                            Using cmd As New SQLite.SQLiteCommand(SqlMarcar, con)
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                            End Using
                        End Using
                    End If
                    ' Reloading refreshes the rows and colours with the new statuses before the
                    ' log entries are written.
                    ReadOco()
                    If cntM > 0 Then
                        WriteActivityLog("Se marcaron " & cntM & " Ordenes.", 1, Nothing)
                    End If
                    If cntM > 0 Then
                        ' The fixed prefix up to and including '(' is 68 characters, so
                        ' Substring(67) starts at the opening parenthesis and the log shows the
                        ' key list, e.g. ('A1','B2').
                        WriteActivityLog("Ordenes  : " & SqlDesmarcar.Substring(67) & ".", 1, Nothing)
                    End If
                    If cntD > 0 Then
                        WriteActivityLog("Se desmarcaron " & cntD & " Ordenes.", 1, Nothing)
                    End If
                    If cntD > 0 Then
                        WriteActivityLog("Ordenes Z: " & SqlMarcar.Substring(67) & ".", 1, Nothing)
                    End If
                ElseIf bolRem Then
                    'Remisiones
                    Dim cntM As Integer = 0
                    Dim cntD As Integer = 0
                    ' Same steps as the order branch, for the remisiones table keyed by remision.
                    Dim filt0 As String = "UPDATE remisiones SET statusSent = '0' WHERE remision IN ("
                    Dim filt1 As String = "UPDATE remisiones SET statusSent = '1' WHERE remision IN ("
                    Dim sbMarcar As New StringBuilder
                    Dim sbDesmarcar As New StringBuilder
                    sbDesmarcar.Append(filt0)
                    sbMarcar.Append(filt1)

                    Dim oco As String
                    For Each dr As DataGridViewRow In DgvOco.SelectedRows
                        oco = dr.Cells("remision").Value.trim
                        If dr.Cells("statusSent").Value = 0 Then 'Desmarcar
                            sbMarcar.Append("'" & oco.Replace("'", "''") & "',")
                            cntD += 1
                        Else 'Marcar
                            sbDesmarcar.Append("'" & oco.Replace("'", "''") & "',")
                            cntM += 1
                        End If
                    Next
                    If cntM > 0 Then
                        sbDesmarcar(sbDesmarcar.Length - 1) = ")"
                    End If
                    If cntD > 0 Then
                        sbMarcar(sbMarcar.Length - 1) = ")"
                    End If
                    Dim SqlDesmarcar As String = sbDesmarcar.ToString
                    Dim SqlMarcar As String = sbMarcar.ToString

                    If cntM > 0 Then
                        Using con As New SQLite.SQLiteConnection(mStrSQLiteConnString)
                            Using cmd As New SQLite.SQLiteCommand(SqlDesmarcar, con)
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                            End Using
                        End Using
                    End If
                    If cntD > 0 Then
                        Using con As New SQLite.SQLiteConnection(mStrSQLiteConnString)
                            Using cmd As New SQLite.SQLiteCommand(SqlMarcar, con)
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                            End Using
                        End Using
                    End If
                    ReadRem()
                    If cntM > 0 Then
                        WriteActivityLog("Se marcaron " & cntM & " Remisiones.", 1, Nothing)
                    End If
                    If cntM > 0 Then
                        ' This prefix is 58 characters long, so Substring(57) again starts at its
                        ' '('.
                        WriteActivityLog("Remisiones  : " & SqlDesmarcar.Substring(57) & ".", 1, Nothing)
                    End If
                    If cntD > 0 Then
                        WriteActivityLog("Se desmarcaron " & cntD & " Remisiones.", 1, Nothing)
                    End If
                    If cntD > 0 Then
                        WriteActivityLog("Remisiones Z: " & SqlMarcar.Substring(57) & ".", 1, Nothing)
                    End If
                ElseIf bolEntSal Then
                    'Entradas/Salidas
                    Dim cntM As Integer = 0
                    Dim cntD As Integer = 0
                    ' Same steps again, for the entradassalidas table keyed by cve.
                    Dim filt0 As String = "UPDATE entradassalidas SET statusSent = '0' WHERE cve IN ("
                    Dim filt1 As String = "UPDATE entradassalidas SET statusSent = '1' WHERE cve IN ("
                    Dim sbMarcar As New StringBuilder
                    Dim sbDesmarcar As New StringBuilder
                    sbDesmarcar.Append(filt0)
                    sbMarcar.Append(filt1)

                    Dim oco As String
                    For Each dr As DataGridViewRow In DgvOco.SelectedRows
                        oco = dr.Cells("cve").Value.trim
                        If dr.Cells("statusSent").Value = 0 Then 'Desmarcar
                            sbMarcar.Append("'" & oco.Replace("'", "''") & "',")
                            cntD += 1
                        Else 'Marcar
                            sbDesmarcar.Append("'" & oco.Replace("'", "''") & "',")
                            cntM += 1
                        End If
                    Next
                    If cntM > 0 Then
                        sbDesmarcar(sbDesmarcar.Length - 1) = ")"
                    End If
                    If cntD > 0 Then
                        sbMarcar(sbMarcar.Length - 1) = ")"
                    End If
                    Dim SqlDesmarcar As String = sbDesmarcar.ToString
                    Dim SqlMarcar As String = sbMarcar.ToString

                    If cntM > 0 Then
                        Using con As New SQLite.SQLiteConnection(mStrSQLiteConnString)
                            Using cmd As New SQLite.SQLiteCommand(SqlDesmarcar, con)
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                            End Using
                        End Using
                    End If
                    If cntD > 0 Then
                        Using con As New SQLite.SQLiteConnection(mStrSQLiteConnString)
                            Using cmd As New SQLite.SQLiteCommand(SqlMarcar, con)
                                con.Open()
                                cmd.ExecuteNonQuery()
                                con.Close()
                            End Using
                        End Using
                    End If
                    ReadEnt()
                    If cntM > 0 Then
                        WriteActivityLog("Se marcaron " & cntM & " Entradas/Salidas.", 1, Nothing)
                    End If
                    If cntM > 0 Then
                        ' This prefix is also 58 characters, so Substring(57) starts at its '('.
                        WriteActivityLog("Entradas/Salidas  : " & SqlDesmarcar.Substring(57) & ".", 1, Nothing)
                    End If
                    If cntD > 0 Then
                        WriteActivityLog("Se desmarcaron " & cntD & " Entradas/Salidas.", 1, Nothing)
                    End If
                    If cntD > 0 Then
                        WriteActivityLog("Entradas/Salidas Z: " & SqlMarcar.Substring(57) & ".", 1, Nothing)
                    End If
                End If

            End If

        Catch ex As Exception
            WriteActivityLog("MarcarEnviados - " & ex.Message, 2, ex)
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sets read-only, full-row multi-select behaviour, then formats known columns matched by
    ''' lower-cased name, so columns absent from the bound list are simply skipped. Any exception is
    ''' swallowed, leaving the grid partly formatted.
    ''' </summary>
    Sub DgvFormat(ByVal dgv As DataGridView)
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
            ' Row template settings apply to rows created after this call, which the call made
            ' before binding covers.
            dgv.RowTemplate.Height = 20
            dgv.RowTemplate.Resizable = DataGridViewTriState.False
            dgv.RowsDefaultCellStyle.Font = New Font("Consolas", 8, FontStyle.Regular)

            dgv.RowHeadersDefaultCellStyle.Font = New Font("Consolas", 8, FontStyle.Regular)
            dgv.RowHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dgv.RowHeadersVisible = False
            dgv.RowHeadersWidth = "55"

            dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            dgv.ColumnHeadersVisible = True

            For Each col As DataGridViewColumn In dgv.Columns
                If col.Name.ToLower() = "ordendecompra" Then
                    col.Width = 79
                End If
                If col.Name.ToLower() = "ordendecompra" Then
                    col.HeaderText = "OrCompra"
                End If
                If col.Name.ToLower() = "fecha" Then
                    col.Width = 75
                End If
                If col.Name.ToLower() = "fecha" Then
                    col.ValueType = GetType(Date)
                End If
                If col.Name.ToLower() = "fecha" Then
                    col.DefaultCellStyle.Format = "yyyy/MM/dd"
                End If
                If col.Name.ToLower() = "fecha" Then
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If

                If col.Name.ToLower() = "subtotal" Then
                    col.Width = 82
                End If
                If col.Name.ToLower() = "subtotal" Then
                    col.ValueType = GetType(Decimal)
                End If
                If col.Name.ToLower() = "subtotal" Then
                    col.DefaultCellStyle.Format = "N2"
                End If
                If col.Name.ToLower() = "subtotal" Then
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If

                If col.Name.ToLower() = "total" Then
                    col.Width = 82
                End If
                If col.Name.ToLower() = "total" Then
                    col.ValueType = GetType(Decimal)
                End If
                If col.Name.ToLower() = "total" Then
                    col.DefaultCellStyle.Format = "N2"
                End If
                If col.Name.ToLower() = "total" Then
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                If col.Name.ToLower() = "itemscount" Then
                    col.Width = 30
                End If
                If col.Name.ToLower() = "itemscount" Then
                    col.HeaderText = "Ic"
                End If
                If col.Name.ToLower() = "itemscount" Then
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                If col.Name.ToLower() = "facturas" Then
                    col.Width = 146
                End If
                If col.Name.ToLower() = "status" Then
                    col.Width = 70
                End If

                If col.Name.ToLower() = "sucursal" Then
                    col.Width = 30
                End If
                If col.Name.ToLower() = "sucursal" Then
                    col.HeaderText = "suc"
                End If

                If col.Name.ToLower() = "datesent" Then
                    col.Width = 130
                End If
                If col.Name.ToLower() = "datesent" Then
                    col.HeaderText = "FechaEnvio"
                End If
                If col.Name.ToLower() = "datesent" Then
                    col.ValueType = GetType(Date)
                End If
                If col.Name.ToLower() = "datesent" Then
                    col.DefaultCellStyle.Format = "yyyy/MM/dd HH:mm:ss"
                End If
                If col.Name.ToLower() = "datesent" Then
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                If col.Name.ToLower() = "statussent" Then
                    col.Width = 20
                End If
                If col.Name.ToLower() = "statussent" Then
                    col.HeaderText = "S"
                End If

                If col.Name.ToLower() = "statussent" Then
                    col.ValueType = GetType(Integer)
                End If
                If col.Name.ToLower() = "statussent" Then
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If

                ' AutoResizeColumns sizes every column to its content, including those given fixed
                ' widths earlier in this loop; columns that come after opeoco_cve or remision in
                ' the loop keep the widths set here.
                If col.Name.ToLower() = "opeoco_cve" Or col.Name.ToLower() = "remision" Then
                    dgv.AutoResizeColumns()
                End If
            Next
            ' Selection is cleared on both sides of Refresh so the grid shows no selected row
            ' after rebinding.
            dgv.ClearSelection()
            dgv.Refresh()
            dgv.ClearSelection()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Paints every cell of each row by its statusSent value: 0 yellow, 1 white, 2 light salmon, 3
    ''' plum; any other value keeps the current colour. It needs a statusSent column, and ReadBDOpe
    ''' does not call it.
    ''' </summary>
    Sub DGVColors(ByVal dgv As DataGridView)
        For j As Integer = 0 To dgv.Rows.Count - 1
            ' The comparisons are late bound, so a 0 held as text or as a number both match.
            If dgv.Rows(j).Cells("statusSent").Value = 0 Then
                For i As Integer = 0 To dgv.Rows(j).Cells.Count - 1
                    dgv.Rows(j).Cells(i).Style.BackColor = Color.Yellow
                Next
            ElseIf dgv.Rows(j).Cells("statusSent").Value = 1 Then
                For i As Integer = 0 To dgv.Rows(j).Cells.Count - 1
                    dgv.Rows(j).Cells(i).Style.BackColor = Color.White
                Next
            ElseIf dgv.Rows(j).Cells("statusSent").Value = 2 Then
                For i As Integer = 0 To dgv.Rows(j).Cells.Count - 1
                    dgv.Rows(j).Cells(i).Style.BackColor = Color.LightSalmon
                Next
            ElseIf dgv.Rows(j).Cells("statusSent").Value = 3 Then
                For i As Integer = 0 To dgv.Rows(j).Cells.Count - 1
                    dgv.Rows(j).Cells(i).Style.BackColor = Color.Plum
                Next
            End If
        Next
        dgv.ClearSelection()
    End Sub

    ''' <summary>
    ''' Runs MarcarOrdenes on the selected rows; no rows are removed from the tables.
    ''' </summary>
    Private Sub BtnDel_Click(sender As Object, e As EventArgs) Handles BtnDel.Click
        MarcarOrdenes()
    End Sub

    Private Sub TxbOcoFilter_TextChanged(sender As Object, e As EventArgs) Handles TxbOcoFilter.TextChanged
        If bolOco Then
            ' The typed text matches anywhere in the order number. Quotes are doubled for the
            ' DataView expression and brackets escaped as [[] and []], while * and % act as
            ' wildcards. Colours are reapplied because changing the filter rebuilds the grid rows
            ' and drops their cell styles. This box filters only the sent purchase-order list.
            bsOco.Filter = "ordenDeCompra LIKE '%" & RegularExpressions.Regex.Replace(TxbOcoFilter.Text.Trim.Replace("'", "''"), "[\[\]]", "[$0]") & "%'"
            DGVColors(DgvOco)
        End If
    End Sub

    ''' <summary>
    ''' Loads the OpeOco list from SQL Server with the OpeAlm description and the OpePrv name and
    ''' RFC joined in. The LEFT JOINs keep orders that have no matching OpeAlm or OpePrv row, with
    ''' nulls in those columns, and the rows pass through Trim_Datatable before binding.
    ''' </summary>
    Sub ReadBDOpe()
        Dim dt As New DataTable
        DgvOco.DataSource = Nothing
        bsOco.Filter = Nothing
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
        Using con As New SqlClient.SqlConnection(mStrBDOpeConn)
            Using cmd As New SqlClient.SqlCommand(strSQLQuery, con)
                cmd.CommandType = CommandType.Text
                Using sda As New SqlClient.SqlDataAdapter(cmd)
                    sda.Fill(dt)
                End Using
            End Using
        End Using
        dt = Trim_Datatable(dt)
        ' Sort and source are cleared before the new table is assigned so the ordenDeCompra sort
        ' left by ReadOco is not applied to this table, which has no such column.
        bsOco.Sort = Nothing
        bsOco.DataSource = Nothing
        bsOco.DataSource = dt
        DgvOco.DataSource = Nothing
        bsOco.Filter = Nothing
        DgvFormat(DgvOco)
        DgvOco.DataSource = bsOco
        DgvFormat(DgvOco)
        ' bolOco False lets OcoFilter apply its RFC filter; DGVColors is not called, as this query
        ' returns no statusSent column.
        bolOco = False
        LblCount.Text = bsOco.Count

    End Sub

    ''' <summary>
    ''' Switches to the OpeOco view: clears every flag and disables BtnDel, since MarcarOrdenes does
    ''' nothing without a flag, then loads the rows and shows the RFC filter controls.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        bolRem = False
        bolOco = False
        bolEntSal = False
        BtnDel.Enabled = False
        DgvOco.DataSource = Nothing
        bsOco.Filter = Nothing
        LblOco.Text = ""
        ReadBDOpe()
        TxbRFCFilter.Visible = True
        ChkFilterRFCDesc.Visible = True
        ' Checking the box after the rows are bound raises CheckedChanged when it was unchecked,
        ' and that handler builds the exclusion filter over the new data. When it was already
        ' checked no event comes, so the filter that ReadBDOpe cleared is applied again here.
        If ChkFilterRFCDesc.Checked Then OcoFilter()
        ChkFilterRFCDesc.Checked = True
    End Sub

    Private Sub BtnInfo_Click(sender As Object, e As EventArgs) Handles BtnInfo.Click
        ShowOcoInfo()


    End Sub

    Sub ShowOcoInfo()
    End Sub

    ''' <summary>
    ''' Edits the comma-separated RFC exclusion list in FrmInput; the previous value is restored on
    ''' cancel and the INI file is written in either case. A new list reaches the grid only when
    ''' ChkFilterRFCDesc changes state, because filt is built in that handler.
    ''' </summary>
    Private Sub BtnDesc_Click(sender As Object, e As EventArgs) Handles BtnDesc.Click
        Dim rfcs As String = mStrRFCDescartar
        Dim frm As New FrmInput
        frm.ShowDialog()

        If mBolInputBoxCancel Then
            mStrRFCDescartar = rfcs
        Else
            mStrRFCDescartar = mstrInputBoxResponse
        End If

        SaveIniFile(mPathINIFile, True)

    End Sub

    ''' <summary>
    ''' Each keystroke reapplies the RFC filter together with the current exclusion suffix.
    ''' </summary>
    Private Sub TxbRFCFilter_TextChanged(sender As Object, e As EventArgs) Handles TxbRFCFilter.TextChanged
        OcoFilter()
    End Sub

    Private Sub ChkFilterRFCDesc_CheckedChanged(sender As Object, e As EventArgs) Handles ChkFilterRFCDesc.CheckedChanged
        If ChkFilterRFCDesc.Checked Then
            Dim rfcs As String = String.Empty
            Dim bolRFC As Boolean = False
            ' Entries are split on commas and trimmed, so "A, B" yields 'A' and 'B'.
            Dim arrRfcsDesc() As String = mStrRFCDescartar.Split(",")
            For Each rfc As String In arrRfcsDesc
                rfcs &= "'" & rfc.Trim.Replace("'", "''") & "',"
                bolRFC = True
            Next
            If bolRFC Then
                ' Substring removes the trailing comma; for entries A and B, filt becomes AND
                ' OpePrv_Rfc NOT IN ('A','B').
                rfcs = rfcs.Substring(0, rfcs.Length - 1)
                filt = " AND OpePrv_Rfc NOT IN (" & rfcs & ")"
            Else
                filt = String.Empty
            End If
        Else
            filt = String.Empty
        End If
        OcoFilter()
    End Sub

    ''' <summary>
    ''' Combines a contains-match on OpePrv_Rfc, quoted and bracket-escaped the same way as the
    ''' order filter, with the filt suffix. It does nothing while bolOco is True. Typing ABC with A
    ''' excluded gives OpePrv_Rfc LIKE '%ABC%' AND OpePrv_Rfc NOT IN ('A').
    ''' </summary>
    Sub OcoFilter()
        If bolOco = False Then
            bsOco.Filter = "OpePrv_Rfc LIKE '%" & RegularExpressions.Regex.Replace(TxbRFCFilter.Text.Trim.Replace("'", "''"), "[\[\]]", "[$0]") & "%'" & filt
            DgvOco.ClearSelection()
            DgvOco.Refresh()
            DgvOco.ClearSelection()
        End If
    End Sub

    ''' <summary>
    ''' Edits mStrRemisionesPrefijo in FrmInputRemPref with the same cancel-restore and INI save as
    ''' BtnDesc_Click.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim [rem] As String = mStrRemisionesPrefijo
        Dim frm As New FrmInputRemPref
        frm.ShowDialog()

        If mBolInputBoxCancel Then
            mStrRemisionesPrefijo = [rem]
        Else
            mStrRemisionesPrefijo = mstrInputBoxResponse
        End If


        SaveIniFile(mPathINIFile, True)
    End Sub

    ''' <summary>
    ''' Returns to the order list. The source is emptied before ReadOco rebinds it, so the OpeOco
    ''' table does not carry over, and unchecking the exclusion box raises CheckedChanged when it
    ''' was checked, which clears filt.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        bolRem = False
        bolOco = True
        bolEntSal = False
        bsOco.Sort = Nothing
        bsOco.DataSource = Nothing
        DgvOco.DataSource = Nothing
        bsOco.Filter = Nothing
        LblOco.Text = ""
        ReadOco()
        TxbRFCFilter.Visible = False
        ChkFilterRFCDesc.Visible = False
        ChkFilterRFCDesc.Checked = False
    End Sub

    ''' <summary>
    ''' Same switch as Button2_Click for the remisiones list, clearing bsRem before ReadRem binds
    ''' it.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        bolOco = False
        bolRem = True
        bolEntSal = False
        bsRem.Sort = Nothing
        bsRem.DataSource = Nothing
        DgvOco.DataSource = Nothing
        bsRem.Filter = Nothing
        LblOco.Text = ""
        ReadRem()
        TxbRFCFilter.Visible = False
        ChkFilterRFCDesc.Visible = False
        ChkFilterRFCDesc.Checked = False
    End Sub

    ''' <summary>
    ''' Same switch for entradas/salidas through ReadEnt. If ReadEnt fails, the grid stays unbound
    ''' while bolEntSal is already True.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        bolOco = False
        bolRem = False
        bolEntSal = True
        bsEnt.Sort = Nothing
        bsEnt.DataSource = Nothing
        DgvOco.DataSource = Nothing
        bsEnt.Filter = Nothing
        LblOco.Text = ""
        ReadEnt()
        TxbRFCFilter.Visible = False
        ChkFilterRFCDesc.Visible = False
        ChkFilterRFCDesc.Checked = False
    End Sub
End Class
