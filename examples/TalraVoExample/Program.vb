' Example caller of the TalraVo library: calls each of its entry points once and prints what
' comes back. examples/run-example.sh starts the SQL Server stand-in, writes settings.ini, lays the
' past day's backup and z7za.exe in the current folder, and runs this with that day (yyyyMMdd).
Module Program
    Sub Main(args As String())
        Dim pastDay As String = args(0)
        ' Files of the library go below the current folder instead of the system root.
        mPathDocs = CurDir() & "/SierraDocs/"
        mPathAppDocs = mPathDocs & "WebApi_App/"
        mPathINIFile = mPathAppDocs & "Cfg/settings.ini"
        mPathDBFile = mPathAppDocs & "Cfg/ApiPOST.db"
        mStrSQLiteConnString = "Data Source=" & mPathDBFile & ";Version=3;New=False;Compress=True;"

        Show("PdvOrders.GetOrders", New PdvOrders().GetOrders("example", "127.0.0.1", "/api/orders", "1", "example", "GET"))
        Show("PdvTickets.GenerateTickets()", New PdvTickets().GenerateTickets())
        Show("PdvTickets.GetTickets", New PdvTickets().GetTickets("today", "example", "127.0.0.1", "/api/tickets", "1", "example", "GET"))
        Show("PdvAud.GenerateAuditoria(""today"", True)", New PdvAud().GenerateAuditoria("today", True))
        Show("PdvAud.GetAuditoriaIngresos(""today"")", New PdvAud().GetAuditoriaIngresos("today", "example", "127.0.0.1", "/api/auditoria", "1", "example", "GET"))
        Show("OpeCompras.GenerateCompras()", New OpeCompras().GenerateCompras())
        Show("OpeCompras.GenerateCatalogos", New OpeCompras().GenerateCatalogos("example", "127.0.0.1", "/api/catalogos", "1", "example", "GET"))
        Show("OpeCompras.GenerateOrdenesCompra(""today"")", New OpeCompras().GenerateOrdenesCompra("today", "example", "127.0.0.1", "/api/ordenes", "1", "example", "GET"))
        Show("OpeCompras.GenerateEntradasSalidas(""today"")", New OpeCompras().GenerateEntradasSalidas("today", "example", "127.0.0.1", "/api/entradas", "1", "example", "GET"))

        ' A past day is read from its backup, extracted with z7za.exe from mPathMVCFiles. The
        ' audit points that at the current folder itself; the tickets take it from their caller.
        mPathMVCFiles = CurDir() & "\"
        Show("PdvTickets.GenerateTickets(""" & pastDay & """)", New PdvTickets().GenerateTickets(pastDay))
        Show("PdvAud.GenerateAuditoria(""" & pastDay & """, True)", New PdvAud().GenerateAuditoria(pastDay, True))
    End Sub

    Sub Show(title As String, answer As Object)
        Console.WriteLine("== " & title)
        Console.WriteLine(answer)
    End Sub
End Module
