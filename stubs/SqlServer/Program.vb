' Stand-in for Microsoft SQL Server, for TalraVo and OrdenesCompraPOST under Mono.
' A plain TDS server on 127.0.0.1 that Mono's System.Data.SqlClient talks to unchanged. Each
' database is one SQLite file <name>.db in a data folder; each statement the callers send is
' rewritten for SQLite (TSql.vb) and run there (System.Data.SQLite on Debian's libsqlite3).
' Missing databases are built from the scripts data/<name>.sql beside the program.
'
'   mono SqlServerStandIn.exe [port (1433)] [dataFolder (./SqlServerData)]
'
' Prints "listening on 127.0.0.1:<port>" once it accepts connections; serves until killed.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Public DataFolder As String

    Function Main(args As String()) As Integer
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        DataFolder = Path.GetFullPath(If(args.Length > 1, args(1), "SqlServerData"))
        Directory.CreateDirectory(DataFolder)
        Try
            BuildDatabases()
        Catch ex As Exception
            Console.Error.WriteLine("cannot build the sample databases: " & ex.Message)
            Return 1
        End Try

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New TdsConnection(client).Serve())
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    ''' <summary>
    ''' Makes master.db (no tables) and every &lt;db&gt;.db that has a script but no file yet.
    ''' </summary>
    Sub BuildDatabases()
        If Not File.Exists(DbFile("master")) Then SQLiteConnection.CreateFile(DbFile("master"))
        Dim scripts As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        If Not Directory.Exists(scripts) Then Return
        For Each script As String In Directory.GetFiles(scripts, "*.sql")
            Dim target As String = DbFile(Path.GetFileNameWithoutExtension(script))
            If File.Exists(target) Then Continue For
            Try
                Using con As New SQLiteConnection("Data Source=" & target & ";Version=3;")
                    con.Open()
                    Using cmd As New SQLiteCommand(File.ReadAllText(script), con)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch
                SQLiteConnection.ClearAllPools()
                File.Delete(target)
                Throw
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The file of a database; Nothing for a name that is not a plain file name.
    ''' </summary>
    Function DbFile(name As String) As String
        If String.IsNullOrEmpty(name) OrElse name.IndexOfAny({"/"c, "\"c}) >= 0 OrElse name.StartsWith(".") Then Return Nothing
        Return Path.Combine(DataFolder, name & ".db")
    End Function
End Module
