''' <summary>
''' Checks that ReadIniFile writes a default settings.ini when the file is missing and loads those
''' defaults. It also checks that values written by SaveIniFile come back through ReadIniFile
''' unchanged, while sections the test never sets stay in the file.
''' </summary>
<TestFixture>
Public Class SettingsTests
    <SetUp>
    Public Sub SetUp()
        UseTempFolder()
    End Sub

    <Test>
    Public Sub MissingFileWritesDefaultsAndLoadsThemWithOrdenesDeCompra()
        ' Both fields start with values other than the defaults, so the asserts below prove that
        ' ReadIniFile overwrote them.
        mBolSendEntSal = 0
        mStrRemisionesPrefijo = "XX"
        Assert.IsTrue(ReadIniFile(mPathINIFile, True))
        Assert.IsTrue(File.Exists(mPathINIFile))
        Assert.AreEqual("000999", mStrOpeLic)
        Assert.AreEqual(1, mBolSendEntSal)
        Assert.AreEqual("RM", mStrRemisionesPrefijo)
        Assert.AreEqual("001", mStrEstablecimiento)
        ' Reading with the second argument True must also leave the SQLite file created at
        ' mPathDBFile.
        Assert.IsTrue(File.Exists(mPathDBFile))
    End Sub

    <Test>
    Public Sub SaveThenReadKeepsEditedValuesAndUnmanagedSections()
        Directory.CreateDirectory(Path.GetDirectoryName(mPathINIFile))
        Assert.IsTrue(CreateIniFile(mPathINIFile))
        mStrEstablecimiento = "077"
        mStrOpeSvrSQL = "127.0.0.1,1"
        mStrPdvSvrSQL = "127.0.0.1,1"
        mStrUriOrdenesCompra = "http://127.0.0.1:1/api/oc/"
        mStrRFCDescartar = "XEXX010101000"
        mBolSendCatalogs = 1
        Assert.IsTrue(SaveIniFile(mPathINIFile, True))

        ' Clearing the edited fields makes the values checked after ReadIniFile come only from the
        ' saved file.
        mStrEstablecimiento = Nothing
        mStrUriOrdenesCompra = Nothing
        mStrRFCDescartar = Nothing
        mBolSendCatalogs = 0
        Assert.IsTrue(ReadIniFile(mPathINIFile, True))
        Assert.AreEqual("077", mStrEstablecimiento)
        Assert.AreEqual("http://127.0.0.1:1/api/oc/", mStrUriOrdenesCompra)
        Assert.AreEqual("XEXX010101000", mStrRFCDescartar)
        Assert.AreEqual(1, mBolSendCatalogs)
        ' The test never sets this card code, so it must come from the file that CreateIniFile
        ' wrote and SaveIniFile kept.
        Assert.AreEqual("92102", dictTarjetas("credito"))
        StringAssert.Contains("[Clasificacion]", File.ReadAllText(mPathINIFile))
        StringAssert.Contains("bebidas", File.ReadAllText(mPathINIFile))
    End Sub
End Class
