Imports System.Data.SQLite
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq

''' <summary>
''' Tickets and audit of a past day, read from its backup C:\SierraBDBak\Pdv\&lt;yyyy&gt;\BK&lt;day&gt;.zip
''' (under Mono a file of that literal name in the current folder), extracted by the z7za.exe
''' stand-in (stubs/7zip) and attached on the SQL Server stand-in.
''' </summary>
<TestFixture>
Public Class PastDayTests
    Private Const Day As String = "20251120"
    Private port As Integer
    Private here As String
    Private savedDir As String

    <SetUp>
    Public Sub SetUp()
        Dim root As String = UseTempFolder()
        port = StartSqlServer(root & "sqlserver")
        WriteSettings(port)
        ' The caller's current folder, where the backup is looked for.
        here = root & "pdv"
        Directory.CreateDirectory(here)
        savedDir = CurDir()
        Directory.SetCurrentDirectory(here)
    End Sub

    <TearDown>
    Public Sub TearDown()
        Directory.SetCurrentDirectory(savedDir)
        StopSqlServer()
    End Sub

    <Test>
    Public Sub PastDayTicketsAndAuditComeFromItsBackup()
        LayBackup()
        LayZ7za()
        ' The tickets take mPathMVCFiles from their caller; the audit sets it to the same folder.
        mPathMVCFiles = CurDir() & "\"
        Dim tickets As JObject = JObject.Parse(New PdvTickets().GenerateTickets(Day))
        Assert.AreEqual("200", CStr(tickets("status")))
        Assert.AreEqual("2025-11-20", CStr(tickets("ticketsResponse")("fecha")))
        ' Today's data have folios 345 and 346; that day sold only 345, paid on 11/20/25.
        Assert.AreEqual({345}, tickets("ticketsResponse")("ticket").Select(Function(t) CInt(t("numero"))).ToArray())
        StringAssert.StartsWith("001000345112025", CStr(tickets("ticketsResponse")("ticket")(0)("barcode")))

        Dim aud As JObject = JObject.Parse(CStr(New PdvAud().GenerateAuditoria(Day, True)))
        Assert.AreEqual("200", CStr(aud("status")))
        ' Today: cards 150 and cxc 16.
        Assert.AreEqual(50D, CDec(aud("audResponse")("data")("tarjeta")))
        Assert.AreEqual(0D, CDec(aud("audResponse")("data")("cxc")))
    End Sub

    <Test>
    Public Sub PastDayWithoutBackupIsNotFound()
        Dim tickets As JObject = JObject.Parse(New PdvTickets().GenerateTickets(Day))
        Assert.AreEqual("500", CStr(tickets("status")))
        Assert.AreEqual("Venta no encontrada.", CStr(tickets("msg")))
    End Sub

    <Test>
    Public Sub WithoutZ7zaThePastDayFailsAndNothingIsAttached()
        LayBackup()
        mPathMVCFiles = CurDir() & "\"
        Dim tickets As JObject = JObject.Parse(New PdvTickets().GenerateTickets(Day))
        Assert.AreEqual("500", CStr(tickets("status")))
        Dim conn As String = "Server=127.0.0.1," & port & ";uid=sa;pwd=x;database=BDPdv" & Day & "_Aud;Connection Timeout=10;Pooling=false"
        Assert.Throws(Of SqlException)(Sub()
                                           Using c As New SqlConnection(conn)
                                               c.Open()
                                           End Using
                                       End Sub)
    End Sub

    <Test, Timeout(60000)>
    Public Sub AnExtractorWithMoreErrorOutputThanAPipeHoldsIsReadToTheEnd()
        LayBackup()
        LayZ7za()
        ' 7-Zip writes an error line for each entry it cannot write: here 200,000 bytes of them.
        For Each z7za As String In {here & "/z7za.exe", here & "\z7za.exe"}
            File.WriteAllText(z7za, "#!/bin/bash" & vbLf & "for i in $(seq 6250); do echo 'ERROR: Can not open output file'; done >&2" & vbLf & "exit 2" & vbLf)
        Next
        mPathMVCFiles = CurDir() & "\"
        Assert.AreEqual("500", CStr(JObject.Parse(New PdvTickets().GenerateTickets(Day))("status")))
        Assert.AreEqual(2, mExitCode)
        Assert.AreEqual(200000, mStr7zMsgError.Replace(vbCrLf, vbLf).Length)
    End Sub

    ''' <summary>
    ''' The backup of Day: bdpdv/BDPdv&lt;day&gt;_Data.MDF, the sample BDPdv changed by
    ''' examples/PastDay.sql (a SQLite file for the SQL Server stand-in), and an empty _Log.LDF.
    ''' </summary>
    Private Sub LayBackup()
        Dim work As String = Path.Combine(mPathDocs, "backup")
        Directory.CreateDirectory(work & "/bdpdv")
        Using con As New SQLiteConnection("Data Source=" & work & "/bdpdv/BDPdv" & Day & "_Data.MDF;Version=3;")
            con.Open()
            Using cmd As New SQLiteCommand(File.ReadAllText(RepoPath & "stubs/SqlServer/data/BDPdv.sql"), con)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New SQLiteCommand(File.ReadAllText(RepoPath & "examples/PastDay.sql"), con)
                cmd.Parameters.AddWithValue("@day", "2025-11-20")
                cmd.ExecuteNonQuery()
            End Using
        End Using
        File.WriteAllText(work & "/bdpdv/BDPdv" & Day & "_Log.LDF", "")
        Dim zip As String = here & "/C:\SierraBDBak\Pdv\2025\BK" & Day & ".zip"
        Using p As Process = Process.Start(New ProcessStartInfo("7za", "a -tzip -bd """ & zip & """ bdpdv") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = work})
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.AreEqual(0, p.ExitCode, "7za a")
        End Using
    End Sub

    ''' <summary>
    ''' z7za.exe where mPathMVCFiles = "&lt;here&gt;\" finds it: File.Exists looks for the file named
    ''' "pdv\z7za.exe" beside here, and Process.Start starts here/z7za.exe.
    ''' </summary>
    Private Sub LayZ7za()
        File.Copy(RepoPath & "stubs/7zip/z7za.exe", here & "/z7za.exe")
        File.Copy(RepoPath & "stubs/7zip/z7za.exe", here & "\z7za.exe")
    End Sub
End Class
