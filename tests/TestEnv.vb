''' <summary>
''' Points every path of VarsSubs at a fresh temporary folder, so no test writes below "/".
''' </summary>
Public Module TestEnv
    Public Function UseTempFolder() As String
        Dim root As String = Path.Combine(Path.GetTempPath(), "talra_" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(root)
        mPathDocs = root
        mPathAppDocs = root & "WebApi_App/"
        mPathINIFile = mPathAppDocs & "Cfg/settings.ini"
        mPathDBFile = mPathAppDocs & "Cfg/ApiPOST.db"
        mStrSQLiteConnString = "Data Source=" & mPathDBFile & ";Version=3;New=False;Compress=True;"
        Directory.CreateDirectory(mPathAppDocs & "Cfg")
        Environment.SetEnvironmentVariable("TASKSCHEDULER_STORE", root & "tasks.txt")
        Return root
    End Function

    ''' <summary>The repository's root folder, with a trailing "/".</summary>
    Public ReadOnly RepoPath As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(TestEnv).Assembly.Location), "../../../../"))

    ''' <summary>The control of that name anywhere on the form.</summary>
    Public Function Find(Of T As Control)(form As Form, name As String) As T
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Starts a stand-in (a path below the repository) under mono with the arguments, waits for
    ''' its "listening" line, then keeps its standard output drained so it never blocks.
    ''' </summary>
    Public Function StartStandIn(exe As String, arguments As String) As Process
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", """" & RepoPath & exe & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Do
            Dim line As String = p.StandardOutput.ReadLine()
            If line Is Nothing Then Throw New Exception(exe & " ended before listening")
            If line.StartsWith("listening on") Then Exit Do
        Loop
        Dim out As StreamReader = p.StandardOutput
        Call New Threading.Thread(Sub() out.ReadToEnd()) With {.IsBackground = True}.Start()
        Return p
    End Function

    Public Sub StopStandIn(ByRef p As Process)
        If p IsNot Nothing Then
            Try
                p.Kill()
                p.WaitForExit(5000)
            Catch
            End Try
            p = Nothing
        End If
    End Sub
End Module
