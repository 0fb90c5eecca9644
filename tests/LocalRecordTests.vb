Imports System.Data.SQLite
Imports TalraVo.PdvOrders_Structures

''' <summary>
''' Each test gets a fresh temporary folder from UseTempFolder, so mPathDBFile names a new SQLite
''' file that Create_DB builds or migrates, and no test sees another's rows.
''' </summary>
<TestFixture>
Public Class LocalRecordTests
    <SetUp>
    Public Sub SetUp()
        UseTempFolder()
        ' The establishment "001" and the year "2026" set here feed the keys the tests expect. The
        ' remision with folio "77" is looked up as cve "202677", and the entrada key checked later
        ' also begins with 2026.
        mStrEstablecimiento = "001"
        mStrBDOpeYear = "2026"
    End Sub

    ''' <summary>
    ''' Opens its own connection and reads the table names from GetSchema("Tables"), so it sees what
    ''' the code under test committed through its own connections.
    ''' </summary>
    Private Shared Function Tables() As String()
        Using con As New SQLiteConnection(mStrSQLiteConnString)
            con.Open()
            Return con.GetSchema("Tables").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("TABLE_NAME"))).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row. It is also used to run INSERT batches of several
    ''' statements, where the returned value is ignored.
    ''' </summary>
    Private Shared Function Scalar(sql As String) As Object
        Using con As New SQLiteConnection(mStrSQLiteConnString)
            con.Open()
            Using cmd As New SQLiteCommand(sql, con)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' These are the tables a newly created file must contain at least. IsSupersetOf lets the file
    ''' hold extra tables as well.
    ''' </summary>
    Private Shared ReadOnly CurrentTables As String() = {"lastRun", "compras", "ordenesDeCompra", "remisiones", "lastRunOc", "entradassalidas", "parameters"}

    <Test>
    Public Sub CreateDbOnNewFileEndsWithCurrentTables()
        Assert.IsTrue(Create_DB())
        CollectionAssert.IsSupersetOf(Tables(), CurrentTables)
        Assert.AreEqual("cve", Scalar("SELECT name FROM pragma_table_info('remisiones') WHERE pk = 1"))
        ' Create_DB must also return True when run on a file that already has the current layout.
        Assert.IsTrue(Create_DB(), "a second run on an up-to-date file")
    End Sub

    <Test>
    Public Sub CreateDbMigratesOlderLayout()
        ' Builds an older layout first. ordenesDeCompra has no statusSent column, and remisiones
        ' is keyed by remision, so Create_DB has to migrate both.
        SQLiteConnection.CreateFile(mPathDBFile)
        Using con As New SQLiteConnection(mStrSQLiteConnString)
            con.Open()
            Using cmd As New SQLiteCommand("CREATE TABLE ordenesDeCompra (ordenDeCompra VARCHAR(10) NOT NULL PRIMARY KEY, fecha DATETIME, subTotal DECIMAL, total DECIMAL, itemsCount INTEGER, facturas VARCHAR(1024), status VARCHAR(30), sucursal VARCHAR(5) NOT NULL, dateSent DATETIME);" &
                "INSERT INTO ordenesDeCompra (ordenDeCompra, sucursal) VALUES ('OC1', '001');" &
                "CREATE TABLE remisiones (remision VARCHAR(50) NOT NULL PRIMARY KEY, fecha DATETIME, subTotal DECIMAL, total DECIMAL, itemsCount INTEGER, status VARCHAR(30), sucursal VARCHAR(5) NOT NULL, dateSent DATETIME, statusSent INTEGER DEFAULT 1);" &
                "INSERT INTO remisiones (remision, sucursal, dateSent) VALUES ('RM7', '001', '2025-11-20');", con)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        Assert.IsTrue(Create_DB())
        ' After the migration the old remisiones table stays beside the rebuilt one under the name
        ' _remisiones_old.
        CollectionAssert.IsSupersetOf(Tables(), {"ordenesDeCompra", "remisiones", "_remisiones_old", "lastRunOc", "entradassalidas", "parameters"})
        Assert.AreEqual("cve", Scalar("SELECT name FROM pragma_table_info('remisiones') WHERE pk = 1"))
        ' Orders that existed before the migration are expected to get statusSent 1.
        Assert.AreEqual(1L, Scalar("SELECT statusSent FROM ordenesDeCompra WHERE ordenDeCompra = 'OC1'"), "older rows count as sent")
        Assert.AreEqual("RM7", Scalar("SELECT remision FROM remisiones"), "older remisiones are copied")
    End Sub

    <Test>
    Public Sub FirstSaveStoresOneAndSecondSaveTwo()
        Create_DB()
        Dim orden As New ordenDeCompra With {.folio = "OC1", .fecha = "2026-03-01", .subtotal = 10, .total = 11.6D, .estatus = "1",
            .contenido = New List(Of contenidoOrdenCompra) From {New contenidoOrdenCompra()},
            .surtidas = New List(Of facturaOrdenCompra) From {New facturaOrdenCompra With {.factura = "F1", .factura_uuid = "U1"}}}
        Dim rem1 As New remision With {.remision = "RM7", .folio = "77", .fecha = "2026-03-02", .proveedor = "P1",
            .contenido = New List(Of contenidoRemision)}
        ' One entrada with folio 5 for sucursal 001 and no salidas.
        Dim entSal As String = "{""entradas"":[{""folio"":""5"",""sucursal"":""001"",""sucursal_nombre"":""X"",""fecha"":""2026-03-03"",""contenido"":[]}],""salidas"":[]}"

        ' The same three records are saved twice. Each save must report 1 record, and statusSent
        ' must equal the pass number (1, then 2), so saving an existing key again raises the count
        ' instead of adding a row.
        For expected As Integer = 1 To 2
            Assert.AreEqual(1, SaveOrdenesDeCompraSQLite(New List(Of ordenDeCompra) From {orden}))
            Assert.AreEqual(1, SaveRemisionesSQLite(New List(Of remision) From {rem1}))
            Assert.AreEqual(1, SaveEntradasSalidasSQLite(entSal, 1))
            Assert.AreEqual(CLng(expected), Scalar("SELECT statusSent FROM ordenesDeCompra WHERE ordenDeCompra = 'OC1'"))
            Assert.AreEqual(CLng(expected), Scalar("SELECT statusSent FROM remisiones WHERE cve = '202677'"))
            Assert.AreEqual(CLng(expected), Scalar("SELECT statusSent FROM entradassalidas WHERE cve = '202610015'"))
        Next
        Assert.AreEqual("RM7", Scalar("SELECT remision FROM remisiones WHERE cve = '202677'"))
        Assert.AreEqual("F1,U1", Scalar("SELECT facturas FROM ordenesDeCompra"))
    End Sub

    <Test>
    Public Sub BatchSaveFailingOnALaterRowSavesNothingAndSaysSo()
        Create_DB()
        Dim ok As New remision With {.remision = "RM7", .folio = "77", .fecha = "2026-03-02", .proveedor = "P1", .contenido = New List(Of contenidoRemision)}
        ' This record has no proveedor. The batch must return 0 and leave the table empty even
        ' though the first record is valid, so the whole batch is kept or dropped together.
        Dim noProveedor As New remision With {.remision = "RM8", .folio = "78", .fecha = "2026-03-02", .contenido = New List(Of contenidoRemision)}
        Assert.AreEqual(0, SaveRemisionesSQLite(New List(Of remision) From {ok, noProveedor}))
        Assert.AreEqual(0L, Scalar("SELECT COUNT(*) FROM remisiones"))
    End Sub

    <Test>
    Public Sub ReadLeavesOutRowsMarkedZero()
        Create_DB()
        ' Each table gets one row with statusSent 0 and one with a nonzero value, so the reads can
        ' show which rows they leave out.
        Scalar("INSERT INTO ordenesDeCompra (ordenDeCompra, sucursal, statusSent) VALUES ('A', '001', 0), ('B', '001', 2);" &
               "INSERT INTO remisiones (remision, cve, proveedor, sucursal, statusSent) VALUES ('R1', '1', 'P', '001', 0), ('R2', '2', 'P', '001', 1);" &
               "INSERT INTO entradassalidas (cve, folio, tipo, proveedor, sucursal, statusSent) VALUES ('E1', '1', 'E', 'P', '001', 0), ('E2', '2', 'E', 'P', '001', 1);")
        ' With argument 0 the order marked 0 is left out and only B comes back. With argument 1
        ' both orders come back.
        Assert.AreEqual(1, ReadOrdenDeCompraSQLite(0).Rows.Count)
        Assert.AreEqual(2, ReadOrdenDeCompraSQLite(1).Rows.Count)
        Assert.AreEqual("R2", ReadRemisionesSQLite(0).Rows(0)("remision"))
        Assert.AreEqual(1, ReadEntradasSalidasSQLite(0).Rows.Count)
    End Sub

    <Test>
    Public Sub FixRemisionCvePrefixesTheYearOnce()
        Create_DB()
        ' A cve of "1234" has no year in front of it.
        Scalar("INSERT INTO remisiones (remision, cve, proveedor, sucursal) VALUES ('R1', '1234', 'P', '001')")
        FixRemisionCve()
        ' The second call must not add the year again: the result stays "20261234" rather than
        ' "202620261234".
        FixRemisionCve()
        Assert.AreEqual("20261234", Scalar("SELECT cve FROM remisiones"))
    End Sub

    <Test>
    Public Sub ChecksumEAN13OnKnownCodes()
        ' The check digit uses weights that alternate 1 and 3 from the left. For 590123412345 the
        ' sum is 5+0+2+4+2+4 = 17 plus 3×(9+1+3+1+3+5) = 66, giving 83, and (10 − 83 mod 10) mod
        ' 10 = 7.
        Assert.AreEqual(7, ChecksumEAN13("590123412345"))
        Assert.AreEqual(1, ChecksumEAN13("400638133393"))
        Assert.AreEqual(0, ChecksumEAN13("000000000000"), "a multiple of ten gives 0, not 10")
        ' Only the digits 000000000012 count: 1×1 + 2×3 = 7, so the check digit is 3.
        Assert.AreEqual(3, ChecksumEAN13("0000-0000-0012"), "non-digits are skipped")
    End Sub
End Class
