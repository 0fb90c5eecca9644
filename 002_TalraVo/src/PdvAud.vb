' Builds a daily sales audit as JSON from the point-of-sale tables: payment totals by kind,
' change, gross and discount amounts per product category, and card totals per terminal. Both
' public entry points set the binary path and call CreateAudIngResponse. That method reads
' configuration and has PdvDataTables load the requested day, from an archived backup attached as
' its own database or, for today, from the live database, then aggregates the rows with
' DataTable.Compute and Select. The loaded tables, their indexes and the shared lookup row are
' instance fields, so ReadTables must run before the aggregation or ReadBDPdvConf reads them.
' mBolClas picks whether the category prefix lists come from the INI file or from a digit vector
' in the parameter table.
Imports System.IO
Imports System.Net.Mail
Imports System.Threading
Imports System.Timers
Imports log4net
Imports Newtonsoft.Json
Imports MadMilkman.Ini
Public Class PdvAud
    ''' <summary>
    ''' Each table is cleared and refilled by ReadTables. PdvPag rows are summed by PdvPag_Plu
    ''' prefix, and PdvCdx rows by PdvCdx_Plu prefix and by PdvCdx_Ptr, which is matched against the
    ''' first column of PdvCta rows.
    ''' </summary>
    Dim dtPdvCta As New DataTable
    Dim dtPdvCdx As New DataTable
    Dim dtPdvPag As New DataTable
    Dim dtPdvPlu As New DataTable
    Dim dtPdvEmp As New DataTable
    Dim dtPdvPos As New DataTable
    Dim dtPdvPrm As New DataTable
    ''' <summary>
    ''' Row lookups by the value in each table's column 0, rebuilt by BuildIndex after every load;
    ''' within this class only idxRepPrm is read, and only with the key "0001".
    ''' </summary>
    Dim idxRepPlu As Dictionary(Of String, DataRow)
    Dim idxRepEmp As Dictionary(Of String, DataRow)
    Dim idxRepPos As Dictionary(Of String, DataRow)
    Dim idxRepCta As Dictionary(Of String, DataRow)
    Dim idxRepCdx As Dictionary(Of String, DataRow)
    Dim idxRepPag As Dictionary(Of String, DataRow)
    Dim idxRepPrm As Dictionary(Of String, DataRow)
    ''' <summary>
    ''' Index over the 943-prefixed PdvPag rows keyed by their column 1, matched against the first
    ''' column of each PdvCta row.
    ''' </summary>
    Dim idxDesc As Dictionary(Of String, DataRow)
    ''' <summary>
    ''' Shared output slot for TryGetValue on the indexes above; it holds whatever the most recent
    ''' lookup returned.
    ''' </summary>
    Dim rwPlu As DataRow = Nothing
    ''' <summary>
    ''' With bolApi the binary path is the current directory, otherwise the web application's bin
    ''' folder, with a fixed folder when no HTTP context is available. The JSON is returned even
    ''' when the audit failed and then carries the failing status and message.
    ''' </summary>
    Public Function GenerateAuditoria(fecha As String, bolApi As Boolean) As Object
        If bolApi Then
            mPathMVCFiles = CurDir() & "\"
        Else
            Try
                mPathMVCFiles = System.Web.HttpContext.Current.Request.PhysicalApplicationPath.ToString & "\bin\"
            Catch ex As Exception
                mPathMVCFiles = "C:\inetpub\wwwroot\app\bin\"
            End Try
        End If
        Return JsonConvert.SerializeObject(CreateAudIngResponse(fecha), Formatting.Indented).ToString()
    End Function

    ''' <summary>
    ''' Always uses the request's bin path, logs the session, address, user, uri and method after
    ''' the audit is built, whatever its status, and returns the same indented JSON as
    ''' GenerateAuditoria.
    ''' </summary>
    Public Function GetAuditoriaIngresos(fecha As String, strguid As String, strip As String, uri As String, userid As String, username As String, method As String) As Object
        Try
            mPathMVCFiles = System.Web.HttpContext.Current.Request.PhysicalApplicationPath.ToString & "\bin\"
        Catch ex As Exception
            mPathMVCFiles = "C:\inetpub\wwwroot\app\bin\"
        End Try
        Dim ar As PdvOrders_Structures.auditoriaInternal = CreateAudIngResponse(fecha)
        userid = userid.Trim
        WriteActivityLog("SessionID: " & strguid & " -- " & strip & " -- User: " & username & " -- Uri: " & uri & " -- Method: " & method & " -- Auditoria Venta " & fecha & ".", 1, Nothing)
        Return JsonConvert.SerializeObject(ar, Formatting.Indented).ToString()
    End Function

    ''' <summary>
    ''' Works in three stages: configuration, table loading and aggregation. A failed INI read
    ''' returns 503 and a failed load returns 500, both with mDllMsg and no data. After that, an
    ''' exception gives 500 with the exception text, while most single sums fall back to 0 on their
    ''' own.
    ''' </summary>
    Private Function CreateAudIngResponse(fecha As String) As PdvOrders_Structures.auditoriaInternal
        Dim rValue As New PdvOrders_Structures.auditoriaInternal
        '
        Dim auditoria As New PdvOrders_Structures.auditoria
        Dim dataAud As New PdvOrders_Structures.dataAud
        '
        Dim dcmAlimentos As Decimal = 0
        Dim dcmBebidas As Decimal = 0
        Dim dcmOtros As Decimal = 0
        Dim dcmAlimentosDesc As Decimal = 0
        Dim dcmBebidasDesc As Decimal = 0
        Dim dcmOtrosDesc As Decimal = 0
        '
        If Not ReadIniFile(mPathINIFile, False) Then
            WriteActivityLog("Reading ReadIniFile", 2, Nothing)
            mDllStatus = "503"
            auditoria.status = mDllStatus
            rValue.audResponse = auditoria
            rValue.status = mDllStatus
            rValue.msg = mDllMsg
            Return rValue
        End If
        '
        If Not PdvDataTables(fecha) Then
            ' The log line carries the status and message PdvDataTables left behind, because it is
            ' written before the status is forced to 500.
            WriteActivityLog(mDllStatus & " - " & mDllMsg, 2, Nothing)
            mDllStatus = "500"
            auditoria.status = mDllStatus
            rValue.audResponse = auditoria
            rValue.status = mDllStatus
            rValue.msg = mDllMsg
            Return rValue
        End If
        '
        Dim intColumn As Integer
        Try
            ' The parameter row is read only while mStrEstablecimiento is empty; once it is set,
            ' later calls keep that value even for a different day's tables. Without row "0001"
            ' fixed values are used.
            If mStrEstablecimiento = "" Then
                If idxRepPrm.TryGetValue("0001", rwPlu) Then
                    intColumn = dtPdvPrm.Columns("PdvPrm_Suc").Ordinal
                    mStrEstablecimiento = rwPlu(intColumn).ToString
                    intColumn = dtPdvPrm.Columns("PdvPrm_VecSup").Ordinal
                    mStrVecSup = rwPlu(intColumn).ToString
                Else
                    mStrEstablecimiento = "000"
                    mStrVecSup = "11100044"
                End If
            End If
            ' Both readers rebuild dictClasificacion, which every category sum below depends on,
            ' and both install the same default groups when they fail.
            If mBolClas Then
                ReadIniFileConf()
            Else
                ReadBDPdvConf()
            End If
            '
            dataAud.establecimiento = mStrEstablecimiento
            ' Date and time are when the report is built, not the sale date passed in fecha.
            dataAud.fecha = DateTime.Now.ToString("yyyy-MM-dd")
            dataAud.hora = DateTime.Now.ToString("HH:mm:ss")
            Dim dcmTotal As Decimal = 0
            Dim objTotal As Object = Nothing
            Dim sqlFilter As String = String.Empty
            '
            sqlFilter = "PdvPag_Plu LIKE '91%'"
            Try
                objTotal = dtPdvPag.Compute("sum(PdvPag_Imp)", sqlFilter)
                If IsDBNull(objTotal) Then
                    dcmTotal = 0
                Else
                    dcmTotal = CDec(objTotal)
                End If
            Catch ex As Exception
                dcmTotal = 0
            End Try
            Dim dcmEfectivo As Decimal = dcmTotal
            '
            sqlFilter = "PdvPag_Plu LIKE '92%'"
            Try
                objTotal = dtPdvPag.Compute("sum(PdvPag_Imp)", sqlFilter)
                If IsDBNull(objTotal) Then
                    dcmTotal = 0
                Else
                    dcmTotal = CDec(objTotal)
                End If
            Catch ex As Exception
                dcmTotal = 0
            End Try
            Dim dcmTarjeta As Decimal = dcmTotal
            '
            sqlFilter = "PdvPag_Plu LIKE '93%'"
            Try
                objTotal = dtPdvPag.Compute("sum(PdvPag_Imp)", sqlFilter)
                If IsDBNull(objTotal) Then
                    dcmTotal = 0
                Else
                    dcmTotal = CDec(objTotal)
                End If
            Catch ex As Exception
                dcmTotal = 0
            End Try
            Dim dcmCxc As Decimal = dcmTotal
            '
            sqlFilter = "PdvPag_Plu LIKE '943%'"
            Try
                objTotal = dtPdvPag.Compute("sum(PdvPag_Imp)", sqlFilter)
                If IsDBNull(objTotal) Then
                    dcmTotal = 0
                Else
                    dcmTotal = CDec(objTotal)
                End If
            Catch ex As Exception
                dcmTotal = 0
            End Try
            '
            Try
                ' Sum of PdvCta_Cam over every account row with no filter, reported as cambio.
                objTotal = dtPdvCta.Compute("sum(PdvCta_Cam)", "")
                If IsDBNull(objTotal) Then
                    dcmTotal = 0
                Else
                    dcmTotal = CDec(objTotal)
                End If
            Catch ex As Exception
                dcmTotal = 0
            End Try
            Dim dcmCambio As Decimal = dcmTotal
            '
            Dim dtTarjetas As New DataTable
            Dim rwResult() As DataRow
            '
            Try
                dtTarjetas = New DataTable
                ' The 943 rows are copied only when some exist, because CopyToDataTable throws on
                ' an empty row set.
                rwResult = dtPdvPag.Select("PdvPag_Plu LIKE '943%'", "PdvPag_Ptr")
                If rwResult.Count > 0 Then
                    dtTarjetas = rwResult.CopyToDataTable
                    idxDesc = BuildIndex(dtTarjetas, 1)
                End If
                ' Each account whose first column matches a 943 payment gets its share applied to
                ' its lines per category. The catch at the end is empty, so an error anywhere in
                ' this loop ends it and keeps whatever amounts were already added.
                For Each rdx As Object In dtPdvCta.Rows
                    If Not idxDesc Is Nothing Then
                        If idxDesc.TryGetValue(rdx(0), rwPlu) Then
                            Dim dcmPdvCta_Sub_Iva As New Decimal
                            Dim dcmPdvCdx_Sub_Iva As New Decimal
                            Dim decFactoriva As New Decimal
                            '
                            dcmPdvCta_Sub_Iva = rwPlu("PdvPag_Imp")
                            dcmPdvCdx_Sub_Iva = rdx("PdvCta_Sub") + rdx("PdvCta_Iva")
                            ' The discount share is the 943 payment divided by the account's Sub
                            ' plus Iva. For example, a 50 payment on an account of 200 gives 0.25,
                            ' and each category's lines on that account add 0.25 of their amount.
                            ' An account with a zero Sub plus Iva keeps a share of 0.
                            If dcmPdvCdx_Sub_Iva <> 0 Then decFactoriva = dcmPdvCta_Sub_Iva / dcmPdvCdx_Sub_Iva
                            '
                            For Each item In dictClasificacion
                                ' The comma list becomes OR-joined LIKE terms. For "4,5" the loop
                                ' builds two terms each ending in " OR ". Remove then drops the
                                ' final "OR ", and the wrap gives " AND (  PdvCdx_Plu Like '4%' OR
                                ' PdvCdx_Plu Like '5%'  )".
                                sqlFilter = String.Empty
                                Dim productos() As String = item.Value.Split(",")
                                For Each thisId In productos
                                    sqlFilter &= " PdvCdx_Plu Like '" & thisId & "%' OR "
                                Next
                                If sqlFilter.Length > 0 Then
                                    sqlFilter = sqlFilter.Remove(sqlFilter.Length - 3, 3)
                                    sqlFilter = " AND ( " & sqlFilter & " )"
                                End If
                                ' Only lines with PdvCdx_StaAbi 1 and PdvCdx_Fwd 0 whose
                                ' PdvCdx_Ptr equals this account's first column are counted.
                                sqlFilter = "PdvCdx_StaAbi LIKE '1' AND PdvCdx_Fwd Like '0' AND PdvCdx_Ptr = '" & rdx(0) & "' " & sqlFilter
                                '
                                Try
                                    ' Sub and Iva are summed separately and added, the same basis
                                    ' as the share's denominator, so a share of 1 applies the
                                    ' whole category amount.
                                    objTotal = dtPdvCdx.Compute("sum(PdvCdx_Sub)", sqlFilter)
                                    If IsDBNull(objTotal) Then
                                        dcmTotal = 0
                                    Else
                                        dcmTotal = CDec(objTotal)
                                    End If
                                Catch ex As Exception
                                    dcmTotal = CDec(0)
                                End Try
                                Try
                                    objTotal = dtPdvCdx.Compute("sum(PdvCdx_Iva)", sqlFilter)
                                    If IsDBNull(objTotal) Then
                                        dcmTotal += CDec(0)
                                    Else
                                        dcmTotal += objTotal
                                    End If
                                Catch ex As Exception
                                    dcmTotal = CDec(0)
                                End Try
                                '
                                If item.Key.ToLower() = "alimentos" Then
                                    dcmAlimentosDesc += dcmTotal * decFactoriva
                                ElseIf item.Key.ToLower() = "bebidas" Then
                                    dcmBebidasDesc += dcmTotal * decFactoriva
                                ElseIf item.Key.ToLower() = "otros" Then
                                    dcmOtrosDesc += dcmTotal * decFactoriva
                                End If
                            Next
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            '
            For Each item In dictClasificacion
                sqlFilter = String.Empty
                Dim productos() As String = item.Value.Split(",")
                For Each thisId In productos
                    sqlFilter &= " PdvCdx_Plu Like '" & thisId & "%' OR "
                Next
                If sqlFilter.Length > 0 Then
                    sqlFilter = sqlFilter.Remove(sqlFilter.Length - 3, 3)
                    sqlFilter = " AND ( " & sqlFilter & " )"
                End If
                sqlFilter = "PdvCdx_StaAbi LIKE '1' AND PdvCdx_Fwd Like '0' " & sqlFilter
                Try
                    objTotal = dtPdvCdx.Compute("sum(PdvCdx_Sub)", sqlFilter)
                    If IsDBNull(objTotal) Then
                        dcmTotal = 0
                    Else
                        dcmTotal = CDec(objTotal)
                    End If
                Catch ex As Exception
                End Try
                Try
                    objTotal = dtPdvCdx.Compute("sum(PdvCdx_Iva)", sqlFilter)
                    If IsDBNull(objTotal) Then
                        dcmTotal += CDec(0)
                    Else
                        dcmTotal += objTotal
                    End If
                Catch ex As Exception
                End Try
                '
                If item.Key.ToLower() = "alimentos" Then
                    dcmAlimentos = dcmTotal
                ElseIf item.Key.ToLower() = "bebidas" Then
                    dcmBebidas = dcmTotal
                ElseIf item.Key.ToLower() = "otros" Then
                    dcmOtros = dcmTotal
                End If
            Next
            '
            dtTarjetas = New DataTable
            rwResult = dtPdvPag.Select("PdvPag_Plu LIKE '92%'", "PdvPag_Ptr")
            If rwResult.Count > 0 Then
                dtTarjetas = rwResult.CopyToDataTable
            End If
            '
            dictTContenido = New SortedDictionary(Of String, Decimal)
            '
            For Each kvItem As KeyValuePair(Of String, String) In dictTarjetas
                Dim sValue As String = kvItem.Value
                Dim sMarca As String = kvItem.Key
                Dim dcmTContenido As Decimal = 0
                sqlFilter = Nothing
                Dim lstIds() As String = sValue.Split(",")
                For Each thisId In lstIds
                    sqlFilter &= " PdvPag_Plu Like '" & thisId & "%' OR "
                Next
                If sqlFilter.Length > 0 Then
                    sqlFilter = sqlFilter.Remove(sqlFilter.Length - 3, 3)
                End If
                '
                Dim dtTarjdesc As New DataTable
                ' When nothing matches, dtTarjdesc stays an empty table and the brand adds
                ' nothing.
                rwResult = dtPdvPag.Select(sqlFilter, "PdvPag_Ptr")
                If rwResult.Count > 0 Then
                    dtTarjdesc = rwResult.CopyToDataTable
                End If
                For Each rdx As DataRow In dtTarjdesc.Rows
                    ' The terminal is the part of PdvPag_NomC between the first and second
                    ' underscore, passed through CInt. "_07" gives "7", a name with no underscore
                    ' gives "0", and a non-numeric part is logged and also gives "0".
                    Dim sFrmPag As String = rdx("PdvPag_NomC")
                    Dim stTerm As String = "0"
                    Try
                        If sFrmPag.Contains("_") Then
                            stTerm = CInt(sFrmPag.Split("_")(1))
                        Else
                            stTerm = "0"
                        End If
                    Catch ex As Exception
                        WriteActivityLog("stTerm=Cint() - " & ex.Message, 2, ex)
                        stTerm = "0"
                    End Try
                    dcmTContenido = 0
                    ' AMEX amounts are keyed as brand then terminal, as "AMEX7". Any other brand
                    ' uses "T", the terminal, then the brand, so brand X on terminal 7 is "T7X".
                    ' Rows with the same key add up across all of that brand's prefixes.
                    If sMarca.ToUpper = "AMEX" Then
                        If dictTContenido.ContainsKey(sMarca.ToUpper & stTerm.ToUpper) Then
                            dcmTContenido = dictTContenido(sMarca.ToUpper & stTerm.ToUpper)
                        End If
                        dcmTContenido += rdx("PdvPag_Imp")
                        dictTContenido(sMarca.ToUpper & stTerm.ToUpper) = dcmTContenido
                    Else
                        If dictTContenido.ContainsKey("T" & stTerm.ToUpper & sMarca.ToUpper) Then
                            dcmTContenido = dictTContenido("T" & stTerm.ToUpper & sMarca.ToUpper)
                        End If
                        dcmTContenido += rdx("PdvPag_Imp")
                        dictTContenido("T" & stTerm.ToUpper & sMarca.ToUpper) = dcmTContenido
                    End If
                Next
            Next
            '
            Dim dtCont As New DataTable
            Try
                Dim dtRow As DataRow = dtCont.NewRow
                For Each kvItem As KeyValuePair(Of String, Decimal) In dictTContenido
                    Try
                        dtCont.Columns.Add(kvItem.Key, GetType(String))
                        dtRow(kvItem.Key) = kvItem.Value
                    Catch ex As Exception
                        WriteActivityLog("dtCont.Columns.Add() - " & ex.Message, 2, ex)
                    End Try
                Next
                ' With no card payments the table has no columns and one empty row.
                dtCont.Rows.Add(dtRow)
            Catch ex As Exception
                WriteActivityLog("dtCont.NewRow - " & ex.Message, 2, ex)
            End Try
            '        
            dataAud.efectivo = dcmEfectivo
            dataAud.tarjeta = dcmTarjeta
            dataAud.cxc = dcmCxc
            dataAud.cambio = dcmCambio
            dataAud.alimentos = dcmAlimentos
            dataAud.bebidas = dcmBebidas
            dataAud.otros = dcmOtros
            dataAud.tarjeta_contenido = dtCont
            dataAud.alimentos_descuentos = dcmAlimentosDesc
            dataAud.bebidas_descuentos = dcmBebidasDesc
            dataAud.otros_descuentos = dcmOtrosDesc
            auditoria.data = dataAud
            '
            auditoria.status = "200"
            '
            rValue.audResponse = auditoria
            rValue.msg = "Ok"
            rValue.status = auditoria.status
            '
            Try
                ' A copy of the whole response replaces Response.json under mPathAppDocs. A write
                ' failure is only logged and does not change the returned status.
                Dim strJson As String = JsonConvert.SerializeObject(rValue, Formatting.Indented).ToString
                Dim file As New System.IO.StreamWriter(mPathAppDocs & "\Response.json", False)
                file.WriteLine(strJson)
                file.Close()
            Catch ex As Exception
                WriteActivityLog("Write Response.json - " & ex.Message, 2, ex)
            End Try
        Catch ex As Exception
            ' audResponse is assigned only on the success path, so this 500 response carries just
            ' the status and the exception message.
            WriteActivityLog("Try - " & ex.Message, 2, ex)
            rValue.msg = ex.Message
            rValue.status = "500"
        End Try

        Return rValue
        '
    End Function
    '
    Public Function PdvDataTables(fecha As String) As Boolean
        '
        Try
            '
            Dim strBDPdvAuditoria As String = String.Empty
            Dim strFileNom As String = String.Empty
            '
            If fecha = "today" Then
                ' "today" is turned into the yyyyMMdd form that the names and DateSerial below
                ' rely on.
                fecha = Date.Now.ToString("yyyyMMdd")
            End If
            strBDPdvAuditoria = "BDPdv" & fecha & "_Aud"
            strFileNom = "BK" & fecha & ".zip"
            Dim fchVta As New DateTime
            Dim fchDSerial As New DateTime
            DateTime.TryParse(fecha, fchVta)
            ' Year, month and day come from character positions 0-3, 4-5 and 6-7. A shorter or
            ' non-numeric value throws, and the catch reports "Error en BDPdv" with status 500.
            fchDSerial = DateSerial(CInt(fecha.Substring(0, 4)), CInt(fecha.Substring(4, 2)), CInt(fecha.Substring(6, 2)))
            ' Backups sit in one folder per four-digit year and are named BK<fecha>.zip.
            Dim strFileBak As String = "C:\SierraBDBak\Pdv\" & fchDSerial.Year.ToString.PadLeft(4, "0") & "\" & strFileNom
            Dim strBDPdvConn As String = "Server=" & mStrPdvSvrSQL & ";uid=" & mStrSQLUser & ";pwd=" & mStrSQLPassword & ";database=BDPdv;Connection Timeout=10"
            '
            '
            PdvDataTables = False
            '
            If IO.File.Exists(strFileBak) Then
                '
                Directory.CreateDirectory(mPathAppDocs & "tmpBD\")
                ' SQLCmdDrop, Extract7z and SQLCmdAttach run in that order, each only when the one
                ' before returned True. The archive goes into tmpBD under the database name, and
                ' reading then switches from BDPdv to BDPdv<fecha>_Aud. A failed step leaves the
                ' result False without setting mDllMsg here.
                If SQLCmdDrop(strBDPdvAuditoria) Then
                    If Extract7z(strFileBak, mPathAppDocs & "tmpBD\" & strBDPdvAuditoria, "") Then
                        If SQLCmdAttach(strBDPdvAuditoria) Then
                            strBDPdvConn = "Server=" & mStrPdvSvrSQL & ";uid=" & mStrSQLUser & ";pwd=" & mStrSQLPassword & ";database=" & strBDPdvAuditoria & ";Connection Timeout=10"
                            PdvDataTables = ReadTables(strBDPdvConn)
                        End If
                    End If
                End If
                '
            ElseIf fchDSerial = Date.Today Then
                '
                PdvDataTables = ReadTables(strBDPdvConn)
                '
            Else
                '
                mDllMsg = "Venta no encontrada."
                '
            End If
            '
        Catch ex As Exception
            '
            WriteActivityLog("DataTables: " & ex.Message, 2, ex)
            mDllMsg = "Error en BDPdv"
            mDllStatus = "500"
            PdvDataTables = False
            '
        End Try
        '
    End Function

    ''' <summary>
    ''' Reads all rows of seven tables, each through its own connection, trims each with
    ''' Trim_Datatable and indexes it by column 0. The first failure stops the remaining tables and
    ''' returns False, with the tables already read refilled.
    ''' </summary>
    Public Function ReadTables(StrBDPdvConn As String) As Boolean
        '
        ReadTables = False
        '
        Dim strSQLQuery As String = "SELECT * FROM PdvPlu"
        Try
            ' Fill adds to the rows already held, so the rows of an earlier call are dropped first.
            For Each dt As DataTable In {dtPdvPlu, dtPdvEmp, dtPdvCta, dtPdvCdx, dtPdvPag, dtPdvPos, dtPdvPrm}
                dt.Clear()
            Next
            '
            Using mySqlConn As New Data.SqlClient.SqlConnection(StrBDPdvConn)
                '
                Using mySqlCmd As New Data.SqlClient.SqlCommand(strSQLQuery, mySqlConn)
                    '
                    mySqlCmd.CommandType = CommandType.Text
                    Using myDataAdapter As New SqlClient.SqlDataAdapter(mySqlCmd)
                        '
                        myDataAdapter.Fill(dtPdvPlu)
                    End Using
                End Using
            End Using
            ' Trim_Datatable's result replaces the field, and the index is built on that returned
            ' table, which is also the one the next call clears.
            dtPdvPlu = Trim_Datatable(dtPdvPlu)
            idxRepPlu = BuildIndex(dtPdvPlu, 0)
            '
            strSQLQuery = "SELECT * FROM PdvEmp"
            Using mySqlConn As New Data.SqlClient.SqlConnection(StrBDPdvConn)
                '
                Using mySqlCmd As New Data.SqlClient.SqlCommand(strSQLQuery, mySqlConn)
                    '
                    mySqlCmd.CommandType = CommandType.Text
                    Using myDataAdapter As New SqlClient.SqlDataAdapter(mySqlCmd)
                        '
                        myDataAdapter.Fill(dtPdvEmp)
                    End Using
                End Using
            End Using
            dtPdvEmp = Trim_Datatable(dtPdvEmp)
            idxRepEmp = BuildIndex(dtPdvEmp, 0)
            '
            strSQLQuery = "SELECT * FROM PdvCta"
            Using mySqlConn As New Data.SqlClient.SqlConnection(StrBDPdvConn)
                '
                Using mySqlCmd As New Data.SqlClient.SqlCommand(strSQLQuery, mySqlConn)
                    '
                    mySqlCmd.CommandType = CommandType.Text
                    Using myDataAdapter As New SqlClient.SqlDataAdapter(mySqlCmd)
                        '
                        myDataAdapter.Fill(dtPdvCta)
                    End Using
                End Using
            End Using
            dtPdvCta = Trim_Datatable(dtPdvCta)
            idxRepCta = BuildIndex(dtPdvCta, 0)
            '
            strSQLQuery = "SELECT * FROM PdvCdx"
            Using mySqlConn As New Data.SqlClient.SqlConnection(StrBDPdvConn)
                '
                Using mySqlCmd As New Data.SqlClient.SqlCommand(strSQLQuery, mySqlConn)
                    '
                    mySqlCmd.CommandType = CommandType.Text
                    Using myDataAdapter As New SqlClient.SqlDataAdapter(mySqlCmd)
                        '
                        myDataAdapter.Fill(dtPdvCdx)
                    End Using
                End Using
            End Using
            dtPdvCdx = Trim_Datatable(dtPdvCdx)
            idxRepCdx = BuildIndex(dtPdvCdx, 0)
            '
            strSQLQuery = "SELECT * FROM PdvPag"
            Using mySqlConn As New Data.SqlClient.SqlConnection(StrBDPdvConn)
                '
                Using mySqlCmd As New Data.SqlClient.SqlCommand(strSQLQuery, mySqlConn)
                    '
                    mySqlCmd.CommandType = CommandType.Text
                    Using myDataAdapter As New SqlClient.SqlDataAdapter(mySqlCmd)
                        '
                        myDataAdapter.Fill(dtPdvPag)
                    End Using
                End Using
            End Using
            dtPdvPag = Trim_Datatable(dtPdvPag)
            idxRepPag = BuildIndex(dtPdvPag, 0)
            '
            strSQLQuery = "SELECT * FROM PdvPos"
            Using mySqlConn As New Data.SqlClient.SqlConnection(StrBDPdvConn)
                '
                Using mySqlCmd As New Data.SqlClient.SqlCommand(strSQLQuery, mySqlConn)
                    '
                    mySqlCmd.CommandType = CommandType.Text
                    Using myDataAdapter As New SqlClient.SqlDataAdapter(mySqlCmd)
                        '
                        myDataAdapter.Fill(dtPdvPos)
                    End Using
                End Using
            End Using
            dtPdvPos = Trim_Datatable(dtPdvPos)
            idxRepPos = BuildIndex(dtPdvPos, 0)
            '
            strSQLQuery = "SELECT * FROM PdvPrm"
            Using mySqlConn As New Data.SqlClient.SqlConnection(StrBDPdvConn)
                '
                Using mySqlCmd As New Data.SqlClient.SqlCommand(strSQLQuery, mySqlConn)
                    '
                    mySqlCmd.CommandType = CommandType.Text
                    Using myDataAdapter As New SqlClient.SqlDataAdapter(mySqlCmd)
                        '
                        myDataAdapter.Fill(dtPdvPrm)
                    End Using
                End Using
            End Using
            dtPdvPrm = Trim_Datatable(dtPdvPrm)
            idxRepPrm = BuildIndex(dtPdvPrm, 0)
            ReadTables = True
            '
        Catch ex As Exception
            '
            ReadTables = False
            WriteActivityLog("ReadTables - " & ex.Message, 2, ex)
            '
        End Try
        '
    End Function
    '
    Public Function ReadIniFileConf() As Boolean
        '
        ReadIniFileConf = False
        '
        dictClasificacion = New Dictionary(Of String, String)
        Try
            'Lista de clasificaciones
            If IO.File.Exists(mPathINIFile) Then
                Dim iniOpt = New IniOptions()
                Dim iniFile = New IniFile(iniOpt)
                Using s = IO.File.OpenRead(mPathINIFile)
                    iniFile.Load(s)
                End Using
                ' If several sections match, their keys merge and a repeated key keeps the last
                ' value.
                For Each sect In iniFile.Sections
                    If sect.Name.ToLower = "clasificacion" Then
                        For Each key In sect.Keys
                            dictClasificacion(key.Name) = key.Value
                        Next
                    End If
                Next
            End If
            '
            ReadIniFileConf = True
            '
        Catch ex As Exception
            '
            ReadIniFileConf = False
            '
            dictClasificacion("alimentos") = "4,5,6"
            dictClasificacion("bebidas") = "1,2,3"
            dictClasificacion("otros") = "7,8"
            '
        End Try
        '
    End Function
    '
    Public Function ReadBDPdvConf() As Boolean
        '
        ReadBDPdvConf = False
        '
        dictClasificacion = New Dictionary(Of String, String)
        Try
            '
            Dim intColumn As Integer
            '
            If idxRepPrm.TryGetValue("0001", rwPlu) Then
                intColumn = dtPdvPrm.Columns("PdvPrm_VecSup").Ordinal
                mStrVecSup = rwPlu(intColumn).ToString
            Else
                mStrVecSup = "11100044"
            End If
            '
            Dim strAlimentos As String = New Char() {}
            Dim strBebidas As String = New Char() {}
            Dim strOtros As String = New Char() {}
            Dim strVecChar As String = ""
            '
            For i As Integer = 0 To 7
                strVecChar = mStrVecSup.Substring(i, 1)
                Dim iStr As String = i + 1
                Select Case strVecChar
                    Case = "0"
                        strAlimentos += iStr & ","
                    Case = "1"
                        strBebidas += iStr & ","
                    Case Else
                        strOtros += iStr & ","
                End Select
            Next
            ' Remove drops the trailing comma. A category with no positions is still empty, so
            ' Remove gets -1 and throws, and all three categories then take the defaults.
            dictClasificacion("alimentos") = strAlimentos.Remove(strAlimentos.Length - 1, 1)
            dictClasificacion("bebidas") = strBebidas.Remove(strBebidas.Length - 1, 1)
            dictClasificacion("otros") = strOtros.Remove(strOtros.Length - 1, 1)
            '
            ReadBDPdvConf = True
            '
        Catch ex As Exception
            '
            ReadBDPdvConf = False
            '
            dictClasificacion("alimentos") = "4,5,6"
            dictClasificacion("bebidas") = "1,2,3"
            dictClasificacion("otros") = "7,8"
            '
        End Try
        '
    End Function
End Class
