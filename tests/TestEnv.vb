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
End Module
