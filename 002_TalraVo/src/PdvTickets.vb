' Builds the list of closed-sale tickets for one point-of-sale day and returns it as JSON. A
' public entry point calls CreateTickets, which reads the INI settings and then asks PdvDataTables
' for the day's data. PdvDataTables either reads the live BDPdv database or restores the day's zip
' backup as an attached audit database. ReadTables then loads seven tables into the instance
' fields and their dictionary indexes. CreateTickets walks the sales rows, joins their payments
' and builds a barcode for each ticket. Calls on one instance share these tables, and each load
' clears and refills them.
Imports log4net
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Newtonsoft.Json
Imports System.Math
Imports System.Web
Imports TalraVo.NuevoAdminPublicos
Imports TalraVo.PdvOrders_Structures
Imports Newtonsoft

Public Class PdvTickets
    ''' <summary>
    ''' Whole copies of the point-of-sale tables, filled by ReadTables or PdvDataTables2;
    ''' CreateTickets reads whatever the latest load left here.
    ''' </summary>
    Dim dtPdvCta As New DataTable
    Dim dtPdvCdx As New DataTable
    Dim dtPdvPag As New DataTable
    Dim dtPdvPlu As New DataTable
    Dim dtPdvEmp As New DataTable
    Dim dtPdvPos As New DataTable
    Dim dtPdvPrm As New DataTable

    ''' <summary>
    ''' BuildIndex rebuilds each dictionary from column 0 of its table on every load; in this file
    ''' only idxRepPrm is read, to find partner "0001".
    ''' </summary>
    Dim idxRepPlu As Dictionary(Of String, DataRow)
    Dim idxRepEmp As Dictionary(Of String, DataRow)
    Dim idxRepPos As Dictionary(Of String, DataRow)
    Dim idxRepCta As Dictionary(Of String, DataRow) 'Almacena los precios modificados (cortesias/descuentos)
    Dim idxRepCdx As Dictionary(Of String, DataRow)
    Dim idxRepPag As Dictionary(Of String, DataRow)

    Dim idxRepPrm As Dictionary(Of String, DataRow)

    ''' <summary>
    ''' Scratch row filled by idxRepPrm.TryGetValue; as a field it keeps the last row found between
    ''' calls.
    ''' </summary>
    Dim rwPlu As DataRow = Nothing

    ''' <summary>
    ''' Builds tickets for fecha ("today" for the live database, otherwise a yyyyMMdd day restored
    ''' from backup) and returns them as indented JSON; failures reported by CreateTickets come back
    ''' in the same JSON with success False.
    ''' </summary>
    Public Function GenerateTickets(Optional fecha As String = "today") As String
        Dim objTicketsInternal As New TicketsInternal
        objTicketsInternal = CreateTickets(fecha)
        Dim jsonobj As String = JsonConvert.SerializeObject(objTicketsInternal, Formatting.Indented).ToString
        Return jsonobj
    End Function

    ''' <summary>
    ''' Builds the tickets from the live "today" data, then writes a level-1 activity entry with
    ''' session, address, user, uri and method before serializing the result.
    ''' </summary>
    Public Function GetTickets(ByVal strdate As String, ByVal strguid As String, ByVal strip As String, ByVal uri As String, ByVal userid As String, ByVal username As String, ByVal method As String) As Object

        Dim objTicketsInternal As New TicketsInternal
        Dim strfecha As String = "today"

        objTicketsInternal = CreateTickets(strfecha)
        userid = userid.Trim
        WriteActivityLog("SessionID: " & strguid & " -- " & strip & " -- User: " & username &
                   " -- Uri: " & uri & " -- Method: " & method & " -- Tickets.", 1, Nothing)

        Dim jsonobj As String = JsonConvert.SerializeObject(objTicketsInternal, Formatting.Indented).ToString
        Return jsonobj
    End Function


    ''' <summary>
    ''' Returns status 5000 when the INI file cannot be read, 500 when the tables cannot be loaded,
    ''' 401 when building throws, and 200 with the ticket list otherwise; the two load failures
    ''' carry mDllMsg as their message.
    ''' </summary>
    Private Function CreateTickets(Optional fecha As String = "today") As TicketsInternal
        Dim objTicketsInternal As New TicketsInternal
        ' The INI read comes before any table load; on failure, whatever message is in mDllMsg is
        ' returned with status 5000.
        If Not ReadIniFile(mPathINIFile, False) Then
            WriteActivityLog("Reading ReadIniFile", 2, Nothing)
            mDllStatus = "5000"
            objTicketsInternal.status = mDllStatus
            objTicketsInternal.msg = mDllMsg
            objTicketsInternal.success = False
            Return objTicketsInternal
        End If

        If PdvDataTables(fecha) = False Then
            ' The log records the status and message that PdvDataTables left, before the status is
            ' forced to "500".
            WriteActivityLog(mDllStatus & " - " & mDllMsg, 2, Nothing)
            mDllStatus = "500"
            objTicketsInternal.status = mDllStatus
            objTicketsInternal.msg = mDllMsg
            objTicketsInternal.success = False
            Return objTicketsInternal
        Else
            Try
                'Variables de la Venta, del Partner 0001.
                Dim strIDTIPO As String = "000"
                Dim dtmVenta As Date
                Dim strFecha As String
                Dim intOrdinal As Integer
                Dim DateHrCanFil As DateTime
                Dim strLocalizacion As String

                ' Partner row "0001" in PdvPrm supplies the sale date and the branch code used in
                ' barcodes; without that row the date falls back to now and the branch stays
                ' "000".
                If idxRepPrm.TryGetValue("0001", rwPlu) Then
                    intOrdinal = dtPdvPrm.Columns("PdvPrm_FecVta").Ordinal
                    dtmVenta = rwPlu(intOrdinal)
                    intOrdinal = dtPdvPrm.Columns("PdvPrm_Suc").Ordinal
                    strIDTIPO = rwPlu.Item(intOrdinal)
                Else
                    dtmVenta = Date.Now
                End If

                strFecha = dtmVenta.ToString("yyyy-MM-dd")

                Dim objTictes As New List(Of ticket)

                Dim objTicketsResponse As New tickets

                objTicketsResponse.sucursal = mStrEstablecimiento
                objTicketsResponse.fecha = strFecha

                Dim drCross As Object
                ' Sorting by folio and copying through ToTable replaces the field table, so
                ' tickets come out in folio order, and the sorted copy stays in the field until
                ' the next load.
                dtPdvCta.DefaultView.Sort = "PdvCta_Fol" 'Registro de Ventas
                dtPdvCta = dtPdvCta.DefaultView.ToTable

                ' Only rows with PdvCta_StaAbi = "1" and a non-zero folio become tickets; all
                ' other rows are skipped.
                For Each drCross In dtPdvCta.Rows
                    Dim dtlinpagpeer As New DataTable
                    dtlinpagpeer.Columns.Add("metodo", GetType(String))
                    dtlinpagpeer.Columns.Add("monto", GetType(Decimal))
                    dtlinpagpeer.Columns.Add("propina", GetType(Decimal))

                    ' VB locals declared without an initializer in a loop body keep their value
                    ' across iterations, but each TryParse below overwrites them and leaves 0 when
                    ' parsing fails.
                    Dim decQta As Decimal
                    Dim decPrecio As Decimal
                    Dim decPropina As Decimal
                    Dim decIva As Decimal
                    Dim decTotal As Decimal
                    Dim strBarCode As String

                    Dim intPedido As Integer

                    If drCross("PdvCta_StaAbi") = "1" AndAlso drCross("PdvCta_Fol") <> 0 Then
                        Integer.TryParse(drCross("PdvCta_Fol"), intPedido)
                        Decimal.TryParse(drCross("PdvCta_Cam"), decQta)
                        Decimal.TryParse(drCross("PdvCta_Sub"), decPrecio)
                        Decimal.TryParse(drCross("PdvCta_Iva"), decIva)
                        Decimal.TryParse(drCross("PdvCta_Pro"), decPropina)
                        ' The total is subtotal plus IVA, so the tip is reported apart and not
                        ' added; change is made positive. Example: Sub 100, Iva 16, Cam -20 gives
                        ' total 116 and cambio 20.
                        decTotal = decPrecio + decIva
                        decQta = Abs(decQta)

                        strLocalizacion = drCross("PdvCta_Loc")

                        Dim rowsPag() As DataRow
                        ' A payment belongs to the ticket when PdvPag_Ptr equals the ticket's
                        ' first column; single quotes are doubled for DataTable filter syntax.
                        ' Ascending date order makes the loop below end on the latest payment.
                        rowsPag = dtPdvPag.Select("PdvPag_Ptr = '" & drCross(0).ToString.Replace("'", "''") & "'", "PdvPag_Fec ASC")

                        Dim dtTcksPag As New DataTable
                        If rowsPag.Count > 0 Then
                            dtTcksPag = rowsPag.CopyToDataTable
                        End If
                        ' DateHrCanFil is declared outside the sales loop, so a ticket with no
                        ' payment rows keeps the previous ticket's date (Date.MinValue for the
                        ' first). A failed parse on the last row sets Date.MinValue.
                        For Each dr In dtTcksPag.Rows
                            Date.TryParse(dr("PdvPag_Fec"), DateHrCanFil)
                        Next
                        Dim strEstablecimiento As New String("")
                        Dim strPedido As New String("")
                        Dim strFecha1 As New String("")

                        ' Branch padded to 3 digits, folio to 6 and the date as MMddyy give 15
                        ' characters. Example: branch "7" and folio 1234 give "007" & "001234" &
                        ' six date digits. PadLeft never truncates, so a longer folio lengthens
                        ' the code. The empty Catch leaves any failed part empty.
                        Try
                            strEstablecimiento = strIDTIPO.ToString.PadLeft(3, "0")
                            strPedido = intPedido.ToString.PadLeft(6, "0")
                            strFecha1 = DateHrCanFil.ToString("MMddyy").Trim
                        Catch ex As Exception

                        End Try

                        strBarCode = strEstablecimiento & strPedido & strFecha1
                        ' The check value is computed over the 12 digits of folio and date only;
                        ' the branch prefix is not part of it.
                        strBarCode &= ChecksumEAN13(strPedido & strFecha1)


                        Dim objTicket As New ticket
                        objTicket.cambio = decQta
                        ' CInt throws on a non-numeric location. The outer Catch then discards
                        ' every ticket built so far.
                        objTicket.localizacion = CInt(strLocalizacion)
                        objTicket.numero = intPedido
                        objTicket.propina = decPropina
                        objTicket.total = decTotal
                        objTicket.barcode = strBarCode

                        Dim rowsPag1() As DataRow
                        ' Same payment rows as above, now ordered by amount; each becomes a row of
                        ' metodo (PdvPag_Plu), monto and propina (PdvPag_Pro).
                        rowsPag1 = dtPdvPag.Select("PdvPag_Ptr = '" & drCross(0).ToString.Replace("'", "''") & "'", "PdvPag_Imp")

                        Dim dtTcksPag1 As New DataTable
                        If rowsPag1.Count > 0 Then
                            dtTcksPag1 = rowsPag1.CopyToDataTable
                        End If

                        Dim drpag As Object
                        For Each drpag In dtTcksPag1.Rows
                            Dim strPlu As String = drpag("PdvPag_Plu")
                            Dim decMonto As Decimal
                            Decimal.TryParse(drpag("PdvPag_Imp"), decMonto)
                            Dim decProVuelto As Decimal
                            Decimal.TryParse(drpag("PdvPag_Pro"), decProVuelto)

                            dtlinpagpeer.Rows.Add(strPlu, decMonto, decProVuelto)
                        Next

                        ' The largest payment comes first. forma_pago holds a DataTable, which
                        ' Json.NET writes as an array of row objects.
                        dtlinpagpeer.DefaultView.Sort = "monto DESC"
                        dtlinpagpeer = dtlinpagpeer.DefaultView.ToTable
                        objTicket.forma_pago = dtlinpagpeer

                        objTictes.Add(objTicket)
                    End If
                Next

                objTicketsResponse.ticket = objTictes
                objTicketsInternal.status = "200"
                objTicketsInternal.success = True
                objTicketsInternal.ticketsResponse = objTicketsResponse

            Catch ex As Exception
                ' Any exception inside the loop drops the whole response: ticketsResponse is
                ' Nothing and status is "401", with the exception text in msg.
                WriteActivityLog("Error Generando Tickets -- " & ex.Message, 2, ex)
                objTicketsInternal.msg = "Error Generando Tickets -- " & ex.Message
                objTicketsInternal.ticketsResponse = Nothing
                objTicketsInternal.status = "401"
                objTicketsInternal.success = False
            End Try
            Return objTicketsInternal
        End If
    End Function

    ''' <summary>
    ''' "today" reads the live BDPdv database. Any other fecha must be yyyyMMdd, and that day's
    ''' archive is restored as a separate database and read. The method returns False when the day
    ''' cannot be found or restored.
    ''' </summary>
    Public Function PdvDataTables(fecha As String) As Boolean
        Try
            Dim strBDPdvAuditoria As String
            Dim bkFileName As String
            Dim zipFileName As String
            Dim dtmZipBk As Date
            Dim strBDPdvConn As String

            If fecha = "today" Then
                strBDPdvConn = "Server=" & mStrPdvSvrSQL & ";uid=" & mStrSQLUser & ";pwd=" & mStrSQLPassword & ";database=BDPdv;Connection Timeout=10"
                Return ReadTables(strBDPdvConn)
            End If

            ' For a fecha in yyyyMMdd form, the database is named "BDPdv" & fecha & "_Aud", and
            ' the archive is "BK" & fecha & ".zip" in a folder named by the first four digits.
            strBDPdvAuditoria = "BDPdv" & fecha & "_Aud"
            bkFileName = "BK" & fecha & ".zip"
            Date.TryParse(fecha, dtmZipBk)
            ' DateSerial on the substrings overrides the TryParse result. A fecha shorter than 8
            ' characters or with non-digits throws here and lands in the Catch, which sets "Error
            ' en BDPdv" and status 500.
            dtmZipBk = DateSerial(CInt(fecha.Substring(0, 4)), CInt(fecha.Substring(4, 2)), CInt(fecha.Substring(6, 2)))
            zipFileName = "C:\SierraBDBak\Pdv\" & dtmZipBk.Year.ToString.PadLeft(4, "0") & "\" & "BK" & fecha & ".zip"
            strBDPdvConn = "Server=" & mStrPdvSvrSQL & ";uid=" & mStrSQLUser & ";pwd=" & mStrSQLPassword & ";database=BDPdv;Connection Timeout=10"

            If File.Exists(zipFileName) = True Then
                Directory.CreateDirectory(mPathAppDocs & "tmpBD\")
                ' Steps run in order: drop any attached copy of the audit database, extract the
                ' archive into tmpBD, then attach it. A step returning False falls through to
                ' Return False without a message being set here.
                If SQLCmdDrop(strBDPdvAuditoria) = True Then
                    If Extract7z(zipFileName, mPathAppDocs & "tmpBD\" & strBDPdvAuditoria, "") = True Then
                        If SQLCmdAttach(strBDPdvAuditoria) = True Then
                            strBDPdvConn = "Server=" & mStrPdvSvrSQL & ";uid=" & mStrSQLUser & ";pwd=" & mStrSQLPassword & ";database=" & strBDPdvAuditoria & ";Connection Timeout=10"
                            Return ReadTables(strBDPdvConn)
                        End If
                    End If
                End If
            ElseIf dtmZipBk = Date.Today Then
                strBDPdvConn = "Server=" & mStrPdvSvrSQL & ";uid=" & mStrSQLUser & ";pwd=" & mStrSQLPassword & ";database=BDPdv;Connection Timeout=10"
                Return ReadTables(strBDPdvConn)
            Else
                mDllMsg = "Venta no encontrada."
            End If
            Return False
        Catch ex As Exception
            WriteActivityLog("DataTables: " & ex.Message, 2, ex)
            mDllMsg = "Error en BDPdv"
            mDllStatus = "500"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each table is read with SELECT * over its own connection; SqlDataAdapter.Fill opens and
    ''' closes a closed connection itself. On any exception this logs and returns False without
    ''' setting mDllMsg. Tables loaded before the failure keep their new rows, and later ones stay
    ''' empty after the clear.
    ''' </summary>
    Public Function ReadTables(StrBDPdvConn As String) As Boolean
        Dim strQuery As String
        Try
            ' Fill adds to the rows already held, so the rows of an earlier call are dropped first.
            For Each dt As DataTable In {dtPdvPlu, dtPdvEmp, dtPdvCta, dtPdvCdx, dtPdvPag, dtPdvPos, dtPdvPrm}
                dt.Clear()
            Next

            strQuery = "SELECT * FROM PdvPlu"
            Using conexion As New SqlConnection(StrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvPlu)
                    End Using
                End Using
            End Using
            ' Trim_Datatable's result replaces the field before BuildIndex indexes it on column 0;
            ' every table below follows the same two steps.
            dtPdvPlu = Trim_Datatable(dtPdvPlu)
            idxRepPlu = BuildIndex(dtPdvPlu, 0)

            strQuery = "SELECT * FROM PdvEmp"
            Using conexion As New SqlConnection(StrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvEmp)
                    End Using
                End Using
            End Using
            dtPdvEmp = Trim_Datatable(dtPdvEmp)
            idxRepEmp = BuildIndex(dtPdvEmp, 0)

            strQuery = "SELECT * FROM PdvCta"
            Using conexion As New SqlConnection(StrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvCta)
                    End Using
                End Using
            End Using
            ' No order is requested for PdvCta here; CreateTickets sorts it by PdvCta_Fol itself.
            dtPdvCta = Trim_Datatable(dtPdvCta)
            idxRepCta = BuildIndex(dtPdvCta, 0)

            strQuery = "SELECT * FROM PdvCdx"
            Using conexion As New SqlConnection(StrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvCdx)
                    End Using
                End Using
            End Using
            dtPdvCdx = Trim_Datatable(dtPdvCdx)
            idxRepCdx = BuildIndex(dtPdvCdx, 0)

            strQuery = "SELECT * FROM PdvPag"
            Using conexion As New SqlConnection(StrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvPag)
                    End Using
                End Using
            End Using
            dtPdvPag = Trim_Datatable(dtPdvPag)
            idxRepPag = BuildIndex(dtPdvPag, 0)

            strQuery = "SELECT * FROM PdvPos"
            Using conexion As New SqlConnection(StrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvPos)
                    End Using
                End Using
            End Using
            dtPdvPos = Trim_Datatable(dtPdvPos)
            idxRepPos = BuildIndex(dtPdvPos, 0)

            strQuery = "SELECT * FROM PdvPrm"
            Using conexion As New SqlConnection(StrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvPrm)
                    End Using
                End Using
            End Using
            dtPdvPrm = Trim_Datatable(dtPdvPrm)
            idxRepPrm = BuildIndex(dtPdvPrm, 0)

            Return True 'hay ventas
        Catch ex As Exception
            WriteActivityLog("ReadTables - " & ex.Message, 2, ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the same seven tables as ReadTables, but through mStrBDPdvConn and with ORDER BY on
    ''' PdvCta, PdvCdx and PdvPag. On failure it also sets mDllMsg to "Error en BDPdv" and status to
    ''' 500.
    ''' </summary>
    Public Function PdvDataTables2() As Boolean
        Try
            Dim strQuery As String
            ' Fill adds to the rows already held, so the rows of an earlier call are dropped first.
            For Each dt As DataTable In {dtPdvPlu, dtPdvEmp, dtPdvCta, dtPdvCdx, dtPdvPag, dtPdvPos, dtPdvPrm}
                dt.Clear()
            Next

            strQuery = "SELECT * FROM PdvPlu"
            Using conexion As New SqlConnection(mStrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvPlu)
                    End Using
                End Using
            End Using
            dtPdvPlu = Trim_Datatable(dtPdvPlu)
            idxRepPlu = BuildIndex(dtPdvPlu, 0)

            strQuery = "SELECT * FROM PdvEmp"
            Using conexion As New SqlConnection(mStrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvEmp)
                    End Using
                End Using
            End Using
            dtPdvEmp = Trim_Datatable(dtPdvEmp)
            idxRepEmp = BuildIndex(dtPdvEmp, 0)

            ' CreateTickets re-sorts PdvCta by folio and selects payments with its own sort, so
            ' these ORDER BY clauses only set the order in which rows are first loaded.
            strQuery = "SELECT * FROM PdvCta ORDER BY PdvCta_Con"
            Using conexion As New SqlConnection(mStrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvCta)
                    End Using
                End Using
            End Using
            dtPdvCta = Trim_Datatable(dtPdvCta)
            idxRepCta = BuildIndex(dtPdvCta, 0)

            strQuery = "SELECT * FROM PdvCdx  ORDER BY PdvCdx_Cve"
            Using conexion As New SqlConnection(mStrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvCdx)
                    End Using
                End Using
            End Using
            dtPdvCdx = Trim_Datatable(dtPdvCdx)
            idxRepCdx = BuildIndex(dtPdvCdx, 0)

            strQuery = "SELECT * FROM PdvPag ORDER BY PdvPag_Con"
            Using conexion As New SqlConnection(mStrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvPag)
                    End Using
                End Using
            End Using
            dtPdvPag = Trim_Datatable(dtPdvPag)
            idxRepPag = BuildIndex(dtPdvPag, 0)

            strQuery = "SELECT * FROM PdvPos"
            Using conexion As New SqlConnection(mStrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvPos)
                    End Using
                End Using
            End Using
            dtPdvPos = Trim_Datatable(dtPdvPos)
            idxRepPos = BuildIndex(dtPdvPos, 0)

            strQuery = "SELECT * FROM PdvPrm"
            Using conexion As New SqlConnection(mStrBDPdvConn)
                Using cmd As New SqlCommand(strQuery, conexion)
                    cmd.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dtPdvPrm)
                    End Using
                End Using
            End Using
            dtPdvPrm = Trim_Datatable(dtPdvPrm)
            idxRepPrm = BuildIndex(dtPdvPrm, 0)

            Return True 'hay ventas

        Catch ex As Exception
            WriteActivityLog("DataTables: " & ex.Message, 2, ex)
            mDllMsg = "Error en BDPdv"
            mDllStatus = "500"
            Return False
        End Try
    End Function

End Class
