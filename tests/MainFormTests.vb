Imports OrdenesCompraPOST

<TestFixture>
Public Class MainFormTests
    <SetUp>
    Public Sub SetUp()
        UseTempFolder()
        CreateIniFile(mPathINIFile)
        mStrPdvSvrSQL = "127.0.0.1,1"
        mStrOpeSvrSQL = "127.0.0.1,1"
        SaveIniFile(mPathINIFile, True)
    End Sub

    <Test>
    Public Sub CrearTareaRegistersRepeatingPostAndNextStartListsIt()
        Using form As New FrmOrdenesCompra
            form.Show()
            ' Sets the interval to 15 and clicks Crear. DoEvents lets the form handle pending
            ' messages before TxbTask is read.
            Find(Of NumericUpDown)(form, "NUpDw").Value = 15
            Find(Of Button)(form, "BtnCrear").PerformClick()
            Application.DoEvents()
            StringAssert.Contains("repeat every 15 minutes", Find(Of TextBox)(form, "TxbTask").Text)
        End Using

        ' Single() requires exactly one task in the scheduler store, which UseTempFolder moved
        ' into the temporary folder through TASKSCHEDULER_STORE.
        Dim task = New Microsoft.Win32.TaskScheduler.TaskService().RootFolder.Tasks.Single()
        Assert.AreEqual("/post", task.Definition.Actions(0).Arguments)
        StringAssert.EndsWith("OrdenesCompraPOST.exe", task.Definition.Actions(0).Path)

        ' A new form start must read the task back and describe it in TxbTask.
        Using form As New FrmOrdenesCompra
            form.Show()
            Application.DoEvents()
            StringAssert.Contains("Datos de tarea programada: ( At ", Find(Of TextBox)(form, "TxbTask").Text)
        End Using
    End Sub

    <Test>
    Public Sub FirstStartWritesTheShortcutAndALaterStartLeavesIt()
        ' The "/" is appended so that GetPathRoot returns the root of the system drive, where the
        ' SierraWebApi folder holds the shortcut.
        Dim link As String = Path.GetPathRoot(Environment.SystemDirectory & "/") & "SierraWebApi\OrdenesCompra_POST.lnk"
        File.Delete(link)
        Using form As New FrmOrdenesCompra
            form.Show()
        End Using
        StringAssert.Contains("TargetPath=" & GetType(FrmOrdenesCompra).Assembly.Location, File.ReadAllText(link))

        ' The shortcut text is changed by hand. Because "kept" is still there after the next
        ' start, that start must not rewrite a shortcut that already exists.
        File.AppendAllText(link, "kept")
        Using form As New FrmOrdenesCompra
            form.Show()
        End Using
        StringAssert.EndsWith("kept", File.ReadAllText(link))
    End Sub
End Class
