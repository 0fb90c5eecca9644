Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Security
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32.TaskScheduler
Imports Newtonsoft.Json
Imports TalraVo
''' <summary>
''' Form that builds purchase orders, catalogs and entries/exits as JSON through OpeCompras, writes
''' each to a file under mPathAppDocs, posts it to its configured URI and stores accepted orders and
''' entries/exits in SQLite. It also registers and reports the scheduled task that reruns the
''' program with "/post".
''' </summary>
Public Class FrmOrdenesCompra
    ''' <summary>
    ''' One TaskService is shared by List_task, Create_task and the Label29 double-click, and all of
    ''' them work on the root task folder.
    ''' </summary>
    Private ts As New TaskService

    ''' <summary>
    ''' The same name is used to register the task and to look it up, so a change here leaves an
    ''' already registered task unfound by List_task.
    ''' </summary>
    Private strNombreTarea As String = "OrdenesCompraPOST"
    ''' <summary>
    ''' Set by Create_task to the time the first trigger fires.
    ''' </summary>
    Private taskStartTime As Date
    Private mBolTrans As Boolean
    ''' <summary>
    ''' Replaced by a new Stopwatch before each SQLite save in SendFiles, so each reading covers
    ''' only one save.
    ''' </summary>
    Private stw3 As Stopwatch


    Private Sub FrmOrdenesCompra_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim strName As String = Assembly.GetExecutingAssembly().Location
        LblVer.Text = "v" & (FileVersionInfo.GetVersionInfo(strName).ProductVersion)

        ' Setting True then False raises CheckedChanged both times, so the URI and token boxes end
        ' up disabled whatever the designer's initial state was; assigning an unchanged value
        ' would raise no event.
        ChkCatalogs.Checked = True
        ChkCatalogs.Checked = False
        ChkEntSal.Checked = True
        ChkEntSal.Checked = False

        ' RunningSystem names the program in the start and end lines of the activity log.
        RunningSystem = "OrdenesDeCompra"
        Dim strRes As New String(String.Empty)
        Dim strRes2 As New String(String.Empty)
        ' Create_task reads this value both as the delay before the first run and as the repeat
        ' interval.
        NUpDw.Value = 20
        ' The text box is cleared before any status is added, so the box shows only this load's
        ' results.
        TxbTaskClear()

        ' ReadIniFile fills the module-level settings that are copied into the controls below. On
        ' failure the user is told and the form is asked to close.
        If ReadIniFile(mPathINIFile, True) Then
            strRes = Date.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & "Datos leidos correctamente."
            TxbAño.Text = Date.Now.Year.ToString
            TxbSucursal.Text = mStrEstablecimiento
            TxbSvrSql.Text = mStrOpeSvrSQL
            TxbUriOco.Text = mStrUriOrdenesCompra
            TxbTokenOco.Text = mStrTokenOrdenesCompra
            TxbSvrLic.Text = mStrOpeLic
            TxbUriCat.Text = mStrUriCatalogos
            TxbTokenCat.Text = mStrTokenCatalogos
            TxbUriEntSal.Text = mStrUriEntradasSalidas
            TxbTokenEntSal.Text = mStrTokenEntradasSalidas

            ' The send flags hold CheckState values, and SendFiles compares them with
            ' CheckState.Checked, so an Indeterminate state counts as not sending.
            ChkCatalogs.CheckState = mBolSendCatalogs
            ChkEntSal.CheckState = mBolSendEntSal

            WriteActivityLog("*** *** *** Inciando " & RunningSystem & " *** *** ***", 1, Nothing)

            ' The scheduled task passes "/post", which matches the "/p" prefix here. In that case
            ' the whole send runs on the UI thread during Load, before the form is shown, and the
            ' application is then asked to exit.
            For i = 0 To Environment.GetCommandLineArgs().Count() - 1
                If Environment.GetCommandLineArgs()(i).StartsWith("/p") Then
                    SendFiles("today")
                    Application.Exit()
                End If
            Next

            ' Reports whether the scheduled task exists and describes its first trigger.
            strRes2 = List_task()
        Else
            WriteActivityLog("Error reading IniFile.", 2, Nothing)
            MsgBox("Error leyendo configuracion!.")
            Me.Close()
        End If

        ' The shortcut goes in SierraWebApi under the root of the system drive. For example, a
        ' system directory of C:\Windows\system32 gives C:\. It is created only when missing, and
        ' a failed creation is not reported.
        If Not File.Exists(Path.GetPathRoot(Environment.SystemDirectory & "/") & "SierraWebApi\OrdenesCompra_POST.lnk") Then
            CreateShortCut(strName, Path.GetPathRoot(Environment.SystemDirectory & "/") & "SierraWebApi\", "OrdenesCompra_POST")
        End If

        ' If the INI read failed, strRes and strRes2 are still empty, so only the line break is
        ' shown.
        AddToTxbTask(strRes & vbCrLf & strRes2)

    End Sub

    ''' <summary>
    ''' Walks the tasks in the root folder looking for strNombreTarea and returns a description of
    ''' its first trigger. Any exception message is returned in place of the status. When the folder
    ''' holds no tasks, the loop never runs and an empty string is returned.
    ''' </summary>
    Public Function List_task() As String
        Dim strRes As String = String.Empty
        Dim strTaskName As String
        Dim tf As TaskFolder
        Dim t As Task
        Try

            strTaskName = strNombreTarea
            tf = ts.GetFolder("\")

            For Each t In tf.Tasks
                ' Each non-matching task rewrites the not-found message. Exit For stops at a match
                ' so a later task cannot overwrite the found description.
                If (t.Name.ToString() = strTaskName) Then
                    ' Only the first trigger is described, and it is the only one Create_task
                    ' adds.
                    strRes = "Datos de tarea programada: ( " & t.Definition.Triggers(0).ToString() & " )"
                    Exit For
                Else
                    strRes = "Datos de tarea programada: ( No se encuentra tarea programada )"
                End If
            Next
        Catch ex As Exception
            strRes = ex.Message
        End Try
        Return strRes
    End Function

    ''' <summary>
    ''' Builds a time trigger from NUpDw and registers the program with "/post" under strNombreTarea
    ''' in the root folder. For example, 20 at 10:00 gives a first run at 10:20 that repeats every
    ''' 20 minutes. Errors are shown in a message box and not rethrown.
    ''' </summary>
    Public Sub Create_task()
        Dim timerDurationMins As Int32
        Dim strTaskName As String
        Dim td As TaskDefinition
        Dim dailyTrig As TimeTrigger
        Dim strAppPath As String

        Try

            timerDurationMins = Convert.ToInt32(NUpDw.Value)
            ' The same minute count is used for StartBoundary and the repetition interval below,
            ' so the first run and the spacing between runs always match.
            taskStartTime = Date.Now.AddMinutes(timerDurationMins)
            strTaskName = strNombreTarea
            td = ts.NewTask
            strAppPath = Assembly.GetExecutingAssembly().Location
            td.RegistrationInfo.Description = "Generacion y envio de ordenes de compra."
            dailyTrig = New TimeTrigger With {.Enabled = True,
                .StartBoundary = Date.Now.AddMinutes(timerDurationMins)}
            dailyTrig.Repetition.Interval = TimeSpan.FromMinutes(timerDurationMins)
            td.Triggers.Add(dailyTrig)
            ' "/post" is the argument the Load handler looks for. The working directory is the
            ' current directory at the moment of registration.
            td.Actions.Add(New ExecAction(strAppPath, "/post", Microsoft.VisualBasic.CurDir))
            td.Settings.Enabled = True
            td.Settings.WakeToRun = True
            ' In VB, Nothing for a TimeSpan is TimeSpan.Zero, which the TaskScheduler library
            ' treats as no execution time limit.
            td.Settings.ExecutionTimeLimit = Nothing
            td.Settings.StartWhenAvailable = True
            td.Settings.AllowDemandStart = True
            ' A highest-level task usually needs an elevated process to register. When it cannot,
            ' the exception lands in the message box below.
            td.Principal.RunLevel = TaskRunLevel.Highest
            ts.RootFolder.RegisterTaskDefinition(strTaskName, td)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub BtnCrear_Click(sender As Object, e As EventArgs) Handles BtnCrear.Click
        ' Clears the text box, registers the task, then shows the lookup so the user sees what was
        ' actually stored.
        TxbTaskClear()
        Create_task()
        AddToTxbTask(List_task())
    End Sub

    Private Sub Label29_DoubleClick(sender As Object, e As EventArgs) Handles Label29.DoubleClick
        ' Opens the Windows Task Scheduler console.
        ts.StartSystemTaskSchedulerManager()
    End Sub

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        ' The button stays disabled until RunWorkerCompleted turns it back on, and IsBusy prevents
        ' a second concurrent run.
        BtnSend.Enabled = False
        mBolTrans = True
        If Not BGWOrdenesCompra.IsBusy Then
            BGWOrdenesCompra.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs three stages in a fixed order: purchase orders, then catalogs and entries/exits when
    ''' enabled. Each stage generates JSON, logs its size and raw text under one run GUID and checks
    ''' the envelope status. On "200" it writes the inner response to a file and posts it. Orders
    ''' and entries/exits are also saved to SQLite when the post succeeds. Stage results go to
    ''' TxbTask and timings to the log.
    ''' </summary>
    Sub SendFiles(fecha As String)

        Dim stwT As New Stopwatch
        stwT.Start()
        Dim stw As New Stopwatch
        Dim stw0 As New Stopwatch
        Dim stw1 As New Stopwatch
        Dim stw2 As New Stopwatch
        Dim stw10 As New Stopwatch
        Dim stw11 As New Stopwatch
        Dim stw12 As New Stopwatch
        Dim stw13 As New Stopwatch
        Dim intOrdenesCompraCant As Integer
        Dim intRemisionesCant As Integer
        Dim intEntradasCant As Integer
        Dim intSalidasCant As Integer
        Dim intEntSalCant As Integer
        Dim strRes As String = String.Empty
        Dim strResOCo As String = New String(String.Empty)
        Dim strResCat As String = New String(String.Empty)
        Dim strResEntSal As String = String.Empty
        ' Starts at -1 so a failed byte count on the first stage logs -1. Later stages keep the
        ' previous stage's size when their count fails.
        Dim intStrLen As Int32 = -1
        ' Reassigned in each stage and used only in log and status messages.
        Dim strPath As String = mPathAppDocs & "Data\ordenesCompras.json"
        Dim dtStats As New DataTable

        TxbTaskClear()
        ' One GUID ties together the JSON logs of all three stages in this run.
        Dim mStrDataGuid As String = System.Guid.NewGuid().ToString()
        Dim mStrDataIP As String = GetIPv4Address()

        ' Carga Ordenes de Compra 
        stw.Start()

        Dim myjson As String
        Dim cn As New OpeCompras
        stw0.Start()
        ' stw0 times only the generator call. The date argument is passed through unchanged.
        myjson = cn.GenerateOrdenesCompra(fecha, mStrDataGuid, mStrDataIP, "", 999, "_dll", "GET")
        stw0.Stop()
        Try
            ' GetByteCount throws on a null string, and that error is swallowed so logging
            ' continues.
            intStrLen = Encoding.ASCII.GetByteCount(myjson)
        Catch ex As Exception

        End Try
        WriteActivityLog("Ordenes de compra Generados, tamano: " & intStrLen.ToString("N0").PadLeft(6, " ") & " bytes.", 1, Nothing)
        WriteActivityJsonLog(myjson, mStrDataGuid, 0, Nothing)

        Try
            ' Any ordenesDeCompraInternal.json left from earlier runs is removed. A failure is
            ' only logged and does not stop the send.
            If File.Exists(mPathAppDocs & "data\ordenesDeCompraInternal.json") Then
                File.Delete(mPathAppDocs & "data\ordenesDeCompraInternal.json")
            End If
        Catch ex As Exception
            WriteActivityLog("No se puede eliminar archivo ordenesDeCompraInternal.json - " & ex.Message, 2, ex)
        End Try

        Dim ordInt As ordenesDeCompraInternal = JsonConvert.DeserializeObject(Of ordenesDeCompraInternal)(myjson)
        ' Stats are read before the status check, so the summary log can use them even when
        ' generation failed.
        Dim dtStatsOCo As DataTable = ordInt.stats
        ' The envelope's status is compared as the string "200", not as a number.
        If ordInt.status = "200" Then
            stw12.Start()
            Try
                Dim myjsonA As String
                Dim respA As ordenesDeCompraResponse = ordInt.ordenesDeCompraResponse
                ' Only the inner response is re-serialized, so the file and the posted body leave
                ' out the envelope's status, msg and stats.
                myjsonA = JsonConvert.SerializeObject(respA, Formatting.Indented)
                ' If either list is Nothing, Count throws, and the outer Catch records it as
                ' "Error:" with no post.
                intOrdenesCompraCant = respA.ordenes_compra.Count()
                intRemisionesCant = respA.remisiones.Count()
                Try
                    strPath = mPathAppDocs & "Data\ordenDeCompra.json"
                    ' UTF8Encoding(False) writes no byte-order mark. A failed write is logged, but
                    ' the post still goes ahead.
                    Dim enc As New System.Text.UTF8Encoding(False)
                    Using SW As StreamWriter = New StreamWriter(strPath, False, enc)
                        SW.Write(myjsonA)
                    End Using
                Catch ex As Exception
                    WriteActivityLog("No se puede grabar archivo ordenDeCompra.json - " & ex.Message, 2, ex)
                End Try

                'Post generated OrdenDeCompra
                Dim intStrLenOCo As Integer = Encoding.ASCII.GetByteCount(myjsonA)
                Dim content As New StringContent(myjsonA, System.Text.Encoding.UTF8, "application/json")
                ' These ServicePointManager settings are process-wide and are set again before
                ' every post. The callback accepts a certificate only when it has no policy
                ' errors.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Ssl3
                ServicePointManager.Expect100Continue = True
                ServicePointManager.DefaultConnectionLimit = 9999
                ServicePointManager.ServerCertificateValidationCallback = Function(sndr, cert, chain, errors) errors = SslPolicyErrors.None
                Dim client As New HttpClient()
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                ' A post taking longer than 160 seconds throws, and the exception is reported
                ' through the Catch below.
                client.Timeout = New TimeSpan(0, 0, 160)
                Dim strCtlg As String = mStrUriOrdenesCompra
                ' When mBolTokenMandala is set, the token is added as a path segment. For example,
                ' ".../ordenes/" with token "abc" becomes ".../ordenes/X-API-KEY/abc". Otherwise
                ' the URI is used as entered.
                If mBolTokenMandala Then
                    strCtlg = mStrUriOrdenesCompra.TrimEnd("/"c) & "/X-API-KEY/" & mStrTokenOrdenesCompra
                End If

                Dim resp1 As HttpResponseMessage = Nothing
                ' Result blocks until the response arrives. Failures come back as an
                ' AggregateException caught below.
                resp1 = client.PostAsync(New Uri(strCtlg), content).Result
                ' The SQLite copy is written only after a success status, so local rows follow
                ' what the endpoint accepted.
                If resp1.IsSuccessStatusCode Then
                    Dim strResponseBody As String = resp1.Content.ReadAsStringAsync().result
                    strRes = "POSTED " & strPath & vbCrLf & intOrdenesCompraCant & " Ordenes de Compra, " & intRemisionesCant & " Remisiones, " & intStrLenOCo.ToString("N0") & " bytes." & vbCrLf & strResponseBody
                    WriteActivityLog(strRes, 0, Nothing)
                    stw3 = New Stopwatch
                    stw3.Start()
                    ' Re-reads the same JSON that was posted, so the stored rows match the sent
                    ' body.
                    SaveOrdenesCompraSQLite(myjsonA)
                    stw3.Stop()
                    ' t3 carries the save time to the summary log. When the post fails, it keeps
                    ' whatever value it already had.
                    t3 = stw3.ElapsedMilliseconds
                Else
                    strRes = "Error POSTING file: " & strPath & " - Response: " & resp1.StatusCode.ToString() & " - " & resp1.ReasonPhrase
                    WriteActivityLog(strRes, 2, Nothing)
                End If
            Catch ex As Exception
                strRes = "Error: " & ex.Message
                WriteActivityLog(strRes, 2, ex)
            End Try
            stw12.Stop()
        Else
            ' Reports the status and msg the generator returned. Nothing is written or posted in
            ' this case.
            strRes = "Error Generating file: " & mPathAppDocs & "Data\ordenDeCompra.json - " & ordInt.status & " - " & ordInt.msg
            WriteActivityLog(strRes, 2, Nothing)
        End If

        ' Captured now because strRes is reused by the next stages.
        strResOCo = strRes
        stw.Stop()

        ' Carga Catalogo
        Dim stwC As New Stopwatch
        stwC.Start()
        ' Skipped unless the stored flag is exactly CheckState.Checked. In that case strResCat
        ' stays empty and no catalog line is shown.
        If mBolSendCatalogs = CheckState.Checked Then
            stw10.Start()
            ' Catalogs take no date argument, unlike the other two generators.
            myjson = cn.GenerateCatalogos(mStrDataGuid, mStrDataIP, "", 999, "_dll", "GET")
            stw10.Stop()
            Try
                intStrLen = Encoding.ASCII.GetByteCount(myjson)
            Catch ex As Exception

            End Try
            WriteActivityLog("Catalogos Generados, tamano: " & intStrLen.ToString("N0").PadLeft(6, " ") & " bytes.", 1, Nothing)
            WriteActivityJsonLog(myjson, mStrDataGuid, 0, Nothing)
            Dim catDeser As CatalogosInternal = JsonConvert.DeserializeObject(Of CatalogosInternal)(myjson)
            ' Catalogs follow the same envelope check, file write and post as orders, but nothing
            ' is saved to SQLite.
            If catDeser.status = "200" Then
                Try
                    Dim catDeserResponse As String = JsonConvert.SerializeObject(catDeser.catalogosResponse, Formatting.Indented)
                    Try
                        ' Write the formatted string to a file.
                        strPath = mPathAppDocs & "Data\catalogos.json"
                        Dim enc As New System.Text.UTF8Encoding(False)
                        Using SW As StreamWriter = New StreamWriter(strPath, False, enc)
                            SW.Write(catDeserResponse)
                        End Using
                    Catch ex As Exception
                        WriteActivityLog("No se puede grabar archivo catalogos.json - " & ex.Message, 2, ex)
                    End Try

                    'Post generated Catalogos
                    Dim intStrLenCat As Integer = Encoding.ASCII.GetByteCount(catDeserResponse)
                    ' stw11 starts after serialization and the file write, so it covers building
                    ' the request and the post.
                    stw11.Start()
                    Dim content As New StringContent(catDeserResponse, System.Text.Encoding.UTF8, "application/json")
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Ssl3
                    ServicePointManager.Expect100Continue = True
                    ServicePointManager.DefaultConnectionLimit = 9999
                    ServicePointManager.ServerCertificateValidationCallback = Function(sndr, cert, chain, errors) errors = SslPolicyErrors.None
                    Dim client As New HttpClient()
                    client.DefaultRequestHeaders.Accept.Clear()
                    client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    client.Timeout = New TimeSpan(0, 0, 160)
                    ' Same token-in-path rule as for purchase orders, using the catalog URI and
                    ' token.
                    Dim strCtlg As String = mStrUriCatalogos
                    If mBolTokenMandala Then
                        strCtlg = mStrUriCatalogos.TrimEnd("/"c) & "/X-API-KEY/" & mStrTokenCatalogos
                    End If

                    Dim resp1 As HttpResponseMessage = Nothing
                    resp1 = client.PostAsync(New Uri(strCtlg), content).Result

                    If resp1.IsSuccessStatusCode Then
                        Dim strResponseBody As String = resp1.Content.ReadAsStringAsync().result
                        strRes = "POSTED " & strPath & ", " & intStrLenCat.ToString("N0") & " bytes." & vbCrLf & strResponseBody
                        WriteActivityLog(strRes, 0, Nothing)
                    Else
                        strRes = "Error POSTING file: " & strPath & " - Response: " & resp1.StatusCode.ToString() & " - " & resp1.ReasonPhrase
                        WriteActivityLog(strRes, 2, Nothing)
                    End If
                    stw11.Stop()
                Catch ex As Exception
                    strRes = "Error: " & ex.Message
                    WriteActivityLog(strRes, 2, ex)
                End Try
            Else
                strRes = "Error Generating file: " & mPathAppDocs & "Data\catalogos.json - " & catDeser.status & " - " & catDeser.msg
                WriteActivityLog(strRes, 2, Nothing)
            End If
            ' Only the last message of this stage (post result or error) reaches the text box.
            strResCat = strRes
        End If
        stwC.Stop()

        ' Carga Entradas y Salidas 
        stw2.Start()
        ' Same CheckState.Checked rule as catalogs. When disabled, strResEntSal stays empty.
        If mBolSendEntSal = CheckState.Checked Then
            stw13.Start()
            myjson = cn.GenerateEntradasSalidas(fecha, mStrDataGuid, mStrDataIP, "", 999, "_dll", "GET")
            stw13.Stop()
            Try
                intStrLen = Encoding.ASCII.GetByteCount(myjson)
            Catch ex As Exception

            End Try
            WriteActivityLog("Entradas/Salidas Generados, tamano: " & intStrLen.ToString("N0").PadLeft(6, " ") & " bytes.", 1, Nothing)
            WriteActivityJsonLog(myjson, mStrDataGuid, 0, Nothing)

            ' Set before deserializing so both the success and the error messages name this file.
            strPath = mPathAppDocs & "Data\entradassalidas.json"
            Dim entDeser As entradassalidasInternal = JsonConvert.DeserializeObject(Of entradassalidasInternal)(myjson)

            If entDeser.status = "200" Then
                Try
                    ' dtStats is replaced only on status "200". Otherwise it stays an empty table
                    ' and the per-table timing line is skipped.
                    dtStats = entDeser.stats
                    Dim entDeserResponse As entradasSalidasResponse = entDeser.entradasSalidasResponse
                    Dim entDeserResponseS As String = JsonConvert.SerializeObject(entDeserResponse, Formatting.Indented)
                    ' Write the formatted string to a file.
                    intEntradasCant = entDeserResponse.entradas.Count()
                    intSalidasCant = entDeserResponse.salidas.Count()
                    Try
                        Dim enc As New System.Text.UTF8Encoding(False)
                        Using SW As StreamWriter = New StreamWriter(strPath, False, enc)
                            SW.Write(entDeserResponseS)
                        End Using
                    Catch ex As Exception
                        WriteActivityLog("No se puede grabar archivo entradassalidas.json - " & ex.Message, 2, ex)
                    End Try

                    'Post generated Entradas/Salidas
                    intEntSalCant = entDeserResponse.entradas.Count() + entDeserResponse.salidas.Count()
                    Dim intStrLenES As Integer = Encoding.ASCII.GetByteCount(entDeserResponseS)
                    stw1.Start()
                    Dim content As New StringContent(entDeserResponseS, System.Text.Encoding.UTF8, "application/json")
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Ssl3
                    ServicePointManager.Expect100Continue = True
                    ServicePointManager.DefaultConnectionLimit = 9999
                    ServicePointManager.ServerCertificateValidationCallback = Function(sndr, cert, chain, errors) errors = SslPolicyErrors.None
                    Dim client As New HttpClient()
                    client.DefaultRequestHeaders.Accept.Clear()
                    client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    client.Timeout = New TimeSpan(0, 0, 160)
                    Dim strEntSal As String = mStrUriEntradasSalidas
                    If mBolTokenMandala Then
                        strEntSal = mStrUriEntradasSalidas.TrimEnd("/"c) & "/X-API-KEY/" & mStrTokenEntradasSalidas
                    End If
                    Dim resp1 As HttpResponseMessage = Nothing
                    resp1 = client.PostAsync(New Uri(strEntSal), content).Result
                    If resp1.IsSuccessStatusCode Then
                        Dim strResponseBody As String = resp1.Content.ReadAsStringAsync().result
                        strRes = "POSTED " & strPath & vbCrLf & intEntradasCant & " Entradas, " & intSalidasCant & " Salidas, " & intStrLenES.ToString("N0") & " bytes." & vbCrLf & strResponseBody
                        WriteActivityLog(strRes, 0, Nothing)
                        stw3 = New Stopwatch
                        stw3.Start()
                        ' Saves the exact JSON that was posted. t4 then holds its duration for the
                        ' summary log.
                        SaveEntSalSQLite(entDeserResponseS)
                        stw3.Stop()
                        t4 = stw3.ElapsedMilliseconds
                    Else
                        strRes = "Error POSTING file: " & strPath & " - Response: " & resp1.StatusCode.ToString() & " - " & resp1.ReasonPhrase
                        WriteActivityLog(strRes, 2, Nothing)
                    End If
                    stw1.Stop()
                Catch ex As Exception
                    strRes = "Error: " & ex.Message
                    WriteActivityLog(strRes, 2, ex)
                End Try
            Else
                strRes = "Error Generating file: " & strPath & " - " & entDeser.status & " - " & entDeser.msg
                WriteActivityLog(strRes, 2, Nothing)
            End If

            strResEntSal = strRes
        End If
        stw2.Stop()
        ' Parts that are empty are omitted, so disabled or skipped stages add no line.
        AddToTxbTask(strResOCo, strResCat, strResEntSal)

        stwT.Stop()

        ' Summary lines use level 3. Any failure here, such as dtStatsOCo being Nothing, is
        ' swallowed so the send still ends normally.
        Try
            WriteActivityLog(intOrdenesCompraCant & " Ordenes de Compra, " & intRemisionesCant & " Remisiones, " & intEntSalCant & " Entradas/Salidas", 3, Nothing)
            If dtStatsOCo.Rows.Count > 0 Then
                ' Columns follow the labels: index 2 is the read time, 0 the SQL connection time
                ' and 1 the order loop time, all in milliseconds.
                WriteActivityLog("TotalTime OCo = " & stw.ElapsedMilliseconds & "ms -- GenerateOrdenesCompra = " & stw0.ElapsedMilliseconds & "ms ==> ReadBDOpeOrdenesCompra = " & dtStatsOCo(0)(2) & "ms -- MSSQLConn = " & dtStatsOCo(0)(0) & "ms -- Loop OrdenesCompra = " & dtStatsOCo(0)(1) & "ms", 3, Nothing)
            End If
            WriteActivityLog("Post OCo = " & stw12.ElapsedMilliseconds & "ms -- SaveOrdenDeCompraSQLite = " & t3 & "ms", 3, Nothing)
            WriteActivityLog("TotalTime Cat = " & stwC.ElapsedMilliseconds & "ms -- GenerateCatalogos = " & stw10.ElapsedMilliseconds & "ms", 3, Nothing)
            WriteActivityLog("Post Cat = " & stw11.ElapsedMilliseconds & "ms", 3, Nothing)
            WriteActivityLog("Ent = " & intEntradasCant & " -- Sal = " & intSalidasCant, 3, Nothing)
            If dtStats.Rows.Count > 0 Then
                ' Column 0 holds the entries time and column 1 the exits time, in milliseconds.
                WriteActivityLog("Ent = " & dtStats(0)(0) & "ms -- Sal = " & dtStats(0)(1) & "ms", 3, Nothing)
            End If
            WriteActivityLog("TotalTime EntSal = " & stw2.ElapsedMilliseconds & "ms -- GenerateEntradasSalidas = " & stw13.ElapsedMilliseconds & "ms", 3, Nothing)
            WriteActivityLog("Post EntSal = " & stw1.ElapsedMilliseconds & "ms -- SaveEntSalSQLite = " & t4 & "ms", 3, Nothing)
            WriteActivityLog("Send Files, Total Time = " & stwT.ElapsedMilliseconds & "ms", 3, Nothing)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the controls into the module-level settings, writes the INI, then reads it back so
    ''' the settings in force are exactly what was saved. Each step that succeeds adds a timestamped
    ''' line.
    ''' </summary>
    Sub SaveIni()
        TxbTaskClear()

        mStrEstablecimiento = TxbSucursal.Text.Trim()
        mStrOpeSvrSQL = TxbSvrSql.Text.Trim()
        mStrUriOrdenesCompra = TxbUriOco.Text.Trim
        mStrTokenOrdenesCompra = TxbTokenOco.Text.Trim
        mStrOpeLic = TxbSvrLic.Text.Trim()
        mStrUriCatalogos = TxbUriCat.Text.Trim()
        mStrTokenCatalogos = TxbTokenCat.Text.Trim()
        ' Stored as a CheckState, which is what SendFiles compares against.
        mBolSendCatalogs = ChkCatalogs.CheckState
        mStrUriEntradasSalidas = TxbUriEntSal.Text.Trim()
        mStrTokenEntradasSalidas = TxbTokenEntSal.Text.Trim()
        mBolSendEntSal = ChkEntSal.CheckState

        Dim strRes As String = New String(String.Empty)
        Dim strRes2 As String = New String(String.Empty)

        If SaveIniFile(mPathINIFile, True) Then
            strRes = Date.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & "Datos grabados correctamente."
        End If

        ' Re-reading replaces every setting with its value in the file, so anything the file did
        ' not keep is lost here.
        If ReadIniFile(mPathINIFile, True) Then
            strRes2 = Date.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & "Datos leidos correctamente."
        End If

        ' A failed save or read leaves its line empty in the output.
        AddToTxbTask(strRes & vbCrLf & strRes2)

    End Sub

    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        SaveIni()
    End Sub

    ''' <summary>
    ''' Inserts one compras row per factura, all with the response's sucursal, then records lastRun
    ''' through SaveLastRun. Any exception is logged and skips SaveLastRun. The final log line
    ''' always runs and shows the rows inserted before the failure.
    ''' </summary>
    Sub SaveLastComp(compInt As ComprasInternal)
        Dim swN As New Stopwatch
        Dim SQL As String
        Dim recs As Integer
        Try
            Dim lastRun As lastRun_Data = compInt.lastRun
            Dim sucursal As String = compInt.comprasResponse.sucursal
            Dim facturas As List(Of facturaData) = compInt.facturas

            SQL = "INSERT INTO compras
(sucursal, factura, fecha, subTotal, iva, total) VALUES (@sucursal, @factura, @fecha, @subTotal, @iva, @total);"
            recs = 0
            swN.Start()
            ' The connection and command are disposed by Using even when an insert throws.
            Using cn As New SQLiteConnection(mStrSQLiteConnString)
                Using cmd As New SQLiteCommand(SQL, cn)
                    cn.Open()
                    ' With a transaction, all rows commit together. If an insert throws first, the
                    ' transaction is disposed without Commit and the inserted rows are rolled
                    ' back.
                    If mBolTrans Then
                        Using tr As SQLiteTransaction = cn.BeginTransaction
                            For Each item As facturaData In facturas
                                ' Parameters are cleared and added again for each row, so each
                                ' insert binds only the current factura's values.
                                cmd.Parameters.Clear()
                                cmd.Parameters.Add("@sucursal", DbType.String)
                                cmd.Parameters("@sucursal").Value = sucursal
                                cmd.Parameters.Add("@factura", DbType.String)
                                cmd.Parameters("@factura").Value = item.folio
                                cmd.Parameters.Add("@fecha", DbType.String)
                                cmd.Parameters("@fecha").Value = item.fecha
                                cmd.Parameters.Add("@subTotal", DbType.Decimal)
                                cmd.Parameters("@subTotal").Value = item.subtotal
                                cmd.Parameters.Add("@iva", DbType.Decimal)
                                cmd.Parameters("@iva").Value = item.iva
                                cmd.Parameters.Add("@total", DbType.Decimal)
                                cmd.Parameters("@total").Value = item.total
                                cmd.ExecuteNonQuery()
                                recs += 1
                            Next
                            tr.Commit()
                        End Using
                    Else
                        prepareConnectionForBulkInsert(cn)
                        For Each item As facturaData In facturas
                            cmd.Parameters.Clear()
                            cmd.Parameters.Add("@sucursal", DbType.String)
                            cmd.Parameters("@sucursal").Value = sucursal
                            cmd.Parameters.Add("@factura", DbType.String)
                            cmd.Parameters("@factura").Value = item.folio
                            cmd.Parameters.Add("@fecha", DbType.String)
                            cmd.Parameters("@fecha").Value = item.fecha
                            cmd.Parameters.Add("@subTotal", DbType.Decimal)
                            cmd.Parameters("@subTotal").Value = item.subtotal
                            cmd.Parameters.Add("@iva", DbType.Decimal)
                            cmd.Parameters("@iva").Value = item.iva
                            cmd.Parameters.Add("@total", DbType.Decimal)
                            cmd.Parameters("@total").Value = item.total
                            cmd.ExecuteNonQuery()
                            recs += 1
                        Next
                    End If

                    cn.Close()
                End Using
            End Using
            swN.Stop()

            ' ----------------------------------------------------------------------

            SaveLastRun(lastRun)

        Catch ex As Exception
            WriteActivityLog("Guardando facturas - " & ex.Message, 2, ex)
        End Try
        ' Elapsed milliseconds are divided by 1000, so 1500 ms is logged as 1.5 seconds.
        WriteActivityLog("Registros: " & recs & ", Tiempo: " & swN.ElapsedMilliseconds / 1000, 0, Nothing)
    End Sub

    Private Sub prepareConnectionForBulkInsert(ByVal cn As SQLiteConnection)
        Dim command As SQLiteCommand = New SQLiteCommand("PRAGMA synchronous=OFF", cn)
        command.ExecuteNonQuery()
        command = New SQLiteCommand("PRAGMA count_changes=OFF", cn)
        command.ExecuteNonQuery()
        command = New SQLiteCommand("PRAGMA journal_mode=MEMORY", cn)
        command.ExecuteNonQuery()
        command = New SQLiteCommand("PRAGMA temp_store=MEMORY", cn)
        command.ExecuteNonQuery()
    End Sub

    Private Sub BGWOrdenesCompra_DoWork(sender As Object, e As DoWorkEventArgs) Handles BGWOrdenesCompra.DoWork
        ' SaveIni reads the form's controls, so it runs on the form's thread.
        Invoke(New MethodInvoker(AddressOf SaveIni))
        ' The literal "today" is passed through to the generators as the date.
        SendFiles("today")
    End Sub

    Delegate Sub AddToTxbTaskInvoke(str As String, str2 As String, str3 As String)
    ''' <summary>
    ''' Replaces the whole text box content rather than appending. Each non-empty part gets an
    ''' HH:mm:ss prefix, and parts two and three start on new lines. For example, ("A", "", "C") at
    ''' 10:00:05 gives "10:00:05 - A" and "10:00:05 - C" on two lines. Calls from other threads are
    ''' queued with BeginInvoke and return at once.
    ''' </summary>
    Public Sub AddToTxbTask(str As String, Optional str2 As String = "", Optional str3 As String = "")
        If TxbTask.InvokeRequired Then
            ' BeginInvoke keeps the order of calls, so a clear queued earlier from the worker runs
            ' before this text is set.
            TxbTask.BeginInvoke(New AddToTxbTaskInvoke(AddressOf AddToTxbTask), str, str2, str3)
        Else
            If Not String.IsNullOrEmpty(str) Then
                str = Date.Now.ToString("HH:mm:ss") & " - " & str
            End If

            If Not String.IsNullOrEmpty(str2) Then
                str2 = vbCrLf & Date.Now.ToString("HH:mm:ss") & " - " & str2
            End If

            If Not String.IsNullOrEmpty(str3) Then
                str3 = vbCrLf & Date.Now.ToString("HH:mm:ss") & " - " & str3
            End If

            TxbTask.Text = str & str2 & str3

        End If
    End Sub

    Delegate Sub TxbTaskClearInvoke()
    ''' <summary>
    ''' Clears the task text box. Calls from other threads are queued on the UI thread and return
    ''' before the clear runs.
    ''' </summary>
    Public Sub TxbTaskClear()
        If TxbTask.InvokeRequired Then
            TxbTask.BeginInvoke(New TxbTaskClearInvoke(AddressOf TxbTaskClear))
        Else
            TxbTask.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Creates a .lnk through the late-bound WScript.Shell COM object, whose working directory is
    ''' the target's folder and whose icon is the target's first icon. Any exception yields False.
    ''' </summary>
    Public Function CreateShortCut(TargetName As String, ShortCutPath As String, ShortCutName As String) As Boolean
        Try
            Dim wsh As Object = CreateObject("WScript.Shell")
            Dim shortcut As Object = wsh.CreateShortcut(ShortCutPath & ShortCutName & ".lnk")
            shortcut.WorkingDirectory = Path.GetDirectoryName(TargetName)
            shortcut.TargetPath = TargetName
            shortcut.IconLocation = TargetName & ", 0"
            ' A WindowStyle of 1 opens the program in a normal window.
            shortcut.WindowStyle = 1
            shortcut.Save()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Splits the posted order JSON into the orders list and the remissions list, then saves orders
    ''' first and remissions second. Each save's record count and time are logged at level 3.
    ''' </summary>
    Sub SaveOrdenesCompraSQLite(data As String)

        Dim ordInt As ordenesDeCompraResponse = JsonConvert.DeserializeObject(Of ordenesDeCompraResponse)(data)
        Dim lista As List(Of ordenDeCompra) = ordInt.ordenes_compra
        Dim listaR As List(Of remision) = ordInt.remisiones

        Dim sw1 As New Stopwatch
        Dim sw2 As New Stopwatch
        Dim recs As Integer
        sw1.Start()

        recs = SaveOrdenesDeCompraSQLite(lista)

        sw1.Stop()
        WriteActivityLog("Tipo 2, " & recs & " - SaveOrdenesDeCompraSQLite: " & sw1.ElapsedMilliseconds & "ms", 3, Nothing)
        sw2.Start()

        recs = SaveRemisionesSQLite(listaR)

        sw2.Stop()
        WriteActivityLog("Tipo 2, " & recs & " - SaveRemisionesSQLite: " & sw2.ElapsedMilliseconds & "ms", 3, Nothing)


    End Sub

    ''' <summary>
    ''' Passes the same JSON twice, with 1 and then 4, and logs the combined count and time of both
    ''' calls.
    ''' </summary>
    Sub SaveEntSalSQLite(data As String)

        Dim sw1 As New Stopwatch
        Dim recs As Integer
        sw1.Start()

        recs = SaveEntradasSalidasSQLite(data, 1)
        recs += SaveEntradasSalidasSQLite(data, 4)

        sw1.Stop()
        WriteActivityLog("Tipo 2, " & recs & " - SaveEntradasSalidasSQLite: " & sw1.ElapsedMilliseconds & "ms", 3, Nothing)
    End Sub

    ''' <summary>
    ''' Only enables or disables the catalog URI and token boxes. The send flag changes only when
    ''' SaveIni runs.
    ''' </summary>
    Private Sub ChkCatalogs_CheckedChanged(sender As Object, e As EventArgs) Handles ChkCatalogs.CheckedChanged
        TxbUriCat.Enabled = ChkCatalogs.Checked
        TxbTokenCat.Enabled = ChkCatalogs.Checked
    End Sub

    ''' <summary>
    ''' Same as for catalogs, for the entries/exits URI and token boxes.
    ''' </summary>
    Private Sub ChkEntSal_CheckedChanged(sender As Object, e As EventArgs) Handles ChkEntSal.CheckedChanged
        TxbUriEntSal.Enabled = ChkEntSal.Checked
        TxbTokenEntSal.Enabled = ChkEntSal.Checked
    End Sub

    Private Sub BtnDiasAnt_Click(sender As Object, e As EventArgs) Handles BtnDiasAnt.Click
        ' A new, non-modal FrmList opens on each click.
        Dim f As New FrmList
        f.Show()
    End Sub

    ''' <summary>
    ''' Shows a message with the product version, a time taken from the executable's last write
    ''' time, and the current directory.
    ''' </summary>
    Public Sub GetBuildDate()
        Dim strName As String = Assembly.GetExecutingAssembly().Location
        Dim strBuild As String = FileVersionInfo.GetVersionInfo(strName).ProductBuildPart
        Dim strBuildDate As String
        Dim strTime As String
        ' The build part must have at least five digits. For example, 24123 gives intYear 24 and
        ' intDays 123, while a shorter number makes Substring throw.
        Dim intDays As Integer = CInt(strBuild.Substring(2, 3))
        Dim intYear As Integer = CInt(strBuild.Substring(0, 2))
        Dim dtYear As Date = CDate("1/1/" & intYear)
        strTime = File.GetLastWriteTime(strName).ToLongTimeString()
        Dim strDate As String = File.GetLastWriteTime(strName).ToShortDateString()
        Dim dtTime As Date = Date.Parse(strTime)
        Dim dtTimeUtc As Date = dtTime.ToUniversalTime()
        dtTime = dtTimeUtc.ToLocalTime()
        Dim dtBuild As Date = dtYear.AddDays(intDays - 1)
        Dim dtLastWrite As Date = CDate(File.GetLastWriteTime(strName).ToShortDateString())
        Dim dtCreation As Date = CDate(File.GetCreationTime(strName).ToShortDateString())
        ' Adds the UTC time of day of the last write to its UTC date, then converts the result
        ' from UTC to the "Pacific Standard Time" zone. This is the time the message shows.
        Dim dtPst As Date = TimeZoneInfo.ConvertTimeFromUtc(CDate(File.GetLastWriteTimeUtc(strName).ToShortDateString()) + New TimeSpan(0, dtTimeUtc.Hour, dtTimeUtc.Minute, dtTimeUtc.Second, dtTimeUtc.Millisecond), TimeZoneInfo.FindSystemTimeZoneById("Pacific Standard Time"))
        ' Uses a 12-hour clock with an AM/PM marker.
        strBuildDate = dtPst.ToString("yyyy/MM/dd hh:mm:ss tt")
        Dim strVersion As String = FileVersionInfo.GetVersionInfo(strName).ProductVersion
        MsgBox(vbCrLf & "v" & strVersion & vbCrLf & vbCrLf & strBuildDate & vbCrLf & vbCrLf & vbCrLf & CurDir(), MsgBoxStyle.Information, "Build Date & Info")
    End Sub

    Private Sub LblVer_DoubleClick(sender As Object, e As EventArgs) Handles LblVer.DoubleClick
        GetBuildDate()
    End Sub

    Private Sub FrmOrdenesCompra_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Pairs with the start line written in Load, so each run has a start and an end marker in
        ' the log.
        WriteActivityLog("*** *** *** Finalizando " & RunningSystem & " *** *** ***", 1, Nothing)
    End Sub

    Private Sub BGWOrdenesCompra_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BGWOrdenesCompra.RunWorkerCompleted
        ' Runs on the UI thread when DoWork ends, including when it throws, so the button is
        ' always re-enabled.
        BtnSend.Enabled = True
    End Sub
End Class
