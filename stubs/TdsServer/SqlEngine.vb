' Stand-in for Microsoft SQL Server for this project's tests and runs: a small TDS server over SQLite.
' This file is the SQL side: one SQLite file per database (<data folder>/<name in lower case>.sqlite),
' opened through Mono.Data.Sqlite. Batches are split on ';' and GO lines, each statement is run on
' SQLite for real; only what the project's own T-SQL needs and SQLite lacks is rewritten (catalog
' views, TOP n, N'..', GETDATE(), IDENTITY, dbo., USE, CREATE DATABASE, BACKUP/RESTORE DATABASE).

''' <summary>The SQL Server column types that result sets are reported as.</summary>
Public Enum ColKind
    Int
    BigInt
    SmallInt
    TinyInt
    Bit
    Float
    [Decimal]
    DateTime
    Guid
    NVarChar
    VarBinary
End Enum

Public Class ColInfo
    Public Name As String
    Public Kind As ColKind
    Public Precision As Byte = 18
    Public Scale As Byte = 0
    Public IsMax As Boolean
End Class

''' <summary>What one statement produced: a result set, a row count, a database change or an error.</summary>
Public Class StmtResult
    Public Columns As List(Of ColInfo)
    Public Rows As List(Of Object())
    Public Count As Long
    Public HasCount As Boolean
    Public CurCmd As Integer
    Public NewDb As String
    Public OldDb As String
    Public ErrorNumber As Integer
    Public ErrorMessage As String
End Class

''' <summary>An error to be sent to the client as an ERROR token with this number.</summary>
Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

<SqliteFunction(Name:="object_id", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class ObjectIdFunction
    Inherits SqliteFunction
    ''' <summary>
    ''' SQL Server's OBJECT_ID gives NULL for a name that names no object; here every non-null name
    ''' gets an id from a hash of its last dotted part, so the id does not show whether the object
    ''' exists.
    ''' </summary>
    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is Nothing OrElse TypeOf args(0) Is DBNull Then Return DBNull.Value
        Return SqlEngine.ObjectId(args(0).ToString())
    End Function
End Class

<SqliteFunction(Name:="newid", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class NewIdFunction
    Inherits SqliteFunction
    ''' <summary>
    ''' SQL Server's NEWID gives a uniqueidentifier value; here it is upper-case text.
    ''' </summary>
    Public Overrides Function Invoke(args() As Object) As Object
        Return Guid.NewGuid().ToString("D").ToUpperInvariant()
    End Function
End Class

Public Class SqlEngine
    Private Const RX As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Const NOW_SQL As String = "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))"
    Private ReadOnly vDataDir As String
    Private vConn As SqliteConnection
    Public CurrentDb As String
    Public InTransaction As Boolean

    Public Sub New(dataDir As String)
        vDataDir = dataDir
    End Sub

    Public Shared Sub RegisterFunctions()
        SqliteFunction.RegisterFunction(GetType(ObjectIdFunction))
        SqliteFunction.RegisterFunction(GetType(NewIdFunction))
    End Sub

    ''' <summary>A stable positive id for an object name: brackets, quotes and schema prefixes are ignored, case too.</summary>
    Public Shared Function ObjectId(name As String) As Integer
        Dim n = name.Replace("[", "").Replace("]", "").Replace("""", "").Trim().ToLowerInvariant()
        If n.Contains(".") Then n = n.Substring(n.LastIndexOf("."c) + 1)
        Dim h As UInteger = 2166136261UI
        For Each ch In n
            h = CUInt((CULng(h Xor CUInt(AscW(ch))) * 16777619UL) And &HFFFFFFFFUL)
        Next
        Dim id = CInt(h And &H7FFFFFFFUI)
        Return If(id = 0, 1, id)
    End Function

    '======================================================================== databases

    Private Function DbPath(name As String) As String
        If Not Regex.IsMatch(name, "^[A-Za-z0-9_$#@\-]+$") Then Throw New SqlError(911, String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", name))
        Return Path.Combine(vDataDir, name.ToLowerInvariant() & ".sqlite")
    End Function

    Private Shared Function OpenConnection(file As String) As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & file & ";Version=3;")
        c.Open()
        Exec(c, "PRAGMA busy_timeout = 20000")
        Return c
    End Function

    ''' <summary>Switches this session to a database, creating its file when it does not exist yet.</summary>
    Public Sub Open(name As String)
        ' A missing file is created when it is opened, so USE on a database that does not exist
        ' makes an empty one, where SQL Server fails with error 911.
        Dim c = OpenConnection(DbPath(name))
        Dim catalogName = name.Replace("'", "''")
        For Each v In CatalogViews
            Exec(c, v.Replace("@db", catalogName))
        Next
        Close()
        vConn = c
        CurrentDb = name
    End Sub

    Public Sub Close()
        If vConn Is Nothing Then Return
        If InTransaction Then RollbackTran(Nothing)
        vConn.Dispose()
        vConn = Nothing
    End Sub

    ' SQL Server catalog views rebuilt from sqlite_master and pragma_table_info, one set per connection.
    Private Shared ReadOnly CatalogViews As String() = {
        "CREATE TEMP VIEW sys_objects AS SELECT object_id(name) AS object_id, name COLLATE NOCASE AS name, 1 AS schema_id, " &
            "CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS type, CASE type WHEN 'table' THEN 'USER_TABLE' ELSE 'VIEW' END AS type_desc " &
            "FROM main.sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%'",
        "CREATE TEMP VIEW sys_tables AS SELECT * FROM sys_objects WHERE type = 'U'",
        "CREATE TEMP VIEW sys_views AS SELECT * FROM sys_objects WHERE type = 'V'",
        "CREATE TEMP VIEW sysobjects AS SELECT object_id AS id, name, type AS xtype, type FROM sys_objects",
        "CREATE TEMP VIEW sys_columns AS SELECT object_id(m.name) AS object_id, p.name COLLATE NOCASE AS name, p.cid + 1 AS column_id, " &
            "1 - p.""notnull"" AS is_nullable, m.name AS table_name, p.type AS type_name, p.dflt_value AS default_value " &
            "FROM main.sqlite_master m JOIN pragma_table_info(m.name, 'main') p WHERE m.type IN ('table', 'view') AND m.name NOT LIKE 'sqlite%'",
        "CREATE TEMP VIEW syscolumns AS SELECT object_id AS id, name, column_id AS colid FROM sys_columns",
        "CREATE TEMP VIEW sys_key_constraints AS SELECT object_id('PK_' || name) AS object_id, 'PK_' || name AS name, object_id(name) AS parent_object_id, " &
            "'PK' AS type, 'PRIMARY_KEY_CONSTRAINT' AS type_desc, 1 AS unique_index_id FROM main.sqlite_master m " &
            "WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND EXISTS (SELECT 1 FROM pragma_table_info(m.name, 'main') WHERE pk > 0)",
        "CREATE TEMP VIEW sys_index_columns AS SELECT object_id(m.name) AS object_id, 1 AS index_id, p.pk AS index_column_id, " &
            "p.cid + 1 AS column_id, p.pk AS key_ordinal FROM main.sqlite_master m JOIN pragma_table_info(m.name, 'main') p " &
            "WHERE m.type = 'table' AND m.name NOT LIKE 'sqlite%' AND p.pk > 0",
        "CREATE TEMP VIEW information_schema_columns AS SELECT '@db' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, table_name COLLATE NOCASE AS TABLE_NAME, " &
            "name AS COLUMN_NAME, column_id AS ORDINAL_POSITION, default_value AS COLUMN_DEFAULT, " &
            "CASE is_nullable WHEN 1 THEN 'YES' ELSE 'NO' END AS IS_NULLABLE, " &
            "lower(trim(replace(replace(CASE WHEN instr(type_name, '(') > 0 THEN substr(type_name, 1, instr(type_name, '(') - 1) ELSE type_name END, '[', ''), ']', ''))) AS DATA_TYPE " &
            "FROM sys_columns",
        "CREATE TEMP VIEW information_schema_tables AS SELECT '@db' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, " &
            "CASE type WHEN 'U' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE FROM sys_objects"}

    '======================================================================== transactions

    Public Sub BeginTran()
        ' SQL Server allows nested BEGIN TRANSACTION and only raises @@TRANCOUNT; here a second
        ' BEGIN is an error.
        If InTransaction Then Throw New SqlError(50000, "A transaction is already open on this connection.")
        Exec(vConn, "BEGIN IMMEDIATE")
        InTransaction = True
    End Sub

    Public Sub CommitTran()
        If Not InTransaction Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        InTransaction = False
        Exec(vConn, "COMMIT")
    End Sub

    ''' <summary>Rolls back the transaction, or to a savepoint when a name is given. SQLite may already have ended it.</summary>
    Public Sub RollbackTran(savepoint As String)
        If Not String.IsNullOrEmpty(savepoint) Then
            Exec(vConn, "ROLLBACK TO """ & savepoint.Replace("""", """""") & """")
            Return
        End If
        InTransaction = False
        Try
            Exec(vConn, "ROLLBACK")
        Catch ex As SqliteException
        End Try
    End Sub

    Public Sub SaveTran(name As String)
        Exec(vConn, "SAVEPOINT """ & name.Replace("""", """""") & """")
    End Sub

    '======================================================================== batches

    ''' <summary>Runs every statement of a batch; the first error ends the batch and is the last result.</summary>
    Public Function RunBatch(sql As String, params As Dictionary(Of String, Object)) As List(Of StmtResult)
        Dim results As New List(Of StmtResult)
        ' In SQL Server many statement errors, such as a duplicate key, end only that statement
        ' and the batch goes on; here any error ends the batch.
        For Each stmt In SplitBatch(sql)
            Try
                Dispatch(Rewrite(stmt), params, results)
            Catch ex As Exception
                results.Add(ErrorResult(ex))
                Exit For
            End Try
        Next
        Return results
    End Function

    Private Shared Function ErrorResult(ex As Exception) As StmtResult
        ' SQLite errors not matched below keep 50000, the number SQL Server gives to RAISERROR
        ' messages, not one of its engine error numbers.
        Dim number = 50000
        Dim msg = ex.Message
        If TypeOf ex Is SqlError Then
            number = DirectCast(ex, SqlError).Number
        ElseIf TypeOf ex Is SqliteException Then
            ' Mono.Data.Sqlite puts the SQLite result name on the first line and the message after it.
            Dim lines = msg.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            msg = lines(lines.Length - 1).Trim()
            Dim m As Match = Regex.Match(msg, "UNIQUE constraint failed: (\w+)\.")
            Dim m2 As Match = Regex.Match(msg, "^(?:table|view|index|trigger) ""?(\w+)""? already exists")
            If m.Success Then
                ' The Japanese wording that SQL Server uses, which MP5SV's error rules look for.
                number = 2627
                msg = String.Format("制約 'PK_{0}' の PRIMARY KEY 違反です。オブジェクト 'dbo.{0}' には重複するキーを挿入できません。 (SQLite: {1})", m.Groups(1).Value, msg)
            ElseIf m2.Success Then
                number = 2714
                msg = String.Format("データベースに '{0}' という名前のオブジェクトが既に存在します。 (SQLite: {1})", m2.Groups(1).Value, msg)
            ElseIf msg.StartsWith("no such table") Then
                number = 208
            ElseIf msg.StartsWith("no such column") Then
                number = 207
            ElseIf msg.Contains("syntax error") Then
                number = 102
            End If
        End If
        Return New StmtResult With {.ErrorNumber = number, .ErrorMessage = msg}
    End Function

    Private Sub Dispatch(s As String, params As Dictionary(Of String, Object), results As List(Of StmtResult))
        Dim m As Match = Regex.Match(s, "^\s*USE\s+\[?([^\]\s]+)\]?\s*$", RX)
        If m.Success Then
            If InTransaction Then Throw New SqlError(50000, "USE is not allowed inside a transaction here.")
            Dim old = CurrentDb
            Open(m.Groups(1).Value)
            results.Add(New StmtResult With {.NewDb = CurrentDb, .OldDb = old})
            Return
        End If
        m = Regex.Match(s, "^\s*CREATE\s+DATABASE\s+\[?([^\]\s]+)\]?", RX)
        If m.Success Then
            Dim file = DbPath(m.Groups(1).Value)
            If IO.File.Exists(file) Then Throw New SqlError(1801, String.Format("Database '{0}' already exists. Choose a different database name.", m.Groups(1).Value))
            IO.File.WriteAllBytes(file, New Byte() {})
            results.Add(New StmtResult)
            Return
        End If
        m = Regex.Match(s, "^\s*BACKUP\s+DATABASE\s+\[?([^\]\s]+)\]?\s+TO\s+DISK\s*=\s*'((?:[^']|'')*)'", RX)
        If m.Success Then
            ' The backup written is a SQLite file that replaces any file at the target. SQL Server
            ' appends to existing backup media unless INIT is given, and WITH options after the
            ' path are not read here.
            Backup(m.Groups(1).Value, m.Groups(2).Value.Replace("''", "'").Replace("\"c, "/"c))
            results.Add(New StmtResult)
            Return
        End If
        m = Regex.Match(s, "^\s*RESTORE\s+DATABASE\s+\[?([^\]\s]+)\]?\s+FROM\s+DISK\s*=\s*'((?:[^']|'')*)'", RX)
        If m.Success Then
            Restore(m.Groups(1).Value, m.Groups(2).Value.Replace("''", "'").Replace("\"c, "/"c))
            results.Add(New StmtResult)
            Return
        End If
        ' Session options and constraint changes that SQLite cannot make are accepted and do nothing.
        If Regex.IsMatch(s, "^\s*(SET|PRINT)\b", RX) OrElse
           Regex.IsMatch(s, "^\s*ALTER\s+TABLE\s+.*\b((ADD|DROP)\s+CONSTRAINT|CHECK\s+CONSTRAINT|ALTER\s+COLUMN)\b", RX) Then
            ' PRINT sends nothing to the client here, while SQL Server returns its text as an
            ' informational message.
            results.Add(New StmtResult)
            Return
        End If
        m = Regex.Match(s, "^\s*IF\s+(NOT\s+)?EXISTS\s*\(", RX)
        If m.Success Then
            Dim open = m.Index + m.Length - 1
            Dim close = MatchingParen(s, open)
            If close < 0 Then Throw New SqlError(102, "Incorrect syntax near 'IF'.")
            Dim found = Query(vConn, "SELECT EXISTS (" & s.Substring(open + 1, close - open - 1) & ")", params)(0)(0)
            Dim rest = s.Substring(close + 1).Trim()
            ' Only the text after the condition runs, as one statement or the inside of BEGIN …
            ' END. An ELSE branch, which SQL Server takes when the test fails, is not looked for.
            Dim bm As Match = Regex.Match(rest, "^BEGIN\b(.*)\bEND$", RX)
            If bm.Success Then rest = bm.Groups(1).Value.Trim()
            If (CLng(found) <> 0) <> m.Groups(1).Success AndAlso rest <> "" Then
                Dispatch(rest, params, results)
            Else
                results.Add(New StmtResult)
            End If
            Return
        End If
        If Regex.IsMatch(s, "^\s*CREATE\s+TABLE\b", RX) Then s = RewriteCreateTable(s)
        s = Regex.Replace(s, "^(\s*ALTER\s+TABLE\s+\S+\s+ADD\s+(?:COLUMN\s+)?(?:\[[^\]]+\]|""[^""]+""|\w+)\s+)\[(\w+)\]", "$1$2", RX)
        Execute(s, params, results)
    End Sub

    Private Sub Execute(s As String, params As Dictionary(Of String, Object), results As List(Of StmtResult))
        Using cmd = vConn.CreateCommand()
            cmd.CommandText = s
            BindParameters(cmd, s, params)
            Using r = cmd.ExecuteReader()
                If r.FieldCount > 0 Then
                    results.Add(ReadResultSet(r))
                    Return
                End If
                r.Close()
                Dim res As New StmtResult
                Dim kw = Regex.Match(s, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
                res.CurCmd = If(kw = "INSERT", &HC3, If(kw = "DELETE", &HC4, If(kw = "UPDATE", &HC5, 0)))
                If res.CurCmd <> 0 Then
                    res.HasCount = True
                    res.Count = r.RecordsAffected
                End If
                results.Add(res)
            End Using
        End Using
    End Sub

    ''' <summary>Binds the @names that the statement uses, matched case-insensitively like SQL Server does.</summary>
    Private Shared Sub BindParameters(cmd As SqliteCommand, s As String, params As Dictionary(Of String, Object))
        Dim seen As New HashSet(Of String)
        For Each m As Match In Regex.Matches(StripLiterals(s), "(?<![@\w])@\w+")
            If Not seen.Add(m.Value) Then Continue For
            Dim v As Object = Nothing
            If params Is Nothing OrElse Not params.TryGetValue(m.Value.ToLowerInvariant(), v) Then
                Throw New SqlError(137, String.Format("Must declare the scalar variable ""{0}"".", m.Value))
            End If
            cmd.Parameters.Add(New SqliteParameter(m.Value, If(v, DBNull.Value)))
        Next
    End Sub

    Private Shared Sub Exec(c As SqliteConnection, sql As String)
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Query(c As SqliteConnection, sql As String, Optional params As Dictionary(Of String, Object) = Nothing) As List(Of Object())
        Dim rows As New List(Of Object())
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            BindParameters(cmd, sql, params)
            Using r = cmd.ExecuteReader()
                Dim kinds(r.FieldCount - 1) As Integer
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    For i = 0 To r.FieldCount - 1
                        row(i) = ReadRaw(r, i, kinds(i))
                    Next
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

    '======================================================================== backup and restore

    ''' <summary>BACKUP DATABASE: a consistent copy of the database file (VACUUM INTO), replacing the target.</summary>
    Private Sub Backup(name As String, target As String)
        Dim file = DbPath(name)
        If Not IO.File.Exists(file) Then Throw New SqlError(911, String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", name))
        Try
            If IO.File.Exists(target) Then IO.File.Delete(target)
            Using c = OpenConnection(file)
                Exec(c, "VACUUM INTO '" & target.Replace("'", "''") & "'")
            End Using
        Catch ex As Exception When Not TypeOf ex Is SqlError
            Throw New SqlError(3201, String.Format("Cannot open backup device '{0}'. {1}", target, ex.Message.Replace(vbLf, " ")))
        End Try
    End Sub

    ''' <summary>RESTORE DATABASE: the database's content is replaced by the backup file's, in one transaction,
    ''' so that other sessions' connections to it stay valid.</summary>
    Private Sub Restore(name As String, source As String)
        If Not IO.File.Exists(source) Then Throw New SqlError(3201, String.Format("Cannot open backup device '{0}'. Operating system error 2(The system cannot find the file specified.).", source))
        ' SQL Server needs exclusive access to the database for RESTORE; here only this session's
        ' own open transaction blocks it, and other sessions stay connected. WITH options such as
        ' REPLACE or MOVE are not read.
        If InTransaction AndAlso String.Equals(name, CurrentDb, StringComparison.OrdinalIgnoreCase) Then
            Throw New SqlError(3101, "Exclusive access could not be obtained because the database is in use.")
        End If
        Using c = OpenConnection(DbPath(name))
            Exec(c, "ATTACH DATABASE '" & source.Replace("'", "''") & "' AS bak")
            Exec(c, "BEGIN IMMEDIATE")
            Try
                For Each row In Query(c, "SELECT type, name FROM main.sqlite_master WHERE type IN ('view', 'trigger', 'table') AND name NOT LIKE 'sqlite%' ORDER BY type = 'table'")
                    Exec(c, String.Format("DROP {0} IF EXISTS main.""{1}""", row(0), row(1).ToString().Replace("""", """""")))
                Next
                For Each row In Query(c, "SELECT name, sql FROM bak.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%'")
                    Dim q = """" & row(0).ToString().Replace("""", """""") & """"
                    Exec(c, row(1).ToString())
                    Exec(c, "INSERT INTO main." & q & " SELECT * FROM bak." & q)
                Next
                If Query(c, "SELECT 1 FROM bak.sqlite_master WHERE name = 'sqlite_sequence'").Count > 0 Then
                    Exec(c, "DELETE FROM main.sqlite_sequence")
                    Exec(c, "INSERT INTO main.sqlite_sequence SELECT * FROM bak.sqlite_sequence")
                End If
                For Each row In Query(c, "SELECT sql FROM bak.sqlite_master WHERE type IN ('index', 'view', 'trigger') AND sql IS NOT NULL")
                    Exec(c, row(0).ToString())
                Next
                Exec(c, "COMMIT")
            Catch
                Exec(c, "ROLLBACK")
                Throw
            Finally
                Exec(c, "DETACH DATABASE bak")
            End Try
        End Using
    End Sub

    '======================================================================== splitting and rewriting

    Private Shared Function IsIdentChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c
    End Function

    ''' <summary>Index just after a quoted part starting at i ('..', "..", [..]); a doubled closing character is an escape.</summary>
    Private Shared Function EndQuoted(s As String, i As Integer) As Integer
        Dim closeCh = If(s(i) = "["c, "]"c, s(i))
        Dim j = i + 1
        While j < s.Length
            If s(j) = closeCh Then
                If j + 1 < s.Length AndAlso s(j + 1) = closeCh Then
                    j += 2
                    Continue While
                End If
                Return j + 1
            End If
            j += 1
        End While
        Return s.Length
    End Function

    ''' <summary>Splits a batch into statements on ';' outside quotes and on GO lines; comments are dropped
    ''' and the N of N'..' literals is removed.</summary>
    Public Shared Function SplitBatch(sql As String) As List(Of String)
        Dim list As New List(Of String)
        Dim sb As New StringBuilder
        Dim i = 0
        Dim lineStart = True
        While i < sql.Length
            Dim c = sql(i)
            If lineStart Then
                lineStart = False
                Dim eol = sql.IndexOf(ControlChars.Lf, i)
                If eol < 0 Then eol = sql.Length
                ' A count after GO, which repeats the batch in SQL Server's client tools, is
                ' accepted and ignored.
                If Regex.IsMatch(sql.Substring(i, eol - i), "^\s*GO(\s+\d+)?\s*$", RegexOptions.IgnoreCase) Then
                    AddStatement(list, sb)
                    i = eol + 1
                    lineStart = True
                    Continue While
                End If
            End If
            If c = "'"c OrElse c = """"c OrElse c = "["c Then
                If c = "'"c AndAlso sb.Length > 0 AndAlso Char.ToUpperInvariant(sb(sb.Length - 1)) = "N"c AndAlso
                   (sb.Length = 1 OrElse Not IsIdentChar(sb(sb.Length - 2))) Then sb.Length -= 1
                Dim j = EndQuoted(sql, i)
                sb.Append(sql, i, j - i)
                i = j
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                Dim eol = sql.IndexOf(ControlChars.Lf, i)
                i = If(eol < 0, sql.Length, eol)
            ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, sql.Length, e + 2)
                sb.Append(" "c)
            ElseIf c = ";"c Then
                ' SQL Server treats a batch as one unit and does not cut it at ';'. Here every ';'
                ' outside quotes ends a statement, including one inside BEGIN … END or a procedure
                ' body.
                AddStatement(list, sb)
                i += 1
            Else
                sb.Append(c)
                If c = ControlChars.Lf Then lineStart = True
                i += 1
            End If
        End While
        AddStatement(list, sb)
        Return list
    End Function

    Private Shared Sub AddStatement(list As List(Of String), sb As StringBuilder)
        Dim t = sb.ToString().Trim()
        If t <> "" Then list.Add(t)
        sb.Clear()
    End Sub

    ''' <summary>The statement with its '..' literals emptied, for looking at code only.</summary>
    Private Shared Function StripLiterals(s As String) As String
        Dim sb As New StringBuilder
        Dim i = 0
        While i < s.Length
            If s(i) = "'"c Then
                i = EndQuoted(s, i)
                sb.Append("''")
            Else
                sb.Append(s(i))
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' LEN becomes SQLite's length, which counts trailing spaces that SQL Server's LEN leaves out.
    ''' GETDATE and CURRENT_TIMESTAMP become local-time text, not a datetime value.
    ''' </summary>
    Private Shared ReadOnly CodeRewrites As String(,) = {
        {"(\[dbo\]|\bdbo)\s*\.\s*", ""},
        {"\bsys\s*\.\s*(tables|columns|views|objects|key_constraints|index_columns)\b", "sys_$1"},
        {"\binformation_schema\s*\.\s*(columns|tables)\b", "information_schema_$1"},
        {"\bgetdate\s*\(\s*\)|\bcurrent_timestamp\b", NOW_SQL},
        {"\bisnull\s*\(", "ifnull("},
        {"\blen\s*\(", "length("},
        {"\(\s*max\s*\)", "(-1)"},
        {"\bCOLLATE\s+(?!nocase\b|binary\b|rtrim\b)\w+", ""},
        {"\b(NON)?CLUSTERED\b", ""},
        {"\b(TEXTIMAGE_)?ON\s+\[PRIMARY\]", ""},
        {"\bWITH\s*\(\s*(PAD_INDEX|STATISTICS_NORECOMPUTE|IGNORE_DUP_KEY|ALLOW_ROW_LOCKS|ALLOW_PAGE_LOCKS|FILLFACTOR|DATA_COMPRESSION|OPTIMIZE_FOR_SEQUENTIAL_KEY)\b[^)]*\)", ""}}

    ''' <summary>Rewrites the T-SQL that SQLite lacks; string literals are left alone.</summary>
    Public Shared Function Rewrite(stmt As String) As String
        Dim sb As New StringBuilder
        Dim code As New StringBuilder
        Dim i = 0
        While i <= stmt.Length
            If i = stmt.Length OrElse stmt(i) = "'"c Then
                Dim part = code.ToString()
                For k = 0 To CodeRewrites.GetLength(0) - 1
                    part = Regex.Replace(part, CodeRewrites(k, 0), CodeRewrites(k, 1), RegexOptions.IgnoreCase)
                Next
                part = Regex.Replace(part, "\b0x([0-9a-f]*)", Function(m) "X'" & If(m.Groups(1).Length Mod 2 = 1, "0", "") & m.Groups(1).Value & "'", RegexOptions.IgnoreCase)
                sb.Append(part)
                code.Clear()
                If i = stmt.Length Then Exit While
                Dim j = EndQuoted(stmt, i)
                sb.Append(stmt, i, j - i)
                i = j
            ElseIf stmt(i) = "["c OrElse stmt(i) = """"c Then
                Dim j = EndQuoted(stmt, i)
                code.Append(stmt, i, j - i)
                i = j
            Else
                code.Append(stmt(i))
                i += 1
            End If
        End While
        Dim s = sb.ToString()
        ' SELECT [DISTINCT] TOP n ... becomes ... LIMIT n.
        Dim top As Match = Regex.Match(s, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s*", RX)
        If top.Success Then s = top.Groups(1).Value & s.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
        s = Regex.Replace(s, "^\s*INSERT\s+(?!INTO\b)", "INSERT INTO ", RX)
        s = Regex.Replace(s, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", RX)
        s = Regex.Replace(s, "\bCAST\s*\(\s*('(?:[^']|'')*')\s+AS\s+(?:date|datetime|datetime2|smalldatetime)\s*(?:\(\s*\d+\s*\))?\s*\)", "$1", RX)
        Return s
    End Function

    Private Shared Function MatchingParen(s As String, open As Integer) As Integer
        Dim depth = 0
        Dim i = open
        While i < s.Length
            Dim c = s(i)
            If c = "'"c OrElse c = """"c OrElse c = "["c Then
                i = EndQuoted(s, i)
                Continue While
            End If
            If c = "("c Then depth += 1
            If c = ")"c Then
                depth -= 1
                If depth = 0 Then Return i
            End If
            i += 1
        End While
        Return -1
    End Function

    Private Shared Function SplitTopLevel(body As String) As List(Of String)
        Dim items As New List(Of String)
        Dim depth = 0, start = 0, i = 0
        While i < body.Length
            Dim c = body(i)
            If c = "'"c OrElse c = """"c OrElse c = "["c Then
                i = EndQuoted(body, i)
                Continue While
            End If
            If c = "("c Then depth += 1
            If c = ")"c Then depth -= 1
            If c = ","c AndAlso depth = 0 Then
                items.Add(body.Substring(start, i - start))
                start = i + 1
            End If
            i += 1
        End While
        items.Add(body.Substring(start))
        Return items
    End Function

    Private Shared Function KeyName(s As String) As String
        Return Regex.Replace(s, "[\[\]""\s]|\b(ASC|DESC)\b", "", RegexOptions.IgnoreCase).ToLowerInvariant()
    End Function

    ''' <summary>CREATE TABLE: [type] brackets are dropped, an IDENTITY column becomes INTEGER PRIMARY KEY
    ''' AUTOINCREMENT (when it is, or can be, the key). ON [PRIMARY] tails went in Rewrite.</summary>
    Private Shared Function RewriteCreateTable(s As String) As String
        Dim open = s.IndexOf("("c)
        If open < 0 Then Return s
        Dim close = MatchingParen(s, open)
        If close < 0 Then Return s
        Dim items = SplitTopLevel(s.Substring(open + 1, close - open - 1))
        Dim identityIdx = -1, pkIdx = -1
        Dim identityCol As String = Nothing, pkCols As String = Nothing
        For i = 0 To items.Count - 1
            Dim t = items(i).Trim()
            If Regex.IsMatch(t, "^(CONSTRAINT\s+\S+\s+)?(PRIMARY\s+KEY|UNIQUE|FOREIGN\s+KEY|CHECK)\b", RX) Then
                Dim pm As Match = Regex.Match(t, "^(CONSTRAINT\s+\S+\s+)?PRIMARY\s+KEY\s*\(([^)]*)\)", RX)
                If pm.Success Then
                    pkIdx = i
                    pkCols = KeyName(pm.Groups(2).Value)
                End If
            Else
                t = Regex.Replace(t, "^((?:\[[^\]]+\]|""[^""]+""|\w+)\s+)\[(\w+)\]", "$1$2")
                Dim im As Match = Regex.Match(t, "\s+IDENTITY\b(\s*\(\s*-?\d+\s*,\s*-?\d+\s*\))?", RX)
                If im.Success Then
                    identityIdx = i
                    identityCol = Regex.Match(t, "^(\[[^\]]+\]|""[^""]+""|\w+)").Value
                    ' The IDENTITY seed and increment are dropped. An AUTOINCREMENT key in SQLite
                    ' starts after the largest key used so far and steps by 1 whatever the
                    ' declaration said.
                    t = t.Remove(im.Index, im.Length)
                End If
                t = Regex.Replace(t, "\bROWGUIDCOL\b|\bNOT\s+FOR\s+REPLICATION\b", "", RX)
            End If
            items(i) = t
        Next
        If identityIdx >= 0 Then
            Dim inlinePk = Regex.IsMatch(items(identityIdx), "\bPRIMARY\s+KEY\b", RX)
            ' When another column is the primary key, the IDENTITY clause is still removed but
            ' nothing replaces it, so that column gets no generated values, unlike in SQL Server.
            If inlinePk OrElse pkIdx < 0 OrElse pkCols = KeyName(identityCol) Then
                items(identityIdx) = identityCol & " INTEGER PRIMARY KEY AUTOINCREMENT"
                If pkIdx >= 0 AndAlso Not inlinePk Then items.RemoveAt(pkIdx)
            End If
        End If
        Return s.Substring(0, open + 1) & String.Join(", ", items) & s.Substring(close)
    End Function

    '======================================================================== result sets

    ''' <summary>One value as SQLite stores it: Long, Double, Byte(), String or Nothing. kind remembers
    ''' which getter worked last for the column, so that mismatches (and their exceptions) stay rare.</summary>
    Private Shared Function ReadRaw(r As SqliteDataReader, i As Integer, ByRef kind As Integer) As Object
        If r.IsDBNull(i) Then Return Nothing
        For attempt = 0 To 3
            Dim k = (kind + attempt) Mod 4
            Try
                Dim v As Object
                Select Case k
                    Case 0 : v = r.GetInt64(i)
                    Case 1 : v = r.GetDouble(i)
                    Case 2
                        Dim len = r.GetBytes(i, 0, Nothing, 0, 0)
                        Dim buf(CInt(len) - 1) As Byte
                        If len > 0 Then r.GetBytes(i, 0, buf, 0, CInt(len))
                        v = buf
                    Case Else : v = r.GetString(i)
                End Select
                kind = k
                Return v
            Catch ex As InvalidCastException
            End Try
        Next
        Return r.GetValue(i)
    End Function

    Private Shared Function ReadResultSet(r As SqliteDataReader) As StmtResult
        Dim n = r.FieldCount
        Dim decls(n - 1) As String
        Dim cols As New List(Of ColInfo)
        For i = 0 To n - 1
            decls(i) = If(r.GetDataTypeName(i), "")
            cols.Add(New ColInfo With {.Name = r.GetName(i)})
        Next
        Dim rows As New List(Of Object())
        Dim kinds(n - 1) As Integer
        While r.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                row(i) = ReadRaw(r, i, kinds(i))
            Next
            rows.Add(row)
        End While
        For i = 0 To n - 1
            ChooseKind(decls(i), rows, i, cols(i))
        Next
        Return New StmtResult With {.Columns = cols, .Rows = rows, .Count = rows.Count, .HasCount = True, .CurCmd = &HC1}
    End Function

    ''' <summary>Picks the column's SQL Server type from its declared type, then from its values; the values
    ''' are converted in place. NVARCHAR takes anything.</summary>
    Private Shared Sub ChooseKind(decl As String, rows As List(Of Object()), col As Integer, info As ColInfo)
        Dim d = decl.Replace("[", "").Replace("]", "").Trim().ToUpperInvariant()
        Dim baseType = Regex.Match(d, "^[A-Z0-9_ ]*").Value.Trim()
        Dim args As Match = Regex.Match(d, "\(\s*(-?\d+)\s*(?:,\s*(\d+)\s*)?\)")
        Dim candidates As New List(Of ColKind)
        Select Case baseType
            Case "BIT" : candidates.Add(ColKind.Bit)
            Case "TINYINT" : candidates.AddRange({ColKind.TinyInt, ColKind.SmallInt, ColKind.Int, ColKind.BigInt})
            Case "SMALLINT" : candidates.AddRange({ColKind.SmallInt, ColKind.Int, ColKind.BigInt})
            Case "INT", "INTEGER" : candidates.AddRange({ColKind.Int, ColKind.BigInt})
            Case "BIGINT" : candidates.Add(ColKind.BigInt)
            Case "REAL", "FLOAT", "DOUBLE", "DOUBLE PRECISION" : candidates.Add(ColKind.Float)
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY"
                candidates.AddRange({ColKind.Decimal, ColKind.Float})
                info.Precision = If(baseType = "MONEY", 19, If(baseType = "SMALLMONEY", 10, 18))
                info.Scale = If(baseType.EndsWith("MONEY"), 4, 0)
                If args.Success Then
                    info.Precision = CByte(Math.Max(1, Math.Min(38, CInt(args.Groups(1).Value))))
                    If args.Groups(2).Success Then info.Scale = CByte(Math.Min(Math.Min(28, CInt(args.Groups(2).Value)), info.Precision))
                End If
            ' DATE, DATETIME2, SMALLDATETIME and DATETIMEOFFSET are all reported as DATETIME. SQL
            ' Server reports each as its own type.
            Case "DATETIME", "DATETIME2", "SMALLDATETIME", "DATE", "DATETIMEOFFSET" : candidates.Add(ColKind.DateTime)
            Case "UNIQUEIDENTIFIER" : candidates.Add(ColKind.Guid)
            Case Else
                If d.Contains("CHAR") OrElse d.Contains("TEXT") OrElse d.Contains("CLOB") OrElse d.Contains("XML") Then candidates.Add(ColKind.NVarChar)
                If d.Contains("BINARY") OrElse d.Contains("IMAGE") OrElse d.Contains("BLOB") Then candidates.Add(ColKind.VarBinary)
        End Select
        ' The reported type follows the values actually read. A column declared INT that holds
        ' text is sent as NVARCHAR, and one with a value beyond the Int range is sent as BIGINT,
        ' where SQL Server keeps the declared type.
        candidates.AddRange({ColKind.Int, ColKind.BigInt, ColKind.Float, ColKind.VarBinary})
        If d = "" Then candidates.Add(ColKind.DateTime)
        candidates.Add(ColKind.NVarChar)
        info.IsMax = args.Success AndAlso args.Groups(1).Value = "-1" OrElse d.Contains("TEXT") OrElse d.Contains("IMAGE")
        For Each k In candidates
            Dim converted(rows.Count - 1) As Object
            Dim ok = True
            For r = 0 To rows.Count - 1
                If Not TryConvert(k, rows(r)(col), d = "", info, converted(r)) Then
                    ok = False
                    Exit For
                End If
            Next
            If Not ok Then Continue For
            info.Kind = k
            For r = 0 To rows.Count - 1
                rows(r)(col) = converted(r)
                If k = ColKind.NVarChar AndAlso converted(r) IsNot Nothing AndAlso DirectCast(converted(r), String).Length > 4000 Then info.IsMax = True
                If k = ColKind.VarBinary AndAlso converted(r) IsNot Nothing AndAlso DirectCast(converted(r), Byte()).Length > 8000 Then info.IsMax = True
            Next
            Return
        Next
    End Sub

    Private Shared ReadOnly DateFormats As String() = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF",
                                                      "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd"}

    Private Shared Function TryConvert(k As ColKind, raw As Object, undeclared As Boolean, info As ColInfo, ByRef value As Object) As Boolean
        value = Nothing
        If raw Is Nothing Then Return True
        Select Case k
            Case ColKind.Int, ColKind.BigInt, ColKind.SmallInt, ColKind.TinyInt
                If Not TypeOf raw Is Long Then Return False
                Dim l = CLng(raw)
                Select Case k
                    Case ColKind.Int : If l < Integer.MinValue OrElse l > Integer.MaxValue Then Return False Else value = CInt(l)
                    Case ColKind.SmallInt : If l < Short.MinValue OrElse l > Short.MaxValue Then Return False Else value = CShort(l)
                    Case ColKind.TinyInt : If l < 0 OrElse l > 255 Then Return False Else value = CByte(l)
                    Case Else : value = l
                End Select
                Return True
            Case ColKind.Bit
                If TypeOf raw Is Long Then
                    value = CLng(raw) <> 0
                    Return True
                End If
                Dim b As Boolean
                If TypeOf raw Is String AndAlso Boolean.TryParse(DirectCast(raw, String).Trim(), b) Then value = b : Return True
                Return False
            Case ColKind.Float
                If TypeOf raw Is Long OrElse TypeOf raw Is Double Then value = Convert.ToDouble(raw) : Return True
                Return False
            Case ColKind.Decimal
                Dim dec As Decimal
                Try
                    If TypeOf raw Is Long OrElse TypeOf raw Is Double Then
                        dec = Convert.ToDecimal(raw)
                    ElseIf Not (TypeOf raw Is String AndAlso Decimal.TryParse(DirectCast(raw, String), NumberStyles.Float, CultureInfo.InvariantCulture, dec)) Then
                        Return False
                    End If
                    dec = Decimal.Round(dec, info.Scale)
                    Dim scaled = dec
                    For s = 1 To info.Scale
                        scaled *= 10D
                    Next
                    value = dec
                    Return True
                Catch ex As OverflowException
                    Return False
                End Try
            Case ColKind.DateTime
                Dim s = TryCast(raw, String)
                If s Is Nothing Then Return False
                s = s.Trim()
                Dim dt As DateTime
                If undeclared Then
                    If Not Regex.IsMatch(s, "^\d{4}-\d{2}-\d{2}[ T]\d{2}:\d{2}(:\d{2}(\.\d{1,7})?)?$") Then Return False
                End If
                If Not DateTime.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) AndAlso
                   Not DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return False
                ' Years before 1753 are outside SQL Server's datetime range, so such a value fails
                ' here and the column falls to a later candidate, often NVARCHAR, even when
                ' declared DATE or DATETIME2, which SQL Server accepts from year 1.
                If dt.Year < 1753 Then Return False
                value = dt
                Return True
            Case ColKind.Guid
                Dim g As Guid
                If TypeOf raw Is Byte() AndAlso DirectCast(raw, Byte()).Length = 16 Then value = New Guid(DirectCast(raw, Byte())) : Return True
                If TypeOf raw Is String AndAlso Guid.TryParse(DirectCast(raw, String), g) Then value = g : Return True
                Return False
            Case ColKind.VarBinary
                If Not TypeOf raw Is Byte() Then Return False
                value = raw
                Return True
            Case Else
                If TypeOf raw Is Double Then
                    value = DirectCast(raw, Double).ToString("R", CultureInfo.InvariantCulture)
                ElseIf TypeOf raw Is Byte() Then
                    value = "0x" & BitConverter.ToString(DirectCast(raw, Byte())).Replace("-", "")
                Else
                    value = Convert.ToString(raw, CultureInfo.InvariantCulture)
                End If
                Return True
        End Select
    End Function
End Class
