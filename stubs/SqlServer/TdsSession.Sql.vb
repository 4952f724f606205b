' Stand-in for Microsoft SQL Server: the SQL of a session. Batches are split into statements;
' SET options, USE, transactions, PRINT, EXEC, logins, users, databases and procedures are
' handled here, and the rest goes to SQLite after translating SQL Server's dialect (TOP,
' @@IDENTITY, N'...', dbo., IDENTITY columns, GETDATE, ISNULL, LEN).
Imports System.Text.RegularExpressions

Partial Friend Class TdsSession

    Friend LoginName As String, LoginDatabase As String
    Friend Database As String = ""
    Friend Language As String = "us_english"
    Friend CurrentProcedure As String
    Private ReadOnly Connections As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
    Private TranCount As Integer, TxConnection As SqliteConnection, TxDescriptor As Long
    Private RowCountLimit As Integer, FmtOnly As Boolean, Browse As Boolean
    Private Shared NextDescriptor As Long = 1000

    Private Shared ReadOnly SetOptions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "FMTONLY", "NO_BROWSETABLE", "ROWCOUNT", "LANGUAGE", "NOCOUNT", "TRANSACTION", "IMPLICIT_TRANSACTIONS", "TEXTSIZE",
        "DATEFORMAT", "DATEFIRST", "QUOTED_IDENTIFIER", "ARITHABORT", "ARITHIGNORE", "CONCAT_NULL_YIELDS_NULL", "XACT_ABORT",
        "LOCK_TIMEOUT", "DEADLOCK_PRIORITY", "NUMERIC_ROUNDABORT", "CURSOR_CLOSE_ON_COMMIT", "IDENTITY_INSERT", "ANSI_NULLS",
        "ANSI_WARNINGS", "ANSI_PADDING", "ANSI_NULL_DFLT_ON", "ANSI_NULL_DFLT_OFF", "ANSI_DEFAULTS", "STATISTICS", "NOEXEC",
        "PARSEONLY", "FORCEPLAN", "CONTEXT_INFO", "SHOWPLAN_ALL", "SHOWPLAN_TEXT"}

    Private Shared ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "USE", "PRINT", "EXEC", "EXECUTE", "DECLARE", "COMMIT", "ROLLBACK",
        "BEGIN", "SAVE", "RETURN", "CREATE", "DROP", "ALTER", "TRUNCATE"}

