Imports System.Data.SqlClient
Imports System.Web
Imports Newtonsoft.Json


Public Class OpeCompras

    ''' <summary>
    ''' Set by CreateCompras to MAX(OpeDoc_Con) of the documents just read and copied into
    ''' lastRun.lastCon. It keeps its previous value when a run finds no documents.
    ''' </summary>
    Private intOpeLast As Integer = 0
    ''' <summary>
    ''' Number of document rows read in the last CreateCompras run. ReadBDOpe groups by OpeDoc_Con,
    ''' so this counts documents, not movement lines.
    ''' </summary>
    Private intOpeCount As Integer = 0

    ''' <summary>
    ''' Times the SQL Server reads in ReadBDOpeOrdenesCompra. Its elapsed milliseconds go into
    ''' column t1 of the Stats table.
    ''' </summary>
    Private stw As Stopwatch
    ''' <summary>
    ''' Times the comparison with recorded orders and remisiones in ReadBDOpeOrdenesCompra. Its
    ''' elapsed milliseconds go into column t2 of the Stats table.
    ''' </summary>
    Private stw2 As Stopwatch

    ''' <summary>
    ''' Funcion centralizadora, lee la fecha del ultimo registro obtenido y su conteo, lee la base de datos, crea el objeto facturaDetalle
    ''' Y llena los struct
    ''' </summary>
    ''' <param name="fecha"></param>
    ''' <returns></returns>
    Public Function GenerateCompras(Optional fecha As String = "today") As String

        Dim robj As String

        ' Unlike the other Generate methods, this one does not set mIp, mStrGUID or the other
        ' caller fields, so they keep whatever values they already hold while CreateCompras runs.
        Dim internalObj As ComprasInternal = CreateCompras(fecha)

        'Armamos el response para serializar y enviar a cadena

        robj = JsonConvert.SerializeObject(internalObj, Formatting.Indented).ToString()

        Return robj

    End Function

    ''' <summary>
    ''' Catalogs take no date. The caller details are stored in shared fields rather than passed to
    ''' CreateCatalogos.
    ''' </summary>
    Public Function GenerateCatalogos(stguid As String, stip As String, uri As String, userid As String, username As String, method As String) As String

        ' These assignments come before the Create call so the shared fields hold this request's
        ' values for the whole call.
        mIp = stip
        mStrGUID = stguid
        mStrUri = uri
        mMethod = method
        mUsername = username
        mUserId = userid

        Dim robj As String

        Dim internalObj As CatalogosInternal = CreateCatalogos()

        'Armamos el response para serializar y enviar a cadena

        robj = JsonConvert.SerializeObject(internalObj, Formatting.Indented).ToString()

        Return robj

    End Function

    ''' <summary>
    ''' fecha is passed through CreateOrdenesCompra to ReadBDOpeOrdenesCompra. Which orders are
    ''' returned is decided there by the comparison with recorded orders.
    ''' </summary>
    Public Function GenerateOrdenesCompra(fecha As String, stguid As String, stip As String, uri As String, userid As String, username As String, method As String) As String

        mIp = stip
        mStrGUID = stguid
        mStrUri = uri
        mMethod = method
        mUsername = username
        mUserId = userid

        Dim robj As String

        Dim internalObj As ordenesDeCompraInternal = CreateOrdenesCompra(fecha)

        'Armamos el response para serializar y enviar a cadena
        robj = JsonConvert.SerializeObject(internalObj, Formatting.Indented).ToString()
        Return robj

    End Function

    ''' <summary>
    ''' Same sequence as GenerateOrdenesCompra: store the caller fields, build the internal object,
    ''' then serialize it with indentation.
    ''' </summary>
    Public Function GenerateEntradasSalidas(fecha As String, stguid As String, stip As String, uri As String, userid As String, username As String, method As String) As String

        mIp = stip
        mStrGUID = stguid
        mStrUri = uri
        mMethod = method
        mUsername = username
        mUserId = userid

        Dim robj As String

        Dim internalObj As entradassalidasInternal = CreateEntradasSalidas(fecha)

        'Armamos el response para serializar y enviar a cadena
        robj = JsonConvert.SerializeObject(internalObj, Formatting.Indented).ToString()
        Return robj

    End Function

    ''' <summary>
    ''' lee la base de datos, crea el objeto facturaDetalle
    ''' Y llena los struct
    ''' </summary>
    ''' <param name="fecha"></param>
    ''' <returns></returns>
    Private Function CreateCompras(Optional fecha As String = "today") As ComprasInternal

        ' Holds success, status, msg, lastRun, the summary list and the full compras object. Its
        ' fields stay at their defaults until the end of the Try or an early return.
        Dim internalObj As New ComprasInternal

        ' Reports the position reached by this run. ReadBDOpe reads documents whose OpeDoc_Con is
        ' greater than the lastCon returned by ReadLastRun.
        Dim robjLastRun As New lastRun_Data

        Dim lRows() As DataRow

        Dim compra As New compras

        Dim listJsonFacturas As New List(Of facturaData)
        ' Invoice totals are accumulated per document and reset at the top of each document loop.
        Dim compraStotal, compraIva, compraTotal As Decimal
        compraStotal = 0
        compraIva = 0
        compraTotal = 0

        ' Each row of this one-column table holds a whole factura object, line items included, and
        ' the table goes into compra.facturas. listJsonFacturas keeps only the header summary.
        Dim dtFacturas As New DataTable
        dtFacturas.Columns.Add("factura", GetType(factura))

        'Leemos ini file
        If Not ReadIniFile(mPathINIFile, False) Then
            WriteActivityLog("Reading ReadIniFile", 2, Nothing)
            mDllStatus = "5000"
            internalObj.status = mDllStatus
            internalObj.msg = mDllMsg
            internalObj.success = False
            Return internalObj
        End If


        'Comienza a leer la base de datos
        Try

            'Busca Documentos de Compras posteriores al ultimo registro leido
            Dim dsContent As DataSet = ReadBDOpe(fecha)
            ' Defaults used when no documents are found: lastCon and lastCount stay 0. lastDate is
            ' always the current local time, with no time zone.
            robjLastRun.lastCon = 0
            robjLastRun.lastCount = 0
            robjLastRun.lastDate = Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")

            ' compra.sucursal is set even when no documents come back.
            compra.sucursal = mStrEstablecimiento

            ' ReadBDOpe adds its tables only when the query returns rows. An empty read still ends
            ' with status 200, an empty facturas list and lastCon 0.
            If dsContent.Tables.Count > 0 Then

                ' These are shared fields, not locals, so other code sees this run's tables.
                dtOpeDoc = dsContent.Tables("OpeDoc")
                dtOpeMov = dsContent.Tables("OpeMov")

                ' Compute returns an Object that is converted to Integer here. Example: documents
                ' with OpeDoc_Con 101, 102 and 105 give intOpeLast = 105 and intOpeCount = 3.
                intOpeLast = dtOpeDoc.Compute("MAX(OpeDoc_Con)", "")
                intOpeCount = dtOpeDoc.Compute("Count(OpeDoc_Con)", "")

                robjLastRun.lastCon = intOpeLast
                robjLastRun.lastCount = intOpeCount

                listJsonFacturas.Clear()

                ' One factura per document row. dtOpeDoc has one row per OpeDoc_Con, taken from
                ' the first movement row of each group.
                For Each rwDoc As DataRow In dtOpeDoc.Rows

                    ' Reset so one invoice's totals do not carry into the next.
                    compraStotal = 0
                    compraTotal = 0
                    compraIva = 0

                    'Iniciamos el la factura root
                    Try

                        ' Created fresh for each document, so the lists of different invoices are
                        ' never shared.
                        Dim listJsonContenido As New List(Of contenido)
                        listJsonContenido.Clear()

                        ' OpeDoc_Fec already arrives as yyyy-MM-dd text, because the query
                        ' converts it with style 23. serie is always empty here.
                        Dim rootFact As New factura() With {
                                .fecha = rwDoc("OpeDoc_Fec"),
                                .folio = rwDoc("OpeDoc_Fac"),
                                .proveedor = rwDoc("OpeDoc_Nom"),
                                .uuid = rwDoc("OpeDoc_Uuid"),
                                .serie = ""
                            }


                        ' dtOpeMov is the full join result, so each of its rows carries
                        ' OpeDoc_Con. Each document in dtOpeDoc was grouped from these rows, so at
                        ' least one row matches.
                        lRows = dtOpeMov.Select("OpeDoc_Con = '" & rwDoc("OpeDoc_Con") & "'", "")

                        ' Placeholder schema copy, replaced with the selected rows below.
                        Dim dtTemp As DataTable = dtOpeMov.Clone


                        ' With no matching lines the invoice keeps zero totals and an empty
                        ' contenido list.
                        If lRows.Count > 0 Then

                            Dim cnt As New contenido

                            'Fill the temp datatable
                            dtTemp = lRows.CopyToDataTable.Copy

                            ' Rows come from the copied table. Row is late-bound Object, so the
                            ' arithmetic below uses VB's runtime conversions.
                            For Each Row In dtTemp.Rows
                                ' A failing line is logged and left out, so the invoice totals
                                ' then cover only the lines that converted.
                                Try
                                    ' precio is the line subtotal and monto adds IVA. Example:
                                    ' OpeMov_Uni 12.50, OpeMov_Can 4 and OpeMov_Iva 8 give precio
                                    ' 50, iva 8 and monto 58.
                                    Dim cnt2 As New contenido With {
                                        .cantidad = Row.Item("OpeMov_Can"),
                                        .producto = Row.Item("OpeMov_Txt"),
                                        .precio = Row.Item("OpeMov_Uni") * Row.Item("OpeMov_Can"),
                                        .iva = Row.Item("OpeMov_Iva"),
                                        .monto = Row.Item("OpeMov_Uni") * Row.Item("OpeMov_Can") + Row.Item("OpeMov_Iva")
                                        }
                                    ' The line is assigned and summed only after the whole
                                    ' initializer succeeds, so a failed line adds nothing to the
                                    ' totals.
                                    cnt = cnt2
                                    ' Example: lines with monto 58 and 29 give an invoice total of
                                    ' 87. The header's OpeDoc_SubTot and OpeDoc_Iva are not used
                                    ' for these totals.
                                    compraStotal += cnt.precio
                                    compraIva += cnt.iva
                                    compraTotal += cnt.monto
                                    listJsonContenido.Add(cnt)
                                Catch ex As Exception
                                    WriteActivityLog("Error contenido: - " & ex.Message, 2, ex)
                                End Try

                            Next

                        End If


                        ' The invoice totals come only from the summed line values.
                        rootFact.subtotal = compraStotal
                        rootFact.iva = compraIva
                        rootFact.total = compraTotal

                        ' contenido is set only on the full factura; facturaData below carries the
                        ' totals without lines.
                        rootFact.contenido = listJsonContenido

                        ' The summary drops proveedor, uuid and the line items.
                        Dim datosFact As New facturaData() With {
                                .fecha = rootFact.fecha,
                                .folio = rootFact.folio,
                                .iva = rootFact.iva,
                                .subtotal = rootFact.subtotal,
                                .total = rootFact.total
                            }

                        listJsonFacturas.Add(datosFact)

                        ' Adds a row whose single column value is the factura object itself.
                        dtFacturas.Rows.Add(rootFact)

                    Catch ex As Exception
                        WriteActivityLog("Error factura: - " & ex.Message, 2, ex)
                    End Try

                Next

                ' Only reached when tables were read. Otherwise compra.facturas is left
                ' unassigned.
                compra.facturas = dtFacturas

            End If

            'Asignamos el objeto json compras al struct de respueta

            internalObj.facturas = listJsonFacturas
            ' Returns the position reached. CreateCompras itself does not write it back.
            internalObj.lastRun = robjLastRun
            internalObj.comprasResponse = compra
            internalObj.success = True
            internalObj.status = "200"
            internalObj.msg = "Ok"

        Catch ex As Exception
            ' Any exception outside the per-document and per-line handlers ends the run with
            ' status 500 and the exception message.
            internalObj.msg = ex.Message
            internalObj.success = False
            internalObj.status = "500"
            WriteActivityLog("Error: - 500 - " & ex.Message, 2, ex)
        End Try

        Return internalObj

    End Function

    ''' <summary>
    ''' Builds the five catalog lists for a single response. Catalogs are read in full each time,
    ''' with no date or last-run filter.
    ''' </summary>
    Private Function CreateCatalogos() As CatalogosInternal

        ' Status 5000, 404, 200 or 500 is set on this object, depending on where the call ends.
        Dim internalObj As New CatalogosInternal

        Dim jsonCatalog As New catalogosContent
        Dim catalogo As New catalogos

        'Leemos ini file
        If Not ReadIniFile(mPathINIFile, True) Then
            WriteActivityLog("Reading ReadIniFile", 2, Nothing)
            mDllStatus = "5000"
            internalObj.status = mDllStatus
            internalObj.msg = mDllMsg
            internalObj.success = False
            Return internalObj
        End If


        'Comienza a leer la base de datos
        Try
            ' Stays 404 when no DataSet, or one without tables after a failed read, comes back.
            internalObj.msg = "No Information"
            internalObj.success = False
            internalObj.status = "404"

            ' ReadBDOpeCatalogs adds all five tables only after every query and the selection
            ' mapping have finished, so either all five are present or none.
            Dim dsCatalogs As DataSet = ReadBDOpeCatalogs()

            If Not IsNothing(dsCatalogs) AndAlso dsCatalogs.Tables.Count > 0 Then
                ' Each table is turned into typed objects by serializing it to JSON and
                ' deserializing it. Newtonsoft writes a DataTable as an array of objects keyed by
                ' column name, which bind to the properties of insumos, grupos and the others. For
                ' insumos, the seleccion column already holds List(Of selecciones).
                catalogo.insumos = JsonConvert.DeserializeObject(Of List(Of insumos))(JsonConvert.SerializeObject(dsCatalogs.Tables("insumos")).ToString)
                catalogo.grupos = JsonConvert.DeserializeObject(Of List(Of grupos))(JsonConvert.SerializeObject(dsCatalogs.Tables("grupos")).ToString)
                catalogo.selecciones = JsonConvert.DeserializeObject(Of List(Of selecciones))(JsonConvert.SerializeObject(dsCatalogs.Tables("selecciones")).ToString)
                catalogo.clasificacion = JsonConvert.DeserializeObject(Of List(Of clasificacion))(JsonConvert.SerializeObject(dsCatalogs.Tables("clasificacion")).ToString)
                catalogo.almacenes = JsonConvert.DeserializeObject(Of List(Of almacenes))(JsonConvert.SerializeObject(dsCatalogs.Tables("almacenes")).ToString)

                ' The lists are wrapped twice, catalogos inside catalogosContent, which gives the
                ' response its nested shape.
                jsonCatalog.catalogos = catalogo

                internalObj.catalogosResponse = jsonCatalog
                internalObj.success = True
                internalObj.status = "200"
                internalObj.msg = "Ok"

            End If

        Catch ex As Exception
            internalObj.msg = ex.Message
            internalObj.success = False
            internalObj.status = "500"
            WriteActivityLog("Error: - 500 - " & ex.Message, 2, ex)
        End Try

        Return internalObj

    End Function


    ''' <summary>
    ''' lee la base de datos, crea el objeto facturaDetalle
    ''' Y llena los struct
    ''' </summary>
    ''' <param name="fecha"></param>
    ''' <returns></returns>
    Private Function CreateOrdenesCompra(Optional fecha As String = "today") As ordenesDeCompraInternal

        ' Starts empty. The success fields are set only after the whole order and remision mapping
        ' has finished.
        Dim internalObj As New ordenesDeCompraInternal

        Dim rows() As DataRow

        Dim singleOrden As ordenDeCompra

        ' Measures the whole ReadBDOpeOrdenesCompra call. The value goes into column t3 of the
        ' Stats row that the read returns.
        Dim sw As Stopwatch

        Dim compraStotal As Decimal

        'Leemos ini file

        If Not ReadIniFile(mPathINIFile, True) Then
            WriteActivityLog("Reading ReadIniFile", 2, Nothing)
            mDllStatus = "5000"
            internalObj.status = mDllStatus
            internalObj.msg = mDllMsg
            internalObj.success = False
            Return internalObj
        End If

        'Comienza a leer la base de datos
        Try

            ' Provisional status. The path below sets 200 when it finishes without an exception.
            internalObj.msg = "No Information"
            internalObj.success = False
            internalObj.status = "404"

            sw = New Stopwatch()
            sw.Start()

            ' Besides the tables, this call fills the shared idxOpeIns used below for unit names.
            Dim DsResult As DataSet = ReadBDOpeOrdenesCompra(fecha)

            sw.Stop()

            ' responseRoot is built even when no orders or remisiones pass the filter; the lists
            ' are then empty.
            Dim responseRoot As New ordenesDeCompraResponse
            Dim sr As New List(Of ordenDeCompra)
            Dim remisionesJson As New List(Of remision)

            ' The tables are looked up by the names ReadBDOpeOrdenesCompra gives them. A missing
            ' table returns Nothing here, and the loops below then throw and end in the 500
            ' branch.
            If Not IsNothing(DsResult) Then
                Dim dtOpeOco, dtOpeMoc, dtOpeDoc, dtOpeIns, dtRemisiones As New DataTable

                ' OpeOco holds only the orders that passed the comparison with recorded orders,
                ' not every order in the database.
                dtOpeOco = DsResult.Tables("OpeOco")
                dtOpeMoc = DsResult.Tables("OpeMoc")
                dtOpeDoc = DsResult.Tables("OpeDoc")
                dtRemisiones = DsResult.Tables("Remisiones")

                '-- Create the struct of BD
                For Each orRow As DataRow In dtOpeOco.Rows

                    ' A new object for each order, so fields from one order never carry into the
                    ' next.
                    singleOrden = New ordenDeCompra()

                    '--------------------------------------
                    Dim jsonArr As New List(Of contenidoOrdenCompra)
                    Dim dtSelected As New DataTable

                    Dim jsonFacturaArr As New List(Of facturaOrdenCompra)
                    Dim jsonFacturaContenidoArr As List(Of contenidoFactura)
                    '--------------------------------------

                    Dim orcp As String = orRow.Item("OpeOco_Cve").ToString.Substring(4).TrimStart("0")
                    ' CDate throws on a DBNull date, which ends the whole call with status 500.
                    Dim oct As DateTime = CDate(orRow.Item("OpeOco_Fec"))

                    singleOrden.folio = orRow.Item("OpeOco_Cve")
                    singleOrden.almacen = orRow.Item("OpeOco_Alm")
                    singleOrden.almacen_nombre = orRow.Item("OpeAlm_Desc")
                    singleOrden.tipo_cambio = orRow.Item("OpeOco_Tca")
                    ' Orders use a date with time; linked invoices below use the date only.
                    singleOrden.fecha = oct.ToString("yyyy-MM-dd HH:mm:ss")
                    singleOrden.proveedor_id = orRow.Item("OpeOco_Num")
                    singleOrden.proveedor = orRow.Item("OpePrv_Nom")
                    singleOrden.proveedor_rfc = orRow.Item("OpePrv_Rfc")
                    singleOrden.proveedor_email = orRow.Item("OpePrv_Ema")

                    ' Linked invoices are collected as surtidas of this order.
                    jsonFacturaArr = New List(Of facturaOrdenCompra)
                    ' Invoices are linked by OpeDoc_Ord, which holds the order key without its
                    ' first four characters. For a ten-character key, the last six are compared. A
                    ' key shorter than four characters makes Substring throw.
                    rows = dtOpeDoc.Select("OpeDoc_Ord = '" & orRow.Item("OpeOco_Cve").ToString.Substring(4) & "'", "")

                    If rows.Count > 0 Then
                        ' Copy of the selected invoice rows, so the loop does not run over
                        ' dtOpeDoc.
                        dtSelected = rows.CopyToDataTable.Copy()

                        For Each rwFact As DataRow In dtSelected.Rows
                            ' A fresh list for each invoice, so contenido is not shared between
                            ' invoices.
                            jsonFacturaContenidoArr = New List(Of contenidoFactura)

                            ' OpeDoc_Fec is a datetime here, so the conversion does not depend on
                            ' a text format.
                            Dim fct1 As Date = rwFact.Item("OpeDoc_Fec")

                            Dim dtFact As New DataTable

                            ' Opens a separate query for each linked invoice. SqlDataAdapter.Fill
                            ' opens and closes the connection itself. strSQLQuery is a shared
                            ' field, not a local.
                            Using con1 = New SqlConnection(mStrBDOpeConn)

                                ' LIKE with a parameter and no wildcard matches the whole key,
                                ' unless the key itself contains % or _.
                                strSQLQuery = "SELECT * FROM OpeMov WHERE OpeMov_Cve like @cve"
                                Using command As New SqlCommand(strSQLQuery, con1)
                                    command.CommandType = CommandType.Text
                                    command.Parameters.Add("@cve", SqlDbType.VarChar).Value = rwFact.Item("OpeDoc_Cve").ToString()
                                    Using dAdapter As New SqlDataAdapter(command)
                                        dAdapter.Fill(dtFact)
                                    End Using
                                End Using
                            End Using
                            ' Trimmed like the other tables, so OpeMov_Ins matches the idxOpeIns keys.
                            dtFact = Trim_Datatable(dtFact)

                            ' The list was just created, so this leaves it unchanged.
                            jsonFacturaContenidoArr.Clear()

                            For Each rr As DataRow In dtFact.Rows

                                Dim unidad As String
                                ' idxOpeIns is keyed by the id column of the OpeIns table. Item(2)
                                ' is OpeIns_Uco, by the column order of that query. rwPlu is
                                ' shared, not local. An unknown insumo gets an empty unit.
                                If idxOpeIns.TryGetValue(rr.Item("OpeMov_Ins"), rwPlu) Then
                                    unidad = rwPlu.Item(2)
                                Else
                                    unidad = String.Empty
                                End If

                                ' subtotal is unit price times quantity, and total adds IVA.
                                ' Example: OpeMov_Uni 3, OpeMov_Can 10 and OpeMov_Iva 4.8 give
                                ' subtotal 30 and total 34.8.
                                Dim contenidoFacturaSingle As New contenidoFactura With {
                                    .clave = rr.Item("OpeMov_ins"),
                                    .descripcion = rr.Item("OpeMov_Txt"),
                                    .cantidad = rr.Item("OpeMov_Can"),
                                    .unitario = rr.Item("OpeMov_Uni"),
                                    .total = rr.Item("OpeMov_Uni") * rr.Item("OpeMov_Can") + rr.Item("OpeMov_Iva"),
                                    .unidad = unidad,
                                    .iva = rr.Item("OpeMov_Iva"),
                                    .subtotal = rr.Item("OpeMov_Uni") * rr.Item("OpeMov_Can")
                                }
                                jsonFacturaContenidoArr.Add(contenidoFacturaSingle)

                            Next

                            ' The invoice totals come from the header's OpeDoc_Subtot and
                            ' OpeDoc_Iva, not from summing contenido, so the two can differ.
                            Dim fctr As New facturaOrdenCompra With {
                                .factura = rwFact.Item("OpeDoc_Fac"),
                                .factura_uuid = rwFact.Item("OpeDoc_Uuid"),
                                .proveedor = rwFact.Item("OpeDoc_Nom"),
                                .proveedor_id = rwFact.Item("OpeDoc_Num"),
                                .proveedor_rfc = rwFact.Item("OpePrv_Rfc"),
                                .proveedor_email = rwFact.Item("OpePrv_Ema"),
                                .fecha = fct1.ToString("yyyy-MM-dd"),
                                .subtotal = rwFact.Item("OpeDoc_Subtot"),
                                .iva = rwFact.Item("OpeDoc_Iva"),
                                .total = rwFact.Item("OpeDoc_Subtot") + rwFact.Item("OpeDoc_Iva"),
                                .contenido = jsonFacturaContenidoArr
                            }
                            jsonFacturaArr.Add(fctr)
                        Next

                    End If

                    ' Empty when no invoice references this order.
                    singleOrden.surtidas = jsonFacturaArr


                    ' Unlike the invoices above, order lines are matched on the full key,
                    ' OpeMoc_Cve against OpeOco_Cve.
                    rows = dtOpeMoc.Select("OpeMoc_Cve = '" & orRow.Item("OpeOco_Cve") & "'", "")

                    ' Reset for each order, so an order without lines reports subtotal 0.
                    compraStotal = 0

                    If rows.Count > 0 Then
                        dtSelected = rows.CopyToDataTable.Copy()
                        compraStotal = 0

                        For Each rwCont As DataRow In dtSelected.Rows
                            Dim unidad As String
                            ' Unit lookup in the same shared catalog index as the invoice lines.
                            If idxOpeIns.TryGetValue(rwCont.Item("OpeMoc_Ins"), rwPlu) Then
                                unidad = rwPlu.Item(2)
                            Else
                                unidad = String.Empty
                            End If
                            Dim surd As Decimal
                            ' A DBNull OpeMoc_Sur is reported as 0 surtido instead of failing the
                            ' conversion.
                            If IsDBNull(rwCont.Item("OpeMoc_Sur")) Then
                                surd = 0
                            Else
                                surd = rwCont.Item("OpeMoc_Sur")
                            End If

                            ' total includes the line's IVA, but subtotal only sums quantity times
                            ' unit price.
                            Dim c As New contenidoOrdenCompra With {
                                .clave = rwCont.Item("OpeMoc_Ins"),
                                .descripcion = rwCont.Item("OpeMoc_Txt"),
                                .cantidad = rwCont.Item("OpeMoc_Can"),
                                .unidad = unidad,
                                .unitario = rwCont.Item("OpeMoc_Uni"),
                                .total = rwCont.Item("OpeMoc_Can") * rwCont.Item("OpeMoc_Uni") + rwCont.Item("OpeMoc_Iva"),
                                .surtido = surd
                            }
                            jsonArr.Add(c)
                            compraStotal += rwCont.Item("OpeMoc_Can") * rwCont.Item("OpeMoc_Uni")
                        Next

                    End If

                    singleOrden.subtotal = compraStotal
                    ' OpeOco_Iva is added as a late-bound value. A DBNull there throws and ends
                    ' the call in the 500 branch.
                    singleOrden.total = compraStotal + orRow.Item("OpeOco_Iva")


                    singleOrden.contenido = jsonArr

                    Dim stts As String
                    ' Only "1" is pendiente. Every other value, including "0", becomes surtida.
                    ' ReadBDOpeOrdenesCompra maps values other than "1" and "0" to an empty
                    ' status.
                    If orRow.Item("OpeOco_Sfa") = "1" Then
                        stts = "pendiente"
                    Else
                        stts = "surtida"
                    End If

                    singleOrden.estatus = stts

                    ' Added only after every step of the order has succeeded.
                    sr.Add(singleOrden)

                Next

                '--------------------------------------------
                'Procesamos las Remisiones
                For Each rwCont As DataRow In dtRemisiones.Rows

                    ' Remisiones are purchase documents whose OpeDoc_Fac starts with the
                    ' configured prefix, minus those already recorded.
                    Dim cot1 As New List(Of contenidoRemision)
                    ' CDate of the document date, formatted below with its time.
                    Dim oct1 As Date = CDate(rwCont.Item("OpeDoc_Fec"))
                    ' Header totals are OpeDoc_SubTot plus OpeDoc_Iva, independent of the line
                    ' sums below.
                    Dim r As New remision With {
                        .remision = rwCont.Item("OpeDoc_Fac"),
                        .folio = rwCont.Item("OpeDoc_Cve"),
                        .almacen = rwCont.Item("OpeDoc_Alo"),
                        .almacen_nombre = rwCont.Item("OpeAlm_Desc"),
                        .tipo_cambio = rwCont.Item("OpeDoc_Tca"),
                        .fecha = oct1.ToString("yyyy-MM-dd HH:mm:ss"),
                        .proveedor_id = rwCont.Item("OpeDoc_Num"),
                        .proveedor = rwCont.Item("OpeDoc_Nom"),
                        .proveedor_rfc = rwCont.Item("OpePrv_Rfc"),
                        .proveedor_email = rwCont.Item("OpePrv_Ema"),
                        .subtotal = rwCont.Item("OpeDoc_SubTot"),
                        .iva = rwCont.Item("OpeDoc_Iva"),
                        .total = rwCont.Item("OpeDoc_SubTot") + rwCont.Item("OpeDoc_Iva")
                        }

                    ' One query per remision, like the invoice lines above.
                    Dim dtFact As New DataTable

                    ' Same parameterized OpeMov lookup by document key as for invoice lines.
                    Using con1 = New SqlConnection(mStrBDOpeConn)

                        strSQLQuery = "SELECT * FROM OpeMov WHERE OpeMov_Cve like @cve"

                        Using command As New SqlCommand(strSQLQuery, con1)
                            command.CommandType = CommandType.Text
                            command.Parameters.Add("@cve", SqlDbType.VarChar).Value = rwCont.Item("OpeDoc_Cve").ToString()
                            Using dAdapter As New SqlDataAdapter(command)
                                dAdapter.Fill(dtFact)
                            End Using
                        End Using
                    End Using
                    ' Trimmed so the OpeMov_Ins keys match idxOpeIns.
                    dtFact = Trim_Datatable(dtFact)

                    cot1.Clear()

                    ' Each movement line becomes a contenidoRemision with the same arithmetic as
                    ' the invoice lines.
                    For Each rr As DataRow In dtFact.Rows

                        Dim unidad As String
                        If idxOpeIns.TryGetValue(rr.Item("OpeMov_Ins"), rwPlu) Then
                            unidad = rwPlu.Item(2)
                        Else
                            unidad = String.Empty
                        End If

                        Dim dts As New contenidoRemision With {
                            .clave = rr.Item("OpeMov_Ins"),
                            .descripcion = rr.Item("OpeMov_Txt"),
                            .cantidad = rr.Item("OpeMov_Can"),
                            .unitario = rr.Item("OpeMov_Uni"),
                            .total = rr.Item("OpeMov_Uni") * rr.Item("OpeMov_Can") + rr.Item("OpeMov_Iva"),
                            .unidad = unidad,
                            .iva = rr.Item("OpeMov_Iva"),
                            .subtotal = rr.Item("OpeMov_Uni") * rr.Item("OpeMov_Can")
                        }
                        cot1.Add(dts)

                    Next
                    ' Lines are attached only after all of them have converted.
                    r.contenido = cot1
                    remisionesJson.Add(r)
                Next

            End If

            ' Lists that stayed empty are still sent.
            responseRoot.remisiones = remisionesJson
            responseRoot.ordenes_compra = sr
            ' The response date is the current local date, not the fecha argument.
            responseRoot.fecha = Date.Now.ToString("yyyy-MM-dd")
            responseRoot.sucursal = mStrEstablecimiento

            internalObj.ordenesDeCompraResponse = responseRoot

            ' The Stats row from ReadBDOpeOrdenesCompra has t1 and t2 filled. Index 2 is t3, set
            ' here to the time of the whole read.
            Dim dtStats As DataTable = DsResult.Tables("Stats")
            dtStats.Rows(0).Item(2) = sw.ElapsedMilliseconds

            internalObj.stats = dtStats

            'Asignamos el objeto json compras al struct de respueta

            internalObj.success = True
            internalObj.status = "200"
            internalObj.msg = "Ok"

        Catch ex As Exception
            internalObj.msg = ex.Message
            internalObj.success = False
            internalObj.status = "500"
            WriteActivityLog("Error: - 500 - " & ex.Message, 2, ex)
        End Try

        Return internalObj

    End Function

    ''' <summary>
    ''' Public, unlike the other Create methods. It builds entradas from documents of type E and
    ''' salidas from type S, with lines taken from the shared OpeMov table.
    ''' </summary>
    Public Function CreateEntradasSalidas(Optional fecha As String = "today") As entradassalidasInternal

        Dim internalObj As New entradassalidasInternal
        ' Started and stopped once per entrada without a reset, so sw ends up holding the total
        ' filtering time for all entradas. sw2 does the same for salidas.
        Dim sw As New Stopwatch
        Dim sw2 As New Stopwatch
        ' Filled only when the read returned tables. Otherwise it is never attached, because the
        ' call throws first.
        Dim stats As New DataTable With {
            .TableName = "Stats"
        }


        'Leemos ini file

        If Not ReadIniFile(mPathINIFile, True) Then
            WriteActivityLog("Reading ReadIniFile", 2, Nothing)
            mDllStatus = "5000"
            internalObj.status = mDllStatus
            internalObj.msg = mDllMsg
            internalObj.success = False
            Return internalObj
        End If

        'Comienza a leer la base de datos
        Try

            ' Provisional. Both outcomes below overwrite it, with 200 or 500.
            internalObj.msg = "No Information"
            internalObj.success = False
            internalObj.status = "404"

            ' Documents already recorded are removed inside the read. OpeMov still holds lines for
            ' every entrada and salida document.
            Dim dsResult As DataSet = ReadBDOpeEntradasSalidas(fecha)
            Dim respEntradasSalidas As New entradasSalidasResponse
            '---------------------------------------------------------------
            Dim entradasArray As New List(Of entrada)
            Dim salidasArray As New List(Of salida)

            '---------------------------------------------------------------
            respEntradasSalidas.fecha = Date.Now.ToString("yyyy-MM-dd")
            ' Assigned before the read result is checked; the same values are assigned again after
            ' the loops.
            respEntradasSalidas.sucursal = mStrEstablecimiento
            respEntradasSalidas.entradas = entradasArray
            respEntradasSalidas.salidas = salidasArray

            ' When the read failed before adding tables, the Else below ends the call with 500.
            If Not IsNothing(dsResult) And dsResult.Tables.Count > 0 Then

                ' The tables created with New are replaced by those from the DataSet.
                Dim dtOpeDoc, dtOpeMovEntradas, dtOpeMovSalidas, dtOpeMov As New DataTable

                ' Entradas and Salidas are rows of this filtered OpeDoc, split by OpeDoc_Tip.
                dtOpeDoc = dsResult.Tables("OpeDoc")
                dtOpeMovEntradas = dsResult.Tables("Entradas")
                dtOpeMovSalidas = dsResult.Tables("Salidas")
                dtOpeMov = dsResult.Tables("OpeMov")

                ' One entrada per document of type E that passed the filter.
                For Each rEntrada As DataRow In dtOpeMovEntradas.Rows

                    Dim stotal As Decimal
                    Dim iva As Decimal
                    Dim total As Decimal

                    ' Per-document totals, reset for each entrada.
                    stotal = 0
                    iva = 0
                    total = 0

                    Dim dtContenido As New DataTable
                    Dim entSal As entrada
                    Dim jsonArray As New List(Of contenidoEntradaSalida)
                    Dim cont As contenidoEntradaSalida
                    ' CDate throws on a DBNull date, which ends the call with status 500.
                    Dim fct As Date = CDate(rEntrada.Item("OpeDoc_Fec"))

                    ' Only the line filtering below is timed.
                    sw.Start()
                    ' A LIKE pattern with no wildcard matches only the whole key. OpeMov_Cve was
                    ' trimmed in SQL and OpeDoc_Cve by Trim_Datatable, so the two compare equal.
                    Dim dvEntradas As New DataView(dtOpeMov, "OpeMov_Cve like '" & rEntrada.Item("OpeDoc_Cve") & "'", "OpeMov_Cve", DataViewRowState.CurrentRows)
                    dtContenido = dvEntradas.ToTable
                    sw.Stop()

                    ' A document without lines keeps zero totals and an empty contenido.
                    If dtContenido.Rows.Count > 0 Then

                        For Each r As DataRow In dtContenido.Rows
                            ' The unit comes from OpeIns_Uco, joined into OpeMov by the query, not
                            ' from a lookup index.
                            cont = New contenidoEntradaSalida With {
                                .cantidad = r.Item("OpeMov_Can"),
                                .clave = r.Item("OpeMov_Ins"),
                                .descripcion = r.Item("OpeMov_Txt"),
                                .iva = r.Item("OpeMov_Iva"),
                                .subtotal = r.Item("OpeMov_Can") * r.Item("OpeMov_Uni"),
                                .total = r.Item("OpeMov_Can") * r.Item("OpeMov_Uni") + r.Item("OpeMov_Iva"),
                                .unitario = r.Item("OpeMov_Uni"),
                                .unidad = r.Item("OpeIns_Uco")
                            }
                            jsonArray.Add(cont)

                            stotal += r.Item("OpeMov_Uni") * r.Item("opeMov_Can")
                            iva += r.Item("OpeMov_Iva")
                            total += r.Item("OpeMov_Uni") * r.Item("opeMov_Can") + r.Item("OpeMov_Iva")
                        Next

                    End If

                    ' OpeDoc_Num and OpeDoc_Nom fill sucursal and sucursal_nombre, and the
                    ' supplier RFC fills sucursal_rfc.
                    entSal = New entrada With {
                        .folio = rEntrada.Item("OpeDoc_Fac"),
                        .almacen = rEntrada.Item("OpeDoc_Alo"),
                        .almacen_nombre = rEntrada.Item("OpeAlm_Desc"),
                        .sucursal = rEntrada.Item("OpeDoc_Num"),
                        .sucursal_nombre = rEntrada.Item("OpeDoc_Nom"),
                        .sucursal_rfc = rEntrada.Item("OpePrv_Rfc"),
                        .tipo = "Entrada",
                        .fecha = fct.ToString("yyyy-MM-dd HH:mm:ss"),
                        .contenido = jsonArray,
                        .subtotal = stotal,
                        .iva = iva,
                        .total = total
                    }
                    entradasArray.Add(entSal)
                Next

                ' Same steps as for entradas, applied to documents of type S and timed with sw2.
                For Each rSalida As DataRow In dtOpeMovSalidas.Rows

                    Dim stotal As Decimal
                    Dim iva As Decimal
                    Dim total As Decimal

                    ' Reset for each salida.
                    stotal = 0
                    iva = 0
                    total = 0

                    Dim dtContenido As New DataTable
                    Dim entSal As salida
                    Dim jsonArray As New List(Of contenidoEntradaSalida)
                    Dim cont As contenidoEntradaSalida
                    Dim fct As Date = CDate(rSalida.Item("OpeDoc_Fec"))

                    sw2.Start()
                    ' Same whole-key match against the shared OpeMov table as for entradas.
                    Dim dvEntradas As New DataView(dtOpeMov, "OpeMov_Cve like '" & rSalida.Item("OpeDoc_Cve") & "'", "OpeMov_Cve", DataViewRowState.CurrentRows)
                    dtContenido = dvEntradas.ToTable
                    sw2.Stop()

                    If dtContenido.Rows.Count > 0 Then

                        For Each r As DataRow In dtContenido.Rows
                            cont = New contenidoEntradaSalida With {
                                .cantidad = r.Item("OpeMov_Can"),
                                .clave = r.Item("OpeMov_Ins"),
                                .descripcion = r.Item("OpeMov_Txt"),
                                .iva = r.Item("OpeMov_Iva"),
                                .subtotal = r.Item("OpeMov_Can") * r.Item("OpeMov_Uni"),
                                .total = r.Item("OpeMov_Can") * r.Item("OpeMov_Uni") + r.Item("OpeMov_Iva"),
                                .unitario = r.Item("OpeMov_Uni"),
                                .unidad = r.Item("OpeIns_Uco")
                            }
                            jsonArray.Add(cont)

                            ' Summed the same way as for entradas.
                            stotal += r.Item("OpeMov_Uni") * r.Item("opeMov_Can")
                            iva += r.Item("OpeMov_Iva")
                            total += r.Item("OpeMov_Uni") * r.Item("opeMov_Can") + r.Item("OpeMov_Iva")
                        Next

                    End If

                    ' Same field mapping as entrada, with tipo set to "Salida".
                    entSal = New salida With {
                        .folio = rSalida.Item("OpeDoc_Fac"),
                        .almacen = rSalida.Item("OpeDoc_Alo"),
                        .almacen_nombre = rSalida.Item("OpeAlm_Desc"),
                        .sucursal = rSalida.Item("OpeDoc_Num"),
                        .sucursal_nombre = rSalida.Item("OpeDoc_Nom"),
                        .sucursal_rfc = rSalida.Item("OpePrv_Rfc"),
                        .tipo = "Salida",
                        .fecha = fct.ToString("yyyy-MM-dd HH:mm:ss"),
                        .contenido = jsonArray,
                        .subtotal = stotal,
                        .iva = iva,
                        .total = total
                    }
                    salidasArray.Add(entSal)
                Next

                ' These lists are the same objects assigned before the loops, now filled.
                respEntradasSalidas.fecha = Date.Now.ToString("yyyy-MM-dd")
                respEntradasSalidas.sucursal = mStrEstablecimiento
                respEntradasSalidas.entradas = entradasArray
                respEntradasSalidas.salidas = salidasArray

                ' t1 is the entrada filtering time, t2 the salida filtering time; t3 stays DBNull.
                stats.Columns.Add("t1", GetType(Long))
                stats.Columns.Add("t2", GetType(Long))
                stats.Columns.Add("t3", GetType(Long))

                Dim row As DataRow = stats.NewRow()
                ' TotalMilliseconds is a Double and is converted when stored in the Long column.
                row(0) = sw.Elapsed.TotalMilliseconds
                row(1) = sw2.Elapsed.TotalMilliseconds

                stats.Rows.Add(row)

            Else
                ' Raised when the read returned no tables, so the catch turns it into status 500
                ' with this message.
                Throw New Exception("Error en BDOpe")
            End If

            ' Stats and the response are attached only on the path that returns tables.
            internalObj.stats = stats
            internalObj.entradasSalidasResponse = respEntradasSalidas
            internalObj.success = True
            internalObj.status = "200"
            internalObj.msg = "Ok"

        Catch ex As Exception
            internalObj.msg = ex.Message
            internalObj.success = False
            internalObj.status = "500"
            WriteActivityLog("Error: - 500 - " & ex.Message, 2, ex)
        End Try

        Return internalObj
    End Function

    '///////////////////////////////////// MODEL //////////////////////////////////////////////////////////////////////////////////////////////////////////

    ''' <summary>
    ''' Lee la BD de la Operadora, OpeDoc busca los registros posteriores al ultimo leido
    ''' </summary>
    Public Function ReadBDOpe(fecha As String) As DataSet

        ' The DataSet comes back with no tables when the query returns no rows.
        Dim Ds As New DataSet
        Dim dtOpeMov As New DataTable
        Dim dtOpeDoc As New DataTable

        ' lastCon from ReadLastRun sets the lower bound, exclusive, for OpeDoc_Con.
        Dim lr As New lastRun_Data

        dtOpeMov = New DataTable
        dtOpeDoc = New DataTable


        Ds = New DataSet

        'Read the last known position and the last count on that position
        'from SQLLite
        lr = ReadLastRun()

        ' Purchase documents, type 'C', after the last position, with one row per movement line
        ' and the header columns repeated. Style 23 turns OpeDoc_Fec into yyyy-MM-dd text. Rows
        ' are ordered by OpeDoc_Con.
        Dim strSQLQuery As String = "
SELECT
    OpeDoc.OpeDoc_Con,
    OpeDoc.OpeDoc_Fac,
    OpeDoc.OpeDoc_Uuid,
    CONVERT(nvarchar(max), OpeDoc.OpeDoc_Fec, 23) as 'OpeDoc_Fec',
    OpeDoc.OpeDoc_Nom,
    OpeDoc.OpeDoc_Iva,
    OpeDoc.OpeDoc_SubTot,
    OpeMov.OpeMov_Can,
    OpeMov.OpeMov_Txt,
    OpeMov.OpeMov_Uni,
    OpeMov.OpeMov_Iva
FROM
    dbo.OpeDoc
    INNER JOIN dbo.OpeMov ON OpeDoc.OpeDoc_Cve = OpeMov.OpeMov_Cve
WHERE
    OpeDoc.OpeDoc_Tip = 'C'
    AND OpeDoc.OpeDoc_Con > " & lr.lastCon & "
ORDER BY
    dbo.OpeDoc.OpeDoc_Con "

        'Realizamos la consulta
        Using con1 = New SqlConnection(mStrBDOpeConn)

            ' Fill opens and closes the connection itself.
            Using command As New SqlCommand(strSQLQuery, con1)
                command.CommandType = CommandType.Text
                Using dAdapter As New SqlDataAdapter(command)
                    dAdapter.Fill(dtOpeMov)
                End Using
            End Using
        End Using

        '-- Create the OpeDoc DataTable
        If dtOpeMov.Rows.Count > 0 Then
            ' Trimmed before grouping, so the text columns handed to CreateCompras have no
            ' padding.
            dtOpeMov = Trim_Datatable(dtOpeMov)

            ' Groups by OpeDoc_Con and keeps the first row of each group, giving one header row
            ' per document. Field(Of Integer) requires the column to be an integer. Example: Con
            ' values 7, 7, 8 give two rows.
            Dim query = From row In dtOpeMov
                        Group By noFactura = row.Field(Of Integer)("OpeDoc_Con") Into Group
                        Select Group.FirstOrDefault

            ' The header table keeps the full join schema; its movement columns hold the first
            ' line's values.
            dtOpeDoc = query.CopyToDataTable

            ' CreateCompras looks these tables up by these exact names.
            dtOpeMov.TableName = "OpeMov"
            Ds.Tables.Add(dtOpeMov)

            dtOpeDoc.TableName = "OpeDoc"
            Ds.Tables.Add(dtOpeDoc)

        End If

        ' The tables are present only when rows were read.
        Return Ds

    End Function

    ''' <summary>
    ''' Reads five catalog tables over one connection and turns each insumo's selection flag string
    ''' into a list of selection objects.
    ''' </summary>
    Public Function ReadBDOpeCatalogs() As DataSet

        Dim dsCatalogosCompras As New DataSet

        ' Text columns are trimmed in SQL, so no Trim_Datatable pass is needed here.
        Dim strSQLGrupos As String = "
SELECT
    OpeGpo_Clave AS id,
    LTRIM( RTRIM( OpeGpo_Desc ) ) AS descripcion
FROM
    OpeGpo;"

        Dim strSQLSelecciones As String = "
SELECT
    OpeSel_Clave AS id,
    LTRIM( RTRIM( OpeSel_Desc ) ) AS descripcion
FROM
    OpeSel;"

        Dim strSQLAlmacenes As String = "
SELECT
    OpeAlm_Clave AS id,
    LTRIM( RTRIM( OpeAlm_Desc ) ) AS descripcion
FROM
    OpeAlm;"

        ' The id is padded to three characters. For example, '5' becomes '005'.
        Dim strSQLClasificacion As String = "
SELECT
    RIGHT ('000'+OpeTip_Cve, 3) AS id,
    LTRIM( RTRIM( OpeTip_Des ) ) AS descripcion
FROM
    OpeTip;"

        ' seleccionVector is kept as trimmed text and replaced by a list below.
        Dim strSQLInsumos As String = "
SELECT
    OpeIns_Cve AS id,
    LTRIM( RTRIM( OpeIns_Des ) ) AS descripcion,
    Opeins_Gpo AS grupo,
    LTRIM( RTRIM( OpeIns_Sel ) ) AS seleccionVector,
    OpeIns_Tip AS clasificacion
FROM
    OpeIns;"

        Dim dtGrupos As New DataTable
        Dim dtSelecciones As New DataTable
        Dim dtAlmacenes As New DataTable
        Dim dtClasificacion As New DataTable
        Dim dtInsumos As New DataTable

        ' Any failure is logged and the DataSet comes back without tables, which CreateCatalogos
        ' reports as 404.
        Try

            '-- Obtenemos los catalogos
            Using con1 = New SqlConnection(mStrBDOpeConn)

                ' The five queries share one connection and run one after another.
                Using command As New SqlCommand(strSQLGrupos, con1)
                    command.CommandType = CommandType.Text
                    Using dAdapter As New SqlDataAdapter(command)
                        dAdapter.Fill(dtGrupos)
                    End Using
                End Using

                Using command As New SqlCommand(strSQLSelecciones, con1)
                    command.CommandType = CommandType.Text
                    Using dAdapter As New SqlDataAdapter(command)
                        dAdapter.Fill(dtSelecciones)
                    End Using
                End Using

                Using command As New SqlCommand(strSQLAlmacenes, con1)
                    command.CommandType = CommandType.Text
                    Using dAdapter As New SqlDataAdapter(command)
                        dAdapter.Fill(dtAlmacenes)
                    End Using
                End Using


                Using command As New SqlCommand(strSQLClasificacion, con1)
                    command.CommandType = CommandType.Text
                    Using dAdapter As New SqlDataAdapter(command)
                        dAdapter.Fill(dtClasificacion)
                    End Using
                End Using

                Using command As New SqlCommand(strSQLInsumos, con1)
                    command.CommandType = CommandType.Text
                    Using dAdapter As New SqlDataAdapter(command)
                        dAdapter.Fill(dtInsumos)
                    End Using
                End Using

            End Using


            'Procesamos los catalogos para entregarlos por pieza:
            idxSel = BuildIndex(dtSelecciones, 0)

            ' Adds a column of list objects so each insumo can carry its selections into JSON.
            If Not dtInsumos.Columns.Contains("seleccion") Then
                dtInsumos.Columns.Add("seleccion", GetType(List(Of selecciones)))
            End If

            ' With no selections indexed, seleccion stays DBNull for every insumo.
            If idxSel.Count > 0 Then

                ' rv is late-bound, so Item is resolved at run time.
                For Each rv In dtInsumos.Rows

                    Dim listSelecciones As List(Of selecciones) = New List(Of selecciones)
                    ' Position i of the string, counting from 0, stands for selection id i padded
                    ' to three digits. Example: "0101" looks up ids "001" and "003", and ids
                    ' missing from the index are skipped.
                    Dim vSel As String = rv.Item("seleccionVector")

                    For i As Integer = 0 To vSel.Length - 1

                        If vSel(i) = "1" Then
                            Dim seleccion As New selecciones
                            ' idxSel is keyed by column 0 of the selections table. Item(0) and
                            ' Item(1) are its id and descripcion.
                            If idxSel.TryGetValue(i.ToString().PadLeft(3, "0"), rwPlu) Then
                                seleccion.id = rwPlu.Item(0)
                                seleccion.descripcion = rwPlu.Item(1)
                                listSelecciones.Add(seleccion)
                            End If
                        End If
                    Next

                    ' Every insumo gets a list, which is empty when no flag is set.
                    rv.Item("seleccion") = listSelecciones

                Next
            End If

            ' The raw flags are removed so they are not serialized into the insumos output.
            If dtInsumos.Columns.Contains("seleccionVector") Then
                dtInsumos.Columns.Remove("seleccionVector")
            End If
            ' CreateCatalogos reads the tables by these names.
            dtGrupos.TableName = "grupos"
            dtSelecciones.TableName = "selecciones"
            dtAlmacenes.TableName = "almacenes"
            dtClasificacion.TableName = "clasificacion"
            dtInsumos.TableName = "insumos"

            dsCatalogosCompras.Tables.Add(dtGrupos)
            dsCatalogosCompras.Tables.Add(dtSelecciones)
            dsCatalogosCompras.Tables.Add(dtAlmacenes)
            dsCatalogosCompras.Tables.Add(dtClasificacion)
            dsCatalogosCompras.Tables.Add(dtInsumos)

        Catch ex As Exception
            WriteActivityLog("ReadBDOpeCatalogs - " & ex.Message, 2, ex)
        End Try
        Return dsCatalogosCompras
    End Function

    ''' <summary>
    ''' Reads orders, their lines, linked invoices, the insumo catalog and remisiones. It keeps only
    ''' new or changed orders and unrecorded remisiones, and returns them with timing stats.
    ''' </summary>
    Public Function ReadBDOpeOrdenesCompra(fecha As String) As DataSet

        ' Tables are added in a separate Try at the end, so a failure in the reads still returns
        ' what was gathered.
        Dim ds As New DataSet

        ' One line declares all the tables, each starting as an empty DataTable.
        Dim dtFiltered, dtOpeMoc, dtOpeDoc, dtOpeIns, dtOpeOco, dtRemisionesImport, dtRemisiones, dtSurtidas, dtSurtidasSQL As New DataTable

        Dim strSQLQuery As String = String.Empty
        ' Counts orders compared against the recorded ones. The count appears in the log messages.
        Dim conta As Integer = 0

        ' New stopwatches on each call, so the stats cover only this read.
        stw = New Stopwatch
        stw2 = New Stopwatch

        ' Shared fields, reset on each call before being refilled from the recorded orders and
        ' remisiones.
        dtSentOrdenesCompra = New DataTable
        idxSentOrdenesCompra = New Dictionary(Of String, DataRow)

        dtSentRemisiones = New DataTable
        idxSentRemisiones = New Dictionary(Of String, DataRow)

        '-- Read the Facturas, Contenido, Detalle
        Try
            ' Times all the SQL Server queries up to the end of the Using block.
            stw.Start()

            'Reading Ordenes de Compra
            Using con1 = New SqlConnection(mStrBDOpeConn)

                ' LEFT JOINs keep orders that have no matching warehouse or supplier; those
                ' columns then hold DBNull.
                strSQLQuery = "
SELECT
    OpeOco.OpeOco_Con,
    OpeOco.OpeOco_Cve,
    OpeOco.OpeOco_Num,
    OpePrv.OpePrv_Nom,
    OpePrv.OpePrv_Rfc,
    OpePrv.OpePrv_Ema,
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

                ' Built into a quoted IN list only when a discard list is configured.
                Dim rfcOrden As String = String.Empty

                Dim rfcFiltrar As Boolean = False
                ' mStrRFCDescartar is a comma-separated list of supplier RFCs whose orders are
                ' left out. Entries are trimmed, and quotes are doubled for the literal, so
                ' "A, B" becomes 'A','B'. Orders with no supplier RFC are kept.
                If Not String.IsNullOrEmpty(mStrRFCDescartar) Then
                    Dim lRFC() As String = mStrRFCDescartar.Split(",")
                    For Each str As String In lRFC
                        rfcOrden &= "'" & str.Trim.Replace("'", "''") & "',"
                        rfcFiltrar = True
                    Next
                    If rfcFiltrar Then
                        ' Drops the trailing comma. An empty entry, such as one left by a trailing
                        ' comma, becomes '' in the list.
                        rfcOrden = rfcOrden.Substring(0, rfcOrden.Length - 1)
                        strSQLQuery += vbCrLf & "WHERE OpePrv.OpePrv_Rfc IS NULL OR OpePrv.OpePrv_Rfc NOT IN (" & rfcOrden & ")"
                    End If
                End If

                ' Each query has its own Try. A failure is logged, its table stays empty, and the
                ' next steps still run.
                Try

                    Using command As New SqlCommand(strSQLQuery, con1)
                        command.CommandType = CommandType.Text
                        Using dAdapter As New SqlDataAdapter(command)
                            dAdapter.Fill(dtSurtidasSQL)
                        End Using
                    End Using
                Catch ex As Exception
                    WriteActivityLog("ReadBDOpeOrdenesCompra 1a " & conta & " - " & ex.Message, 2, ex)
                End Try


                ' The flag is reused to mean that at least one order was read.
                rfcFiltrar = False
                ' OpeMoc_Sub holds quantity times unit price for the sum comparison below; the
                ' column is removed again before returning.
                strSQLQuery = "SELECT *, (OpeMoc_Can * OpeMoc_Uni) AS OpeMoc_Sub FROM dbo.OpeMoc"

                Dim oIN As String = String.Empty
                Dim oINO As String = String.Empty

                ' Builds two quoted IN lists: full order keys for OpeMoc_Cve, and keys without
                ' their first four characters for OpeDoc_Ord. Quotes are doubled.
                For Each dr1 As DataRow In dtSurtidasSQL.Rows
                    Dim strIdOrdenCompra As String = dr1.Item("OpeOco_Cve")
                    oIN += "'" & strIdOrdenCompra.Replace("'", "''") & "',"
                    oINO += "'" & strIdOrdenCompra.Substring(4).Replace("'", "''") & "',"
                    rfcFiltrar = True
                Next
                ' With no orders, the lines query has no WHERE and reads every OpeMoc row.
                If rfcFiltrar Then
                    oIN = oIN.Substring(0, oIN.Length - 1)
                    oINO = oINO.Substring(0, oINO.Length - 1)
                    strSQLQuery += vbCrLf & "WHERE OpeMoc_Cve IN (" & oIN & ")"
                End If

                'Reading Contenido de Ordenes de Compra
                Try
                    Using command As New SqlCommand(strSQLQuery, con1)
                        command.CommandType = CommandType.Text
                        Using dAdapter As New SqlDataAdapter(command)
                            dAdapter.Fill(dtOpeMoc)
                        End Using
                    End Using
                Catch ex As Exception
                    WriteActivityLog("ReadBDOpeOrdenesCompra 1b " & conta & " - " & ex.Message, 2, ex)
                End Try

                '********************************
                ' Leemos las facturas filtradas por las Ordenes de Compra
                '********************************
                strSQLQuery = "
SELECT
    OpeDoc.OpeDoc_Con,
    OpeDoc.OpeDoc_Cve,
    OpeDoc.OpeDoc_Tip,
    OpeDoc.OpeDoc_Fac,
    OpeDoc.OpeDoc_Fec,
    OpeDoc.OpeDoc_Num,
    OpeDoc.OpeDoc_Nom,
    OpePrv.OpePrv_Rfc,
    OpePrv.OpePrv_Ema,
    OpeDoc.OpeDoc_Uuid,
    OpeDoc.OpeDoc_Ord,
    OpeDoc.OpeDoc_Subtot,
    OpeDoc.OpeDoc_Iva
FROM
    dbo.OpeDoc
    INNER JOIN
    dbo.OpePrv
    ON
        OpeDoc.OpeDoc_Num = OpePrv.OpePrv_Cve
WHERE
    OpeDoc_Tip = 'C' AND OpeDoc_Ord IN (" & oINO & ")"

                ' Skipped when no orders were read, since IN () with an empty list is not valid
                ' T-SQL.
                If Not String.IsNullOrEmpty(oINO) Then
                    Try
                        Using command As New SqlCommand(strSQLQuery, con1)
                            command.CommandType = CommandType.Text
                            Using dAdapter As New SqlDataAdapter(command)
                                dAdapter.Fill(dtOpeDoc)
                            End Using
                        End Using
                    Catch ex As Exception
                        WriteActivityLog("ReadBDOpeOrdenesCompra 1c " & conta & " - " & ex.Message, 2, ex)
                    End Try

                End If

                '--------------------------------------------------
                '-- Read the Catalog of Insumos
                strSQLQuery = "
SELECT
    OpeIns_Cve AS id,
    LTRIM( RTRIM( OpeIns_Des ) ) AS OpeIns_Des,
    LTRIM( RTRIM( OpeIns_Uco ) ) AS OpeIns_Uco
FROM
    OpeIns"

                ' Catalog of id, description and unit. Column 2, the unit, is what
                ' CreateOrdenesCompra reads through idxOpeIns.
                Try
                    Using command As New SqlCommand(strSQLQuery, con1)
                        command.CommandType = CommandType.Text
                        Using dAdapter As New SqlDataAdapter(command)
                            dAdapter.Fill(dtOpeIns)
                        End Using
                    End Using
                Catch ex As Exception
                    WriteActivityLog("ReadBDOpeOrdenesCompra 1d " & conta & " - " & ex.Message, 2, ex)
                End Try

                '------------------------------------------------------------------------------------
                strSQLQuery = "
SELECT
    OpeDoc.OpeDoc_Con,
    OpeDoc.OpeDoc_Cve,
    OpeDoc.OpeDoc_Tip,
    OpeDoc.OpeDoc_Fac,
    OpeDoc.OpeDoc_Fec,
    OpeDoc.OpeDoc_Alo,
    OpeAlm.OpeAlm_Desc,
    OpeDoc.OpeDoc_Num,
    OpeDoc.OpeDoc_Nom,
    OpePrv.OpePrv_Rfc,
    OpePrv.OpePrv_Ema,
    OpeDoc.OpeDoc_Uuid,
    OpeDoc.OpeDoc_Ord,
    OpeDoc.OpeDoc_SubTot,
    OpeDoc.OpeDoc_Iva,
    OpeDOc.OpeDoc_Tca
FROM
    dbo.OpeDoc
    JOIN dbo.OpePrv ON OpeDoc.OpeDoc_Num = OpePrv.OpePrv_Cve
    JOIN dbo.OpeAlm ON OpeDoc.OpeDoc_Alo = OpeAlm.OpeAlm_Clave
WHERE
    OpeDoc_Tip = 'C'
    AND OpeDoc_Fac LIKE @prefijo + '%'"

                ' Remisiones are 'C' documents whose OpeDoc_Fac starts with mStrRemisionesPrefix.
                ' A Nothing prefix becomes empty, so LIKE '%' matches every such document. The
                ' inner joins drop documents without a supplier or warehouse match.
                Try
                    Using command As New SqlCommand(strSQLQuery, con1)
                        command.CommandType = CommandType.Text
                        command.Parameters.Add("@prefijo", SqlDbType.VarChar).Value = If(mStrRemisionesPrefijo, String.Empty)
                        Using dAdapter As New SqlDataAdapter(command)
                            dAdapter.Fill(dtRemisiones)
                        End Using
                    End Using
                Catch ex As Exception
                    WriteActivityLog("ReadBDOpeOrdenesCompra 1e " & conta & " - " & ex.Message, 2, ex)
                End Try

            End Using

            ' t1 ends here and t2 starts, so the two timings do not overlap.
            stw.Stop()

            ' SQLLITE ---------------------------------------------------
            stw2.Start()
            ' Empty table with the orders' schema, which receives the orders that must be sent.
            dtFiltered = dtSurtidasSQL.Clone

            ' Recorded orders, indexed by column 0, the order key. The checks below compare column
            ' 6 with the status, column 4 with the line count, column 2 with the subtotal and
            ' column 5 with the invoices.
            dtSentOrdenesCompra = ReadOrdenDeCompraSQLite(0)
            If dtSentOrdenesCompra.Rows.Count > 0 Then
                idxSentOrdenesCompra = BuildIndex(dtSentOrdenesCompra, 0)
            End If

            ' idxSentOrdenesCompra was created at the start of this call, so with no recorded
            ' orders every order read is kept.
            If IsNothing(idxSentOrdenesCompra) Or idxSentOrdenesCompra.Count = 0 Then
                dtFiltered = dtSurtidasSQL.Copy
            Else
                ' An order is kept if it is not recorded or if any recorded value differs.
                ' Identical orders are dropped.
                For Each dr1 As DataRow In dtSurtidasSQL.Rows
                    'Checa que tipo de orden de compra es:
                    'OpeOco_Sfa, si es 1

                    conta += 1

                    ' rwPlu receives the recorded row for this order.
                    If idxSentOrdenesCompra.TryGetValue(dr1.Item("OpeOco_Cve"), rwPlu) Then

                        ' Mapped to the same text that the recorded status is compared with.
                        Dim stts As String = dr1.Item("OpeOco_Sfa")
                        Dim estatus As String

                        If stts = "1" Then
                            estatus = "pendiente"
                        ElseIf stts = "0" Then
                            estatus = "surtida"
                        Else
                            estatus = ""
                        End If

                        ' A changed status alone is enough to send the order again.
                        If Not rwPlu.Item(6) = estatus Then
                            dtFiltered.ImportRow(dr1)
                        Else
                            'Checamos si el total de lineas de la orden de compra son iguales
                            '******************************************************************
                            Dim dv As New DataView(dtOpeMoc, "OpeMoc_Cve like '" & dr1.Item("OpeOco_Cve") & "'", Nothing, DataViewRowState.CurrentRows)
                            ' The view filters on the whole order key, since the LIKE pattern has
                            ' no wildcard.
                            Dim dt As DataTable = dv.ToTable
                            ' Example: three current lines against four recorded ones means the
                            ' order is sent again.
                            If Not CInt(dt.Compute("COUNT(OpeMoc_Cve)", Nothing)) = rwPlu.Item(4) Then
                                dtFiltered.ImportRow(dr1)
                            Else
                                'Checamos si el total de los valores es el mismo
                                '******************************************************************

                                If Not CDec(dt.Compute("SUM(OpeMoc_Sub)", Nothing)) = rwPlu.Item(2) Then
                                    ' The sum of quantity times unit price is compared with the
                                    ' recorded subtotal, as a Decimal.
                                    dtFiltered.ImportRow(dr1)
                                Else
                                    'Revisamos las facturas que coincidan !!!!!!!
                                    Dim cve_doc_ref As String = dr1.Item("OpeOco_Cve")

                                    ' Shortened the same way as the OpeDoc_Ord keys built earlier.
                                    If cve_doc_ref.Length > 4 Then
                                        cve_doc_ref = cve_doc_ref.Substring(4)
                                    End If

                                    Dim dv2 As New DataView(dtOpeDoc, "OpeDoc_Ord like '" & cve_doc_ref & "'", Nothing, DataViewRowState.CurrentRows)
                                    Dim dt2 As DataTable = dv2.ToTable
                                    ' Trimmed so OpeDoc_Fac and OpeDoc_Uuid compare with the
                                    ' recorded text without padding.
                                    dt2 = Trim_Datatable(dt2)

                                    ' Column 5 is a "|"-separated list of "factura,uuid" entries,
                                    ' for example "F1,U1|F2,U2".
                                    Dim lFactSQLite() As String = CStr(rwPlu.Item(5)).Split("|")

                                    ' Set on each pass of the inner loops and read right after
                                    ' each one.
                                    Dim fsExiste As Boolean = False
                                    Dim fsExisteUUID As Boolean = False

                                    ' k1 starts True, so an order with no linked invoices passes
                                    ' this check. It turns False at the first invoice row not
                                    ' recorded, and the loop stops there.
                                    Dim k1 As Boolean = True

                                    For Each drw2 As DataRow In dt2.Rows
                                        k1 = False
                                        For Each x1 As String In lFactSQLite
                                            If x1.Split(",")(0) = drw2.Item("OpeDoc_Fac") Then
                                                fsExiste = True
                                                Exit For
                                            Else
                                                fsExiste = False
                                            End If
                                        Next
                                        If fsExiste Then
                                            k1 = True
                                        Else
                                            k1 = False
                                            Exit For
                                        End If
                                    Next

                                    ' A recorded entry without a UUID part counts as a match for
                                    ' any UUID. kU turns False at the first invoice row whose
                                    ' UUID is not recorded.
                                    Dim kU As Boolean = True
                                    For Each drw2 As DataRow In dt2.Rows
                                        kU = False
                                        For Each x1 As String In lFactSQLite
                                            ' u1(0) is the invoice number and u1(1) the UUID, when
                                            ' present.
                                            Dim u1 As String() = x1.Split(",")
                                            Dim u2 As String = drw2.Item("OpeDoc_Uuid")
                                            If u1.Count > 1 Then
                                                If u1(1) = u2 Then
                                                    fsExisteUUID = True
                                                    Exit For
                                                Else
                                                    fsExisteUUID = False
                                                End If
                                            Else
                                                fsExisteUUID = True
                                                Exit For
                                            End If
                                        Next
                                        If fsExisteUUID Then
                                            kU = True
                                        Else
                                            kU = False
                                            Exit For
                                        End If
                                    Next

                                    ' Example: recorded "F1,U1|F2,U2" with current invoices F1 and
                                    ' F3 makes k1 False, so the order is sent again.
                                    If Not k1 Or Not kU Then
                                        dtFiltered.ImportRow(dr1)
                                    End If

                                End If
                            End If
                        End If

                    Else
                        'Importamos la orden de compra
                        dtFiltered.ImportRow(dr1)
                    End If

                Next
            End If

            ' Remisiones are filtered only by whether they are recorded, with no content
            ' comparison.
            dtRemisionesImport = dtRemisiones.Clone
            ' Indexed by column 1, which holds the year-plus-key text built below.
            dtSentRemisiones = ReadRemisionesSQLite(0)
            If dtSentRemisiones.Rows.Count > 0 Then
                idxSentRemisiones = BuildIndex(dtSentRemisiones, 1)
            End If

            ' The index was created at the start of this call, so with no recorded remisiones
            ' every one read is kept.
            If IsNothing(idxSentRemisiones) Or idxSentRemisiones.Count = 0 Then
                dtRemisionesImport = dtRemisiones.Copy
            Else
                For Each dr1 As DataRow In dtRemisiones.Rows
                    ' A row whose date cannot convert is skipped without being logged, so it is
                    ' not sent.
                    Try
                        Dim dtt1 As Date
                        dtt1 = dr1.Item("OpeDoc_Fec")
                        ' The key is the four-digit year followed by the trimmed document key, so
                        ' the same key in another year counts as a different remision.
                        Dim kexists As String = dtt1.Year.ToString + dr1.Item("OpeDoc_Cve").ToString().Trim()
                        If Not idxSentRemisiones.TryGetValue(kexists, rwPlu) Then
                            dtRemisionesImport.ImportRow(dr1)
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If

            ' t2 covers only the comparisons with recorded orders and remisiones.
            stw2.Stop()

            ' Trimming Data
            If dtOpeMoc.Columns.Contains("OpeMoc_Sub") Then
                ' Removed after the sum comparison so the helper column is not returned in OpeMoc.
                dtOpeMoc.Columns.Remove("OpeMoc_Sub")
            End If


            ' Trimming after filtering keeps the comparisons above working on the values as read.
            dtFiltered = Trim_Datatable(dtFiltered)
            dtOpeMoc = Trim_Datatable(dtOpeMoc)
            dtOpeDoc = Trim_Datatable(dtOpeDoc)
            dtOpeIns = Trim_Datatable(dtOpeIns)
            dtOpeOco = Trim_Datatable(dtOpeOco)
            dtRemisionesImport = Trim_Datatable(dtRemisionesImport)

        Catch ex As Exception
            ' Logged with the count of orders compared so far. The tables gathered up to the
            ' failure are still returned below.
            WriteActivityLog("ReadBDOpeOrdenesCompra 2 " & conta & " - " & ex.Message, 2, ex)
        End Try


        ' Table names are what CreateOrdenesCompra looks up.
        Try
            dtFiltered.TableName = "OpeOco"
            ds.Tables.Add(dtFiltered)

            dtOpeMoc.TableName = "OpeMoc"
            ds.Tables.Add(dtOpeMoc)

            dtOpeDoc.TableName = "OpeDoc"
            ds.Tables.Add(dtOpeDoc)

            dtOpeIns.TableName = "OpeIns"
            ds.Tables.Add(dtOpeIns)
            ' Shared index keyed by insumo id. CreateOrdenesCompra reads it after this call
            ' returns, so this call must come first.
            idxOpeIns = BuildIndex(dtOpeIns, 0)

            ' t1 is the SQL Server read time and t2 the comparison time. t3 is left for
            ' CreateOrdenesCompra to fill.
            Dim st As New DataTable
            st.Columns.Add("t1", GetType(Long))
            st.Columns.Add("t2", GetType(Long))
            st.Columns.Add("t3", GetType(Long))

            Dim str As DataRow = st.NewRow()
            str(0) = stw.ElapsedMilliseconds
            str(1) = stw2.ElapsedMilliseconds

            st.Rows.Add(str)
            st.TableName = "Stats"
            ds.Tables.Add(st)


            ' Only remisiones not yet recorded are included.
            dtRemisionesImport.TableName = "Remisiones"
            ds.Tables.Add(dtRemisionesImport)


        Catch ex As Exception
            WriteActivityLog("ReadBDOpeOrdenesCompra 3 - " & ex.Message, 2, ex)
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Reads type E and S documents and their lines, drops documents already recorded, and splits
    ''' the rest into Entradas and Salidas.
    ''' </summary>
    Public Function ReadBDOpeEntradasSalidas(fecha As String) As DataSet

        Dim ds As New DataSet
        ' One line declares all the tables, each starting as an empty DataTable.
        Dim dtFiltered, dtOpeDoc, dtEntradasSQL, dtSalidasSQL, dtOpeMov As New DataTable

        Dim strSQLQuery As String
        Dim con1 As SqlConnection

        Try

            ' Reset on each call. It stays empty when nothing is recorded.
            idxSentEntradasSalidas = New Dictionary(Of String, DataRow)

            'Leyendo Entradas y Salidas
            con1 = New SqlConnection(mStrBDOpeConn)

            ' Disposes the connection after both queries.
            Using con1

                '--------------------------------------------------------------
                ' Select del OpeDoc
                strSQLQuery = "
SELECT
    OpeDoc.OpeDoc_Con,
    OpeDoc.OpeDoc_Cve,
    OpeDoc.OpeDoc_Tip,
    OpeDoc.OpeDoc_Fac,
    OpeDoc.OpeDoc_Fec,
    OpeDoc.OpeDoc_Alo,
    OpeAlm.OpeAlm_Desc,
    OpeDoc.OpeDoc_Num,
    OpeDoc.OpeDoc_Nom,
    OpePrv.OpePrv_Rfc,
    OpeDoc.OpeDoc_SubTot,
    OpeDoc.OpeDoc_Iva
FROM
    dbo.OpeDoc
    JOIN dbo.OpePrv ON OpeDoc.OpeDoc_Num = OpePrv.OpePrv_Cve
    JOIN dbo.OpeAlm ON OpeDoc.OpeDoc_Alo = OpeAlm.OpeAlm_Clave
WHERE
    OpeDoc_Tip = 'S' OR OpeDoc_Tip = 'E'
ORDER BY
    OpeDoc_Tip, OpeDoc_Fac"

                ' The inner joins drop documents without a matching supplier or warehouse.
                Using command As New SqlCommand(strSQLQuery, con1)
                    command.CommandType = CommandType.Text
                    Using dAdapter As New SqlDataAdapter(command)
                        dAdapter.Fill(dtOpeDoc)
                    End Using
                End Using

                'Leyendo Contenido de Entradas y Salidas
                strSQLQuery = "
SELECT
    OpeMov.OpeMov_Con,
    RTRIM ( LTRIM ( OpeMov.OpeMov_Cve ) ) AS OpeMov_Cve,
    RTRIM ( LTRIM ( OpeMov.OpeMov_Ins ) ) AS OpeMov_Ins,
    RTRIM ( LTRIM ( OpeIns.OpeIns_Uco ) ) AS OpeIns_Uco,
    OpeMov.OpeMov_Can,
    OpeMov.OpeMov_Uni,
    OpeMov.OpeMov_Cto,
    OpeMov.OpeMov_Iva,
    OpeMov.OpeMov_Pes,
    RTRIM ( LTRIM ( OpeMov.OpeMov_Txt ) ) AS OpeMov_Txt
FROM
    dbo.OpeMov
    JOIN dbo.OpeIns ON OpeMov.OpeMov_Ins = OpeIns.OpeIns_Cve
WHERE
    OpeMov_Cve LIKE '1%' OR OpeMov_Cve LIKE '4%'
ORDER BY
    OpeMov_Cve"

                ' Lines whose key starts with '1' or '4', joined to OpeIns for the unit. The inner
                ' join drops lines whose insumo is not in the catalog. Key and text columns are
                ' trimmed in SQL.
                Using command As New SqlCommand(strSQLQuery, con1)
                    command.CommandType = CommandType.Text
                    Using dAdapter As New SqlDataAdapter(command)
                        dAdapter.Fill(dtOpeMov)
                    End Using
                End Using

            End Using


            ' SQLLITE ---------------------------------------------------
            dtFiltered = dtOpeDoc.Clone

            ' Recorded documents, indexed by column 0, which holds the year-plus-key text built
            ' below.
            dtSentEntradasSalidas = ReadEntradasSalidasSQLite(0)
            If dtSentEntradasSalidas.Rows.Count > 0 Then
                idxSentEntradasSalidas = BuildIndex(dtSentEntradasSalidas, 0)
            End If

            ' With nothing recorded, every document read is kept.
            If IsNothing(idxSentEntradasSalidas) Or idxSentEntradasSalidas.Count = 0 Then
                dtFiltered = dtOpeDoc.Copy
            Else
                ' Documents already recorded are dropped; their content is not compared.
                For Each dr1 As DataRow In dtOpeDoc.Rows
                    ' A row whose date cannot convert is skipped without being logged.
                    Try
                        Dim dtt1 As Date
                        dtt1 = dr1.Item("OpeDoc_Fec")
                        ' The four-digit year followed by the trimmed key, as for remisiones.
                        Dim kexists As String = dtt1.Year.ToString + dr1.Item("OpeDoc_Cve").ToString().Trim()
                        If Not idxSentEntradasSalidas.TryGetValue(kexists, rwPlu) Then
                            dtFiltered.ImportRow(dr1)
                        End If
                    Catch ex As Exception

                    End Try

                Next
            End If


            ' Trimmed so OpeDoc_Cve matches the OpeMov_Cve values that were trimmed in SQL.
            dtFiltered = Trim_Datatable(dtFiltered)


            ' Creamos la vista para las entradas
            Dim dv1 As New DataView(dtFiltered, "OpeDoc_Tip like 'E'", Nothing, DataViewRowState.CurrentRows)
            ' A LIKE pattern with no wildcard matches only the exact type 'E'.
            dtEntradasSQL = dv1.ToTable
            ' Creamos la vista para las salidas
            Dim dv2 As New DataView(dtFiltered, "OpeDoc_Tip like 'S'", Nothing, DataViewRowState.CurrentRows)
            dtSalidasSQL = dv2.ToTable

            ' The filtered documents stay together in OpeDoc, next to the split Entradas and
            ' Salidas tables.
            dtFiltered.TableName = "OpeDoc"
            ds.Tables.Add(dtFiltered)

            dtEntradasSQL.TableName = "Entradas"
            ds.Tables.Add(dtEntradasSQL)

            dtSalidasSQL.TableName = "Salidas"
            ds.Tables.Add(dtSalidasSQL)

            ' OpeMov is not filtered, so it includes lines of documents already recorded.
            ' CreateEntradasSalidas picks the lines for each document it outputs.
            dtOpeMov.TableName = "OpeMov"
            ds.Tables.Add(dtOpeMov)

        Catch ex As Exception
            ' An exception before the tables are added leaves the DataSet with none, which
            ' CreateEntradasSalidas turns into status 500.
            WriteActivityLog("ReadBDOpeEntradasSalidas 2 - " & ex.Message, 2, ex)
        End Try

        Return ds

    End Function
End Class
