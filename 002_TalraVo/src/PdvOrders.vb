' Turns the restaurant accounts stored in a SQL Server database into a JSON orders response.
' GetOrders is the public entry point: it calls CreateOrders, logs the request, and serializes the
' result. CreateOrders first reads the INI settings and then calls PdvDataTables, which reloads
' six tables into the class's DataTable fields. From two of those tables, accounts and their
' detail lines, it builds one ticket per account with its products. Any failure comes back as a
' response with success False and a status code rather than as an exception.
Imports MadMilkman.Ini
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Security.Cryptography

Public Class PdvOrders

    ''' <summary>
    ''' Each table below is refilled from the database table of the matching name by every
    ''' PdvDataTables call, so its rows are a snapshot from the last successful load.
    ''' </summary>
    Private dtPdvCta As New DataTable()
    Private dtPdvCdx As New DataTable()
    Private dtPdvPag As New DataTable()
    Private dtPdvPlu As New DataTable()
    Private dtPdvEmp As New DataTable()
    Private dtPdvPos As New DataTable()

    ''' <summary>
    ''' Lookups built by BuildIndex from the first column of each matching table, so a key maps to
    ''' that table's row.
    ''' </summary>
    Private idxRepPlu As Dictionary(Of String, DataRow)
    Private idxRepEmp As Dictionary(Of String, DataRow)
    Private idxRepPos As Dictionary(Of String, DataRow)
    Private idxRepCta As Dictionary(Of String, DataRow)
    Private idxRepCdx As Dictionary(Of String, DataRow)
    Private idxRepPag As Dictionary(Of String, DataRow)

    Private rwPlu As DataRow = Nothing


    ''' <summary>
    ''' The result is the OrdersInternal object as indented JSON. Its ticket member is already JSON
    ''' text, so it appears inside this output as one escaped string, not as a nested array.
    ''' </summary>
    Public Function GetOrders(ByVal strguid As String, ByVal strip As String, ByVal uri As String, ByVal userid As String, ByVal username As String, ByVal method As String)
        Dim objOrdersInternal As PdvOrders_Structures.OrdersInternal = CreateOrders()

        ' The log line is written after CreateOrders returns, so a request is logged at level 1
        ' whether or not the orders were built.
        userid = userid.Trim()
        WriteActivityLog("SessionID: " & strguid & " -- " & strip & " -- User: " & username & " -- Uri: " & uri & " -- Method: " & method & " -- Orders.", 1, Nothing)
        Return JsonConvert.SerializeObject(objOrdersInternal, Formatting.Indented).ToString()
    End Function


    ''' <summary>
    ''' Failures are reported through the status field: "5000" for unreadable settings, "500" for a
    ''' failed database load, and "401" for any error while building tickets.
    ''' </summary>
    Private Function CreateOrders() As PdvOrders_Structures.OrdersInternal
        Dim RespOrders = New PdvOrders_Structures.OrdersInternal()
        ' The settings must be read before the tables are loaded, because PdvDataTables opens its
        ' connections with mStrBDPdvConn.
        If Not ReadIniFile(mPathINIFile, False) Then
            WriteActivityLog("Reading ReadIniFile", 2, Nothing)
            mDllStatus = "5000"
            RespOrders.status = mDllStatus
            RespOrders.msg = mDllMsg
            RespOrders.success = False
            Return RespOrders
        End If

        If Not PdvDataTables() Then
            ' PdvDataTables has already set mDllMsg and the status on failure, so this logs its
            ' message before the status is set again here.
            WriteActivityLog(mDllStatus & " - " & mDllMsg, 2, Nothing)
            mDllStatus = "500"
            RespOrders.status = mDllStatus
            RespOrders.msg = mDllMsg
            RespOrders.success = False
            Return RespOrders
        End If

        Try
            Dim tTicket As New DataTable()
            Dim tColTicket As New DataColumn()
            ' With seed 1 and step 1, the tickets are numbered 1, 2, 3… in the order the accounts
            ' are read.
            tColTicket.DataType = System.Type.[GetType]("System.Int32")
            tColTicket.AutoIncrement = True
            tColTicket.AutoIncrementSeed = 1
            tColTicket.AutoIncrementStep = 1
            tColTicket.ColumnName = "ticket"
            tTicket.Columns.Add(tColTicket)

            tTicket.Columns.Add("cheque", GetType(String))
            tTicket.Columns.Add("monto", GetType(Decimal))
            tTicket.Columns.Add("forma_pago", GetType(String))
            tTicket.Columns.Add("reservacion", GetType(String))
            tTicket.Columns.Add("mesero", GetType(String))
            tTicket.Columns.Add("mesa", GetType(String))
            ' Each row holds the product list object itself. Newtonsoft writes it as a nested
            ' array when the table is serialized.
            tTicket.Columns.Add("productos", GetType(List(Of PdvOrders_Structures.productos)))

            For Each rwCta As DataRow In dtPdvCta.Rows
                Dim clMesa As New String(String.Empty)
                Dim clMesero As New String(String.Empty)
                Dim clCheque As New String(String.Empty)
                Dim clReservacion As New String(String.Empty)
                Dim clFPago As New String(String.Empty)
                Dim clTotal As Decimal
                clTotal = 0
                ' The account's first column links it to its detail lines through PdvCdx_Ptr, and
                ' the lines are sorted by PdvCdx_Cve.
                Dim rwProductos() As DataRow = dtPdvCdx.Select("PdvCdx_Ptr = '" & rwCta(0) & "'", "PdvCdx_Cve")
                Dim dtProductos As New DataTable()
                Dim lsProductos As New List(Of PdvOrders_Structures.productos)
                Dim NewProducto As New PdvOrders_Structures.productos()
                ' CopyToDataTable throws on an empty array, so an account with no lines keeps the
                ' empty table and gets an empty product list.
                If rwProductos.Count > 0 Then
                    dtProductos = rwProductos.CopyToDataTable()
                End If

                For Each rwProducto As DataRow In dtProductos.Rows ' Se hace un DataNew y se asignan valores
                    NewProducto = New PdvOrders_Structures.productos With {
                        .cantidad = rwProducto("PdvCdx_Can"),
                        .descripcion = rwProducto("PdvCdx_NomL"),
                        .monto = rwProducto("PdvCdx_Sub"),
                        .plu = rwProducto("PdvCdx_Plu"),
                        .precio = rwProducto("PdvCdx_Uni")
                    }
                    lsProductos.Add(NewProducto)
                Next

                Dim clNumCuent As String
                ' A numeric account number loses its leading zeros: "007" becomes "7". A value
                ' such as "7B" is kept as it is.
                If IsNumeric(rwCta("PdvCta_Cta")) Then
                    clNumCuent = CInt(rwCta("PdvCta_Cta")).ToString()
                Else
                    clNumCuent = CType(rwCta("PdvCta_Cta"), String)
                End If

                ' With PdvCta_Abr "A" and account "007", the cheque is "A7", the waiter is "A" and
                ' the table is "7".
                clCheque = rwCta("PdvCta_Abr") + clNumCuent
                clTotal = rwCta("PdvCta_Sub")
                clReservacion = ""
                clMesero = rwCta("PdvCta_Abr")
                clMesa = clNumCuent
                clFPago = ""

                ' Passing Nothing for the ticket column lets the auto-increment counter fill in
                ' the number.
                tTicket.Rows.Add(Nothing, clCheque, clTotal, clFPago, clReservacion, clMesero, clMesa, lsProductos)
            Next

            ' The whole table is serialized as an array of row objects, one per account, each with
            ' its nested productos array.
            Dim tmpTicketStr As String = JsonConvert.SerializeObject(tTicket, Formatting.Indented).ToString()

            RespOrders.msg = "ok"
            RespOrders.request = ""
            RespOrders.status = "200"
            RespOrders.success = True
            RespOrders.ticket = tmpTicketStr

        Catch e As Exception
            WriteActivityLog("Error Generando order -- " & e.Message, 2, e)

            RespOrders.msg = "no"
            RespOrders.request = ""
            RespOrders.status = "401"
            RespOrders.success = False
            RespOrders.ticket = ""
        End Try

        Return RespOrders
    End Function


    ''' <summary>
    ''' Loads all six tables one after another, using a new connection for each. Each loaded table
    ''' replaces its field with the result of Trim_Datatable and gets its index rebuilt from column
    ''' 0. If a query fails, the tables loaded before it keep their new rows, and the rest stay
    ''' cleared.
    ''' </summary>
    Public Function PdvDataTables() As Boolean

        Try
            Dim strSqlQSel As String = ""
            ' Fill adds to the rows already held, so the rows of an earlier call are dropped first.
            For Each dt As DataTable In {dtPdvPlu, dtPdvEmp, dtPdvCta, dtPdvCdx, dtPdvPag, dtPdvPos}
                dt.Clear()
            Next

            strSqlQSel = "SELECT * FROM PdvPlu"
            Using conexionSQL As New SqlConnection(mStrBDPdvConn)
                Using sqlComm As New SqlCommand(strSqlQSel, conexionSQL)
                    sqlComm.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(sqlComm)
                        da.Fill(dtPdvPlu)
                    End Using
                End Using
            End Using

            ' The field is reassigned to the table returned by Trim_Datatable, and the index is
            ' built from that returned table.
            dtPdvPlu = Trim_Datatable(dtPdvPlu)
            idxRepPlu = BuildIndex(dtPdvPlu, 0)

            strSqlQSel = "SELECT * FROM PdvEmp"
            Using conexionSQL As New SqlConnection(mStrBDPdvConn)
                Using sqlComm As New SqlCommand(strSqlQSel, conexionSQL)
                    sqlComm.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(sqlComm)
                        da.Fill(dtPdvEmp)
                    End Using
                End Using
            End Using

            dtPdvEmp = Trim_Datatable(dtPdvEmp)
            idxRepEmp = BuildIndex(dtPdvEmp, 0)

            strSqlQSel = "SELECT * FROM PdvCta"
            Using conexionSQL As New SqlConnection(mStrBDPdvConn)
                Using sqlComm As New SqlCommand(strSqlQSel, conexionSQL)
                    sqlComm.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(sqlComm)
                        da.Fill(dtPdvCta)
                    End Using
                End Using
            End Using

            dtPdvCta = Trim_Datatable(dtPdvCta)
            idxRepCta = BuildIndex(dtPdvCta, 0)

            strSqlQSel = "SELECT * FROM PdvCdx"
            Using conexionSQL As New SqlConnection(mStrBDPdvConn)
                Using sqlComm As New SqlCommand(strSqlQSel, conexionSQL)
                    sqlComm.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(sqlComm)
                        da.Fill(dtPdvCdx)
                    End Using
                End Using
            End Using

            dtPdvCdx = Trim_Datatable(dtPdvCdx)
            idxRepCdx = BuildIndex(dtPdvCdx, 0)

            strSqlQSel = "SELECT * FROM PdvPag"
            Using conexionSQL As New SqlConnection(mStrBDPdvConn)
                Using sqlComm As New SqlCommand(strSqlQSel, conexionSQL)
                    sqlComm.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(sqlComm)
                        da.Fill(dtPdvPag)
                    End Using
                End Using
            End Using

            dtPdvPag = Trim_Datatable(dtPdvPag)
            idxRepPag = BuildIndex(dtPdvPag, 0)

            strSqlQSel = "SELECT * FROM PdvPos"
            Using conexionSQL As New SqlConnection(mStrBDPdvConn)
                Using sqlComm As New SqlCommand(strSqlQSel, conexionSQL)
                    sqlComm.CommandType = CommandType.Text
                    Using da As New SqlDataAdapter(sqlComm)
                        da.Fill(dtPdvPos)
                    End Using
                End Using
            End Using

            dtPdvPos = Trim_Datatable(dtPdvPos)
            idxRepPos = BuildIndex(dtPdvPos, 0)

            ' True means all six queries finished.
            Return True
        Catch e As Exception
            WriteActivityLog("DataTables: " & e.Message, 2, e)
            ' The caller reads this message and status after a False result.
            mDllMsg = "Error en BDPdv"
            mDllStatus = "500"
            Return False
        End Try
    End Function

End Class
