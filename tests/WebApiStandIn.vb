''' <summary>
''' Starts the web API stand-in (stubs/WebApi) on a free loopback port for a test and points the
''' three URIs and tokens of settings.ini at it.
''' </summary>
Public Module WebApiStandIn
    Private mApi As Process
    Private mHooked As Boolean
    Public ApiToken As String = "test-token"
    Public ApiFolder As String

    ''' <summary>Starts the stand-in keeping what it receives in folder; returns its port.</summary>
    Public Function StartWebApi(folder As String) As Integer
        If Not mHooked Then AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() StopWebApi()
        mHooked = True
        StopWebApi()
        Dim port As Integer = FreePort()
        ApiFolder = folder
        mApi = StartStandIn("stubs/WebApi/bin/Debug/net48/WebApiStandIn.exe", port & " " & ApiToken & " """ & folder & """")
        Return port
    End Function

    Public Sub StopWebApi()
        StopStandIn(mApi)
    End Sub

    ''' <summary>Points the three URIs of settings.ini at the stand-in, with token, and turns on both extra sends.</summary>
    Public Sub PointSettingsAtWebApi(port As Integer, token As String)
        ReadIniFile(mPathINIFile, True)
        Dim api As String = "http://127.0.0.1:" & port & "/api/"
        mStrUriOrdenesCompra = api & "ordenes_compra/"
        mStrUriCatalogos = api & "captura_catalogos/"
        mStrUriEntradasSalidas = api & "entradas_salidas/"
        mStrTokenOrdenesCompra = token
        mStrTokenCatalogos = token
        mStrTokenEntradasSalidas = token
        mBolSendCatalogs = 1
        mBolSendEntSal = 1
        SaveIniFile(mPathINIFile, True)
    End Sub

    ''' <summary>The files the stand-in kept, oldest first.</summary>
    Public Function ApiFiles() As String()
        Dim files As String() = Directory.GetFiles(ApiFolder, "*.json")
        Array.Sort(files)
        Return files
    End Function
End Module
