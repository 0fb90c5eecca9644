Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports OrdenesCompraPOST

''' <summary>
''' "Generar y Enviar Archivos" and the unattended /post, with the SQL Server stand-in and the web
''' API stand-in on free loopback ports.
''' </summary>
<TestFixture>
Public Class FormSendTests
    ''' <summary>
    ''' Kept so WrongTokenShowsUnauthorizedAndRecordsNothing can rewrite the settings with the same
    ''' port and another token.
    ''' </summary>
    Private mApiPort As Integer

    <SetUp>
    Public Sub SetUp()
        mApiPort = StartStandIns()
    End Sub

    ' A fresh temp folder, both stand-ins, and settings.ini pointing at them; returns the API port.
    Friend Shared Function StartStandIns() As Integer
        Dim root As String = UseTempFolder()
        WriteSettings(StartSqlServer(root & "sql"))
        Dim port As Integer = StartWebApi(root & "api")
        PointSettingsAtWebApi(port, ApiToken)
        Return port
    End Function

    <TearDown>
    Public Sub TearDown()
        StopWebApi()
        StopSqlServer()
    End Sub

    ''' <summary>Clicks "Generar y Enviar Archivos" and waits until the background send has ended.</summary>
    Friend Shared Sub SendAndWait(form As FrmOrdenesCompra)
        ' The send runs in the background with BtnSend disabled, so the loop pumps messages with
        ' DoEvents until the button is enabled again or 120 seconds pass. The wait ends as soon as
        ' the button reads enabled, so it only covers a send that has already disabled it when
        ' PerformClick returns.
        Dim btn As Button = Find(Of Button)(form, "BtnSend")
        btn.PerformClick()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until btn.Enabled OrElse sw.Elapsed.TotalSeconds > 120
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        ' A last DoEvents lets the updates still queued at the end of the send reach the form
        ' before the asserts read it.
        Application.DoEvents()
        Assert.IsTrue(btn.Enabled, "the send did not end")
    End Sub

    ''' <summary>The item count of list name in the JSON body the API stand-in kept in file.</summary>
    Friend Shared Function Count(file As String, name As String) As Integer
        ' A list missing from the body gives Nothing from the indexer and then fails on Count, so
        ' it never counts as 0.
        Return CType(JObject.Parse(IO.File.ReadAllText(file))(name), JArray).Count
    End Function

    <Test>
    Public Sub SendPostsTheThreeFilesRecordsThemAndASecondSendPostsOnlyWhatChanged()
        Using form As New FrmOrdenesCompra
            form.Show()
            SendAndWait(form)
            Dim shown As String = Find(Of TextBox)(form, "TxbTask").Text
            StringAssert.Contains("POSTED " & mPathAppDocs & "Data\ordenDeCompra.json", shown)
            StringAssert.Contains("2 Ordenes de Compra, 1 Remisiones", shown)
            StringAssert.Contains("1 Entradas, 1 Salidas", shown)
            StringAssert.Contains("POSTED " & mPathAppDocs & "Data\catalogos.json", shown)
            Assert.IsTrue(File.Exists(mPathAppDocs & "Data\catalogos.json"))

            Dim sent As String() = ApiFiles()
            Assert.AreEqual(3, sent.Length)
            StringAssert.EndsWith("_ordenes_compra.json", sent(0))
            StringAssert.EndsWith("_captura_catalogos.json", sent(1))
            StringAssert.EndsWith("_entradas_salidas.json", sent(2))
            Assert.AreEqual(File.ReadAllText(mPathAppDocs & "Data\ordenDeCompra.json"), File.ReadAllText(sent(0)))
            Assert.AreEqual(2, ReadOrdenDeCompraSQLite(1).Rows.Count)
            Assert.AreEqual(1, ReadRemisionesSQLite(1).Rows.Count)
            Assert.AreEqual(2, ReadEntradasSalidasSQLite(1).Rows.Count)

            ' Nothing changed between the sends, so the second send still posts three files, now
            ' with empty lists and "0 Ordenes de Compra, 0 Remisiones".
            SendAndWait(form)
            sent = ApiFiles()
            Assert.AreEqual(6, sent.Length)
            Assert.AreEqual(0, Count(sent(3), "ordenes_compra"))
            Assert.AreEqual(0, Count(sent(3), "remisiones"))
            Assert.AreEqual(0, Count(sent(5), "entradas") + Count(sent(5), "salidas"))
            StringAssert.Contains("0 Ordenes de Compra, 0 Remisiones", Find(Of TextBox)(form, "TxbTask").Text)
        End Using
    End Sub

    <Test>
    Public Sub WrongTokenShowsUnauthorizedAndRecordsNothing()
        PointSettingsAtWebApi(mApiPort, "wrong")
        Using form As New FrmOrdenesCompra
            form.Show()
            SendAndWait(form)
            StringAssert.Contains("Error POSTING file: " & mPathAppDocs & "Data\ordenDeCompra.json - Response: Unauthorized",
                                  Find(Of TextBox)(form, "TxbTask").Text)
        End Using
        Assert.AreEqual(0, ApiFiles().Length)
        Assert.AreEqual(0, ReadOrdenDeCompraSQLite(1).Rows.Count)
        Assert.AreEqual(0, ReadRemisionesSQLite(1).Rows.Count)
        Assert.AreEqual(0, ReadEntradasSalidasSQLite(1).Rows.Count)
    End Sub

    <Test>
    Public Sub GrabarWritesTheEditedFieldsAndTheNextStartShowsThem()
        Using form As New FrmOrdenesCompra
            form.Show()
            Find(Of TextBox)(form, "TxbSucursal").Text = "002"
            Find(Of TextBox)(form, "TxbTokenCat").Text = "other-token"
            Find(Of CheckBox)(form, "ChkEntSal").Checked = False
            Find(Of Button)(form, "BtnSave").PerformClick()
            StringAssert.Contains("Datos grabados correctamente.", Find(Of TextBox)(form, "TxbTask").Text)
        End Using
        ' The globals are cleared, and mBolSendEntSal is set to 1, so that reading back "002",
        ' "other-token" and 0 proves they came from the file and not from memory.
        mStrEstablecimiento = Nothing
        mStrTokenCatalogos = Nothing
        mBolSendEntSal = 1
        Assert.IsTrue(ReadIniFile(mPathINIFile, True))
        Assert.AreEqual("002", mStrEstablecimiento)
        Assert.AreEqual("other-token", mStrTokenCatalogos)
        Assert.AreEqual(0, mBolSendEntSal)

        ' Cleared again so that the second form can only show "002" if it reads the settings
        ' itself on start.
        mStrEstablecimiento = Nothing
        Using form As New FrmOrdenesCompra
            form.Show()
            Assert.AreEqual("002", Find(Of TextBox)(form, "TxbSucursal").Text)
            Assert.AreEqual("other-token", Find(Of TextBox)(form, "TxbTokenCat").Text)
            Assert.IsFalse(Find(Of CheckBox)(form, "ChkEntSal").Checked)
        End Using
    End Sub

    ''' <summary>
    ''' /post makes the form, whose Load calls SendFiles("today") straight from settings.ini (no
    ''' SaveIni) and ends the program; the test calls that same sub on a form it never shows.
    ''' </summary>
    <Test>
    Public Sub PostSendsFromTheSettingsFileWithoutTheForm()
        ' The form is never shown, so Load does not run; calling SendFiles directly posts from
        ' settings.ini alone. It gives the same three files and the same two orders as a first
        ' send from the form.
        Using form As New FrmOrdenesCompra
            form.SendFiles("today")
        End Using
        Dim sent As String() = ApiFiles()
        Assert.AreEqual(3, sent.Length)
        Assert.AreEqual(2, Count(sent(0), "ordenes_compra"))
        Assert.AreEqual(2, ReadOrdenDeCompraSQLite(1).Rows.Count)
    End Sub
End Class