#Region "Session state"

    Friend Function Connection() As SqliteConnection
        Dim cn As SqliteConnection = Nothing
        If Not Catalog.Exists(Database) Then
            ' The database was dropped by another session.
            If Connections.TryGetValue(Database, cn) Then cn.Dispose() : Connections.Remove(Database)
            Throw New SqlServerException(16, 911, String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", Database))
        End If
        If Not Connections.TryGetValue(Database, cn) Then
            cn = Catalog.Open(Database)
            Connections(Database) = cn
        End If
        Return cn
    End Function

    Friend Sub ChangeDatabase(name As String)
        If Not Catalog.Exists(name) Then
            Throw New SqlServerException(16, 911, String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", name))
        End If
        EnvChange(1, name, Database)
        Database = name
        InfoMessage(String.Format("Changed database context to '{0}'.", name), 5701)
    End Sub

    Friend Sub BeginTransaction()
        If TranCount = 0 Then
            TxConnection = Connection()
            Catalog.Execute(TxConnection, "BEGIN", Nothing)
            TxDescriptor = Threading.Interlocked.Increment(NextDescriptor)
            EnvChangeTransaction(8, TxDescriptor)
        End If
        TranCount += 1
    End Sub

    Friend Sub CommitTransaction()
        If TranCount = 0 Then
            Throw New SqlServerException(16, 3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        End If
        TranCount -= 1
        If TranCount = 0 Then
            Catalog.Execute(TxConnection, "COMMIT", Nothing)
            EnvChangeTransaction(9, TxDescriptor)
        End If
    End Sub

    Friend Sub RollbackTransaction(Optional report As Boolean = True)
        If TranCount = 0 Then
            If Not report Then Return
            Throw New SqlServerException(16, 3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        End If
        TranCount = 0
        Catalog.Execute(TxConnection, "ROLLBACK", Nothing)
        If report Then EnvChangeTransaction(10, TxDescriptor)
    End Sub

    ''' <summary>A pooled connection is handed out again: back to the state right after login.</summary>
    Private Sub ResetSession()
        RollbackTransaction(False)
        CloseAllCursors()
        If LoginDatabase IsNot Nothing Then Database = LoginDatabase
        RowCountLimit = 0 : FmtOnly = False : Browse = False : Language = "us_english"
    End Sub

    Private Sub CloseSession()
        Try
            RollbackTransaction(False)
        Catch ex As Exception
        End Try
        For Each cn In Connections.Values
            cn.Dispose()
        Next
        Connections.Clear()
    End Sub

#End Region

#Region "Batches and statements"

    ''' <summary>Runs the statements of a batch (or of a procedure's body), each ending in a DONE token.</summary>
    Friend Sub RunBatch(text As String, vars As Dictionary(Of String, Object), doneToken As Byte)
        Dim ran As Boolean = False
        For Each statement In SplitStatements(text)
            ran = True
            Try
                RunStatement(statement, vars, doneToken)
            Catch ex As ProcedureReturn
                Throw
            Catch ex As SqlServerException
                ErrorMessage(ex.Severity, ex.Message, ex.Number)
                Done(doneToken, DoneError, 0, -1)
            Catch ex As SqliteException
                Dim e As SqlServerException = MapError(ex)
                ErrorMessage(e.Severity, e.Message, e.Number)
                Done(doneToken, DoneError, 0, -1)
            End Try
        Next
        If Not ran Then Done(doneToken, 0, 0, -1)
    End Sub

    ''' <summary>Splits a batch at semicolons and where a new statement starts without one.</summary>
    Friend Shared Function SplitStatements(text As String) As List(Of String)
        Dim result As New List(Of String)
        Dim start As Integer = 0, depth As Integer = 0, i As Integer = 0
        Dim firstWord As String = Nothing, prevWord As String = "", wholeBatch As Boolean = False, sawSelect As Boolean = False
        While i < text.Length
            Dim c As Char = text(i)
            If c = "'"c OrElse c = "["c OrElse c = """"c Then
                Dim close As Char = If(c = "["c, "]"c, c)
                i += 1
                While i < text.Length
                    If text(i) = close Then
                        If i + 1 < text.Length AndAlso text(i + 1) = close Then i += 1 Else Exit While
                    End If
                    i += 1
                End While
            ElseIf c = "-"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "-"c Then
                While i < text.Length AndAlso text(i) <> ControlChars.Lf
                    i += 1
                End While
            ElseIf c = "/"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "*"c Then
                Dim e As Integer = text.IndexOf("*/", i + 2)
                i = If(e < 0, text.Length, e + 1)
            ElseIf c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            ElseIf c = ";"c AndAlso depth = 0 AndAlso Not wholeBatch Then
                AddStatement(result, text.Substring(start, i - start))
                start = i + 1 : firstWord = Nothing : prevWord = "" : sawSelect = False
            ElseIf Char.IsLetter(c) AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(text(i - 1)) OrElse "_@#.$".IndexOf(text(i - 1)) >= 0)) Then
                Dim e As Integer = i
                While e < text.Length AndAlso (Char.IsLetterOrDigit(text(e)) OrElse text(e) = "_"c)
                    e += 1
                End While
                Dim word As String = text.Substring(i, e - i).ToUpperInvariant()
                If depth = 0 AndAlso Not wholeBatch Then
                    If firstWord Is Nothing Then
                        firstWord = word
                    ElseIf firstWord = "CREATE" AndAlso prevWord = "CREATE" AndAlso
                           (word = "PROC" OrElse word = "PROCEDURE" OrElse word = "VIEW" OrElse word = "TRIGGER" OrElse word = "FUNCTION") Then
                        wholeBatch = True
                    ElseIf Starters.Contains(word) AndAlso StartsStatement(word, firstWord, prevWord, sawSelect, NextWord(text, e)) Then
                        AddStatement(result, text.Substring(start, i - start))
                        start = i : firstWord = word : sawSelect = False
                    End If
                    If word = "SELECT" OrElse word = "VALUES" Then sawSelect = True
                End If
                prevWord = word
                i = e - 1
            End If
            i += 1
        End While
        AddStatement(result, text.Substring(Math.Min(start, text.Length)))
        Return result
    End Function

    Private Shared Function StartsStatement(word As String, firstWord As String, prevWord As String, sawSelect As Boolean, nextWord As String) As Boolean
        Select Case word
            Case "SELECT"
                If prevWord = "UNION" OrElse prevWord = "ALL" OrElse prevWord = "EXCEPT" OrElse prevWord = "INTERSECT" Then Return False
                If firstWord = "INSERT" AndAlso Not sawSelect Then Return False
                Return firstWord <> "CREATE" AndAlso firstWord <> "DECLARE"
            Case "SET"
                Return SetOptions.Contains(nextWord) OrElse (firstWord <> "UPDATE" AndAlso firstWord <> "ALTER")
            Case "UPDATE", "DELETE"
                Return prevWord <> "ON" AndAlso firstWord <> "ALTER"
            Case "DROP", "CREATE"
                Return firstWord <> "ALTER"
            Case "BEGIN"
                Return nextWord = "TRAN" OrElse nextWord = "TRANSACTION"
            Case Else
                Return True
        End Select
    End Function

    Private Shared Function NextWord(text As String, position As Integer) As String
        Dim m As Match = Regex.Match(text.Substring(position), "^\s*([@\w]+)")
        Return If(m.Success, m.Groups(1).Value.ToUpperInvariant(), "")
    End Function

    Private Shared Sub AddStatement(list As List(Of String), statement As String)
        If Regex.Replace(statement, "(--[^\n]*|/\*.*?\*/|\s)", "", RegexOptions.Singleline) <> "" Then list.Add(statement.Trim())
    End Sub

    Private Sub RunStatement(statement As String, vars As Dictionary(Of String, Object), doneToken As Byte)
        Dim m As Match
        Dim words As String() = Regex.Split(statement.ToUpperInvariant(), "[^\w@#]+").Where(Function(x) x <> "").Take(3).ToArray()
        Dim w1 As String = If(words.Length > 0, words(0), ""), w2 As String = If(words.Length > 1, words(1), "")
        Select Case w1
            Case "SET"
                RunSet(statement, vars)
            Case "USE"
                ChangeDatabase(Unquote(statement.Substring(3).Trim().TrimEnd(";"c)))
            ' Any statement whose first word is BEGIN starts a transaction in this stub, including
            ' a BEGIN ... END block. SQL Server runs BEGIN ... END as a block of statements and
            ' opens a transaction only for BEGIN TRAN or BEGIN TRANSACTION.
            Case "BEGIN"
                BeginTransaction()
            Case "COMMIT"
                CommitTransaction()
            ' Everything after ROLLBACK is ignored here, so ROLLBACK TRANSACTION with a savepoint
            ' name undoes the whole transaction and sets the count to zero. SQL Server undoes only
            ' the work back to that savepoint and keeps the transaction and @@TRANCOUNT as they
            ' were.
            Case "ROLLBACK"
                RollbackTransaction()
            Case "PRINT"
                InfoMessage(Convert.ToString(Evaluate(statement.Substring(5), vars)), 0)
            Case "EXEC", "EXECUTE"
                ExecuteText(statement, vars)
                Return
            Case "DECLARE"
                For Each decl As Match In Regex.Matches(statement, "(@\w+)\s+[\w]+(?:\s*\([^)]*\))?(?:\s*=\s*([^,]+))?")
                    vars(decl.Groups(1).Value) = If(decl.Groups(2).Success, Evaluate(decl.Groups(2).Value, vars), DBNull.Value)
                Next
            Case "RETURN"
                Dim rest As String = statement.Substring(6).Trim()
                Throw New ProcedureReturn(If(rest = "", 0, CInt(Evaluate(rest, vars))))
            Case "CREATE", "DROP"
                If Not RunCatalogStatement(statement, w1, w2) Then
                    ExecuteSqlite(statement, vars, doneToken)
                    Return
                End If
            Case Else
                m = Regex.Match(statement, "^\s*SELECT\s+(@\w+\s*=.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If m.Success Then
                    AssignSelect(m.Groups(1).Value, vars)
                Else
                    ExecuteSqlite(statement, vars, doneToken)
                    Return
                End If
        End Select
        Done(doneToken, 0, 0, -1)
    End Sub

    Private Sub RunSet(statement As String, vars As Dictionary(Of String, Object))
        Dim m As Match = Regex.Match(statement, "^\s*SET\s+(@\w+)\s*=\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            vars(m.Groups(1).Value) = Evaluate(m.Groups(2).Value, vars)
            Return
        End If
        m = Regex.Match(statement, "^\s*SET\s+(\w+)\s*(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim value As String = m.Groups(2).Value
        Dim isOn As Boolean = value.Equals("ON", StringComparison.OrdinalIgnoreCase)
        ' Only FMTONLY, NO_BROWSETABLE, ROWCOUNT and LANGUAGE change anything here. Every other
        ' SET option, and any unknown option name, is accepted and ignored. So SET NOCOUNT ON
        ' still sends row counts in the DONE tokens, and SET IDENTITY_INSERT has no effect. SQL
        ' Server acts on each of these options and rejects an unknown one with a syntax error.
        Select Case m.Groups(1).Value.ToUpperInvariant()
            Case "FMTONLY" : FmtOnly = isOn
            Case "NO_BROWSETABLE" : Browse = isOn
            Case "ROWCOUNT" : RowCountLimit = CInt(Evaluate(value, vars))
            Case "LANGUAGE"
                Dim name As String = Unquote(value)
                ' Only English or us_english is accepted here; any other name gets error 2732. SQL
                ' Server accepts every language listed in its own language catalog.
                If Not (name.Equals("English", StringComparison.OrdinalIgnoreCase) OrElse name.Equals("us_english", StringComparison.OrdinalIgnoreCase)) Then
                    Throw New SqlServerException(16, 2732, String.Format("Error: {0} is not a valid language name.", name))
                End If
                Language = "us_english"
                EnvChange(2, Language, Language)
                InfoMessage("Changed language setting to us_english.", 5703)
        End Select
    End Sub

    Private Shared Function Unquote(name As String) As String
        name = name.Trim().TrimEnd(";"c).Trim()
        If name.StartsWith("N'", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(1)
        If name.Length >= 2 AndAlso "'[""".IndexOf(name(0)) >= 0 Then name = name.Substring(1, name.Length - 2)
        Return name
    End Function

    ''' <summary>SELECT @a = expr, @b = expr [FROM ...]: the last row's values go into the variables.</summary>
    Private Sub AssignSelect(text As String, vars As Dictionary(Of String, Object))
        Dim m As Match = Regex.Match(text, "^(.*?)(\s+FROM\s+.*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim names As New List(Of String), exprs As New List(Of String)
        For Each part In SplitTopLevel(m.Groups(1).Value)
            Dim eq As Integer = part.IndexOf("="c)
            names.Add(part.Substring(0, eq).Trim()) : exprs.Add(part.Substring(eq + 1))
        Next
        Dim rows = QueryRows("SELECT " & String.Join(", ", exprs) & m.Groups(2).Value, vars)
        If rows.Count > 0 Then
            For i As Integer = 0 To names.Count - 1
                vars(names(i)) = rows(rows.Count - 1)(i)
            Next
        End If
    End Sub

    Friend Shared Function SplitTopLevel(text As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth As Integer = 0, start As Integer = 0, quoted As Boolean = False
        For i As Integer = 0 To text.Length - 1
            Dim c As Char = text(i)
            If c = "'"c Then quoted = Not quoted
            If quoted Then Continue For
            If c = "("c Then depth += 1
            If c = ")"c Then depth -= 1
            If c = ","c AndAlso depth = 0 Then parts.Add(text.Substring(start, i - start)) : start = i + 1
        Next
        If text.Trim() <> "" Then parts.Add(text.Substring(start))
        Return parts
    End Function

    ''' <summary>The value of one expression, worked out by SQLite.</summary>
    Friend Function Evaluate(expression As String, vars As Dictionary(Of String, Object)) As Object
        Dim rows = QueryRows("SELECT " & expression.Trim().TrimEnd(";"c), vars)
        Return If(rows.Count > 0, rows(0)(0), DBNull.Value)
    End Function

    Friend Function QueryRows(sql As String, vars As Dictionary(Of String, Object)) As List(Of Object())
        Using cmd As SqliteCommand = CreateCommand(Translate(sql, Nothing), vars)
            Return ReadRows(cmd)
        End Using
    End Function

    Private Function CreateCommand(sql As String, vars As Dictionary(Of String, Object)) As SqliteCommand
        Dim cmd As SqliteCommand = Connection().CreateCommand()
        cmd.CommandText = sql
        For Each name As String In New MaskedText(sql).Matches("@\w+").Cast(Of Match)().Select(Function(x) x.Value).Distinct(StringComparer.OrdinalIgnoreCase)
            Dim value As Object = Nothing
            If vars Is Nothing OrElse Not vars.TryGetValue(name, value) Then
                cmd.Dispose()
                Throw New SqlServerException(15, 137, String.Format("Must declare the scalar variable ""{0}"".", name))
            End If
            cmd.Parameters.AddWithValue(name, If(TypeOf value Is Decimal, CDbl(value), value))
        Next
        Return cmd
    End Function

    ''' <summary>Runs one statement in SQLite and sends its result set or its row count.</summary>
    Private Sub ExecuteSqlite(statement As String, vars As Dictionary(Of String, Object), doneToken As Byte)
        Dim forBrowse As Boolean = False
        Dim top As Integer = 0
        Dim sql As String = Translate(statement, Sub(t) top = t)
        If Regex.IsMatch(sql, "\sFOR\s+BROWSE\s*;?\s*$", RegexOptions.IgnoreCase) Then
            sql = Regex.Replace(sql, "\sFOR\s+BROWSE\s*;?\s*$", "", RegexOptions.IgnoreCase)
            forBrowse = True
        End If
        Dim verb As String = Regex.Match(sql, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
        Dim isQuery As Boolean = verb = "SELECT" OrElse verb = "WITH" OrElse verb = "VALUES" OrElse verb = "PRAGMA"
        If FmtOnly AndAlso Not isQuery Then Done(doneToken, 0, 0, -1) : Return
        ' SET ROWCOUNT limits only how many rows of a result set are read here. INSERT, UPDATE and
        ' DELETE still touch every matching row, whereas SQL Server also stops those statements
        ' after that many rows.
        Dim limit As Integer = If(top > 0 AndAlso (RowCountLimit = 0 OrElse top < RowCountLimit), top, RowCountLimit)
        Using cmd As SqliteCommand = CreateCommand(sql, vars)
            Dim result = RunQuery(cmd, limit, Browse OrElse forBrowse OrElse FmtOnly, FmtOnly)
            If result IsNot Nothing Then
                ResultSet(result.Item1, result.Item2, Browse OrElse forBrowse)
                Done(doneToken, 0, &HC1, result.Item2.Count)
            Else
                Dim count As Long = -1
                If verb = "INSERT" OrElse verb = "UPDATE" OrElse verb = "DELETE" OrElse verb = "REPLACE" Then count = LastRecordsAffected
                Done(doneToken, 0, If(verb = "INSERT", &HC3, If(verb = "DELETE", &HC4, If(verb = "UPDATE", &HC5, 0))), count)
            End If
        End Using
    End Sub

    Private LastRecordsAffected As Integer

    ''' <summary>Runs a command; returns its columns and rows, or Nothing when it returns no columns.</summary>
    Friend Function RunQuery(cmd As SqliteCommand, limit As Integer, keyInfo As Boolean, schemaOnly As Boolean) As Tuple(Of List(Of TdsColumn), List(Of Object()))
        Dim behavior As CommandBehavior = If(keyInfo, CommandBehavior.KeyInfo, CommandBehavior.Default) Or If(schemaOnly, CommandBehavior.SchemaOnly, CommandBehavior.Default)
        Dim rdr As SqliteDataReader
        Try
            rdr = cmd.ExecuteReader(behavior)
        Catch ex As SqliteException When keyInfo
            ' Some statements give SQLite's key reader no base table: run them as they are.
            rdr = cmd.ExecuteReader(If(schemaOnly, CommandBehavior.SchemaOnly, CommandBehavior.Default))
        End Try
        Using rdr
            LastRecordsAffected = rdr.RecordsAffected
            If rdr.FieldCount = 0 Then Return Nothing
            Dim schema As DataTable = Nothing
            Try
                schema = rdr.GetSchemaTable()
            Catch ex As SqliteException
                ' SQLite has no column metadata for table-valued functions: expressions then.
            End Try
            Dim columns As New List(Of TdsColumn)
            Dim raw As New List(Of Object())
            If Not schemaOnly Then
                While rdr.Read() AndAlso (limit <= 0 OrElse raw.Count < limit)
                    Dim row(rdr.FieldCount - 1) As Object
                    For i As Integer = 0 To rdr.FieldCount - 1
                        Try
                            row(i) = rdr.GetValue(i)
                        Catch ex As Exception
                            row(i) = rdr.GetString(i)
                        End Try
                    Next
                    raw.Add(row)
                End While
            End If
            LastRecordsAffected = rdr.RecordsAffected
            For i As Integer = 0 To rdr.FieldCount - 1
                Dim declared As String = rdr.GetDataTypeName(i)
                Dim c As TdsColumn
                Dim index As Integer = i
                If declared = "" Then
                    c = TdsColumn.FromValues(raw.Select(Function(r) r(index)))
                Else
                    c = TdsColumn.FromDeclaredType(declared)
                End If
                c.Name = rdr.GetName(i)
                columns.Add(c)
                If schema Is Nothing Then Continue For
                Dim s As DataRow = schema.Rows(i)
                c.BaseTable = Convert.ToString(s("BaseTableName"))
                c.BaseColumn = Convert.ToString(s("BaseColumnName"))
                c.Expression = c.BaseTable = ""
                c.IsKey = keyInfo AndAlso CBool(s("IsKey"))
                c.Hidden = CBool(s("IsHidden"))
                c.Identity = CBool(s("IsAutoIncrement"))
                c.Nullable = Not (s("AllowDBNull") IsNot DBNull.Value AndAlso Not CBool(s("AllowDBNull")))
            Next
            rdr.Close()
            If keyInfo AndAlso raw.Count > 0 AndAlso columns.Any(Function(c) c.Hidden) Then FillHiddenKeys(cmd, columns, raw)
            Return Tuple.Create(columns, CoerceRows(columns, raw))
        End Using
    End Function

    ''' <summary>
    ''' SQLite's key reader names the key columns a query leaves out (browse mode's hidden
    ''' columns) but gives no values for them: the query runs again with those columns added.
    ''' </summary>
    Private Shared Sub FillHiddenKeys(cmd As SqliteCommand, columns As List(Of TdsColumn), raw As List(Of Object()))
        Dim t As New MaskedText(cmd.CommandText)
        If Regex.IsMatch(t.Code, "\b(DISTINCT|GROUP\s+BY|UNION|EXCEPT|INTERSECT)\b", RegexOptions.IgnoreCase) Then Return
        Dim from As Match = Nothing, depth As Integer = 0
        For Each m As Match In Regex.Matches(t.Code, "[()]|\bFROM\b", RegexOptions.IgnoreCase)
            If m.Value = "(" Then depth += 1 Else If m.Value = ")" Then depth -= 1 Else If depth = 0 Then from = m : Exit For
        Next
        If from Is Nothing Then Return
        Dim tail As String = t.Code.Substring(from.Index)
        Dim hidden As List(Of Integer) = Enumerable.Range(0, columns.Count).Where(Function(i) columns(i).Hidden).ToList()
        Dim extra As New StringBuilder
        For Each i In hidden
            Dim table As String = columns(i).BaseTable
            Dim ref As Match = Regex.Match(tail, "(?:FROM|JOIN|,)\s*\[?" & Regex.Escape(table) & "\]?(?:\s+(?:AS\s+)?\[?(?!(?:WHERE|JOIN|INNER|LEFT|RIGHT|OUTER|CROSS|NATURAL|ON|ORDER|GROUP|HAVING|LIMIT)\b)(\w+)\]?)?", RegexOptions.IgnoreCase)
            extra.AppendFormat(", {0}.[{1}]", If(ref.Groups(1).Success, ref.Groups(1).Value, "[" & table & "]"), columns(i).BaseColumn)
        Next
        cmd.CommandText = t.Restore(t.Code.Substring(0, from.Index) & extra.ToString() & " " & tail)
        Try
            Using rdr As SqliteDataReader = cmd.ExecuteReader()
                Dim n As Integer = 0
                While n < raw.Count AndAlso rdr.Read()
                    For k As Integer = 0 To hidden.Count - 1
                        raw(n)(hidden(k)) = rdr.GetValue(rdr.FieldCount - hidden.Count + k)
                    Next
                    n += 1
                End While
            End Using
        Catch ex As SqliteException
        End Try
    End Sub

    ''' <summary>Values that do not fit the declared type turn their column into nvarchar(max).</summary>
    Private Shared Function CoerceRows(columns As List(Of TdsColumn), raw As List(Of Object())) As List(Of Object())
        Dim rows As New List(Of Object())
        For Each r In raw
            rows.Add(DirectCast(r.Clone(), Object()))
        Next
        For i As Integer = 0 To columns.Count - 1
            Dim c As TdsColumn = columns(i)
            Try
                For Each r In rows
                    r(i) = c.Coerce(r(i))
                Next
            Catch ex As Exception
                c.Type = TdsColumn.NVARCHAR : c.Size = -1 : c.TypeName = "nvarchar"
                For j As Integer = 0 To rows.Count - 1
                    rows(j)(i) = c.Coerce(raw(j)(i))
                Next
            End Try
            If c.Type = TdsColumn.NVARCHAR AndAlso c.Size >= 0 AndAlso rows.Any(Function(r) TypeOf r(i) Is String AndAlso CStr(r(i)).Length * 2 > c.Size) Then c.Size = -1
            If c.Type = TdsColumn.BIGVARBINARY AndAlso c.Size >= 0 AndAlso rows.Any(Function(r) TypeOf r(i) Is Byte() AndAlso CType(r(i), Byte()).Length > c.Size) Then c.Size = -1
        Next
        Return rows
    End Function

    Friend Shared Function MapError(ex As SqliteException) As SqlServerException
        Dim text As String = ex.Message.Split(ControlChars.Lf).Last().Trim()
        If Trace Then Console.WriteLine(ex)
        Dim m As Match
        m = Regex.Match(text, "^no such table: (?:\w+\.)?(.+)$")
        If m.Success Then Return New SqlServerException(16, 208, String.Format("Invalid object name '{0}'.", m.Groups(1).Value))
        m = Regex.Match(text, "^no such column: (?:.*\.)?(.+)$")
        If m.Success Then Return New SqlServerException(16, 207, String.Format("Invalid column name '{0}'.", m.Groups(1).Value))
        m = Regex.Match(text, "^UNIQUE constraint failed: (\w+)\.")
        ' Every SQLite unique failure is reported as error 2627 on a primary key named PK_ plus
        ' the table name, even when a unique index or unique constraint failed. SQL Server names
        ' the actual constraint, and reports error 2601 when the failure comes from a unique
        ' index.
        If m.Success Then Return New SqlServerException(14, 2627, String.Format("Violation of PRIMARY KEY constraint 'PK_{0}'. Cannot insert duplicate key in object 'dbo.{0}'.", m.Groups(1).Value))
        m = Regex.Match(text, "^NOT NULL constraint failed: (\w+)\.(\w+)")
        If m.Success Then Return New SqlServerException(16, 515, String.Format("Cannot insert the value NULL into column '{1}', table '{0}'; column does not allow nulls. INSERT fails.", m.Groups(1).Value, m.Groups(2).Value))
        If text.StartsWith("FOREIGN KEY") OrElse text.StartsWith("CHECK constraint") Then Return New SqlServerException(16, 547, "The statement conflicted with a constraint: " & text)
        m = Regex.Match(text, "^(?:table|index|view) (\S+) already exists")
        If m.Success Then Return New SqlServerException(16, 2714, String.Format("There is already an object named '{0}' in the database.", m.Groups(1).Value))
        m = Regex.Match(text, "^near ""(.*)"": syntax error")
        If m.Success Then Return New SqlServerException(15, 102, String.Format("Incorrect syntax near '{0}'.", m.Groups(1).Value))
        If text.StartsWith("incomplete input") Then Return New SqlServerException(15, 102, "Incorrect syntax near the end of the input.")
        m = Regex.Match(text, "^no such function: (.+)$")
        If m.Success Then Return New SqlServerException(16, 195, String.Format("'{0}' is not a recognized built-in function name.", m.Groups(1).Value))
        If text.Contains("locked") OrElse text.Contains("busy") Then Return New SqlServerException(16, 1222, "Lock request time out period exceeded.")
        Return New SqlServerException(16, 50000, text)
    End Function

#End Region

#Region "Dialect"

    ''' <summary>Translates SQL Server's dialect into SQLite's; TOP n is handed back through setTop.</summary>
    Friend Function Translate(sql As String, setTop As Action(Of Integer)) As String
        Dim t As New MaskedText(sql)
        Dim s As String = t.Code
        Const I As RegexOptions = RegexOptions.IgnoreCase
        s = Regex.Replace(s, "\[?INFORMATION_SCHEMA\]?\.\[?TABLES\]?", InformationSchemaTables(), I)
        s = Regex.Replace(s, "\[?INFORMATION_SCHEMA\]?\.\[?COLUMNS\]?", InformationSchemaColumns(), I)
        s = Regex.Replace(s, "(\[dbo\]|\bdbo)\.", "", I)
        s = Regex.Replace(s, "\[(\w+)\]\.\.|\b(\w+)\.\.", "", I)
        ' Both @@IDENTITY and SCOPE_IDENTITY() map to SQLite's last_insert_rowid(). That value is
        ' the rowid of the last insert even when the table has no IDENTITY column, whereas SQL
        ' Server gives NULL in that case.
        s = Regex.Replace(s, "@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", I)
        ' SQLite's changes() counts only the rows changed by the last INSERT, UPDATE or DELETE.
        ' After a SELECT it still holds that earlier count, while SQL Server's @@ROWCOUNT gives
        ' the number of rows the SELECT returned.
        s = Regex.Replace(s, "@@ROWCOUNT\b", "changes()", I)
        s = Regex.Replace(s, "@@TRANCOUNT\b", TranCount.ToString(), I)
        s = Regex.Replace(s, "@@SPID\b", Spid.ToString(), I)
        s = Regex.Replace(s, "@@VERSION\b", "('Microsoft SQL Server 11.0 (stand-in on SQLite ' || sqlite_version() || ')')", I)
        ' @@SERVERNAME gives a fixed name here, and @@VERSION gives fixed text built around
        ' SQLite's version number. SQL Server reports the real server's name and its own build.
        s = Regex.Replace(s, "@@SERVERNAME\b", "'SQLSTANDIN'", I)
        s = Regex.Replace(s, "@@LANGUAGE\b", "'" & Language & "'", I)
        ' SQLite's datetime('now','localtime') returns text of the form YYYY-MM-DD HH:MM:SS with
        ' whole seconds. SQL Server's GETDATE() returns a datetime value that has fractional
        ' seconds.
        s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", I)
        s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", I)
        ' SQLite's LENGTH counts trailing spaces, but SQL Server's LEN leaves them out. So LEN('ab
        ' ') gives 4 here and 2 in SQL Server.
        s = Regex.Replace(s, "\bLEN\s*\(", "LENGTH(", I)
        s = Regex.Replace(s, "\bDB_NAME\s*\(\s*\)", "'" & Database.Replace("'", "''") & "'", I)
        s = Regex.Replace(s, "\bS?USER_S?NAME\s*\(\s*\)", "'" & LoginName.Replace("'", "''") & "'", I)
        s = Regex.Replace(s, "\bWITH\s*\(\s*NOLOCK\s*\)", "", I)
        s = Regex.Replace(s, "\b(NON)?CLUSTERED\b", "", I)
        s = Regex.Replace(s, "\)\s*ON\s+\[?PRIMARY\]?\s*$", ")", I)
        s = Regex.Replace(s, "\(\s*MAX\s*\)", "(-1)", I)
        s = Regex.Replace(s, "^(\s*)DELETE\s+(?!FROM\b)", "$1DELETE FROM ", I)
        s = Regex.Replace(s, "^(\s*)INSERT\s+(?!INTO\b)", "$1INSERT INTO ", I)
        If Regex.IsMatch(s, "\bIDENTITY\b", I) AndAlso Regex.IsMatch(s, "^\s*CREATE\s+TABLE", I) Then
            ' The IDENTITY seed and increment are dropped, and the column becomes SQLite's
            ' autoincrementing rowid. IDENTITY(100,5) therefore numbers rows 1, 2, 3 here, where
            ' SQL Server would give 100, 105, 110.
            s = Regex.Replace(s, "\b(?:INT|INTEGER|BIGINT|SMALLINT)\s+(?:NOT\s+NULL\s+)?IDENTITY(?:\s*\(\s*\d+\s*,\s*\d+\s*\))?((?:\s+NOT\s+NULL|\s+NULL|\s+(?:CONSTRAINT\s+\S+\s+)?PRIMARY\s+KEY)*)",
                              "INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL", I)
            s = Regex.Replace(s, ",\s*(?:CONSTRAINT\s+\S+\s+)?PRIMARY\s+KEY\s*\([^)]*\)", "", I)
        End If
        ' TOP is removed only when it comes right after the SELECT (or SELECT DISTINCT) that opens
        ' the statement, and only in the form TOP n or TOP (n). TOP in a subquery, in INSERT,
        ' UPDATE or DELETE, or with PERCENT or WITH TIES goes to SQLite unchanged and fails there.
        ' SQL Server accepts all of these forms.
        Dim m As Match = Regex.Match(s, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s+", I)
        If m.Success Then
            s = m.Groups(1).Value & s.Substring(m.Length)
            If setTop IsNot Nothing Then setTop(CInt(m.Groups(2).Value))
        End If
        Return t.Restore(s)
    End Function

    ''' <summary>INFORMATION_SCHEMA.TABLES over SQLite's catalog.</summary>
    Private Function InformationSchemaTables() As String
        Return "(SELECT '" & Database.Replace("'", "''") & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, " &
               "CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM sqlite_master " &
               "WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite!_%' ESCAPE '!' AND name NOT LIKE 'sys!_%' ESCAPE '!')"
    End Function

    ''' <summary>INFORMATION_SCHEMA.COLUMNS over SQLite's table_info.</summary>
    Private Function InformationSchemaColumns() As String
        Const TypeName As String = "lower(CASE WHEN instr(p.type, '(') > 0 THEN trim(substr(p.type, 1, instr(p.type, '(') - 1)) ELSE p.type END)"
        Const Size As String = "CAST(substr(p.type, instr(p.type, '(') + 1) AS INTEGER)"
        Return "(SELECT t.TABLE_CATALOG, t.TABLE_SCHEMA, t.TABLE_NAME, p.name AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION, " &
               "p.dflt_value AS COLUMN_DEFAULT, CASE WHEN p.""notnull"" OR p.pk THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, " &
               "CASE " & TypeName & " WHEN 'integer' THEN 'int' WHEN '' THEN 'sql_variant' ELSE " & TypeName & " END AS DATA_TYPE, " &
               "CASE WHEN " & TypeName & " LIKE '%char%' OR " & TypeName & " LIKE '%binary%' THEN CASE WHEN " & Size & " < 0 THEN -1 ELSE " & Size & " END END AS CHARACTER_MAXIMUM_LENGTH, " &
               "CASE WHEN " & TypeName & " LIKE 'n%char%' THEN CASE WHEN " & Size & " < 0 THEN -1 ELSE 2 * " & Size & " END " &
               "WHEN " & TypeName & " LIKE '%char%' OR " & TypeName & " LIKE '%binary%' THEN CASE WHEN " & Size & " < 0 THEN -1 ELSE " & Size & " END END AS CHARACTER_OCTET_LENGTH, " &
               "CASE WHEN " & TypeName & " IN ('decimal', 'numeric') THEN CASE WHEN " & Size & " > 0 THEN " & Size & " ELSE 18 END " &
               "WHEN " & TypeName & " IN ('int', 'integer') THEN 10 WHEN " & TypeName & " = 'bigint' THEN 19 WHEN " & TypeName & " = 'smallint' THEN 5 " &
               "WHEN " & TypeName & " = 'tinyint' THEN 3 WHEN " & TypeName & " = 'float' THEN 53 WHEN " & TypeName & " = 'money' THEN 19 END AS NUMERIC_PRECISION, " &
               "CASE WHEN " & TypeName & " IN ('decimal', 'numeric') THEN CAST(substr(p.type, instr(p.type, ',') + 1) AS INTEGER) * (instr(p.type, ',') > 0) " &
               "WHEN " & TypeName & " IN ('int', 'integer', 'bigint', 'smallint', 'tinyint') THEN 0 WHEN " & TypeName & " = 'money' THEN 4 END AS NUMERIC_SCALE, " &
               "CASE WHEN " & TypeName & " LIKE '%date%' THEN 3 END AS DATETIME_PRECISION " &
               "FROM " & InformationSchemaTables() & " t, pragma_table_info(t.TABLE_NAME) p)"
    End Function

    ''' <summary>SQL with its string literals (N'...' made '...') replaced by markers.</summary>
    Friend Class MaskedText
        Public ReadOnly Code As String
        Private ReadOnly Literals As New List(Of String)

        Sub New(sql As String)
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            While i < sql.Length
                If sql(i) = "'"c Then
                    Dim e As Integer = i + 1
                    While e < sql.Length
                        If sql(e) = "'"c Then
                            If e + 1 < sql.Length AndAlso sql(e + 1) = "'"c Then e += 1 Else Exit While
                        End If
                        e += 1
                    End While
                    If sb.Length > 0 AndAlso "Nn".IndexOf(sb(sb.Length - 1)) >= 0 AndAlso
                       (sb.Length = 1 OrElse Not (Char.IsLetterOrDigit(sb(sb.Length - 2)) OrElse sb(sb.Length - 2) = "_"c)) Then
                        sb.Length -= 1
                    End If
                    sb.Append(ChrW(1)).Append(Literals.Count).Append(ChrW(1))
                    Literals.Add(sql.Substring(i, Math.Min(e + 1, sql.Length) - i))
                    i = e + 1
                Else
                    sb.Append(sql(i))
                    i += 1
                End If
            End While
            Code = sb.ToString()
        End Sub

        Function Matches(pattern As String) As MatchCollection
            Return Regex.Matches(Code, pattern)
        End Function

        Function Restore(s As String) As String
            Return Regex.Replace(s, ChrW(1) & "(\d+)" & ChrW(1), Function(m) Literals(CInt(m.Groups(1).Value)))
        End Function
    End Class

#End Region

End Class

''' <summary>RETURN inside a procedure's body.</summary>
Friend Class ProcedureReturn
    Inherits Exception
    Public ReadOnly Value As Integer
    Sub New(value As Integer)
        Me.Value = value
    End Sub
End Class
