' Part of the SQL Server stand-in: the T-SQL that TalraVo and OrdenesCompraPOST send, rewritten for
' SQLite, and the database-level batches of VarsSubs.SQLCmdDrop and SQLCmdAttach recognised.
Module TSql
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase
    Private Const Name As String = "(\[(?:[^\]]|\]\])+\]|\w+)"
    ' A string literal or a parameter, after literals became placeholders \x01<n>\x01.
    Private Const StrOperand As String = "(\x01\d+\x01|@\w+)"

    Public ReadOnly UseRx As New Regex("^\s*USE\s+" & Name & "\s*;?", Opts)
    Public ReadOnly DropRx As New Regex("IF\s+EXISTS\s*\(\s*SELECT\s+\*\s+FROM\s+SYS\.DATABASES\s+WHERE\s+NAME\s*=\s*(@\w+|'(?:[^']|'')*')\s*\)[\s\S]*?DROP\s+DATABASE\s+" & Name, Opts)
    Public ReadOnly AttachRx As New Regex("CREATE\s+DATABASE\s+" & Name & "\s+ON\s*\(\s*FILENAME\s*=\s*'((?:[^']|'')*)'\s*\)[\s\S]*?FOR\s+ATTACH", Opts)
    Public ReadOnly AlterRx As New Regex("^\s*ALTER\s+(DATABASE|AUTHORIZATION)\b", Opts)

    ''' <summary>
    ''' [a]]b] gives a]b; a plain name stays as it is.
    ''' </summary>
    Function Unbracket(s As String) As String
        If s.StartsWith("[") Then Return s.Substring(1, s.Length - 2).Replace("]]", "]")
        Return s
    End Function

    ''' <summary>
    ''' dbo. dropped; CONVERT(nvarchar(max), x, 23) as yyyy-mm-dd; + beside a string literal or a
    ''' parameter as ||; RIGHT(s, n) as substr(s, -(n)). String literals are left untouched.
    ''' </summary>
    Function ToSQLite(sql As String) As String
        Dim literals As New List(Of String)
        Dim s As String = Regex.Replace(sql, "'(?:[^']|'')*'",
            Function(m As Match)
                literals.Add(m.Value)
                Return ChrW(1) & (literals.Count - 1).ToString() & ChrW(1)
            End Function)
        s = Regex.Replace(s, "\bdbo\.", "", Opts)
        s = Regex.Replace(s, StrOperand & "\s*\+", "$1 ||")
        s = Regex.Replace(s, "\+\s*" & StrOperand, "|| $1")
        s = Regex.Replace(s, "\bCONVERT\s*\(\s*nvarchar\s*\(\s*max\s*\)\s*,\s*([^,()]+?)\s*,\s*23\s*\)", "strftime('%Y-%m-%d', $1)", Opts)
        s = RewriteRight(s)
        Return Regex.Replace(s, "\x01(\d+)\x01", Function(m As Match) literals(CInt(m.Groups(1).Value)))
    End Function

    Private Function RewriteRight(s As String) As String
        Dim rx As New Regex("\bRIGHT\s*\(", Opts)
        Dim m As Match = rx.Match(s)
        While m.Success
            Dim start As Integer = m.Index + m.Length
            Dim depth As Integer = 0
            Dim comma As Integer = -1
            Dim i As Integer = start
            While i < s.Length
                Dim c As Char = s(i)
                If c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    If depth = 0 Then Exit While
                    depth -= 1
                ElseIf c = ","c AndAlso depth = 0 Then
                    comma = i
                End If
                i += 1
            End While
            ' Unbalanced or one argument: left as it is for SQLite to report.
            If i >= s.Length OrElse comma < 0 Then Exit While
            s = s.Substring(0, m.Index) & "substr(" & s.Substring(start, comma - start) & ", -(" &
                s.Substring(comma + 1, i - comma - 1) & "))" & s.Substring(i + 1)
            m = rx.Match(s)
        End While
        Return s
    End Function
End Module
