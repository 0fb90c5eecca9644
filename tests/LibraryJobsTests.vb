Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each TalraVo job through its own entry point, against the SQL Server stand-in serving the
''' sample BDPdv, BDOpe_000999_2026 and BDSeg (stubs/SqlServer/data).
''' </summary>
<TestFixture>
Public Class LibraryJobsTests
    ''' <summary>
    ''' Kept so tests can rewrite the settings for this server, with clasificacion on or with BDPdv
    ''' on another port.
    ''' </summary>
    Private port As Integer

    <SetUp>
    Public Sub SetUp()
        Dim root As String = UseTempFolder()
        port = StartSqlServer(root & "sqlserver")
        WriteSettings(port)
    End Sub

    <TearDown>
    Public Sub TearDown()
        StopSqlServer()
    End Sub

    <Test>
    Public Sub GetOrdersGivesOneTicketPerAccountWithItsProducts()
        Dim orders As New PdvOrders()
        orders.GetOrders("g", "127.0.0.1", "/orders", "1", "test", "GET")
        ' A second call on the same instance answers the same, not the tables read twice.
        Dim resp As JObject = JObject.Parse(orders.GetOrders("g", "127.0.0.1", "/orders", "1", "test", "GET"))
        Assert.AreEqual("200", CStr(resp("status")))
        ' The tickets come as a JSON string inside the response, so they are parsed a second time.
        ' Account AB7 comes first with 200.00 and its PLUs in ascending order.
        Dim tickets As JArray = JArray.Parse(CStr(resp("ticket")))
        Assert.AreEqual(3, tickets.Count)
        Assert.AreEqual("AB7", CStr(tickets(0)("cheque")))
        Assert.AreEqual(200D, CDec(tickets(0)("monto")))
        Assert.AreEqual({"10001", "10002", "30001", "50001"}, tickets(0)("productos").Select(Function(p) CStr(p("plu"))).ToArray())
    End Sub

    <Test>
    Public Sub GenerateTicketsGivesTheClosedAccountsWithBarcodeAndPaymentsLargestFirst()
        Dim pdv As New PdvTickets()
        pdv.GenerateTickets("today")
        ' As with GetOrders, the second call on one instance is the one checked.
        Dim resp As JObject = JObject.Parse(pdv.GenerateTickets("today"))
        Assert.AreEqual("200", CStr(resp("status")))
        Dim tickets As JToken = resp("ticketsResponse")("ticket")
        Assert.AreEqual({345, 346}, tickets.Select(Function(t) CInt(t("numero"))).ToArray())
        Dim t1 As JToken = tickets(0)
        Assert.AreEqual(20.5D, CDec(t1("cambio")))
        Assert.AreEqual(232D, CDec(t1("total")))
        Assert.AreEqual(15D, CDec(t1("propina")))
        Assert.AreEqual(3, CInt(t1("localizacion")))
        ' Branch 001, folio 000345, last payment 03/05/26, check digit of "000345030526".
        Assert.AreEqual("0010003450305268", CStr(t1("barcode")))
        ' The three payments add up to the total: 158.80 + 50.00 + 23.20 = 232.00. Change 20.50
        ' and tip 15.00 are separate fields.
        Assert.AreEqual({158.8D, 50D, 23.2D}, t1("forma_pago").Select(Function(p) CDec(p("monto"))).ToArray())
    End Sub

    <Test>
    Public Sub GenerateAuditoriaTotalsPaymentsCategoriesDiscountsAndCardsPerTerminal()
        Dim aud As New PdvAud()
        ' The first call is discarded and the second is checked. GenerateAuditoria returns an
        ' object, hence the CStr before parsing.
        aud.GenerateAuditoria("today", True)
        Dim data As JToken = JObject.Parse(CStr(aud.GenerateAuditoria("today", True)))("audResponse")("data")
        ' tarjeta 150.00 is the sum of the three terminals below, 80 + 20 + 50. Change is reported
        ' as a negative amount.
        Assert.AreEqual(158.8D, CDec(data("efectivo")))
        Assert.AreEqual(150D, CDec(data("tarjeta")))
        Assert.AreEqual(16D, CDec(data("cxc")))
        Assert.AreEqual(-20.5D, CDec(data("cambio")))
        ' PdvPrm_VecSup 00112222: PLUs 1 and 2 food, 3 and 4 drink, the rest other.
        Assert.AreEqual({116D, 174D, 58D}, {CDec(data("alimentos")), CDec(data("bebidas")), CDec(data("otros"))})
        ' The 23.20 discount is a tenth of account 1 (232.00).
        Assert.AreEqual({11.6D, 5.8D, 5.8D}, {CDec(data("alimentos_descuentos")), CDec(data("bebidas_descuentos")), CDec(data("otros_descuentos"))})
        ' Card amounts come as strings with two decimals, one property per terminal.
        Dim cards As JToken = data("tarjeta_contenido")(0)
        Assert.AreEqual({"80.00", "20.00", "50.00"}, {CStr(cards("AMEX1")), CStr(cards("T2DEBITO")), CStr(cards("T3CREDITO"))})
    End Sub

    <Test>
    Public Sub GenerateAuditoriaTakesTheCategoriesFromTheIniWhenClasificacionIsOn()
        ' Rewriting the settings with clasificacion on moves the amount that was counted as other
        ' into drinks: 174 + 58 = 232. Food stays 116, and the total 348 is unchanged.
        WriteSettings(port, clasificacion:=True)
        Dim data As JToken = JObject.Parse(CStr(New PdvAud().GenerateAuditoria("today", True)))("audResponse")("data")
        ' [Clasificacion] bebidas=3,4,5 alimentos=1,2 otros=9
        Assert.AreEqual({116D, 232D, 0D}, {CDec(data("alimentos")), CDec(data("bebidas")), CDec(data("otros"))})
    End Sub

    <Test>
    Public Sub GenerateComprasGivesTheInvoicesAfterTheLastRunWithLinesAndTotals()
        ' The settings are read before SaveLastRun, and lastCon 1 makes GenerateCompras return
        ' only what came after it: FB200 and RM300. lastRun.lastCon then moves to 3.
        Assert.IsTrue(ReadIniFile(mPathINIFile, False))
        SaveLastRun(New PdvOrders_Structures.lastRun_Data With {.lastCon = 1, .lastCount = 1})
        Dim resp As JObject = JObject.Parse(New OpeCompras().GenerateCompras())
        Assert.AreEqual("200", CStr(resp("status")))
        Assert.AreEqual({"FB200", "RM300"}, resp("facturas").Select(Function(f) CStr(f("folio"))).ToArray())
        Dim fb As JToken = resp("comprasResponse")("facturas")(0)("factura")
        Assert.AreEqual("2026-03-03", CStr(fb("fecha")))
        Assert.AreEqual(1, fb("contenido").Count())
        ' FB200's subtotal 150.00 and iva 24.00 (16% of 150) give the total of 174.00.
        Assert.AreEqual({150D, 24D, 174D}, {CDec(fb("subtotal")), CDec(fb("iva")), CDec(fb("total"))})
        Assert.AreEqual(3, CInt(resp("lastRun")("lastCon")))
    End Sub

    <Test>
    Public Sub GenerateCatalogosGivesTheFiveCataloguesWithSeleccionesExpanded()
        ' The counts follow the key order grupos, selecciones, almacenes, clasificacion, insumos.
        Dim cat As JToken = JObject.Parse(New OpeCompras().GenerateCatalogos("g", "127.0.0.1", "/cat", "1", "test", "GET"))("catalogosResponse")("catalogos")
        Assert.AreEqual({2, 3, 2, 2, 2}, {"grupos", "selecciones", "almacenes", "clasificacion", "insumos"}.Select(Function(k) cat(k).Count()).ToArray())
        Assert.AreEqual("Bebidas", CStr(cat("grupos")(1)("descripcion")))
        Assert.AreEqual("001", CStr(cat("clasificacion")(0)("id")))
        ' OpeIns_Sel "0110" selects 001 and 002.
        Assert.AreEqual({"001", "002"}, cat("insumos")(0)("seleccion").Select(Function(s) CStr(s("id"))).ToArray())
    End Sub

    <Test>
    Public Sub GenerateOrdenesCompraLeavesOutWhatWasSavedUnlessItsLinesChanged()
        Dim first = ReadOrdenes()
        Dim ordenes As List(Of PdvOrders_Structures.ordenDeCompra) = first.ordenesDeCompraResponse.ordenes_compra
        ' OC260003 belongs to the supplier with the discarded RFC.
        Assert.AreEqual({"OC260001", "OC260002"}, ordenes.Select(Function(o) o.folio).ToArray())
        Assert.AreEqual({"pendiente", "surtida"}, ordenes.Select(Function(o) o.estatus).ToArray())
        Assert.AreEqual(2, ordenes(0).contenido.Count)
        ' OC260001 has two lines, subtotal 225.00 and total 261.00, with one invoice, FA100. RM300
        ' is its only remision.
        Assert.AreEqual({225D, 261D}, {ordenes(0).subtotal, ordenes(0).total})
        Assert.AreEqual("FA100", ordenes(0).surtidas.Single().factura)
        Assert.AreEqual("RM300", first.ordenesDeCompraResponse.remisiones.Single().remision)
        ' Once both orders and the remision are saved to SQLite, the next run returns empty lists.
        SaveOrdenesDeCompraSQLite(ordenes)
        SaveRemisionesSQLite(first.ordenesDeCompraResponse.remisiones)

        Dim second = ReadOrdenes()
        Assert.AreEqual(0, second.ordenesDeCompraResponse.ordenes_compra.Count)
        Assert.AreEqual(0, second.ordenesDeCompraResponse.remisiones.Count)

        ' OC260001's recorded invoice FA100 now comes after a new one, FA099.
        Execute("UPDATE OpeDoc SET OpeDoc_Fac = @p0, OpeDoc_Uuid = @p1 WHERE OpeDoc_Con = @p2", "FA099", "UUID-0099", "1")
        ' Each Execute must change exactly one row. The order now has two invoices, and it is
        ' returned again because that set changed. Saving it at the next step keeps that change
        ' from being why it appears in the third run.
        Execute("INSERT INTO OpeDoc VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)", "6", "C0006", "C",
                "FA100", "2026-03-02 10:00:00", "001", "P001", "Proveedora del Norte SA", "UUID-0001", "0001", "125", "20", "1")
        Dim withNewInvoice = ReadOrdenes().ordenesDeCompraResponse.ordenes_compra
        Assert.AreEqual({"FA099", "FA100"}, withNewInvoice.Single().surtidas.Select(Function(f) f.factura).ToArray())
        SaveOrdenesDeCompraSQLite(withNewInvoice)

        Execute("UPDATE OpeMoc SET OpeMoc_Can = @p0 WHERE OpeMoc_Con = @p1", "12", "1")
        Dim third = ReadOrdenes()
        Assert.AreEqual("OC260001", third.ordenesDeCompraResponse.ordenes_compra.Single().folio)
        Assert.AreEqual(250D, third.ordenesDeCompraResponse.ordenes_compra.Single().subtotal)
    End Sub

    ''' <summary>Runs sql on BDOpe with the values as @p0, @p1, ...; it must change one row.</summary>
    Private Shared Sub Execute(sql As String, ParamArray values As String())
        ' All values are sent as string parameters and the server converts them to the column
        ' types. The single-row assert turns a WHERE that matches nothing into a test failure.
        Using con As New SqlConnection(mStrBDOpeConn)
            Using cmd As New SqlCommand(sql, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                con.Open()
                Assert.AreEqual(1, cmd.ExecuteNonQuery())
            End Using
        End Using
    End Sub

    Private Shared Function ReadOrdenes() As PdvOrders_Structures.ordenesDeCompraInternal
        ' The status is checked before returning, so every caller fails at once on a run that did
        ' not answer 200.
        Dim resp = JsonConvert.DeserializeObject(Of PdvOrders_Structures.ordenesDeCompraInternal)(
            New OpeCompras().GenerateOrdenesCompra("today", "g", "127.0.0.1", "/oc", "1", "test", "GET"))
        Assert.AreEqual("200", resp.status)
        Return resp
    End Function

    <Test>
    Public Sub GenerateEntradasSalidasLeavesOutTheSavedOnes()
        Dim ops As New OpeCompras()
        Dim resp = JsonConvert.DeserializeObject(Of PdvOrders_Structures.entradassalidasInternal)(
            ops.GenerateEntradasSalidas("today", "g", "127.0.0.1", "/es", "1", "test", "GET")).entradasSalidasResponse
        Dim entrada As PdvOrders_Structures.entrada = resp.entradas.Single()
        Assert.AreEqual("E0001", entrada.folio)
        Assert.AreEqual(2, entrada.contenido.Count)
        ' 87.50 + 16.00 = 103.50. The two saves together record 2, which is the one entrada plus
        ' the one salida.
        Assert.AreEqual({87.5D, 16D, 103.5D}, {entrada.subtotal, entrada.iva, entrada.total})
        Assert.AreEqual("S0001", resp.salidas.Single().folio)
        Dim data As String = JsonConvert.SerializeObject(resp)
        Assert.AreEqual(2, SaveEntradasSalidasSQLite(data, 1) + SaveEntradasSalidasSQLite(data, 4))

        ' The same instance is called again after the save, and both lists are now empty.
        Dim again As JObject = JObject.Parse(ops.GenerateEntradasSalidas("today", "g", "127.0.0.1", "/es", "1", "test", "GET"))
        Assert.AreEqual(0, again("entradasSalidasResponse")("entradas").Count())
        Assert.AreEqual(0, again("entradasSalidasResponse")("salidas").Count())
    End Sub

    <Test>
    Public Sub FrmListBDOpeListsTheOrdersNarrowedByRfcAndDiscardedRfc()
        ' The Boolean ReadIniFile returns is not checked here.
        ReadIniFile(mPathINIFile, True)
        Using frm As New OrdenesCompraPOST.FrmList()
            frm.Show()
            ' Button1 loads the orders and checks ChkFilterRFCDesc, leaving out the discarded RFC;
            ' a second load keeps that check.
            Find(Of Button)(frm, "Button1").PerformClick()
            Dim rows As BindingSource = CType(Find(Of DataGridView)(frm, "DgvOco").DataSource, BindingSource)
            ' "Filtrar RFC Descartar" is checked by the button: AAA010101AA1 is left out.
            Assert.AreEqual(2, rows.Count)
            Find(Of Button)(frm, "Button1").PerformClick()
            Assert.AreEqual(2, rows.Count, "a second load, with the box already checked")
            ' Unchecking brings the third order back. "B[B" gives zero rows instead of an error,
            ' so the bracket is taken as text.
            Find(Of CheckBox)(frm, "ChkFilterRFCDesc").Checked = False
            Assert.AreEqual(3, rows.Count)
            Find(Of TextBox)(frm, "TxbRFCFilter").Text = "BBB"
            Assert.AreEqual("OC260001", rows.Cast(Of DataRowView)().Single()("OpeOco_Cve"))
            Find(Of TextBox)(frm, "TxbRFCFilter").Text = "B[B"
            Assert.AreEqual(0, rows.Count)
        End Using
    End Sub

    <Test>
    Public Sub FrmOcoBDOpeKeepsTheDiscardedRfcOnASecondLoadAndTakesQuotesAndBracketsInItsFilters()
        ReadIniFile(mPathINIFile, True)
        Using frm As New OrdenesCompraPOST.FrmOco()
            frm.Show()
            ' Loaded twice, as with FrmList, and the discarded RFC is still left out.
            Find(Of Button)(frm, "Button1").PerformClick()
            Find(Of Button)(frm, "Button1").PerformClick()
            Dim rows As BindingSource = CType(Find(Of DataGridView)(frm, "DgvOco").DataSource, BindingSource)
            Assert.AreEqual(2, rows.Count)
            ' A quote and brackets in either filter give zero rows, not a filter syntax error.
            Find(Of TextBox)(frm, "TxbRFCFilter").Text = "O'B[B]"
            Assert.AreEqual(0, rows.Count)
            Find(Of Button)(frm, "Button2").PerformClick()
            Find(Of TextBox)(frm, "TxbOcoFilter").Text = "O'C[2]"
            Assert.AreEqual(0, rows.Count)
        End Using
    End Sub

    <Test>
    Public Sub ReadIniFileTakesTheOperationsYearFromBDSeg()
        Assert.IsTrue(ReadIniFile(mPathINIFile, True))
        ' The vector is twelve four-digit years, 2015 to 2026, and the BDOpe name ends with the
        ' last one.
        Assert.AreEqual("201520162017201820192020202120222023202420252026", mStrYearVector)
        Assert.AreEqual("BDOpe_000999_2026", mStrBDOpe)
    End Sub

    <Test>
    Public Sub GetOrdersAnswersItsErrorStatusWhenBDPdvIsUnreachable()
        ' Only BDPdv points at a closed port, so one connection waits out its 10-second timeout.
        File.WriteAllText(mPathINIFile, File.ReadAllText(mPathINIFile).Replace("BDPdv_SQLServer=127.0.0.1," & port, "BDPdv_SQLServer=127.0.0.1," & FreePort()))
        Dim resp As JObject = JObject.Parse(New PdvOrders().GetOrders("g", "127.0.0.1", "/orders", "1", "test", "GET"))
        Assert.AreEqual("500", CStr(resp("status")))
        Assert.AreEqual("Error en BDPdv", CStr(resp("msg")))
    End Sub
End Class
