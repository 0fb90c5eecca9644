Imports System.Drawing
Imports OrdenesCompraPOST

''' <summary>
''' The "------" window (FrmList) of what was sent, and the two input boxes it opens.
''' </summary>
<TestFixture>
Public Class FormListTests
    <SetUp>
    Public Sub SetUp()
        FormSendTests.StartStandIns()
    End Sub

    <TearDown>
    Public Sub TearDown()
        StopWebApi()
        StopSqlServer()
    End Sub

    ''' <summary>Opens FrmList through the main form's "------" button.</summary>
    Private Shared Function OpenList(main As FrmOrdenesCompra) As FrmList
        ' DoEvents lets the click's messages run so the list is open before the lookup. Single
        ' fails when no FrmList or more than one is open, so every list opened here must be
        ' disposed, as the Using blocks do.
        Find(Of Button)(main, "BtnDiasAnt").PerformClick()
        Application.DoEvents()
        Return Application.OpenForms.OfType(Of FrmList)().Single()
    End Function

    ''' <summary>
    ''' The rows are copied at the time of the call, so after a filter or a button changes the grid
    ''' the caller must call again rather than reuse the list.
    ''' </summary>
    Private Shared Function Rows(list As FrmList) As List(Of DataGridViewRow)
        Return Find(Of DataGridView)(list, "DgvOco").Rows.Cast(Of DataGridViewRow)().ToList()
    End Function

    Private Shared Function RowOf(list As FrmList, column As String, value As String) As DataGridViewRow
        ' Single fails the test when no row or several rows carry the value; the cell is compared
        ' as text through CStr.
        Return Rows(list).Single(Function(r) CStr(r.Cells(column).Value) = value)
    End Function

    <Test>
    Public Sub ListsShowWhatWasSentAndMarkingMakesTheNextSendPostItAgain()
        Using main As New FrmOrdenesCompra
            main.Show()
            FormSendTests.SendAndWait(main)
            Using list As FrmList = OpenList(main)
                ' After one send both orders are listed in folio order, and an order that was sent
                ' and not marked stays White.
                Assert.AreEqual({"OC260001", "OC260002"}, Rows(list).Select(Function(r) CStr(r.Cells("ordenDeCompra").Value)).ToArray())
                Assert.AreEqual(Color.White, RowOf(list, "ordenDeCompra", "OC260001").Cells(0).Style.BackColor)

                ' "0002" narrows the list to OC260002. "[0002]" shows nothing because the brackets
                ' are matched as part of the text. Clearing the box brings every row back before
                ' the marking steps.
                Find(Of TextBox)(list, "TxbOcoFilter").Text = "0002"
                Assert.AreEqual(1, Rows(list).Count)
                Find(Of TextBox)(list, "TxbOcoFilter").Text = "[0002]"
                Assert.AreEqual(0, Rows(list).Count)
                Find(Of TextBox)(list, "TxbOcoFilter").Text = ""

                RowOf(list, "ordenDeCompra", "OC260001").Selected = True
                ' Marking a sent order with BtnDel turns it Yellow.
                Find(Of Button)(list, "BtnDel").PerformClick()
                Assert.AreEqual(Color.Yellow, RowOf(list, "ordenDeCompra", "OC260001").Cells(0).Style.BackColor)

                ' Button4 shows the remisiones, and only RM300 is listed. Button5 shows a list of
                ' two rows, and marking S0001 puts its statusSent at 0, read back as a Long.
                Find(Of Button)(list, "Button4").PerformClick()
                Assert.AreEqual("RM300", CStr(Rows(list).Single().Cells("remision").Value))

                Find(Of Button)(list, "Button5").PerformClick()
                Assert.AreEqual(2, Rows(list).Count)
                RowOf(list, "folio", "S0001").Selected = True
                Find(Of Button)(list, "BtnDel").PerformClick()
                Assert.AreEqual(0L, RowOf(list, "folio", "S0001").Cells("statusSent").Value)

                ' The second send adds three more files to the API folder, so sent(3) and sent(5)
                ' are its ordenes_compra and entradas_salidas bodies. Each holds just the one
                ' marked record.
                FormSendTests.SendAndWait(main)
                Dim sent As String() = ApiFiles()
                Assert.AreEqual(1, FormSendTests.Count(sent(3), "ordenes_compra"))
                StringAssert.Contains("""OC260001""", File.ReadAllText(sent(3)))
                Assert.AreEqual(1, FormSendTests.Count(sent(5), "salidas"))

                ' Sent again, the order is back in the sent state (2: updated), and toggles to 0 and back.
                Find(Of Button)(list, "Button2").PerformClick()
                ' The row is looked up again after Button2 reloads the orders, since a row object
                ' taken before the reload need not be the one now shown.
                Dim row As DataGridViewRow = RowOf(list, "ordenDeCompra", "OC260001")
                Assert.AreEqual(2L, row.Cells("statusSent").Value)
                Assert.AreEqual(Color.LightSalmon, row.Cells(0).Style.BackColor)
                ' Two marks in a row: the first takes status 2 to 0, and the second, on the row
                ' found again, gives 1 rather than the 2 it had before.
                row.Selected = True
                Find(Of Button)(list, "BtnDel").PerformClick()
                RowOf(list, "ordenDeCompra", "OC260001").Selected = True
                Find(Of Button)(list, "BtnDel").PerformClick()
                Assert.AreEqual(1L, RowOf(list, "ordenDeCompra", "OC260001").Cells("statusSent").Value)
            End Using
        End Using
    End Sub

    ''' <summary>Answers the next modal dialog of type T: types text and clicks the named button.</summary>
    Private Shared Sub AnswerDialog(Of T As Form)(text As String, button As String)
        ' The dialog is shown modally by the button click that follows, so this poll must start
        ' first; its Tick then runs inside the modal loop every 50 ms.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim dlg As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                   ' The Visible check waits until the form is actually on screen.
                                   ' Stopping the timer before answering makes sure each call
                                   ' answers one dialog only.
                                   If dlg Is Nothing OrElse Not dlg.Visible Then Return
                                   timer.Stop()
                                   Find(Of TextBox)(dlg, "TxbInput").Text = text
                                   Find(Of Button)(dlg, button).PerformClick()
                               End Sub
        timer.Start()
    End Sub

    <Test>
    Public Sub InputBoxesSaveTheirValueAndCancelKeepsTheOldOne()
        Using main As New FrmOrdenesCompra
            main.Show()
            Using list As FrmList = OpenList(main)
                ' The RFC list is answered with OK, and the remision prefix dialog is cancelled
                ' after typing "XX".
                AnswerDialog(Of FrmInput)("AAA010101AA1,BBB020202BB2", "BtnOk")
                Find(Of Button)(list, "BtnDesc").PerformClick()
                AnswerDialog(Of FrmInputRemPref)("XX", "BtnCancel")
                Find(Of Button)(list, "Button3").PerformClick()
                ' Both globals are cleared so that the asserts can only pass on values read back
                ' from the INI file. After Cancel the prefix is still the earlier "RM", not "XX".
                mStrRFCDescartar = Nothing
                mStrRemisionesPrefijo = Nothing
                Assert.IsTrue(ReadIniFile(mPathINIFile, True))
                Assert.AreEqual("AAA010101AA1,BBB020202BB2", mStrRFCDescartar)
                Assert.AreEqual("RM", mStrRemisionesPrefijo)

                ' With OK the typed prefix "FAC" replaces "RM" in the file.
                AnswerDialog(Of FrmInputRemPref)("FAC", "BtnOk")
                Find(Of Button)(list, "Button3").PerformClick()
                mStrRemisionesPrefijo = Nothing
                Assert.IsTrue(ReadIniFile(mPathINIFile, True))
                Assert.AreEqual("FAC", mStrRemisionesPrefijo)
            End Using
        End Using
    End Sub
End Class
