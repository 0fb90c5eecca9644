Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Runs the SQL Server stand-in (stubs/SqlServer, SqlServerStandIn.exe) for tests and the other
''' helpers:
'''   StartSqlServer(dataFolder) starts "mono SqlServerStandIn.exe &lt;port&gt; &lt;dataFolder&gt;" on a
'''     free loopback port (the sample BDPdv, BDOpe_000999_2026 and BDSeg are built in dataFolder
'''     when missing), waits for its "listening" line and returns the port. A server started
'''     before is stopped first; StopSqlServer() or the end of the process stops it.
'''   WriteSettings(port) writes settings.ini at mPathINIFile (call TestEnv.UseTempFolder() first)
'''     with BDPdv_SQLServer and the Compras and OrdenesDeCompra BDOpe_SQLServer at
'''     "127.0.0.1,&lt;port&gt;", licence 000999, establishment 001, [Tarjetas] and [Clasificacion];
'''     clasificacion sets [Auditoria] Clasificacion.
''' </summary>
Public Module SqlServerStandIn
    Private mServer As Process
    Private mHooked As Boolean

    Public Function StartSqlServer(dataFolder As String) As Integer
        StopSqlServer()
        If Not mHooked Then
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() StopSqlServer()
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() StopSqlServer()
            mHooked = True
        End If
        Dim port As Integer = FreePort()
        mServer = StartStandIn("stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe", port & " """ & dataFolder & """")
        Return port
    End Function

    Public Sub StopSqlServer()
        StopStandIn(mServer)
    End Sub

    ''' <summary>A loopback port nothing listens on at the moment.</summary>
    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Public Sub WriteSettings(port As Integer, Optional clasificacion As Boolean = False)
        Dim server As String = "127.0.0.1," & port
        Directory.CreateDirectory(Path.GetDirectoryName(mPathINIFile))
        File.WriteAllLines(mPathINIFile, {
            "[SierraPdvApi]", "BDPdv_SQLServer=" & server, "Debug=1",
            "[Auditoria]", "Establecimiento=001", "Clasificacion=" & clasificacion.ToString(),
            "[Clasificacion]", "bebidas=3,4,5", "alimentos=1,2", "otros=9",
            "[Tarjetas]", "credito=92102", "debito=92101", "amex=92104",
            "[Compras]", "BDOpe_SQLServer=" & server, "BDOpe_SQLServer_Lic=000999",
            "[OrdenesDeCompra]", "BDOpe_SQLServer=" & server, "BDOpe_SQLServer_Lic=000999", "SendCatalogs=0",
            "RfcADescartar=AAA010101AA1", "RemisionesPref=RM", "SendEntradasSalidas=1"})
    End Sub
End Module
