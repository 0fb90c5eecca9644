<TestFixture>
Public Class SettingsTests
    <SetUp>
    Public Sub SetUp()
        UseTempFolder()
    End Sub

    <Test>
    Public Sub MissingFileWritesDefaultsAndLoadsThemWithOrdenesDeCompra()
        mBolSendEntSal = 0
        mStrRemisionesPrefijo = "XX"
        Assert.IsTrue(ReadIniFile(mPathINIFile, True))
        Assert.IsTrue(File.Exists(mPathINIFile))
        Assert.AreEqual("000999", mStrOpeLic)
        Assert.AreEqual(1, mBolSendEntSal)
        Assert.AreEqual("RM", mStrRemisionesPrefijo)
        Assert.AreEqual("001", mStrEstablecimiento)
        Assert.IsTrue(File.Exists(mPathDBFile))
    End Sub
End Class
