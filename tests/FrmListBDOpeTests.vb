''' <summary>
''' FrmList's "BDOpe" button reads the orders of BDOpe from the SQL Server stand-in.
''' </summary>
<TestFixture>
Public Class FrmListBDOpeTests
    <SetUp>
    Public Sub SetUp()
        Dim root As String = UseTempFolder()
        WriteSettings(StartSqlServer(root & "sqlserver"))
        ReadIniFile(mPathINIFile, True)
    End Sub

    <TearDown>
    Public Sub TearDown()
        StopSqlServer()
    End Sub

    <Test>
    Public Sub BDOpeListsTheOrdersNarrowedByRfcAndDiscardedRfc()
        Using frm As New OrdenesCompraPOST.FrmList()
            frm.Show()
            CType(frm.Controls.Find("Button1", True)(0), Button).PerformClick()
            Dim rows As BindingSource = CType(CType(frm.Controls.Find("DgvOco", True)(0), DataGridView).DataSource, BindingSource)
            ' "Filtrar RFC Descartar" is checked by the button: AAA010101AA1 is left out.
            Assert.AreEqual(2, rows.Count)
            CType(frm.Controls.Find("ChkFilterRFCDesc", True)(0), CheckBox).Checked = False
            Assert.AreEqual(3, rows.Count)
            CType(frm.Controls.Find("TxbRFCFilter", True)(0), TextBox).Text = "BBB"
            Assert.AreEqual("OC260001", rows.Cast(Of DataRowView)().Single()("OpeOco_Cve"))
        End Using
    End Sub
End Class
