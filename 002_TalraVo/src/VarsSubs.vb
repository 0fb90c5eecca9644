Imports System.Data.SQLite
Imports System.Net
Imports System.Runtime.InteropServices
Imports log4net

''' <summary>
''' Every member is Public and shared; code elsewhere reads and assigns these fields directly, so
''' the connection strings, database path and loggers only hold their configured values after
''' ReadIniFile has run.
''' </summary>
Public Module VarsSubs

#Region "Global Vars"

    Public mDllStatus As String = String.Empty
    ''' <summary>
    ''' Set to a short error text by ReadIniFile_Old when reading the settings fails; the exception
    ''' details go to the error log instead.
    ''' </summary>
    Public mDllMsg As String = String.Empty

    ''' <summary>
    ''' Server part of the BDPdv connection string, taken from the BDPdv_SQLServer key. SQLCmdDrop
    ''' and SQLCmdAttach also connect to this server, but to master rather than BDPdv.
    ''' </summary>
    Public mStrPdvSvrSQL As String
    ''' <summary>
    ''' Query text shared by the read, save and maintenance methods below; each one assigns it
    ''' immediately before use, so after a call it holds whatever that call last ran.
    ''' </summary>
    Public strSQLQuery As String
    ''' <summary>
    ''' Built by ReadIniFile or ReadIniFile_Old as
    ''' Server=&lt;mStrPdvSvrSQL&gt;;uid=...;pwd=...;database=BDPdv with a ten-second connection
    ''' timeout.
    ''' </summary>
    Public mStrBDPdvConn As String

    ''' <summary>
    ''' Filled only by ReadIniFile_Old from the Reservacion_Plu key; ReadIniFile does not read that
    ''' key.
    ''' </summary>
    Public mStrReservacionPlu As String
    ''' <summary>
    ''' Read from the Clasificacion key of the Auditoria section. The key text is converted
    ''' implicitly to Boolean, so a value that is neither True/False nor a number throws and
    ''' ReadIniFile returns False.
    ''' </summary>
    Public mBolClas As Boolean

    ''' <summary>
    ''' Branch code from the Establecimiento key. Every save method writes it into the sucursal
    ''' column, so it must be set before rows are stored; SaveIniFile writes it back.
    ''' </summary>
    Public mStrEstablecimiento As String

    Public mStrVecSup As String

    ''' <summary>
    ''' Each Uri/Token pair below is read from the key of the same name in the main settings section
    ''' and written back by SaveIniFile. For tickets only, plain Uri and Token keys are used when
    ''' the specific keys left the fields empty.
    ''' </summary>
    Public mStrTokenTickets As String
    Public mStrUriTickets As String

    Public mStrTokenCompras As String
    Public mStrUriCompras As String

    Public mStrTokenCatalogos As String
    Public mStrUriCatalogos As String

    Public mStrTokenOrdenesCompra As String
    Public mStrUriOrdenesCompra As String

    ''' <summary>
    ''' When the file has no UriEntradasSalidas or TokenEntradasSalidas key, ReadIniFile finds these
    ''' still Nothing after parsing and fills in the same defaults that CreateIniFile writes.
    ''' </summary>
    Public mStrTokenEntradasSalidas As String
    Public mStrUriEntradasSalidas As String

    Public mStrUriAuditoria As String

    ''' <summary>
    ''' Folder that must contain z7za.exe. _7zUn7z appends the file name directly, so the value
    ''' needs its trailing backslash.
    ''' </summary>
    Public mPathMVCFiles As String
    ''' <summary>
    ''' Set by _7zUn7z: the full standard output, then the full error output (each line
    ''' CRLF-terminated), then the exit code of the last extraction.
    ''' </summary>
    Public mStr7zMsg As String
    Public mStr7zMsgError As String
    Public mExitCode As Integer

    Public mDate As String
    Public mCancelDate As Boolean
    Public mTicketDate As Boolean

    ''' <summary>
    ''' Operations server, used for both the BDSeg and the BDOpe connection strings. It comes from
    ''' the Compras section, and also from OrdenesDeCompra when ReadIniFile is called with
    ''' bolOrdenesCompra; if both are read, the section later in the file wins.
    ''' </summary>
    Public mStrOpeSvrSQL As String
    ''' <summary>
    ''' Licence code that becomes the middle of the operations database name, for example 000999 in
    ''' BDOpe_000999_&lt;year&gt;.
    ''' </summary>
    Public mStrOpeLic As String
    Public mStrBDOpeConn As String
    ''' <summary>
    ''' Connection string for database BDSeg on the operations server; GetSegYearVector returns an
    ''' empty string while this is still empty.
    ''' </summary>
    Public mStrBDSegConn As String

    Public idxOpeIns As Dictionary(Of String, DataRow)
    Public idxSel As Dictionary(Of String, DataRow)

    ''' <summary>
    ''' Loggers fetched by name in PrepLoggers. They are Nothing until it runs, and WriteActivityLog
    ''' and WriteActivityJsonLog swallow the resulting exception, so messages logged earlier are
    ''' lost.
    ''' </summary>
    Public Weblogger As log4net.ILog
    Public WebloggerAuth As log4net.ILog
    Public LordaTeclogger As log4net.ILog
    Public Appslogger As log4net.ILog
    Public AppsJsonlogger As log4net.ILog

    ''' <summary>
    ''' Prefix placed before every message written by WriteActivityLog and WriteActivityJsonLog.
    ''' </summary>
    Public RunningSystem As String

    ''' <summary>
    ''' Text from the second column of the first SegAnos row in BDSeg. ReadIniFile takes the four
    ''' characters starting at offset 44 as the operations year.
    ''' </summary>
    Public mStrYearVector As String
    ''' <summary>
    ''' Calendar year of the local clock, except that on the first of January the previous year is
    ''' used. It is the fallback year when mStrYearVector comes back empty.
    ''' </summary>
    Public mStrYear As String
    ''' <summary>
    ''' Year part of the operations database name. FixRemisionCve also prefixes it to old remisiones
    ''' keys, so it must be set before that runs.
    ''' </summary>
    Public mStrBDOpeYear As String
    ''' <summary>
    ''' Full operations database name, BDOpe_&lt;mStrOpeLic&gt;_&lt;mStrBDOpeYear&gt;, which
    ''' ReadIniFile places in mStrBDOpeConn.
    ''' </summary>
    Public mStrBDOpe As String

    Public idxSentOrdenesCompra As Dictionary(Of String, DataRow)
    Public idxSentRemisiones As Dictionary(Of String, DataRow)
    Public idxSentEntradasSalidas As Dictionary(Of String, DataRow)

    Public dictClasificacion As New Dictionary(Of String, String)

    ''' <summary>
    ''' dictTarjetas and dictPagos are replaced with new dictionaries each time ReadIniFile meets
    ''' the Tarjetas or Pagos section. Keys are the INI key names exactly as written. If the section
    ''' is missing from the file, the previous contents stay.
    ''' </summary>
    Public dictTarjetas As New Dictionary(Of String, String)
    Public dictTerminales As New Dictionary(Of String, String)
    Public dictPagos As New Dictionary(Of String, String)
    Public dictTContenido As New SortedDictionary(Of String, Decimal)

    Public Declare Auto Function GetPrivateProfileStringW Lib "kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Win32 INI reader: copies the key's value into the StringBuilder, at most nSize - 1
    ''' characters plus a terminator, or copies lpDefault when the section or key is absent. It
    ''' returns the number of characters copied.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", SetLastError:=True)>
    Public Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' Win32 INI writer: creates the file, section or key as needed and returns False on failure.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileString", SetLastError:=True)>
    Public Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
    End Function

    ''' <summary>
    ''' Root of the drive holding the system directory, followed by a fixed documents folder. With
    ''' the system directory on drive C, GetPathRoot yields C:\ and every other path below is built
    ''' under that folder.
    ''' </summary>
    Public mPathDocs As String = System.IO.Path.GetPathRoot(Environment.SystemDirectory & "/") + "SierraDocs\"
    Public mPathAppDocs As String = mPathDocs + "WebApi_App\"
    ''' <summary>
    ''' The settings file and, by default, the SQLite file both sit in the Cfg subfolder; the
    ''' SQLiteDBFile key can move the database elsewhere.
    ''' </summary>
    Public mPathINIFile As String = mPathAppDocs + "Cfg\settings.ini"
    Public mPathDBFile As String = mPathAppDocs + "Cfg\ApiPOST.db"
    ''' <summary>
    ''' Connection string for the default database path. ReadIniFile rebuilds it after the
    ''' SQLiteDBFile key may have changed mPathDBFile, so any SQLite call made before ReadIniFile
    ''' uses the default file.
    ''' </summary>
    Public mStrSQLiteConnString As String = "Data Source=" & mPathDBFile & ";Version=3;New=False;Compress=True;"

    ''' <summary>
    ''' Appended to every log file name in PrepLoggers, giving names such as WebApi_App.log and
    ''' WebApi_App_Error.log.
    ''' </summary>
    Public mStrLogSuffix As String = "_App"

    ''' <summary>
    ''' Login used in every SQL Server connection string that ReadIniFile and ReadIniFile_Old build;
    ''' SQLCmdDrop and SQLCmdAttach put their own login into their strings instead.
    ''' </summary>
    Public mStrSQLUser As String = "sa"
    Public mStrSQLPassword As String = "YOUR_SQL_PASSWORD"

    Public dtOpeDoc As New DataTable
    Public dtOpeMov As New DataTable

    Public mIp As String = String.Empty
    Public mStrGUID As String = String.Empty
    Public mStrUri As String = String.Empty
    Public mMethod As String = String.Empty
    Public mUserId As String = String.Empty
    Public mUsername As String = String.Empty

    ''' <summary>
    ''' Integer flags despite the Bol prefix. CInt converts the SendCatalogs and SendEntradasSalidas
    ''' key text, and SaveIniFile writes the numbers back.
    ''' </summary>
    Public mBolSendCatalogs As Integer = 0
    Public mBolSendEntSal As Integer = 0
    Public mBolApi As Boolean = False
    Public mBolTokenMandala As Boolean = True


    Public rwPlu As DataRow = Nothing

    Public dtSentOrdenesCompra As New DataTable
    Public dtSentRemisiones As New DataTable
    Public dtSentEntradasSalidas As New DataTable

    Public t1 As Long = 0
    Public t2 As Long = 0
    Public t3 As Long = 0
    Public t4 As Long = 0

    ''' <summary>
    ''' Default for the RfcADescartar key; it is replaced by that key's value only when ReadIniFile
    ''' reads the OrdenesDeCompra section.
    ''' </summary>
    Public mStrRFCDescartar As String = "AAA010101AA1"
    ''' <summary>
    ''' Prefix from the RemisionesPref key, with the same default that CreateIniFile writes.
    ''' </summary>
    Public mStrRemisionesPrefijo As String = "RM"

    ''' <summary>
    ''' A value of 1 turns on the Debug-level output of WriteActivityLog level 3; any other value
    ''' suppresses it. The Debug key text is converted implicitly, so non-numeric text makes
    ''' ReadIniFile return False.
    ''' </summary>
    Public mBolDebug As Integer = 1

    Public mBolInputBoxCancel As Boolean
    Public mstrInputBoxResponse As String
#End Region

    ''' <summary>
    ''' Reads three keys through the Win32 INI calls and builds the BDPdv connection string. When
    ''' the file is missing, it writes defaults with CreateIniFile_old and then parses the new file
    ''' with ReadIniFile, so that branch ends in the full reader rather than this one.
    ''' </summary>
    Public Function ReadIniFile_Old() As Boolean
        Try
            ' Creates the Cfg folder first, so that a default file can be written there when the
            ' check below fails.
            System.IO.Directory.CreateDirectory(mPathAppDocs & "Cfg")
            If System.IO.File.Exists(mPathINIFile) Then
                ' One 500-character buffer is reused for every key. Each call overwrites its
                ' contents, and longer values are cut to 499 characters.
                Dim Palabras As New System.Text.StringBuilder(500)

                'busco información a partir del símbolo = y la almaceno en la variable "Palabras"
                GetPrivateProfileString("SierraPdvApi", "BDPdv_SQLServer", "", Palabras, Palabras.Capacity, mPathINIFile)
                ' A missing key gives the empty default, which leaves an empty Server= value in
                ' the connection string below.
                mStrPdvSvrSQL = Palabras.ToString()

                GetPrivateProfileString("SierraPdvApi", "Reservacion_Plu", "", Palabras, Palabras.Capacity, mPathINIFile)
                mStrReservacionPlu = Palabras.ToString()

                GetPrivateProfileString("Auditoria", "Establecimiento", "", Palabras, Palabras.Capacity, mPathINIFile)
                mStrEstablecimiento = Palabras.ToString()

                ' For example, a server value HOST\SQLEXPRESS,1433 gives
                ' Server=HOST\SQLEXPRESS,1433;...;database=BDPdv;Connection Timeout=10.
                mStrBDPdvConn = "Server=" & mStrPdvSvrSQL & ";uid=" & mStrSQLUser & ";pwd=" & mStrSQLPassword & ";database=BDPdv;Connection Timeout=10"
                Return True
            Else
                If CreateIniFile_old(mPathINIFile) Then
                    Return ReadIniFile(mPathINIFile)
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            ' The error text goes to the shared mDllMsg for the caller, and the exception goes to
            ' the error log.
            mDllMsg = "Error on Ini File."
            WriteActivityLog("Error on Ini File -- " & ex.Message, 2, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes three defaults with WritePrivateProfileString, which creates the file and its
    ''' sections. The Win32 results are not checked; True is returned once the calls complete.
    ''' </summary>
    Public Function CreateIniFile_old(stFileName As String) As Boolean
        'Graba una nueva línea de Texto
        WritePrivateProfileString("SierraPdvApi", "BDPdv_SQLServer", Dns.GetHostName().ToString() + "\SQLEXPRESS,1433", stFileName)
        WritePrivateProfileString("SierraPdvApi", "Reservacion_Plu", "11101", stFileName)
        WritePrivateProfileString("Auditoria", "Establecimiento", "01", stFileName)
        Return True
    End Function

    ''' <summary>
    ''' Builds or upgrades the local SQLite schema in two phases. A brand-new file first gets the
    ''' full initial schema. Then every call inspects the existing columns and adds missing tables,
    ''' the statusSent column and the remisiones table keyed on cve. It logs and returns False if
    ''' either phase throws; otherwise it returns True.
    ''' </summary>
    Public Function Create_DB() As Boolean
        Dim sql_con As New SQLiteConnection
        Dim sql_cmd As New SQLiteCommand
        Dim tmpString As String
        ' The result starts as True and changes only through the Return False in the catch blocks.
        Create_DB = True

        ' Creates the Data folder; the database itself goes to mPathDBFile, which by default is
        ' under Cfg.
        System.IO.Directory.CreateDirectory(mPathAppDocs & "Data")
        If Not System.IO.File.Exists(mPathDBFile) Then
            Try
                ' CreateFile writes an empty file; all tables come from the script below.
                SQLiteConnection.CreateFile(mPathDBFile)
                sql_con = New SQLiteConnection With {.ConnectionString = mStrSQLiteConnString}
                sql_con.Open()
                sql_cmd.Connection = sql_con
                '------------------------------------------------------------------------------
                tmpString = "
                    CREATE TABLE IF NOT EXISTS [lastRun] (
                    [id] INTEGER PRIMARY KEY ASC AUTOINCREMENT NOT NULL DEFAULT 1,
                    [lastCon] integer,
                    [lastDate] datetime,
                    [lastCount] integer
                    );

                    INSERT INTO lastRun (lastCon, lastCount) VALUES (0,0);

                    CREATE TABLE IF NOT EXISTS [compras] (
                    [id] INTEGER NOT NULL DEFAULT 1 PRIMARY KEY AUTOINCREMENT,
                    [sucursal] VARCHAR(5) NOT NULL,
                    [factura] VARCHAR(128) NOT NULL,
                    [fecha] DATETIME,
                    [subTotal] DECIMAL,
                    [iva] DECIMAL,
                    [total] DECIMAL,
                    [dateSent] DATETIME NOT NULL DEFAULT (DATETIME('now','localtime'))
                    );

                    CREATE TABLE IF	NOT EXISTS [ordenesDeCompra] (
                    [ordenDeCompra] VARCHAR ( 10 ) NOT NULL PRIMARY KEY,
                    [fecha] DATETIME,
                    [subTotal] DECIMAL,
                    [total] DECIMAL,
                    [itemsCount] INTEGER,
                    [facturas] VARCHAR ( 1024 ),
                    [status] VARCHAR ( 30 ),
                    [sucursal] VARCHAR ( 5 ) NOT NULL,
                    [dateSent] DATETIME NOT NULL DEFAULT (DATETIME('now','localtime')),
                    [statusSent] INTEGER DEFAULT 1
                    );

                    CREATE TABLE IF	NOT EXISTS [remisiones] (
                    [remision] VARCHAR ( 50 ) NOT NULL PRIMARY KEY,
                    [fecha] DATETIME,
                    [subTotal] DECIMAL,
                    [total] DECIMAL,
                    [itemsCount] INTEGER,
                    [status] VARCHAR ( 30 ),
                    [sucursal] VARCHAR ( 5 ) NOT NULL,
                    [dateSent] DATETIME NOT NULL DEFAULT (DATETIME('now','localtime')),
                    [statusSent] INTEGER DEFAULT 1
                    );"
                ' All statements in the script run through this one ExecuteNonQuery. lastRun is
                ' seeded with one row because ReadLastRun and SaveLastRun only read and update
                ' rows and never insert one.
                sql_cmd.CommandText = tmpString
                sql_cmd.ExecuteNonQuery()
                '------------------------------------------------------------------------------
                sql_con.Close()

            Catch ex As Exception
                WriteActivityLog(Reflection.MethodBase.GetCurrentMethod().Name.ToString, 2, ex)
                Return False
            Finally
                ' Close runs again after the try block's own Close, which covers an exception that
                ' skipped the first call; closing an already closed connection has no further
                ' effect.
                sql_con.Close()
            End Try
        End If

        Try
            ' This phase runs on every call, for new and existing files alike, so files created
            ' without the later tables and columns pick them up here.
            sql_con = New SQLiteConnection With {.ConnectionString = mStrSQLiteConnString}
            sql_con.Open()

            sql_cmd.Connection = sql_con

            ' GetSchema("Columns") returns one row per column of every table, so a table name
            ' appears once per column it has, and a missing table matches no rows.
            Dim dtTables As DataTable = sql_con.GetSchema("Columns")

            '-----------------------------------------------------------------------------------
            If dtTables.Select("TABLE_NAME = 'ordenesDeCompra'").Length = 0 Then
                tmpString = "
                    CREATE TABLE IF	NOT EXISTS [ordenesDeCompra] (
                    [ordenDeCompra] VARCHAR ( 10 ) NOT NULL PRIMARY KEY,
                    [fecha] DATETIME,
                    [subTotal] DECIMAL,
                    [total] DECIMAL,
                    [itemsCount] INTEGER,
                    [facturas] VARCHAR ( 1024 ),
                    [status] VARCHAR ( 30 ),
                    [sucursal] VARCHAR ( 5 ) NOT NULL,
                    [dateSent] DATETIME NOT NULL DEFAULT (DATETIME('now','localtime'))
                    );"
                sql_cmd.CommandText = tmpString
                sql_cmd.ExecuteNonQuery()
            End If

            '-----------------------------------------------------------------------------------
            If dtTables.Select("TABLE_NAME = 'lastRunOc'").Length = 0 Then
                tmpString = "
                    CREATE TABLE IF NOT EXISTS [lastRunOc] (
                    [id] INTEGER PRIMARY KEY ASC AUTOINCREMENT NOT NULL DEFAULT 1,
                    [lastCon] integer,
                    [lastDate] datetime,
                    [lastCount] integer
                    );

                    INSERT INTO lastRunOc (lastCon, lastCount) VALUES (0,0);"
                sql_cmd.CommandText = tmpString
                sql_cmd.ExecuteNonQuery()
            End If

            '-----------------------------------------------------------------------------------
            dtTables = sql_con.GetSchema("Columns")
            ' Adds statusSent to ordenesDeCompra tables that lack it. Existing rows read the
            ' DEFAULT 1, so ReadOrdenDeCompraSQLite treats them as pending.
            If dtTables.Select("COLUMN_NAME = 'statusSent' AND TABLE_NAME = 'ordenesDeCompra'").Length = 0 Then
                tmpString = "ALTER TABLE ordenesDeCompra ADD COLUMN [statusSent] INTEGER DEFAULT 1;"
                sql_cmd.CommandText = tmpString
                sql_cmd.ExecuteNonQuery()
            End If

            '-----------------------------------------------------------------------------------
            dtTables = sql_con.GetSchema("Columns")
            ' Migrates remisiones from the layout keyed on remision to the one keyed on cve. It
            ' runs only while no _remisiones_old table exists, so it never repeats once the rename
            ' is done. A file created in the first phase of this same call gets its initial
            ' remisiones table migrated here straight away.
            If dtTables.Select("TABLE_NAME = '_remisiones_old' ").Length = 0 _
            And dtTables.Select("TABLE_NAME = 'remisiones' ").Length > 1 Then
                ' The table is renamed rather than dropped, so its rows remain available for the
                ' copy below, and the presence of the renamed table is what stops the migration
                ' from running again.
                tmpString = "ALTER TABLE 'main'.'remisiones' RENAME TO '_remisiones_old';"
                sql_cmd.CommandText = tmpString
                sql_cmd.ExecuteNonQuery()

                ' New layout: cve is the primary key and remision may now repeat across rows.
                tmpString = "
                    CREATE TABLE 'main'.'remisiones' (
                      [remision] VARCHAR ( 50 ) NOT NULL,
                      [cve] VARCHAR ( 100 ) NOT NULL PRIMARY KEY,
                      [fecha] DATETIME,
                      [proveedor] VARCHAR (10) NOT NULL,
                      [subTotal] DECIMAL,
                      [total] DECIMAL,
                      [itemsCount] INTEGER,
                      [status] VARCHAR (30),
                      [sucursal] VARCHAR (5) NOT NULL,
                      [dateSent] DATETIME NOT NULL DEFAULT (DATETIME('now','localtime')),
                      [statusSent] INTEGER DEFAULT 1
                    );"
                sql_cmd.CommandText = tmpString
                sql_cmd.ExecuteNonQuery()

                ' The older rows have no cve or proveedor: cve takes their remision, which was
                ' their key (FixRemisionCve then prefixes the year), and proveedor stays empty.
                tmpString = "
                    INSERT INTO 'main'.'remisiones' ([remision], [cve], [fecha], [proveedor], [subTotal], [total],
                    [itemsCount], [status], [sucursal], [dateSent], [statusSent])
                    SELECT [remision], [remision], [fecha], '', [subTotal], [total], [itemsCount], [status],
                    [sucursal], [dateSent], [statusSent]
                    FROM 'main'.'_remisiones_old';"
                sql_cmd.CommandText = tmpString
                sql_cmd.ExecuteNonQuery()
            End If

            '-----------------------------------------------------------------------------------
            If dtTables.Select("TABLE_NAME = 'remisiones'").Length = 0 Then
                tmpString = "
                    CREATE TABLE IF	NOT EXISTS [remisiones] (
                    [remision] VARCHAR ( 50 ) NOT NULL,
                    [cve] VARCHAR ( 100 ) NOT NULL PRIMARY KEY,
                    [fecha] DATETIME,
                    [proveedor] VARCHAR ( 10 ) NOT NULL,
                    [subTotal] DECIMAL,
                    [total] DECIMAL,
                    [itemsCount] INTEGER,
                    [status] VARCHAR ( 30 ),
                    [sucursal] VARCHAR ( 5 ) NOT NULL,
                    [dateSent] DATETIME NOT NULL DEFAULT (DATETIME('now','localtime')),
                    [statusSent] INTEGER DEFAULT 1
                    );"
                sql_cmd.CommandText = tmpString
                sql_cmd.ExecuteNonQuery()
            End If

            '-----------------------------------------------------------------------------------
            If dtTables.Select("TABLE_NAME = 'entradassalidas'").Length = 0 Then
                tmpString = "
                    CREATE TABLE IF	NOT EXISTS [entradassalidas] (
                    [cve] VARCHAR ( 100 ) NOT NULL PRIMARY KEY,
                    [folio] VARCHAR ( 10 ) NOT NULL,
                    [tipo] VARCHAR ( 2 ) NOT NULL,
                    [fecha] DATETIME,
                    [proveedor] VARCHAR ( 10 ) NOT NULL,
                    [subTotal] DECIMAL,
                    [iva] DECIMAL,
                    [total] DECIMAL,
                    [itemsCount] INTEGER,
                    [status] VARCHAR ( 30 ),
                    [sucursal] VARCHAR ( 5 ) NOT NULL,
                    [dateSent] DATETIME NOT NULL DEFAULT ( DATETIME('now','localtime' )),
                    [statusSent] INTEGER DEFAULT 1
                    );"
                sql_cmd.CommandText = tmpString
                sql_cmd.ExecuteNonQuery()
            End If
            '-----------------------------------------------------------------------------------
            If dtTables.Select("TABLE_NAME = 'parameters'").Length = 0 Then
                tmpString = "
                    CREATE TABLE IF	NOT EXISTS [parameters] (
                    [id] INTEGER PRIMARY KEY ASC AUTOINCREMENT NOT NULL DEFAULT 1,
                    [remisionfix] INTEGER DEFAULT 0
                    );

                    INSERT INTO parameters (remisionfix) VALUES (0);"
                sql_cmd.CommandText = tmpString
                sql_cmd.ExecuteNonQuery()
            End If


        Catch ex As Exception
            WriteActivityLog(Reflection.MethodBase.GetCurrentMethod().Name.ToString, 2, ex)
            Return False
        Finally
            sql_con.Close()
        End Try

        ' Still True here unless a Return False has already left the function.
        Return Create_DB

    End Function

    ''' <summary>
    ''' Main start-up routine. It moves a sibling settings folder into place, creates the folders,
    ''' starts the loggers, and parses the INI with the MadMilkman.Ini library into the module
    ''' fields. It then derives the connection strings and the operations database name, and finally
    ''' brings the SQLite schema up to date. A missing file is first created with defaults and read
    ''' through a recursive call. bolOrdenesCompra decides whether the OrdenesDeCompra section is
    ''' read. Any exception reaching the outer catch yields False without a log entry.
    ''' </summary>
    Public Function ReadIniFile(stFileName As String, Optional bolOrdenesCompra As Boolean = False)
        Try
            ' When the WebApi_App_Pdv folder exists and the app folder does not, the first is
            ' copied over and then deleted. Failures are ignored, so start-up continues with
            ' whatever is on disk.
            Dim fileSource As String = mPathDocs + "WebApi_App_Pdv"
            Dim fileDest As String = mPathAppDocs
            If (System.IO.Directory.Exists(fileSource) And Not System.IO.Directory.Exists(fileDest)) Then
                Try
                    My.Computer.FileSystem.CopyDirectory(fileSource, fileDest, True)
                    Dim oFiles As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(fileSource)
                    oFiles.Delete(True)
                Catch ex As Exception
                End Try
            End If

            ' Both folders exist before the file check, so CreateIniFile can save into Cfg and
            ' Create_DB has its Data folder.
            System.IO.Directory.CreateDirectory(mPathAppDocs & "Cfg")
            System.IO.Directory.CreateDirectory(mPathAppDocs & "Data")

            ' The loggers start before parsing, so errors from Create_DB and later steps reach the
            ' log files. Their paths depend only on mPathAppDocs and mStrLogSuffix, not on
            ' anything in the INI.
            PrepLoggers()

            If System.IO.File.Exists(stFileName) Then
                Dim optIni As New MadMilkman.Ini.IniOptions()
                Dim iniFile As MadMilkman.Ini.IniFile = New MadMilkman.Ini.IniFile(optIni)
                ' The stream is closed as soon as the file is loaded, which leaves the file free
                ' for SaveIniFile or CreateIniFile to rewrite.
                Using filein As IO.Stream = IO.File.OpenRead(stFileName)
                    iniFile.Load(filein)
                End Using

                For Each section As MadMilkman.Ini.IniSection In iniFile.Sections
                    ' Section names are matched in lower case, so their case in the file does not
                    ' matter; unknown sections fall through to Case Else and are ignored.
                    Select Case section.Name.ToLower
                        ' Recognised, but nothing is read from this section here.
                        Case "clasificacion"

                        Case "sierrapdvapi"
                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                If key.Name.ToLower = "bdpdv_sqlserver" Then
                                    mStrPdvSvrSQL = key.Value
                                End If

                                If key.Name.ToLower = "sqlitedbfile" Then
                                    ' Changing SQLiteDBFile moves the local database; the SQLite
                                    ' connection string is rebuilt from this path after the loop.
                                    mPathDBFile = key.Value
                                End If

                                If key.Name.ToLower = "uritickets" Then
                                    mStrUriTickets = key.Value
                                End If

                                If key.Name.ToLower = "tokentickets" Then
                                    mStrTokenTickets = key.Value
                                End If

                                If key.Name.ToLower = "uricompras" Then
                                    mStrUriCompras = key.Value
                                End If

                                If key.Name.ToLower = "tokencompras" Then
                                    mStrTokenCompras = key.Value
                                End If

                                If key.Name.ToLower = "uriordenescompra" Then
                                    mStrUriOrdenesCompra = key.Value
                                End If

                                If key.Name.ToLower = "tokenordenescompra" Then
                                    mStrTokenOrdenesCompra = key.Value
                                End If

                                If key.Name.ToLower = "uricatalogos" Then
                                    mStrUriCatalogos = key.Value
                                End If

                                If key.Name.ToLower = "tokencatalogos" Then
                                    mStrTokenCatalogos = key.Value
                                End If

                                If key.Name.ToLower = "urientradassalidas" Then
                                    mStrUriEntradasSalidas = key.Value
                                End If

                                If key.Name.ToLower = "tokenentradassalidas" Then
                                    mStrTokenEntradasSalidas = key.Value
                                End If

                                If key.Name.ToLower = "debug" Then
                                    ' Implicit conversion of the key text to Integer; non-numeric
                                    ' text throws, and the function returns False.
                                    mBolDebug = key.Value
                                End If

                            Next

                            'For Mandala Pdv -----------------------------------------------------------------------------------
                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                ' Second pass over the same keys. The generic Uri and Token keys
                                ' fill the ticket settings only when UriTickets or TokenTickets
                                ' left them empty. Because this pass runs after the first loop,
                                ' the specific keys win wherever they appear in the section.
                                If String.IsNullOrEmpty(mStrUriTickets) Then
                                    If key.Name.ToLower = "uri" Then
                                        mStrUriTickets = key.Value
                                    End If
                                End If

                                If String.IsNullOrEmpty(mStrTokenTickets) Then
                                    If key.Name.ToLower = "token" Then
                                        mStrTokenTickets = key.Value
                                    End If
                                End If
                            Next
                            'For Mandala Pdv -----------------------------------------------------------------------------------

                        Case "auditoria"
                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                If key.Name.ToLower = "establecimiento" Then
                                    mStrEstablecimiento = key.Value
                                End If

                                If key.Name.ToLower = "clasificacion" Then
                                    mBolClas = key.Value
                                End If
                            Next

                        Case "tarjetas"
                            ' A fresh dictionary, so card entries from an earlier read do not
                            ' linger.
                            dictTarjetas = New Dictionary(Of String, String)

                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                ' Indexer assignment means a repeated key name keeps its last
                                ' value instead of throwing.
                                dictTarjetas(key.Name) = key.Value
                            Next

                        Case "pagos"
                            dictPagos = New Dictionary(Of String, String)

                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                dictPagos(key.Name) = key.Value
                            Next

                        Case "compras"
                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                If key.Name.ToLower = "bdope_sqlserver" Then
                                    mStrOpeSvrSQL = key.Value
                                End If

                                If key.Name.ToLower = "bdope_sqlserver_lic" Then
                                    mStrOpeLic = key.Value
                                End If
                            Next

                        Case "ordenesdecompra"

                            ' Without bolOrdenesCompra this section is skipped entirely, so the
                            ' server and licence come from Compras alone, and the flags, RFC and
                            ' prefix keep their current values.
                            If Not bolOrdenesCompra Then
                                Continue For
                            End If

                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                If key.Name.ToLower = "bdope_sqlserver" Then
                                    mStrOpeSvrSQL = key.Value
                                End If

                                If key.Name.ToLower = "bdope_sqlserver_lic" Then
                                    mStrOpeLic = key.Value
                                End If

                                If key.Name.ToLower = "sendcatalogs" Then
                                    ' CInt of the key text, so "1" gives 1; non-numeric text
                                    ' throws and ReadIniFile returns False.
                                    mBolSendCatalogs = CInt(key.Value)
                                End If

                                If key.Name.ToLower = "rfcadescartar" Then
                                    mStrRFCDescartar = key.Value
                                End If

                                If key.Name.ToLower = "remisionespref" Then
                                    mStrRemisionesPrefijo = key.Value
                                End If

                                If key.Name.ToLower = "sendentradassalidas" Then
                                    mBolSendEntSal = CInt(key.Value)
                                End If

                            Next

                        Case Else

                    End Select
                Next

                ' The connection strings are built after the loop, so section order in the file
                ' does not matter; a server missing from the file leaves an empty Server= value.
                mStrBDPdvConn = "Server=" & mStrPdvSvrSQL & ";uid=" & mStrSQLUser & ";pwd=" & mStrSQLPassword & ";database=BDPdv;Connection Timeout=10"
                ' BDSeg is reached on the operations server, not on the BDPdv server.
                mStrBDSegConn = "Server=" & mStrOpeSvrSQL & ";uid=" & mStrSQLUser & ";pwd=" & mStrSQLPassword & ";database=BDSeg;Connection Timeout=10"
                mStrSQLiteConnString = "Data Source=" & mPathDBFile & ";Version=3;New=False;Compress=True;"

                'Referente al Ano Actual-----------------------------------------------------------------------
                mStrYearVector = String.Empty
                mStrYear = Date.Now.Year.ToString
                ' Compares the local date formatted as day-month, so only the first of January
                ' switches to the previous year.
                If Date.Now.ToString("dd-MM") = "01-01" Then
                    'From 01 Jan to Vacation
                    mStrYear = (CInt(mStrYear) - 1).ToString
                Else
                    'From Vacation To 31 Dec
                End If

                ' GetSegYearVector needs mStrBDSegConn, built just above. An empty result (no
                ' connection string, no rows or a query error) falls back to mStrYear.
                mStrYearVector = GetSegYearVector()
                If String.IsNullOrEmpty(mStrYearVector) Then
                    mStrBDOpeYear = mStrYear
                Else
                    ' The year is the four characters starting at offset 44; text shorter than 48
                    ' characters throws here, and ReadIniFile returns False.
                    mStrBDOpeYear = mStrYearVector.Substring(44, 4)
                End If
                ' For example, licence 000999 and year text YYYY give BDOpe_000999_YYYY, which is
                ' also the database named in mStrBDOpeConn.
                mStrBDOpe = "BDOpe_" & mStrOpeLic & "_" & mStrBDOpeYear

                mStrBDOpeConn = "Server=" & mStrOpeSvrSQL & ";uid=" & mStrSQLUser & ";pwd=" & mStrSQLPassword & ";database=" & mStrBDOpe & ";Connection Timeout=10"
                '------------------------------------------------------------------------------------------------
                If IsNothing(mStrUriEntradasSalidas) Then
                    mStrUriEntradasSalidas = "https://pos-cloud.example/api/entradas_salidas/"
                End If

                If IsNothing(mStrTokenEntradasSalidas) Then
                    mStrTokenEntradasSalidas = "YOUR_API_TOKEN"
                End If

                If IsNothing(mBolSendEntSal) Then
                    mBolSendEntSal = 1
                End If

                If IsNothing(mStrRemisionesPrefijo) Then
                    mStrRemisionesPrefijo = "RM"
                End If

                If IsNothing(mBolDebug) Then
                    mBolDebug = 1
                End If

            Else
                ' Writes the defaults, then reads them through a recursive call whose result is
                ' not used. That inner call already runs Create_DB and FixRemisionCve. The outer
                ' call then runs both again, and since each checks the current state first, the
                ' second run finds nothing left to change.
                If CreateIniFile(stFileName) Then
                    ReadIniFile(stFileName, bolOrdenesCompra)
                Else
                    Return False
                End If
            End If

            ' Runs after mStrSQLiteConnString is rebuilt, so the schema is created at the
            ' configured path; its Boolean result is not checked.
            Create_DB()

            ' Must follow Create_DB, which guarantees the parameters table, and the year
            ' derivation above, which supplies the prefix.
            FixRemisionCve()

            Return True
        Catch ex As Exception
            ' Exceptions from any step, including the conversions of key values, end here without
            ' being logged.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a complete default settings file with every section that ReadIniFile loads values
    ''' from, except Pagos. It overwrites any existing file at that path and returns False if
    ''' building or saving throws.
    ''' </summary>
    Public Function CreateIniFile(stFileName As String) As Boolean
        Try
            Dim Ini As New MadMilkman.Ini.IniFile
            Dim section As MadMilkman.Ini.IniSection
            Dim key As MadMilkman.Ini.IniKey

            'Graba una nueva línea de Texto
            section = Ini.Sections.Add("SierraPdvApi")

            key = section.Keys.Add("BDPdv_SQLServer", Dns.GetHostName().ToString() + "\SQLEXPRESS,1433")
            ' Records the current database path, so the next read keeps using the same SQLite
            ' file.
            key = section.Keys.Add("SQLiteDBFile", mPathDBFile)

            key = section.Keys.Add("UriTickets", "https://pos-cloud.example/api/captura_tickets/")
            key = section.Keys.Add("TokenTickets", "YOUR_API_TOKEN")

            key = section.Keys.Add("UriCompras", "https://pos-cloud.example/api/captura_compras/")
            key = section.Keys.Add("TokenCompras", "YOUR_API_TOKEN")

            key = section.Keys.Add("UriOrdenesCompra", "https://pos-cloud.example/api/ordenes_compra/")
            key = section.Keys.Add("TokenOrdenesCompra", "YOUR_API_TOKEN")

            key = section.Keys.Add("UriCatalogos", "https://pos-cloud.example/api/captura_catalogos/")
            key = section.Keys.Add("TokenCatalogos", "YOUR_API_TOKEN")

            key = section.Keys.Add("UriEntradasSalidas", "https://pos-cloud.example/api/entradas_salidas/")
            key = section.Keys.Add("TokenEntradasSalidas", "YOUR_API_TOKEN")

            key = section.Keys.Add("Debug", "1")

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            section = Ini.Sections.Add("Auditoria")
            key = section.Keys.Add("Establecimiento", "001")
            ' Passed as a Boolean; ReadIniFile converts the saved text back with its implicit
            ' conversion.
            key = section.Keys.Add("Clasificacion", False)

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            section = Ini.Sections.Add("Clasificacion")
            ' Sample classification groups; ReadIniFile recognises this section but loads nothing
            ' from it.
            key = section.Keys.Add("bebidas", "1,2,3")
            key = section.Keys.Add("alimentos", "4,5")
            key = section.Keys.Add("otros", "6,7,8")

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            section = Ini.Sections.Add("Tarjetas")
            ' Each key becomes an entry of dictTarjetas on the next read, mapping the key name to
            ' its code.
            key = section.Keys.Add("credito", "92102")
            key = section.Keys.Add("debito", "92101")
            key = section.Keys.Add("amex", "92104")

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            section = Ini.Sections.Add("Compras")
            ' Compras and OrdenesDeCompra get the same server and licence, so the operations
            ' database is the same whichever of the two sections is read last.
            key = section.Keys.Add("BDOpe_SQLServer", Dns.GetHostName().ToString() + "\SQLEXPRESS,1433")
            key = section.Keys.Add("BDOpe_SQLServer_Lic", "000999")

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            section = Ini.Sections.Add("OrdenesDeCompra")
            key = section.Keys.Add("BDOpe_SQLServer", Dns.GetHostName().ToString() + "\SQLEXPRESS,1433")
            key = section.Keys.Add("BDOpe_SQLServer_Lic", "000999")
            ' Numbers are stored as text and read back with CInt.
            key = section.Keys.Add("SendCatalogs", 0)
            key = section.Keys.Add("RfcADescartar", "AAA010101AA1")
            key = section.Keys.Add("RemisionesPref", "RM")
            key = section.Keys.Add("SendEntradasSalidas", 1)

            Ini.Save(stFileName)

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the current field values into an existing settings file, updating keys that exist and
    ''' adding missing ones. The file is loaded first, so sections and keys this method does not
    ''' handle, such as Tarjetas, Pagos and Clasificacion, are preserved. bolOrdenesCompra chooses
    ''' whether the operations server and licence go to OrdenesDeCompra, together with its extra
    ''' flags, or to Compras. It logs and returns False on any exception, including a missing file.
    ''' </summary>
    Public Function SaveIniFile(stFileName As String, Optional bolOrdenesCompra As Boolean = False) As Boolean
        Try
            ' Fields still Nothing become empty strings first, so every key below is written with
            ' a string value.
            If IsNothing(mStrPdvSvrSQL) Then
                mStrPdvSvrSQL = ""
            End If

            If IsNothing(mStrUriTickets) Then
                mStrUriTickets = ""
            End If

            If IsNothing(mStrTokenTickets) Then
                mStrTokenTickets = ""
            End If

            If IsNothing(mStrUriCompras) Then
                mStrUriCompras = ""
            End If

            If IsNothing(mStrTokenCompras) Then
                mStrTokenCompras = ""
            End If

            If IsNothing(mStrUriOrdenesCompra) Then
                mStrUriOrdenesCompra = ""
            End If

            If IsNothing(mStrTokenOrdenesCompra) Then
                mStrTokenOrdenesCompra = ""
            End If

            If IsNothing(mStrUriCatalogos) Then
                mStrUriCatalogos = ""
            End If

            If IsNothing(mStrTokenCatalogos) Then
                mStrTokenCatalogos = ""
            End If


            If IsNothing(mStrEstablecimiento) Then
                mStrEstablecimiento = ""
            End If

            If IsNothing(mStrOpeSvrSQL) Then
                mStrOpeSvrSQL = ""
            End If

            If IsNothing(mStrOpeLic) Then
                mStrOpeLic = ""
            End If

            If IsNothing(mPathDBFile) Then
                mPathDBFile = ""
            End If

            If IsNothing(mStrUriEntradasSalidas) Then
                mStrUriEntradasSalidas = ""
            End If

            If IsNothing(mStrTokenEntradasSalidas) Then
                mStrTokenEntradasSalidas = ""
            End If

            '-------------------------------------------------------------------------------------

            Dim Ini As New MadMilkman.Ini.IniFile
            Dim section As MadMilkman.Ini.IniSection
            Dim key As MadMilkman.Ini.IniKey

            ' Load needs the file to exist; when it does not, the exception is logged and False is
            ' returned, so CreateIniFile or ReadIniFile must have produced the file first.
            Ini.Load(stFileName)

            If Not Ini.Sections.Contains("SierraPdvApi") Then
                Ini.Sections.Add("SierraPdvApi")
            End If

            ' Every key below follows the same update-or-add pattern: an existing key gets its
            ' value replaced, and a missing key is added at the end of the section.
            section = Ini.Sections("SierraPdvApi")

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("BDPdv_SQLServer") Then
                Ini.Sections("SierraPdvApi").Keys("BDPdv_SQLServer").Value = mStrPdvSvrSQL
            Else
                key = section.Keys.Add("BDPdv_SQLServer", mStrPdvSvrSQL)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("UriTickets") Then
                Ini.Sections("SierraPdvApi").Keys("UriTickets").Value = mStrUriTickets
            Else
                key = section.Keys.Add("UriTickets", mStrUriTickets)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("TokenTickets") Then
                Ini.Sections("SierraPdvApi").Keys("TokenTickets").Value = mStrTokenTickets
            Else
                key = section.Keys.Add("TokenTickets", mStrTokenTickets)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("UriCompras") Then
                Ini.Sections("SierraPdvApi").Keys("UriCompras").Value = mStrUriCompras
            Else
                key = section.Keys.Add("UriCompras", mStrUriCompras)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("TokenCompras") Then
                Ini.Sections("SierraPdvApi").Keys("TokenCompras").Value = mStrTokenCompras
            Else
                key = section.Keys.Add("TokenCompras", mStrTokenCompras)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("UriOrdenesCompra") Then
                Ini.Sections("SierraPdvApi").Keys("UriOrdenesCompra").Value = mStrUriOrdenesCompra
            Else
                key = section.Keys.Add("UriOrdenesCompra", mStrUriOrdenesCompra)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("TokenOrdenesCompra") Then
                Ini.Sections("SierraPdvApi").Keys("TokenOrdenesCompra").Value = mStrTokenOrdenesCompra
            Else
                key = section.Keys.Add("TokenOrdenesCompra", mStrTokenOrdenesCompra)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("UriCatalogos") Then
                Ini.Sections("SierraPdvApi").Keys("UriCatalogos").Value = mStrUriCatalogos
            Else
                key = section.Keys.Add("UriCatalogos", mStrUriCatalogos)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("TokenCatalogos") Then
                Ini.Sections("SierraPdvApi").Keys("TokenCatalogos").Value = mStrTokenCatalogos
            Else
                key = section.Keys.Add("TokenCatalogos", mStrTokenCatalogos)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("SQLiteDBFile") Then
                Ini.Sections("SierraPdvApi").Keys("SQLiteDBFile").Value = mPathDBFile
            Else
                key = section.Keys.Add("SQLiteDBFile", mPathDBFile)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("UriEntradasSalidas") Then
                Ini.Sections("SierraPdvApi").Keys("UriEntradasSalidas").Value = mStrUriEntradasSalidas
            Else
                key = section.Keys.Add("UriEntradasSalidas", mStrUriEntradasSalidas)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("TokenEntradasSalidas") Then
                Ini.Sections("SierraPdvApi").Keys("TokenEntradasSalidas").Value = mStrTokenEntradasSalidas
            Else
                key = section.Keys.Add("TokenEntradasSalidas", mStrTokenEntradasSalidas)
            End If

            '-------------------------------------------------------------------------------------

            If section.Keys.Contains("Debug") Then
                ' mBolDebug is an Integer, so the key holds its number as text.
                Ini.Sections("SierraPdvApi").Keys("Debug").Value = mBolDebug
            Else
                key = section.Keys.Add("Debug", mBolDebug)
            End If

            '-------------------------------------------------------------------------------------

            If Not Ini.Sections.Contains("Auditoria") Then
                Ini.Sections.Add("Auditoria")
            End If

            section = Ini.Sections("Auditoria")

            If section.Keys.Contains("Establecimiento") Then
                Ini.Sections("Auditoria").Keys("Establecimiento").Value = mStrEstablecimiento
            Else
                key = section.Keys.Add("Establecimiento", mStrEstablecimiento)
            End If

            '-------------------------------------------------------------------------------------

            If bolOrdenesCompra Then
                '-------------------------------------------------------------------------------------
                If Not Ini.Sections.Contains("OrdenesDeCompra") Then
                    Ini.Sections.Add("OrdenesDeCompra")
                End If

                ' Only this branch writes the OrdenesDeCompra section, and only the other branch
                ' writes Compras; whichever section is not chosen is saved exactly as it was
                ' loaded.
                section = Ini.Sections("OrdenesDeCompra")

                If section.Keys.Contains("BDOpe_SQLServer") Then
                    Ini.Sections("OrdenesDeCompra").Keys("BDOpe_SQLServer").Value = mStrOpeSvrSQL
                Else
                    key = section.Keys.Add("BDOpe_SQLServer", mStrOpeSvrSQL)
                End If

                '-------------------------------------------------------------------------------------

                If section.Keys.Contains("BDOpe_SQLServer_Lic") Then
                    Ini.Sections("OrdenesDeCompra").Keys("BDOpe_SQLServer_Lic").Value = mStrOpeLic
                Else
                    key = section.Keys.Add("BDOpe_SQLServer_Lic", mStrOpeLic)
                End If

                '-------------------------------------------------------------------------------------

                If section.Keys.Contains("SendCatalogs") Then
                    Ini.Sections("OrdenesDeCompra").Keys("SendCatalogs").Value = mBolSendCatalogs
                Else
                    key = section.Keys.Add("SendCatalogs", mBolSendCatalogs)
                End If

                '-------------------------------------------------------------------------------------

                If section.Keys.Contains("RfcADescartar") Then
                    Ini.Sections("OrdenesDeCompra").Keys("RfcADescartar").Value = mStrRFCDescartar
                Else
                    key = section.Keys.Add("RfcADescartar", mStrRFCDescartar)
                End If

                '------------------------------------------------------------------------------------

                If section.Keys.Contains("RemisionesPref") Then
                    Ini.Sections("OrdenesDeCompra").Keys("RemisionesPref").Value = mStrRemisionesPrefijo
                Else
                    key = section.Keys.Add("RemisionesPref", mStrRemisionesPrefijo)
                End If

                '------------------------------------------------------------------------------------

                If section.Keys.Contains("SendEntradasSalidas") Then
                    Ini.Sections("OrdenesDeCompra").Keys("SendEntradasSalidas").Value = mBolSendEntSal
                Else
                    key = section.Keys.Add("SendEntradasSalidas", mBolSendEntSal)
                End If

            Else

                ' When not saving for purchase orders, only the server and the licence are
                ' written, into Compras.
                If Not Ini.Sections.Contains("Compras") Then
                    Ini.Sections.Add("Compras")
                End If

                section = Ini.Sections("Compras")

                If section.Keys.Contains("BDOpe_SQLServer") Then
                    Ini.Sections("Compras").Keys("BDOpe_SQLServer").Value = mStrOpeSvrSQL
                Else
                    key = section.Keys.Add("BDOpe_SQLServer", mStrOpeSvrSQL)
                End If

                '-------------------------------------------------------------------------------------

                If section.Keys.Contains("BDOpe_SQLServer_Lic") Then
                    Ini.Sections("Compras").Keys("BDOpe_SQLServer_Lic").Value = mStrOpeLic
                Else
                    key = section.Keys.Add("BDOpe_SQLServer_Lic", mStrOpeLic)
                End If

            End If

            '-------------------------------------------------------------------------------------

            Ini.Save(stFileName)

            Return True

        Catch ex As Exception
            WriteActivityLog(Reflection.MethodBase.GetCurrentMethod().Name.ToString, 2, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs st, prefixed with RunningSystem, through Appslogger at a level chosen by intL: 0, 1 and
    ''' unknown values give Info, 2 gives Error, 3 gives Debug and 4 gives Fatal; only Error and
    ''' Fatal carry ex1. Any exception from logging, such as a logger that PrepLoggers has not yet
    ''' set, is swallowed, so a logging call never throws to its caller.
    ''' </summary>
    Public Sub WriteActivityLog(st As String, Optional intL As Integer = 0, Optional ex1 As Exception = Nothing)
        Try
            Select Case intL
                Case 0
                    Appslogger.Info(RunningSystem & " - " & st)
                Case 1
                    Appslogger.Info(RunningSystem & " - " & st)
                Case 2
                    Appslogger.Error(RunningSystem & " - " & st, ex1)
                Case 3
                    ' Level 3 is dropped unless mBolDebug is exactly 1, in addition to whatever
                    ' threshold the log4net configuration applies.
                    If mBolDebug = 1 Then Appslogger.Debug(RunningSystem & " - " & st)
                Case 4
                    Appslogger.Fatal(RunningSystem & " - " & st, ex1)
                Case Else
                    Appslogger.Info(RunningSystem & " - " & st)
            End Select

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes a JSON payload to the JSON logger as three entries at the level chosen by intL. The
    ''' mapping is the same as in WriteActivityLog, except that level 3 is not gated by mBolDebug.
    ''' The entries are a header with RunningSystem and guid, the JSON itself starting on a fresh
    ''' line, and a footer with its size. ex1 is attached only to the footer of Error and Fatal
    ''' entries.
    ''' </summary>
    Public Sub WriteActivityJsonLog(json As String, guid As String, Optional intL As Integer = 0, Optional ex1 As Exception = Nothing)
        Try
            ' Stays -1 when the count fails, for example when json is Nothing, so the footer then
            ' reports -1 bytes.
            Dim size As Integer = -1
            Try
                ' ASCII encoding counts one byte per character, so this is the string's length
                ' rather than its UTF-8 size. A payload of 1,234,567 characters becomes "size:
                ' 1,234,567 bytes." after N0 formatting (current culture separators) and
                ' left-padding to ten characters.
                size = System.Text.ASCIIEncoding.ASCII.GetByteCount(json)
            Catch ex As Exception

            End Try

            Select Case intL
                Case 0
                    '1024	1 KB	1 kilobyte
                    '1048576	1 MB	1 megabyte
                    '1234567890	1.15 GB	1 gigabyte

                    AppsJsonlogger.Info(RunningSystem & " - " & guid)
                    AppsJsonlogger.Info(vbCrLf & json)
                    AppsJsonlogger.Info(RunningSystem & " - " & guid & " - size: " & size.ToString("N0").PadLeft(10, " ") & " bytes.")
                Case 1
                    AppsJsonlogger.Info(RunningSystem & " - " & guid)
                    AppsJsonlogger.Info(vbCrLf & json)
                    AppsJsonlogger.Info(RunningSystem & " - " & guid & " - size: " & size.ToString("N0").PadLeft(10, " ") & " bytes.")
                Case 2
                    AppsJsonlogger.Error(RunningSystem & " - " & guid)
                    AppsJsonlogger.Error(vbCrLf & json)
                    AppsJsonlogger.Error(RunningSystem & " - " & guid & " - size: " & size.ToString("N0").PadLeft(10, " ") & " bytes.", ex1)
                Case 3
                    AppsJsonlogger.Debug(RunningSystem & " - " & guid)
                    AppsJsonlogger.Debug(vbCrLf & json)
                    AppsJsonlogger.Debug(RunningSystem & " - " & guid & " - size: " & size.ToString("N0").PadLeft(10, " ") & " bytes.")
                Case 4
                    AppsJsonlogger.Fatal(RunningSystem & " - " & guid)
                    AppsJsonlogger.Fatal(vbCrLf & json)
                    AppsJsonlogger.Fatal(RunningSystem & " - " & guid & " - size: " & size.ToString("N0").PadLeft(10, " ") & " bytes.", ex1)
                Case Else
                    AppsJsonlogger.Info(RunningSystem & " - " & guid)
                    AppsJsonlogger.Info(vbCrLf & json)
                    AppsJsonlogger.Info(RunningSystem & " - " & guid & " - size: " & size.ToString("N0").PadLeft(10, " ") & " bytes.")
            End Select

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Trims every string cell in place and turns DBNull string cells into empty strings; cells of
    ''' other types are left alone. The same table instance is returned.
    ''' </summary>
    Public Function Trim_Datatable(dt As DataTable) As DataTable
        For Each myRow As DataRow In dt.Rows
            For Each myCol As DataColumn In dt.Columns
                ' Compares the column type with System.String, so only string columns are touched.
                If myCol.DataType Is Type.GetType("System.String") Then
                    If IsDBNull(myRow(myCol.ColumnName)) Then
                        myRow(myCol.ColumnName) = ""
                    Else
                        ' Late-bound Trim on the cell value, which works because the column holds
                        ' strings.
                        myRow(myCol.ColumnName) = myRow(myCol.ColumnName).trim
                    End If
                End If
            Next
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Maps the value in column keyColumnIndex of each row to that row, for lookups by key. The
    ''' dictionary is pre-sized to the row count. Duplicate keys keep the last row, matching is
    ''' case-sensitive, and the cell is converted implicitly to String, so a DBNull key throws.
    ''' </summary>
    Public Function BuildIndex(table As DataTable, keyColumnIndex As Integer) As Dictionary(Of String, DataRow)
        Dim idx As New Dictionary(Of String, DataRow)(table.Rows.Count)

        For Each mrow As DataRow In table.Rows
            idx(mrow(keyColumnIndex)) = mrow
        Next

        Return idx
    End Function

    ''' <summary>
    ''' Drops a database on the BDPdv server if it exists. It connects without naming a database,
    ''' switches to master and checks sys.databases by parameter. It then forces single-user mode
    ''' with immediate rollback, so other sessions cannot block the DROP, and finally selects 1 or 0
    ''' as a scalar. Only a connection or SQL error gives False.
    ''' </summary>
    Public Function SQLCmdDrop(dbName As String) As Boolean
        Dim sql As String
        Dim sqlConnectionString = "Server=" & mStrPdvSvrSQL & ";uid=sa;pwd=YOUR_SQL_PASSWORD;Connection Timeout=10"
        Dim recordCount As Integer
        ' Names cannot be passed as parameters in DDL, so closing brackets are doubled for the
        ' bracketed identifier: a]b becomes [a]]b]. The existence check still receives the raw
        ' name as a parameter.
        Dim safeName As String = Replace(dbName, "]", "]]")
        sql = "
    USE master

    IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME = @dbName)
    BEGIN
       ALTER DATABASE [" & safeName & "]
       SET SINGLE_USER WITH ROLLBACK IMMEDIATE
       DROP DATABASE [" & safeName & "]
       SELECT 1
    END
    ELSE
    SELECT 0"

        Try
            Using connection As New System.Data.SqlClient.SqlConnection(sqlConnectionString)
                connection.Open()
                Using command As New System.Data.SqlClient.SqlCommand(sql, connection)
                    ' A Nothing name becomes an empty string, which matches no database, so the
                    ' SELECT 0 branch runs.
                    command.Parameters.AddWithValue("@dbName", If(dbName, String.Empty))
                    ' ExecuteScalar returns the single value selected by whichever branch ran,
                    ' converted to Integer.
                    recordCount = command.ExecuteScalar()
                End Using
                connection.Close()
            End Using
            If recordCount = 1 Then
                SQLCmdDrop = True
            Else
                SQLCmdDrop = False
            End If

            ' True either way: no database of that name is left, which is what the callers need
            ' before they attach the backup's.
            Return True
        Catch ex As Exception
            WriteActivityLog(Reflection.MethodBase.GetCurrentMethod().Name.ToString, 2, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Attaches a database from the MDF and LDF files that an extraction placed under tmpBD, then
    ''' makes sa its owner. Both files must exist; a missing file is logged and gives False, as does
    ''' any SQL error.
    ''' </summary>
    Public Function SQLCmdAttach(dbName As String) As Boolean
        Try
            '1 - Prepare file names
            Dim srcPathModelMdf = mPathAppDocs & "tmpBD\" & dbName & "\bdpdv\" & dbName.Replace("_Aud", "") & "_Data.MDF"
            ' Expected layout: tmpBD\<dbName>\bdpdv\<name>_Data.MDF and _Log.LDF, where <name> is
            ' dbName with every "_Aud" removed. For example, dbName BDPdv_Aud looks for
            ' tmpBD\BDPdv_Aud\bdpdv\BDPdv_Data.MDF.
            Dim srcPathModelLdf = mPathAppDocs & "tmpBD\" & dbName & "\bdpdv\" & dbName.Replace("_Aud", "") & "_Log.LDF"

            '2 - Validate existence, Mdf
            If System.IO.File.Exists(srcPathModelMdf) Then
                '2.1 - Validate existence, Ldf
                If System.IO.File.Exists(srcPathModelLdf) Then
                    Dim sql As String
                    Dim sqlConnectionString = "Server=" & mStrPdvSvrSQL & ";uid=sa;pwd=YOUR_SQL_PASSWORD;Connection Timeout=10"
                    ' Brackets are doubled in the name and single quotes in the paths, since both
                    ' are pasted into the SQL text.
                    Dim safeName As String = dbName.Replace("]", "]]")

                    '3 - Using Ad Hoc
                    sql = "
                        USE master

                        CREATE DATABASE [" & safeName & "] ON
                        (FILENAME = '" & srcPathModelMdf.Replace("'", "''") & "'),
                        (FILENAME = '" & srcPathModelLdf.Replace("'", "''") & "')
                        FOR ATTACH

                        -- 5 - Switch owner to system admin
                        ALTER AUTHORIZATION ON DATABASE::[" & safeName & "] TO SA"

                    Try
                        Using connection As New System.Data.SqlClient.SqlConnection(sqlConnectionString)
                            connection.Open()
                            Using command As New System.Data.SqlClient.SqlCommand(sql, connection)
                                ' CREATE DATABASE fails when the name is already in use, so the
                                ' name must be free before this runs.
                                command.ExecuteNonQuery()
                            End Using
                            connection.Close()
                        End Using

                        Return True
                    Catch ex As Exception
                        WriteActivityLog(Reflection.MethodBase.GetCurrentMethod().Name.ToString, 2, ex)
                        Return False
                    End Try
                Else
                    WriteActivityLog("Archivo " & srcPathModelLdf & " No Encontrado!!", 2)
                    Return False
                End If
            Else
                WriteActivityLog("Archivo " & srcPathModelMdf & " No Encontrado!!", 2)
                Return False
            End If
        Catch ex As Exception
            WriteActivityLog(Reflection.MethodBase.GetCurrentMethod().Name.ToString, 2, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps _7zUn7z and passes strFiles through unchanged, so a non-empty filter must begin with a
    ''' space.
    ''' </summary>
    Public Function Extract7z(strZipname As String, strTargetDir As String, Optional strFiles As String = "") As Boolean
        Try
            Return _7zUn7z(strZipname, strTargetDir, strFiles)
        Catch ex As Exception
            WriteActivityLog("Extract7z - " & ex.Message, 2, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs z7za.exe from mPathMVCFiles to extract strFile into strDest, capturing the output in
    ''' mStr7zMsg, the errors in mStr7zMsgError and the exit code in mExitCode. It returns True
    ''' whenever the process ran to completion, whatever its exit code, so callers inspect mExitCode
    ''' or the captured text to learn how the extraction went. False means the executable was
    ''' missing or starting it threw.
    ''' </summary>
    Public Function _7zUn7z(strFile As String, strDest As String, Optional strFiles As String = "") As Boolean
        Try
            Dim zipPath = mPathMVCFiles & "z7za.exe"

            ' A missing executable is not logged; the caller only sees False.
            If Not System.IO.File.Exists(zipPath) Then
                Return False
            End If
            Dim p_SevenZip As New Process()
            Dim strArguments As String

            mStr7zMsg = String.Empty
            mStr7zMsgError = String.Empty

            ' The working directory set below must exist before Start, or the process cannot be
            ' launched.
            System.IO.Directory.CreateDirectory(mPathAppDocs & "tmpBD")

            '-y -bb3 x -r "C:\sierradocs\bds\foodcourt\bd_revision\BDPdv_MX_001.7z" -o"C:\sierradocs\bds\foodcourt\bd_destino"
            strArguments = String.Concat("-y -bb3 x -r ", Chr(34), strFile, Chr(34), " -o", Chr(34), strDest, Chr(34), strFiles)

            With p_SevenZip
                .StartInfo.Arguments = strArguments
                .StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                .StartInfo.RedirectStandardOutput = True
                .StartInfo.RedirectStandardError = True
                .StartInfo.RedirectStandardInput = True
                ' UseShellExecute must be False for the standard streams to be redirected.
                .StartInfo.UseShellExecute = False
                .StartInfo.FileName = mPathMVCFiles & "z7za.exe"
                .StartInfo.WorkingDirectory = mPathAppDocs & "tmpBD"
                .StartInfo.Verb = "runas"
                .StartInfo.CreateNoWindow = True
                .Start()

                Dim ipStreamWrite As System.IO.StreamWriter = .StandardInput
                Dim ipStreamOutput As System.IO.StreamReader = .StandardOutput
                Dim ipStreamError As System.IO.StreamReader = .StandardError
                Dim strOutput As String
                Dim strErrOutput As String

                ' The error output is read at the same time, so neither pipe fills up and blocks
                ' the extractor.
                Dim errReading As Threading.Tasks.Task = Threading.Tasks.Task.Run(
                    Sub()
                        While Not ipStreamError.EndOfStream()
                            strErrOutput = ipStreamError.ReadLine()
                            mStr7zMsgError = mStr7zMsgError & strErrOutput & vbCrLf
                        End While
                    End Sub)

                ' The loop ends only when the process closes its output stream, which normally
                ' happens on exit.
                While Not ipStreamOutput.EndOfStream()
                    strOutput = ipStreamOutput.ReadLine()
                    mStr7zMsg = mStr7zMsg & strOutput & vbCrLf
                End While
                ' Waiting for the error task here ensures mStr7zMsgError is complete before the
                ' function returns.
                errReading.Wait()

                ' Input was redirected but never written; closing it gives the process
                ' end-of-input if it ever reads from it.
                ipStreamWrite.Close()
                .WaitForExit()
                mExitCode = .ExitCode
                .Close()

                Dim BDName As String = (New System.IO.DirectoryInfo(strDest)).Name

                Return True
            End With

        Catch ex As Exception
            WriteActivityLog(Reflection.MethodBase.GetCurrentMethod().Name.ToString, 2, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the lastRun row by column position (1 lastCon, 2 lastDate, 3 lastCount; 0 is id) into
    ''' a new lastRun_Data. Every row is read and the last one wins. Errors are swallowed and
    ''' whatever was filled so far is returned. For the seeded row, whose lastDate stays NULL until
    ''' SaveLastRun runs, CDate throws after lastCon has been set, leaving lastCount unread.
    ''' </summary>
    Public Function ReadLastRun() As PdvOrders_Structures.lastRun_Data
        Dim data As New PdvOrders_Structures.lastRun_Data
        Try
            strSQLQuery = "SELECT * FROM lastRun;"
            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Using sql_cmd As New SQLiteCommand(strSQLQuery, sqlite_con)
                    sql_cmd.CommandType = CommandType.Text
                    sqlite_con.Open()
                    Using reader As SQLiteDataReader = sql_cmd.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read()
                                data.lastCon = CInt(reader(1))
                                data.lastDate = CDate(reader(2))
                                data.lastCount = CInt(reader(3))
                            End While
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception

        End Try

        Return data
    End Function

    ''' <summary>
    ''' Overwrites the counters on the lastRun table, which Create_DB seeds with one row, and stamps
    ''' lastDate with the current time regardless of dataRun. It logs and returns False on any
    ''' error.
    ''' </summary>
    Public Function SaveLastRun(dataRun As PdvOrders_Structures.lastRun_Data) As Boolean
        Try
            ' There is no WHERE clause, so the update applies to all rows; with the single seeded
            ' row, that is the row ReadLastRun reads.
            Dim updateQuery As String = "Update lastRun SET lastCon = @lastCon, lastDate = @lastDate, lastCount = @LastCount;"
            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Using sql_cmd As New SQLiteCommand(updateQuery, sqlite_con)
                    sql_cmd.CommandType = CommandType.Text

                    sql_cmd.Parameters.Add("@lastCon", DbType.Int32)
                    sql_cmd.Parameters("@lastCon").Value = dataRun.lastCon

                    sql_cmd.Parameters.Add("@lastDate", DbType.DateTime)
                    sql_cmd.Parameters("@lastDate").Value = Date.Now 'The purpose is not to save this date

                    sql_cmd.Parameters.Add("@LastCount", DbType.Int32)
                    sql_cmd.Parameters("@LastCount").Value = dataRun.lastCount

                    sqlite_con.Open()
                    sql_cmd.ExecuteNonQuery()
                    sqlite_con.Close()
                End Using
            End Using

            Return True

        Catch ex As Exception
            WriteActivityLog(Reflection.MethodBase.GetCurrentMethod().Name.ToString, 2, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins the local host's IPv4 addresses with '|', e.g. a|b for two. The result is an empty
    ''' string when there are none or the lookup fails, because it is set empty before the lookup.
    ''' </summary>
    Public Function GetIPv4Address() As String
        Try
            GetIPv4Address = String.Empty
            For Each _IPAddress As Net.IPAddress In Net.Dns.GetHostEntry(Net.Dns.GetHostName).AddressList
                If _IPAddress.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    GetIPv4Address = GetIPv4Address & _IPAddress.ToString & "|"
                End If
            Next
            ' TrimEnd removes the trailing separator left by the loop.
            GetIPv4Address = GetIPv4Address.TrimEnd("|")
        Catch ex As Exception
            WriteActivityLog(Reflection.MethodBase.GetCurrentMethod().Name.ToString, 2, ex)
        End Try

        Return GetIPv4Address
    End Function

    ''' <summary>
    ''' Publishes the log file paths as log4net global properties, loads the XML configuration, then
    ''' fetches the five named loggers into the module fields. It returns False, without logging, if
    ''' any step throws.
    ''' </summary>
    Public Function PrepLoggers() As Boolean
        Try
            ' The properties must be set before Configure so the appender definitions can use them
            ' in their file names. With the default suffix, the main file is
            ' Logs\WebApi\WebApi_App.log under mPathAppDocs.
            log4net.GlobalContext.Properties("LogFileName") = mPathAppDocs & "Logs\WebApi\WebApi" & mStrLogSuffix & ".log"
            log4net.GlobalContext.Properties("LogFileNameError") = mPathAppDocs & "Logs\WebApi\WebApi" & mStrLogSuffix & "_Error.log"
            log4net.GlobalContext.Properties("LogFileNameDebug") = mPathAppDocs & "Logs\WebApi\WebApi" & mStrLogSuffix & "_Debug.log"
            log4net.GlobalContext.Properties("LogFileNameAll") = mPathAppDocs & "Logs\WebApi\WebApi" & mStrLogSuffix & "_All.log"
            log4net.GlobalContext.Properties("LogFileNameAuth") = mPathAppDocs & "Logs\WebApi\WebApi" & mStrLogSuffix & "_Auth.log"
            log4net.GlobalContext.Properties("LogFileNameLordaTec") = mPathAppDocs & "Logs\WebApi\WebApi" & mStrLogSuffix & "_Dll.log"
            log4net.GlobalContext.Properties("LogFileNameApps") = mPathAppDocs & "Logs\Apps\WebApi" & mStrLogSuffix & "_Apps.log"
            log4net.GlobalContext.Properties("LogFileNameAppsJson") = mPathAppDocs & "Logs\Json\WebApi" & mStrLogSuffix & "_Json.log"

            ' Configure without arguments reads the log4net section of the application's
            ' configuration file.
            log4net.Config.XmlConfigurator.Configure()

            ' GetLogger by name always returns a logger; where its output goes depends on what the
            ' configuration defines for that name or its ancestors.
            Weblogger = log4net.LogManager.GetLogger("Mandala_WebApi_RESTful_jwt")
            WebloggerAuth = log4net.LogManager.GetLogger("Mandala_WebApi_RESTful_jwt_Auth")
            LordaTeclogger = log4net.LogManager.GetLogger("LordaTec_Appender")
            Appslogger = log4net.LogManager.GetLogger("Apps_Appender")
            AppsJsonlogger = log4net.LogManager.GetLogger("AppsJson_Appender")

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the text in the second column of the first SegAnos row of BDSeg. It returns an empty
    ''' string when mStrBDSegConn is not yet built, the table has no rows, or the query fails, in
    ''' which case the failure is logged.
    ''' </summary>
    Public Function GetSegYearVector() As String
        Dim strYearVector As String

        If String.IsNullOrEmpty(mStrBDSegConn) Then
            Return String.Empty
        Else
            strYearVector = String.Empty

            Dim dtSeg As DataTable = New DataTable
            strSQLQuery = "SELECT * from SegAnos;"

            Try
                Using sqlServer_con As New SqlClient.SqlConnection(mStrBDSegConn)
                    Dim daSeg As New System.Data.SqlClient.SqlDataAdapter(strSQLQuery, sqlServer_con)
                    ' Fill opens and closes the connection itself.
                    daSeg.Fill(dtSeg)
                End Using

                If dtSeg.Rows.Count > 0 Then
                    ' Implicit conversion to String; ReadIniFile then cuts the year out of this
                    ' text.
                    strYearVector = dtSeg(0)(1)
                End If
            Catch ex As Exception
                WriteActivityLog("GetSegYearVector", 2, ex)
            End Try

            Return strYearVector
        End If
    End Function
    ''' <summary>
    ''' Upserts one purchase order into ordenesDeCompra, keyed on its folio. A new folio is inserted
    ''' with statusSent 1, and dateSent takes the column default. An existing folio keeps its fecha
    ''' and sucursal but gets new totals, item count, status, facturas and dateSent, and its
    ''' statusSent becomes 2. It logs and returns False on any error.
    ''' </summary>
    Public Function SaveOrdenDeCompraSQLite(data As PdvOrders_Structures.ordenDeCompra) As Boolean
        Try

            Dim facturas As String = String.Empty
            ' facturas joins each surtida as factura,uuid with '|' between entries, e.g.
            ' A,U1|B,U2; with no surtidas it stays empty.
            For Each item In data.surtidas
                facturas &= item.factura & "," & item.factura_uuid & "|"
            Next
            facturas = facturas.TrimEnd("|")

            ' ON CONFLICT (ordenDeCompra) relies on that column being unique, which its PRIMARY
            ' KEY guarantees.
            strSQLQuery = "
            INSERT INTO ordenesDeCompra (sucursal,ordenDeCompra,fecha,subTotal,total,itemsCount,status,facturas,statusSent)
            VALUES (@sucursal,@ordenDeCompra,@fecha,@subTotal,@total,@itemsCount,@status,@facturas,@statusSent)
            ON CONFLICT (ordenDeCompra) DO UPDATE
            SET subTotal = @subTotal, total = @total, itemsCount = @itemsCount, status = @status,
            dateSent = @dateSent, facturas = @facturas, statusSent = '2';"

            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Using sql_cmd As New SQLiteCommand(strSQLQuery, sqlite_con)
                    sql_cmd.CommandType = CommandType.Text

                    sql_cmd.Parameters.Add("@sucursal", DbType.String)
                    sql_cmd.Parameters("@sucursal").Value = mStrEstablecimiento

                    sql_cmd.Parameters.Add("@ordenDeCompra", DbType.String)
                    sql_cmd.Parameters("@ordenDeCompra").Value = data.folio

                    sql_cmd.Parameters.Add("@fecha", DbType.DateTime)
                    sql_cmd.Parameters("@fecha").Value = data.fecha

                    sql_cmd.Parameters.Add("@subTotal", DbType.Decimal)
                    sql_cmd.Parameters("@subTotal").Value = data.subtotal

                    sql_cmd.Parameters.Add("@total", DbType.Decimal)
                    sql_cmd.Parameters("@total").Value = data.total

                    sql_cmd.Parameters.Add("@itemsCount", DbType.Int32)
                    ' itemsCount is the number of contenido entries, not a sum of quantities.
                    sql_cmd.Parameters("@itemsCount").Value = data.contenido.Count

                    sql_cmd.Parameters.Add("@status", DbType.String)
                    sql_cmd.Parameters("@status").Value = data.estatus

                    sql_cmd.Parameters.Add("@dateSent", DbType.DateTime)
                    sql_cmd.Parameters("@dateSent").Value = Date.Now

                    sql_cmd.Parameters.Add("@facturas", DbType.String)
                    sql_cmd.Parameters("@facturas").Value = facturas

                    sql_cmd.Parameters.Add("@statusSent", DbType.Int32)
                    ' The value 1 applies only to a fresh insert; the conflict branch sets '2'
                    ' itself.
                    sql_cmd.Parameters("@statusSent").Value = 1

                    sqlite_con.Open()
                    sql_cmd.ExecuteNonQuery()
                    sqlite_con.Close()

                    Return True
                End Using
            End Using
        Catch ex As Exception
            WriteActivityLog("SaveOrdenDeCompraSQLite", 2, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Upserts one remision keyed on cve, which is the document year followed by the folio. A new
    ''' cve is inserted with status "1" and statusSent 1. A repeated one gets new totals, item count
    ''' and dateSent, and statusSent 2. It logs and returns False on any error.
    ''' </summary>
    Public Function SaveRemisionSQLite(data As PdvOrders_Structures.remision) As Boolean
        Try
            Dim fechaDoc As Date
            ' CDate must parse data.fecha; unparseable text throws before anything is written.
            fechaDoc = CDate(data.fecha)
            strSQLQuery = "
            INSERT INTO remisiones (remision,cve,fecha,proveedor,subTotal,total,itemsCount,status,sucursal,dateSent,statusSent)
            VALUES (@remision,@cve,@fecha,@proveedor,@subTotal,@total,@itemsCount,@status,@sucursal,@dateSent,@statusSent)
            ON CONFLICT (cve) DO UPDATE
            SET subTotal = @subTotal, total = @total, itemsCount = @itemsCount, status = @status,
            dateSent = @dateSent, statusSent = '2';"
            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Using sql_cmd As New SQLiteCommand(strSQLQuery, sqlite_con)
                    sql_cmd.CommandType = CommandType.Text

                    sql_cmd.Parameters.Add("@sucursal", DbType.String)
                    sql_cmd.Parameters("@sucursal").Value = mStrEstablecimiento

                    sql_cmd.Parameters.Add("@remision", DbType.String)
                    ' The remision column is filled from data.remision, while conflicts are
                    ' detected on cve.
                    sql_cmd.Parameters("@remision").Value = data.remision

                    sql_cmd.Parameters.Add("@cve", DbType.String)
                    ' For example, a fecha in year YYYY with folio 123 gives cve YYYY123.
                    sql_cmd.Parameters("@cve").Value = fechaDoc.Year.ToString & data.folio

                    sql_cmd.Parameters.Add("@proveedor", DbType.String)
                    sql_cmd.Parameters("@proveedor").Value = data.proveedor

                    sql_cmd.Parameters.Add("@fecha", DbType.DateTime)
                    ' The raw fecha value is stored; only the key uses the parsed year.
                    sql_cmd.Parameters("@fecha").Value = data.fecha

                    sql_cmd.Parameters.Add("@subTotal", DbType.Decimal)
                    sql_cmd.Parameters("@subTotal").Value = data.subtotal

                    sql_cmd.Parameters.Add("@total", DbType.Decimal)
                    sql_cmd.Parameters("@total").Value = data.total

                    sql_cmd.Parameters.Add("@itemsCount", DbType.Int32)
                    sql_cmd.Parameters("@itemsCount").Value = data.contenido.Count

                    sql_cmd.Parameters.Add("@status", DbType.String)
                    sql_cmd.Parameters("@status").Value = "1"

                    sql_cmd.Parameters.Add("@dateSent", DbType.DateTime)
                    sql_cmd.Parameters("@dateSent").Value = Date.Now

                    sql_cmd.Parameters.Add("@statusSent", DbType.Int32)
                    sql_cmd.Parameters("@statusSent").Value = 1

                    sqlite_con.Open()
                    sql_cmd.ExecuteNonQuery()
                    sqlite_con.Close()

                    Return True
                End Using
            End Using
        Catch ex As Exception
            WriteActivityLog("SaveOrdenDeCompraSQLite", 2, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Upserts one entrada or salida, passed late-bound as Object, into entradassalidas keyed on
    ''' cve. tipo 1 is stored as "E", 4 as "S" and any other value as a single space, while the
    ''' numeric tipo goes into the key.
    ''' </summary>
    Public Function SaveEntradaSalidaSQLite(data As Object, tipo As Integer) As Boolean
        Try
            Dim strTipo As String
            Select Case tipo
                Case 1
                    strTipo = "E"
                Case 4
                    strTipo = "S"
                Case Else
                    strTipo = " "
            End Select

            Dim fechaDoc As Date
            ' data must expose fecha, folio, sucursal, sucursal_nombre, subtotal, total and
            ' contenido; a missing member throws at run time, and the method returns False.
            fechaDoc = CDate(data.fecha)
            strSQLQuery = "
            INSERT INTO entradassalidas (cve,folio,tipo,fecha,proveedor,subTotal,total,itemsCount,status,sucursal,dateSent,statusSent)
            VALUES (@cve,@folio,@tipo,@fecha,@proveedor,@subTotal,@total,@itemsCount,@status,@sucursal,@dateSent,@statusSent)
            ON CONFLICT (cve) DO UPDATE
            SET subTotal = @subTotal, total = @total, itemsCount = @itemsCount, status = @status,
            dateSent = @dateSent, statusSent = '2';"

            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Using sql_cmd As New SQLiteCommand(strSQLQuery, sqlite_con)
                    sql_cmd.CommandType = CommandType.Text
                    'cve,folio,tipo,fecha,proveedor,subTotal,total,itemsCount,status,sucursal,dateSent,statusSent 
                    sql_cmd.Parameters.Add("@cve", DbType.String)
                    ' For example, year YYYY, tipo 4, source sucursal 02 and folio 77 give
                    ' YYYY40277. The source sucursal goes into the key, while the sucursal column
                    ' receives mStrEstablecimiento.
                    sql_cmd.Parameters("@cve").Value = fechaDoc.Year.ToString & tipo & data.sucursal & data.folio

                    sql_cmd.Parameters.Add("@folio", DbType.String)
                    sql_cmd.Parameters("@folio").Value = data.folio

                    sql_cmd.Parameters.Add("@tipo", DbType.String)
                    sql_cmd.Parameters("@tipo").Value = strTipo

                    sql_cmd.Parameters.Add("@fecha", DbType.DateTime)
                    sql_cmd.Parameters("@fecha").Value = data.fecha

                    sql_cmd.Parameters.Add("@proveedor", DbType.String)
                    ' The proveedor column receives the source branch name.
                    sql_cmd.Parameters("@proveedor").Value = data.sucursal_nombre

                    sql_cmd.Parameters.Add("@subTotal", DbType.Decimal)
                    sql_cmd.Parameters("@subTotal").Value = data.subtotal

                    sql_cmd.Parameters.Add("@total", DbType.Decimal)
                    sql_cmd.Parameters("@total").Value = data.total

                    sql_cmd.Parameters.Add("@itemsCount", DbType.Int32)
                    sql_cmd.Parameters("@itemsCount").Value = data.contenido.Count

                    sql_cmd.Parameters.Add("@status", DbType.String)
                    sql_cmd.Parameters("@status").Value = "1"

                    sql_cmd.Parameters.Add("@sucursal", DbType.String)
                    sql_cmd.Parameters("@sucursal").Value = mStrEstablecimiento

                    sql_cmd.Parameters.Add("@dateSent", DbType.DateTime)
                    sql_cmd.Parameters("@dateSent").Value = Date.Now

                    sql_cmd.Parameters.Add("@statusSent", DbType.Int32)
                    sql_cmd.Parameters("@statusSent").Value = 1

                    sqlite_con.Open()
                    sql_cmd.ExecuteNonQuery()
                    sqlite_con.Close()

                    Return True
                End Using
            End Using
        Catch ex As Exception
            WriteActivityLog("SaveEntradaSalidaSQLite", 2, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Batch form of SaveOrdenDeCompraSQLite: one connection, one transaction and one command are
    ''' reused for every order, and the method returns how many orders were written. An empty list
    ''' commits nothing and returns 0.
    ''' </summary>
    Public Function SaveOrdenesDeCompraSQLite(lstData As List(Of PdvOrders_Structures.ordenDeCompra)) As Integer
        Try
            strSQLQuery = "
            INSERT INTO ordenesDeCompra (sucursal,ordenDeCompra,fecha,subTotal,total,itemsCount,status,facturas,statusSent)
            VALUES (@sucursal,@ordenDeCompra,@fecha,@subTotal,@total,@itemsCount,@status,@facturas,@statusSent)
            ON CONFLICT (ordenDeCompra) DO UPDATE
            SET subTotal = @subTotal, total = @total, itemsCount = @itemsCount, status = @status,
            dateSent = @dateSent, facturas = @facturas, statusSent = '2';"

            SaveOrdenesDeCompraSQLite = 0

            Dim facturas As String

            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Using sql_cmd As New SQLiteCommand(strSQLQuery, sqlite_con)
                    sqlite_con.Open()
                    ' All upserts run inside one transaction, so the batch is stored
                    ' all-or-nothing and commits once at the end.
                    Using sql_tra As SQLiteTransaction = sqlite_con.BeginTransaction()
                        For Each data As PdvOrders_Structures.ordenDeCompra In lstData
                            ' Reset for each order so factura lists never carry over from one
                            ' order to the next.
                            facturas = String.Empty
                            For Each item In data.surtidas
                                facturas &= item.factura & "," & item.factura_uuid & "|"
                            Next
                            facturas = facturas.TrimEnd("|")

                            ' The command is reused, so its parameters are cleared before each
                            ' order is bound.
                            sql_cmd.Parameters.Clear()

                            sql_cmd.CommandType = CommandType.Text

                            sql_cmd.Parameters.Add("@sucursal", DbType.String)
                            sql_cmd.Parameters("@sucursal").Value = mStrEstablecimiento

                            sql_cmd.Parameters.Add("@ordenDeCompra", DbType.String)
                            sql_cmd.Parameters("@ordenDeCompra").Value = data.folio

                            sql_cmd.Parameters.Add("@fecha", DbType.DateTime)
                            sql_cmd.Parameters("@fecha").Value = data.fecha

                            sql_cmd.Parameters.Add("@subTotal", DbType.Decimal)
                            sql_cmd.Parameters("@subTotal").Value = data.subtotal

                            sql_cmd.Parameters.Add("@total", DbType.Decimal)
                            sql_cmd.Parameters("@total").Value = data.total

                            sql_cmd.Parameters.Add("@itemsCount", DbType.Int32)
                            sql_cmd.Parameters("@itemsCount").Value = data.contenido.Count

                            sql_cmd.Parameters.Add("@status", DbType.String)
                            sql_cmd.Parameters("@status").Value = data.estatus

                            sql_cmd.Parameters.Add("@dateSent", DbType.DateTime)
                            sql_cmd.Parameters("@dateSent").Value = Date.Now

                            sql_cmd.Parameters.Add("@facturas", DbType.String)
                            sql_cmd.Parameters("@facturas").Value = facturas

                            sql_cmd.Parameters.Add("@statusSent", DbType.Int32)
                            sql_cmd.Parameters("@statusSent").Value = 1

                            sql_cmd.ExecuteNonQuery()

                            ' Counts every order passed to ExecuteNonQuery, whether it was
                            ' inserted or updated.
                            SaveOrdenesDeCompraSQLite += 1
                        Next
                        sql_tra.Commit()
                    End Using
                    sqlite_con.Close()
                End Using
            End Using
        Catch ex As Exception
            WriteActivityLog("Error SaveOrdenesDeCompraSQLite - ", 2, ex)
            ' The transaction was rolled back, so nothing was saved.
            SaveOrdenesDeCompraSQLite = 0
        End Try
    End Function

    ''' <summary>
    ''' Batch form of SaveRemisionSQLite inside a single transaction. It returns the number of
    ''' remisiones written, or 0 when anything fails; in that case the uncommitted transaction is
    ''' rolled back when it is disposed.
    ''' </summary>
    Public Function SaveRemisionesSQLite(lstData As List(Of PdvOrders_Structures.remision)) As Integer
        Try
            strSQLQuery = "
            INSERT INTO remisiones (remision,cve,fecha,proveedor,subTotal,total,itemsCount,status,sucursal,dateSent,statusSent)
            VALUES (@remision,@cve,@fecha,@proveedor,@subTotal,@total,@itemsCount,@status,@sucursal,@dateSent,@statusSent)
            ON CONFLICT (cve) DO UPDATE
            SET subTotal = @subTotal, total = @total, itemsCount = @itemsCount, status = @status,
            dateSent = @dateSent, statusSent = '2';"

            SaveRemisionesSQLite = 0

            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Using sql_cmd As New SQLiteCommand(strSQLQuery, sqlite_con)
                    sqlite_con.Open()
                    Using sql_tra As SQLiteTransaction = sqlite_con.BeginTransaction()
                        For Each data As PdvOrders_Structures.remision In lstData
                            Dim fechaDoc As Date

                            ' One unparseable fecha aborts the whole batch.
                            fechaDoc = CDate(data.fecha)

                            sql_cmd.Parameters.Clear()

                            sql_cmd.CommandType = CommandType.Text

                            sql_cmd.Parameters.Add("@sucursal", DbType.String)
                            sql_cmd.Parameters("@sucursal").Value = mStrEstablecimiento

                            sql_cmd.Parameters.Add("@remision", DbType.String)
                            sql_cmd.Parameters("@remision").Value = data.remision

                            sql_cmd.Parameters.Add("@cve", DbType.String)
                            sql_cmd.Parameters("@cve").Value = fechaDoc.Year.ToString & data.folio

                            sql_cmd.Parameters.Add("@proveedor", DbType.String)
                            sql_cmd.Parameters("@proveedor").Value = data.proveedor

                            sql_cmd.Parameters.Add("@fecha", DbType.DateTime)
                            sql_cmd.Parameters("@fecha").Value = data.fecha

                            sql_cmd.Parameters.Add("@subTotal", DbType.Decimal)
                            sql_cmd.Parameters("@subTotal").Value = data.subtotal

                            sql_cmd.Parameters.Add("@total", DbType.Decimal)
                            sql_cmd.Parameters("@total").Value = data.total

                            sql_cmd.Parameters.Add("@itemsCount", DbType.Int32)
                            sql_cmd.Parameters("@itemsCount").Value = data.contenido.Count

                            sql_cmd.Parameters.Add("@status", DbType.String)
                            sql_cmd.Parameters("@status").Value = "1"

                            sql_cmd.Parameters.Add("@dateSent", DbType.DateTime)
                            sql_cmd.Parameters("@dateSent").Value = Date.Now

                            sql_cmd.Parameters.Add("@statusSent", DbType.Int32)
                            sql_cmd.Parameters("@statusSent").Value = 1

                            sql_cmd.ExecuteNonQuery()

                            SaveRemisionesSQLite += 1
                        Next
                        sql_tra.Commit()
                    End Using
                    sqlite_con.Close()
                End Using
            End Using
        Catch ex As Exception
            WriteActivityLog("Error SaveOrdenesDeCompraSQLite - ", 2, ex)
            SaveRemisionesSQLite = 0
        End Try
    End Function

    ''' <summary>
    ''' Deserializes a JSON response and upserts its entradas (tipo 1) or salidas (tipo 4) into
    ''' entradassalidas in one transaction, using the same key and columns as
    ''' SaveEntradaSalidaSQLite. It returns the number of rows written, or 0 on any failure.
    ''' </summary>
    Public Function SaveEntradasSalidasSQLite(data As String, tipo As Integer) As Integer
        Try
            Dim lstData As New List(Of Object)

            Dim objEntradasSalidas As PdvOrders_Structures.entradasSalidasResponse
            ' Newtonsoft.Json maps the text onto entradasSalidasResponse; malformed JSON throws,
            ' and the method returns 0.
            objEntradasSalidas = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PdvOrders_Structures.entradasSalidasResponse)(data)
            Dim strTipo As String
            strSQLQuery = "
            INSERT INTO entradassalidas (cve,folio,tipo,fecha,proveedor,subTotal,total,itemsCount,status,sucursal,dateSent,statusSent)
            VALUES (@cve,@folio,@tipo,@fecha,@proveedor,@subTotal,@total,@itemsCount,@status,@sucursal,@dateSent,@statusSent)
            ON CONFLICT (cve) DO UPDATE
            SET subTotal = @subTotal, total = @total, itemsCount = @itemsCount, status = @status,
            dateSent = @dateSent, statusSent = '2';"

            Select Case tipo
                Case 1
                    strTipo = "E"
                    ' Copying into a List(Of Object) makes the rows late-bound; a null entradas or
                    ' salidas list makes the constructor throw, so the method returns 0.
                    lstData = New List(Of Object)(objEntradasSalidas.entradas)
                Case 4
                    strTipo = "S"
                    lstData = New List(Of Object)(objEntradasSalidas.salidas)
                ' Any other tipo leaves the list empty, so an empty transaction commits and 0 is
                ' returned.
                Case Else
                    strTipo = " "
            End Select


            SaveEntradasSalidasSQLite = 0

            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Using sql_cmd As New SQLiteCommand(strSQLQuery, sqlite_con)
                    sqlite_con.Open()
                    Using sql_tra As SQLiteTransaction = sqlite_con.BeginTransaction()
                        For Each itm In lstData

                            Dim fechaDoc As Date

                            ' As in the single-row method, one unparseable fecha aborts the whole
                            ' batch.
                            fechaDoc = CDate(itm.fecha)

                            sql_cmd.Parameters.Clear()

                            sql_cmd.CommandType = CommandType.Text
                            '------------------
                            'cve,folio,tipo,fecha,proveedor,subTotal,total,itemsCount,status,sucursal,dateSent,statusSent 
                            sql_cmd.Parameters.Add("@cve", DbType.String)
                            sql_cmd.Parameters("@cve").Value = fechaDoc.Year.ToString & tipo & itm.sucursal & itm.folio

                            sql_cmd.Parameters.Add("@folio", DbType.String)
                            sql_cmd.Parameters("@folio").Value = itm.folio

                            sql_cmd.Parameters.Add("@tipo", DbType.String)
                            sql_cmd.Parameters("@tipo").Value = strTipo

                            sql_cmd.Parameters.Add("@fecha", DbType.DateTime)
                            sql_cmd.Parameters("@fecha").Value = itm.fecha

                            sql_cmd.Parameters.Add("@proveedor", DbType.String)
                            sql_cmd.Parameters("@proveedor").Value = itm.sucursal_nombre

                            sql_cmd.Parameters.Add("@subTotal", DbType.Decimal)
                            sql_cmd.Parameters("@subTotal").Value = itm.subtotal

                            sql_cmd.Parameters.Add("@total", DbType.Decimal)
                            sql_cmd.Parameters("@total").Value = itm.total

                            sql_cmd.Parameters.Add("@itemsCount", DbType.Int32)
                            sql_cmd.Parameters("@itemsCount").Value = itm.contenido.Count

                            sql_cmd.Parameters.Add("@status", DbType.String)
                            sql_cmd.Parameters("@status").Value = "1"

                            sql_cmd.Parameters.Add("@sucursal", DbType.String)
                            sql_cmd.Parameters("@sucursal").Value = mStrEstablecimiento

                            sql_cmd.Parameters.Add("@dateSent", DbType.DateTime)
                            sql_cmd.Parameters("@dateSent").Value = Date.Now

                            sql_cmd.Parameters.Add("@statusSent", DbType.Int32)
                            sql_cmd.Parameters("@statusSent").Value = 1

                            sql_cmd.ExecuteNonQuery()

                            SaveEntradasSalidasSQLite += 1
                        Next
                        sql_tra.Commit()
                    End Using
                    sqlite_con.Close()
                End Using
            End Using
        Catch ex As Exception
            WriteActivityLog("Error SaveOrdenesDeCompraSQLite - ", 2, ex)
            SaveEntradasSalidasSQLite = 0
        End Try
    End Function

#Region "READ"
    ''' <summary>
    ''' Loads ordenesDeCompra rows into a DataTable. By default it loads only rows with statusSent
    ''' above zero, meaning 1 for first inserts and 2 for updates; when type is 1 it loads every
    ''' row. Errors are logged, and the table comes back empty or partly filled.
    ''' </summary>
    Public Function ReadOrdenDeCompraSQLite(Optional type As Integer = 0) As DataTable
        Dim dtOrdenesDeCompra As New DataTable

        Try
            ' statusSent has INTEGER affinity, so SQLite converts the text '0' to a number before
            ' comparing.
            strSQLQuery = "SELECT * FROM ordenesdecompra WHERE statusSent > '0'"

            If type = 1 Then
                strSQLQuery = "SELECT * FROM ordenesdecompra"
            End If

            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Dim da = New SQLiteDataAdapter(strSQLQuery, sqlite_con)
                ' The adapter opens and closes the connection itself.
                da.Fill(dtOrdenesDeCompra)
            End Using

        Catch ex As Exception
            WriteActivityLog("ReadOrdenDeCompraSQLite", 2, ex)
        End Try

        Return dtOrdenesDeCompra
    End Function

    ''' <summary>
    ''' Same pattern as ReadOrdenDeCompraSQLite, for the remisiones table.
    ''' </summary>
    Public Function ReadRemisionesSQLite(Optional type As Integer = 0) As DataTable
        Dim dtOrdenesDeCompra As New DataTable

        Try
            strSQLQuery = "SELECT * FROM remisiones WHERE statusSent > '0'"

            If type = 1 Then
                strSQLQuery = "SELECT * FROM remisiones"
            End If

            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Dim da = New SQLiteDataAdapter(strSQLQuery, sqlite_con)
                da.Fill(dtOrdenesDeCompra)
            End Using

        Catch ex As Exception
            WriteActivityLog("ReadRemisionesSQLite", 2, ex)
        End Try

        Return dtOrdenesDeCompra
    End Function

    ''' <summary>
    ''' Same pattern as ReadOrdenDeCompraSQLite, for the entradassalidas table.
    ''' </summary>
    Public Function ReadEntradasSalidasSQLite(Optional type As Integer = 0) As DataTable
        Dim dtOrdenesDeCompra As New DataTable

        Try
            strSQLQuery = "SELECT * FROM entradassalidas WHERE statusSent > '0'"

            If type = 1 Then
                strSQLQuery = "SELECT * FROM entradassalidas"
            End If

            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Dim da = New SQLiteDataAdapter(strSQLQuery, sqlite_con)
                da.Fill(dtOrdenesDeCompra)
            End Using

        Catch ex As Exception
            WriteActivityLog("ReadEntradasSQLite", 2, ex)
        End Try

        Return dtOrdenesDeCompra
    End Function
#End Region

    ''' <summary>
    ''' One-time rewrite of remisiones keys. While parameters.remisionfix is 0, every cve gets
    ''' mStrBDOpeYear as a prefix, and the flag is set to 1 in the same command, so later calls
    ''' change nothing. Errors, including an empty parameters table, are logged and swallowed.
    ''' </summary>
    Public Function FixRemisionCve() As Boolean
        Try
            Dim dtOrdenesDeCompra As New DataTable
            strSQLQuery = "SELECT * FROM parameters WHERE id = '1'"

            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Dim da = New SQLiteDataAdapter(strSQLQuery, sqlite_con)
                da.Fill(dtOrdenesDeCompra)
            End Using

            ' Column 1 is remisionfix; Rows(0) requires the seeded row with id 1 to exist.
            If dtOrdenesDeCompra.Rows(0)(1) = 0 Then
                ' For example, with year YYYY a cve of 123 becomes YYYY123; || is SQLite string
                ' concatenation.
                strSQLQuery = "UPDATE 'remisiones' set cve = @year || cve;
                               UPDATE 'parameters' set remisionfix = '1' "

                Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                    Using sql_cmd As New SQLiteCommand(strSQLQuery, sqlite_con)
                        sql_cmd.CommandType = CommandType.Text
                        sql_cmd.Parameters.AddWithValue("@year", If(mStrBDOpeYear, String.Empty))

                        sqlite_con.Open()
                        sql_cmd.ExecuteNonQuery()
                        sqlite_con.Close()
                    End Using
                End Using
            End If
        Catch ex As Exception
            WriteActivityLog("FixRemisionCve", 2, ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes all rows of tableName, or only those whose column equals query when query is not
    ''' empty. It returns True when the statement ran and False on any error, without logging.
    ''' </summary>
    Public Function TruncateTable(tableName As String, Optional query As String = "", Optional column As String = "")
        Dim result As Boolean = False

        Try
            ' Identifiers cannot be parameters, so the table and column names are wrapped in
            ' double quotes with embedded quotes doubled: a"b becomes "a""b".
            strSQLQuery = "DELETE FROM """ & tableName.Replace("""", """""") & """ "
            If Not String.IsNullOrEmpty(query) Then
                strSQLQuery &= " WHERE """ & column.Replace("""", """""") & """ = @query "
            End If

            Using sqlite_con As New SQLiteConnection(mStrSQLiteConnString)
                Using sql_cmd As New SQLiteCommand(strSQLQuery, sqlite_con)
                    sql_cmd.CommandType = CommandType.Text
                    ' The value is bound as a parameter. An empty query skips the WHERE clause
                    ' entirely, so this cannot be used to delete only rows whose column is empty.
                    If Not String.IsNullOrEmpty(query) Then
                        sql_cmd.Parameters.AddWithValue("@query", query)
                    End If

                    sqlite_con.Open()
                    sql_cmd.ExecuteNonQuery()
                    sqlite_con.Close()
                End Using
            End Using

            result = True
        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Computes an EAN-13 style check digit. Digits are taken from the right with weights
    ''' alternating 3 and 1, starting with 3, and the result is (10 - sum mod 10) mod 10. Pass the
    ''' data digits without a check digit. Non-digit characters are skipped without changing the
    ''' weight, and an empty or Nothing barcode gives 0.
    ''' </summary>
    Public Function ChecksumEAN13(barcode As String) As Integer
        Dim s As Integer = 0
        Dim i As Integer = 3

        If String.IsNullOrEmpty(barcode) Then
            Return 0
        End If

        Try
            ' For example, 123 read from the right gives 3*3 + 2*1 + 1*3 = 14, so the check digit
            ' is (10 - 4) mod 10 = 6.
            For Each c As Char In barcode.Reverse()
                If (c >= "0" And c <= "9") Then
                    s += (Val(c) * i)
                    If i = 3 Then
                        i = 1
                    Else
                        i = 3
                    End If
                End If
            Next
            ' The outer Mod 10 turns a sum ending in 0 into a check digit of 0 rather than 10.
            ChecksumEAN13 = (10 - (s Mod 10)) Mod 10
        Catch ex As Exception
            ChecksumEAN13 = 0
        End Try
    End Function

End Module
