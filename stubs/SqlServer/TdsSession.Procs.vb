' Stand-in for Microsoft SQL Server: logins, users, databases and procedures (the system
' procedures the project calls, sp_executesql, and procedures created with CREATE PROCEDURE,
' kept in each database's table sys_procedures).
Imports System.Text.RegularExpressions

Partial Friend Class TdsSession

    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

#Region "Logins, users, databases, procedures"

    ''' <summary>CREATE/DROP of LOGIN, USER, DATABASE and PROCEDURE; False for what SQLite does itself.</summary>
    Private Function RunCatalogStatement(statement As String, verb As String, kind As String) As Boolean
        Dim m As Match
        Dim create As Boolean = verb = "CREATE"
        Select Case kind
            Case "LOGIN"
                m = Regex.Match(statement, "^\s*\w+\s+LOGIN\s+(\[[^\]]+\]|\w+)(?:\s+WITH\s+PASSWORD\s*=\s*N?'((?:[^']|'')*)'(?:.*?DEFAULT_DATABASE\s*=\s*(\[[^\]]+\]|\w+))?)?", Opts)
                Dim name As String = Unquote(m.Groups(1).Value)
                Dim exists As Boolean = Catalog.Query("SELECT 1 FROM sys_logins WHERE name = @n", Args("@n", name)).Count > 0
                If create Then
                    If exists Then Throw New SqlServerException(16, 15025, String.Format("The server principal '{0}' already exists.", name))
                    Catalog.Change("INSERT INTO sys_logins VALUES (@n, @p, @d, randomblob(16))",
                                   Args("@n", name, "@p", m.Groups(2).Value.Replace("''", "'"), "@d", If(m.Groups(3).Success, Unquote(m.Groups(3).Value), "master")))
                Else
                    If Not exists Then Throw New SqlServerException(16, 15151, String.Format("Cannot drop the login '{0}', because it does not exist or you do not have permission.", name))
                    Catalog.Change("DELETE FROM sys_logins WHERE name = @n", Args("@n", name))
                End If
            Case "USER"
                m = Regex.Match(statement, "^\s*\w+\s+USER\s+(\[[^\]]+\]|\w+)(?:\s+(?:FOR|FROM)\s+LOGIN\s+(\[[^\]]+\]|\w+))?", Opts)
                Dim name As String = Unquote(m.Groups(1).Value)
                Dim login As String = If(m.Groups(2).Success, Unquote(m.Groups(2).Value), name)
                Dim exists As Boolean = Catalog.Query("SELECT 1 FROM sys_users WHERE database_name = @d AND user_name = @u", Args("@d", Database, "@u", name)).Count > 0
                If create Then
                    If exists Then Throw New SqlServerException(16, 15023, String.Format("User, group, or role '{0}' already exists in the current database.", name))
                    If Catalog.Query("SELECT 1 FROM sys_logins WHERE name = @n", Args("@n", login)).Count = 0 Then
                        Throw New SqlServerException(16, 15007, String.Format("'{0}' is not a valid login or you do not have permission.", login))
                    End If
                    Catalog.Change("INSERT INTO sys_users VALUES (@d, @u, @l)", Args("@d", Database, "@u", name, "@l", login))
                Else
                    If Not exists Then Throw New SqlServerException(16, 15151, String.Format("Cannot drop the user '{0}', because it does not exist or you do not have permission.", name))
                    Catalog.Change("DELETE FROM sys_users WHERE database_name = @d AND user_name = @u", Args("@d", Database, "@u", name))
                End If
            Case "DATABASE"
                ' Everything after the database name, such as file or collation options, is
                ' ignored, whereas SQL Server applies those options.
                Dim name As String = Unquote(Regex.Match(statement, "DATABASE\s+(\[[^\]]+\]|\w+)", Opts).Groups(1).Value)
                If create Then
                    If Catalog.Exists(name) Then Throw New SqlServerException(16, 1801, String.Format("Database '{0}' already exists. Choose a different database name.", name))
                    Catalog.Open(name).Dispose()
                Else
                    If Not Catalog.Exists(name) Then Throw New SqlServerException(16, 3701, String.Format("Cannot drop the database '{0}', because it does not exist or you do not have permission.", name))
                    ' Only the session's current database and master are refused; SQL Server also
                    ' refuses its other system databases and a database in use by another session.
                    If name.Equals(Database, StringComparison.OrdinalIgnoreCase) OrElse name.Equals("master", StringComparison.OrdinalIgnoreCase) Then
                        Throw New SqlServerException(16, 3702, String.Format("Cannot drop database ""{0}"" because it is currently in use.", name))
                    End If
                    Dim cn As SqliteConnection = Nothing
                    If Connections.TryGetValue(name, cn) Then cn.Dispose() : Connections.Remove(name)
                    SqliteConnection.ClearAllPools()
                    For Each suffix In {"", "-wal", "-shm"}
                        File.Delete(Catalog.FileOf(name) & suffix)
                    Next
                    Catalog.Change("DELETE FROM sys_users WHERE database_name = @d", Args("@d", name))
                End If
            Case "PROC", "PROCEDURE"
                EnsureProcedureTable()
                If create Then
                    m = Regex.Match(statement, "^\s*CREATE\s+PROC(?:EDURE)?\s+([^\s(]+)\s*(.*?)\s*\bAS\b\s*(.*)$", Opts)
                    ' Procedures are keyed by the last part of their name alone, so one name under
                    ' two schemas is one procedure in this stub, unlike SQL Server, which keeps
                    ' them apart by schema.
                    Dim name As String = ProcedureKey(m.Groups(1).Value)
                    Dim params As String = m.Groups(2).Value.Trim()
                    If params.StartsWith("(") AndAlso params.EndsWith(")") Then params = params.Substring(1, params.Length - 2)
                    Dim body As String = m.Groups(3).Value
                    Dim block As Match = Regex.Match(body, "^\s*BEGIN\b(.*)\bEND\s*;?\s*$", Opts)
                    If block.Success Then body = block.Groups(1).Value
                    If LoadProcedure(name) IsNot Nothing Then Throw New SqlServerException(16, 2714, String.Format("There is already an object named '{0}' in the database.", name))
                    Catalog.Execute(Connection(), "INSERT INTO sys_procedures VALUES (@n, @p, @b)", Args("@n", name, "@p", params, "@b", body))
                Else
                    Dim name As String = ProcedureKey(Regex.Match(statement, "PROC(?:EDURE)?\s+(\S+)", Opts).Groups(1).Value.TrimEnd(";"c))
                    If LoadProcedure(name) Is Nothing Then Throw New SqlServerException(16, 3701, String.Format("Cannot drop the procedure '{0}', because it does not exist or you do not have permission.", name))
                    Catalog.Execute(Connection(), "DELETE FROM sys_procedures WHERE name = @n", Args("@n", name))
                End If
            Case Else
                Return False
        End Select
        Return True
    End Function

    Private Shared Function Args(ParamArray pairs() As Object) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To pairs.Length - 2 Step 2
            d(CStr(pairs(i))) = pairs(i + 1)
        Next
        Return d
    End Function

    Private Shared Function ProcedureKey(name As String) As String
        Dim parts As String() = name.Split("."c)
        Return Unquote(parts(parts.Length - 1))
    End Function

    Private Sub EnsureProcedureTable()
        Catalog.Execute(Connection(), "CREATE TABLE IF NOT EXISTS sys_procedures (name TEXT PRIMARY KEY COLLATE NOCASE, parameters TEXT, body TEXT)", Nothing)
    End Sub

    ''' <summary>A procedure's declared parameters and body, or Nothing.</summary>
    Private Function LoadProcedure(name As String) As Tuple(Of List(Of ProcedureParameter), String)
        EnsureProcedureTable()
        Dim rows = QueryRowsPlain("SELECT parameters, body FROM sys_procedures WHERE name = @n", Args("@n", name))
        If rows.Count = 0 Then Return Nothing
        Dim list As New List(Of ProcedureParameter)
        For Each part In SplitTopLevel(CStr(rows(0)(0)))
            ' A parameter declaration this pattern does not match, for example one ending in
            ' READONLY, is dropped without an error, whereas SQL Server accepts or rejects it when
            ' the procedure is created.
            Dim m As Match = Regex.Match(part, "^\s*(@\w+)\s+(?:AS\s+)?(\w+(?:\s*\([^)]*\))?)\s*(?:=\s*(.*?))?\s*(\bOUT(?:PUT)?\b)?\s*$", Opts)
            If Not m.Success Then Continue For
            Dim p As New ProcedureParameter With {.Name = m.Groups(1).Value, .Declared = m.Groups(2).Value, .Output = m.Groups(4).Success}
            If m.Groups(3).Success AndAlso m.Groups(3).Value <> "" Then p.DefaultText = m.Groups(3).Value
            list.Add(p)
        Next
        Return Tuple.Create(list, CStr(rows(0)(1)))
    End Function

    Private Function QueryRowsPlain(sql As String, params As Dictionary(Of String, Object)) As List(Of Object())
        Using cmd As SqliteCommand = Connection().CreateCommand()
            cmd.CommandText = sql
            AddParameters(cmd, params)
            Return ReadRows(cmd)
        End Using
    End Function

#End Region

#Region "Procedure calls"

    ''' <summary>EXEC in a batch: [@status =] name arg, @name = arg [OUTPUT], ...</summary>
    Private Sub ExecuteText(statement As String, vars As Dictionary(Of String, Object))
        Dim m As Match = Regex.Match(statement, "^\s*EXEC(?:UTE)?\s+(?:(@\w+)\s*=\s*)?([\w\.\[\]#]+)\s*(.*?)\s*;?\s*$", Opts)
        ' Only a procedure call is understood; EXEC of a string, such as EXEC ('SELECT 1') or EXEC
        ' (@sql), fails this pattern and reports a syntax error, although SQL Server runs it as
        ' dynamic SQL.
        If Not m.Success Then Throw New SqlServerException(15, 102, "Incorrect syntax near 'EXEC'.")
        Dim params As New List(Of RpcParameter)
        For Each part In SplitTopLevel(m.Groups(3).Value)
            Dim a As Match = Regex.Match(part, "^\s*(?:(@\w+)\s*=\s*)?(.*?)\s*(\bOUT(?:PUT)?\b)?\s*$", Opts)
            Dim p As New RpcParameter With {.Name = a.Groups(1).Value, .Output = a.Groups(3).Success}
            Dim valueText As String = a.Groups(2).Value
            p.Value = If(valueText.ToUpperInvariant() = "DEFAULT", Nothing, Evaluate(valueText, vars))
            p.Type = TdsColumn.FromValues({p.Value})
            If p.Output Then p.Tag = valueText.Trim()
            params.Add(p)
        Next
        Dim status As Integer = CallProcedure(m.Groups(2).Value, params, False)
        If m.Groups(1).Success Then vars(m.Groups(1).Value) = status
        For Each p In params
            If p.Output AndAlso p.Tag IsNot Nothing AndAlso p.Tag.StartsWith("@") Then vars(p.Tag) = p.Value
        Next
    End Sub

    ''' <summary>Runs a procedure: results in DONEINPROC tokens, then its status, output values and DONEPROC.</summary>
    Private Function CallProcedure(fullName As String, params As List(Of RpcParameter), Optional rpc As Boolean = True) As Integer
        Dim name As String = ProcedureKey(fullName)
        Dim status As Integer = 0
        Dim saved As String = CurrentProcedure
        CurrentProcedure = name
        Try
            ' Only the system procedures named below are built in; any other name, such as
            ' sp_help, is looked up among the user procedures and fails with error 2812, where SQL
            ' Server would run it.
            Select Case name.ToLowerInvariant()
                Case "sp_executesql"
                    Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    ' The @params declaration in the second argument is never read, so values are
                    ' bound only under the names they arrive with and their declared types are not
                    ' applied, whereas SQL Server binds them by that declaration.
                    For Each p In params.Skip(2)
                        vars(p.Name) = p.Value
                    Next
                    ' SET options made inside sp_executesql end with it, as on SQL Server.
                    Dim savedRowCount As Integer = RowCountLimit, savedFmtOnly As Boolean = FmtOnly, savedBrowse As Boolean = Browse
                    Try
                        RunBatch(CStr(params(0).Value), vars, TokenDoneInProc)
                    Catch ex As ProcedureReturn
                        status = ex.Value
                    Finally
                        RowCountLimit = savedRowCount : FmtOnly = savedFmtOnly : Browse = savedBrowse
                    End Try
                    For Each p In params.Skip(2)
                        If p.Output Then p.Value = vars(p.Name)
                    Next
                Case "sp_helplogins" : status = SpHelpLogins(Arg(params, 0, "@LoginNamePattern"))
                Case "sp_procedure_params_rowset" : SpProcedureParamsRowset(params)
                Case "sp_columns_managed"
                    ' GetSchema("Columns"): @Catalog, @Owner, @Table, @Column, @SchemaType
                    Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    vars("@c") = Arg(params, 0, "@Catalog") : vars("@o") = Arg(params, 1, "@Owner")
                    vars("@t") = Arg(params, 2, "@Table") : vars("@n") = Arg(params, 3, "@Column")
                    ExecuteSqlite("SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, COLUMN_DEFAULT, IS_NULLABLE, " &
                                  "DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, CHARACTER_OCTET_LENGTH, NUMERIC_PRECISION, " &
                                  "CASE WHEN NUMERIC_PRECISION IS NULL THEN NULL ELSE 10 END AS NUMERIC_PRECISION_RADIX, NUMERIC_SCALE, " &
                                  "DATETIME_PRECISION, NULL AS CHARACTER_SET_CATALOG, NULL AS CHARACTER_SET_SCHEMA, NULL AS CHARACTER_SET_NAME, " &
                                  "NULL AS COLLATION_CATALOG, 0 AS IS_SPARSE, 0 AS IS_COLUMN_SET, 0 AS IS_FILESTREAM FROM INFORMATION_SCHEMA.COLUMNS " &
                                  "WHERE (TABLE_CATALOG = @c OR @c IS NULL) AND (TABLE_SCHEMA = @o OR @o IS NULL) AND " &
                                  "(TABLE_NAME = @t OR @t IS NULL) AND (COLUMN_NAME = @n OR @n IS NULL) ORDER BY TABLE_NAME, ORDINAL_POSITION", vars, TokenDoneInProc)
                Case "sp_cursoropen" : SpCursorOpen(params)
                Case "sp_cursorfetch" : SpCursorFetch(params)
                Case "sp_cursor" : SpCursor(params)
                Case "sp_cursorclose" : SpCursorClose(params)
                Case Else : status = RunUserProcedure(name, params)
            End Select
        Catch ex As SqlServerException
            ErrorMessage(ex.Severity, ex.Message, ex.Number)
            Done(TokenDoneInProc, DoneError, 0, -1)
            status = If(status = 0, -6, status)
        Catch ex As SqliteException
            Dim e As SqlServerException = MapError(ex)
            ErrorMessage(e.Severity, e.Message, e.Number)
            Done(TokenDoneInProc, DoneError, 0, -1)
            status = -6
        Finally
            CurrentProcedure = saved
        End Try
        ReturnStatus(status)
        If rpc Then
            For i As Integer = 0 To params.Count - 1
                If params(i).Output Then ReturnValue(i, params(i))
            Next
        End If
        Done(TokenDoneProc, 0, 0, -1)
        Return status
    End Function

    ''' <summary>A parameter by name, else by position.</summary>
    Private Shared Function Arg(params As List(Of RpcParameter), index As Integer, name As String) As Object
        Dim p As RpcParameter = params.FirstOrDefault(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        If p Is Nothing AndAlso index < params.Count AndAlso params(index).Name = "" Then p = params(index)
        If p Is Nothing OrElse p.Value Is Nothing Then Return DBNull.Value
        Return p.Value
    End Function

    Private Function RunUserProcedure(name As String, params As List(Of RpcParameter)) As Integer
        Dim proc = LoadProcedure(name)
        If proc Is Nothing Then
            Dim isTable As Boolean = QueryRowsPlain("SELECT 1 FROM sqlite_master WHERE type IN ('table','view') AND name = @n COLLATE NOCASE", Args("@n", name)).Count > 0
            If isTable Then Throw New SqlServerException(16, 2809, String.Format("The request for procedure '{0}' failed because '{0}' is a table object.", name))
            Throw New SqlServerException(16, 2812, String.Format("Could not find stored procedure '{0}'.", name))
        End If
        Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim bound As New Dictionary(Of RpcParameter, String)
        ' Arguments that match no declared parameter, or that come beyond the declared count, are
        ' ignored, whereas SQL Server rejects them with an error.
        For i As Integer = 0 To proc.Item1.Count - 1
            Dim declared As ProcedureParameter = proc.Item1(i)
            Dim given As RpcParameter = params.FirstOrDefault(Function(x) x.Name.Equals(declared.Name, StringComparison.OrdinalIgnoreCase))
            If given Is Nothing AndAlso i < params.Count AndAlso params(i).Name = "" Then given = params(i)
            If given IsNot Nothing AndAlso given.Value IsNot Nothing Then
                vars(declared.Name) = given.Value
                bound(given) = declared.Name
            ElseIf declared.DefaultText IsNot Nothing Then
                vars(declared.Name) = Evaluate(declared.DefaultText, vars)
                If given IsNot Nothing Then bound(given) = declared.Name
            ElseIf given IsNot Nothing AndAlso declared.Output Then
                vars(declared.Name) = DBNull.Value
                bound(given) = declared.Name
            Else
                Throw New SqlServerException(16, 201, String.Format("Procedure or function '{0}' expects parameter '{1}', which was not supplied.", name, declared.Name))
            End If
        Next
        Dim status As Integer = 0
        Try
            RunBatch(proc.Item2, vars, TokenDoneInProc)
        Catch ex As ProcedureReturn
            status = ex.Value
        End Try
        For Each pair In bound
            If pair.Key.Output Then pair.Key.Value = vars(pair.Value)
        Next
        Return status
    End Function

    ''' <summary>sp_helplogins: the logins like the pattern, then the databases each is a user of.</summary>
    Private Function SpHelpLogins(pattern As Object) As Integer
        Dim likeText As String = If(pattern Is DBNull.Value, "%", CStr(pattern))
        ' DefLangName is always us_english and ARemote always no, whatever the login; SQL Server
        ' reports each login's own default language.
        Dim logins = Catalog.Query("SELECT name, sid, default_database, 'us_english', " &
                                   "CASE WHEN EXISTS (SELECT 1 FROM sys_users u WHERE u.login_name = l.name) THEN 'yes' ELSE 'no' END, 'no' " &
                                   "FROM sys_logins l WHERE name LIKE @p ORDER BY name", Args("@p", likeText))
        If logins.Count = 0 Then
            Throw New SqlServerException(16, 15007, String.Format("'{0}' is not a valid login or you do not have permission.", likeText))
        End If
        Dim users = Catalog.Query("SELECT u.login_name, u.database_name, u.user_name, 'User' FROM sys_users u " &
                                  "JOIN sys_logins l ON l.name = u.login_name WHERE l.name LIKE @p ORDER BY 1, 2", Args("@p", likeText))
        ResultSet(Columns("LoginName", "nvarchar(128)", "SID", "varbinary(85)", "DefDBName", "nvarchar(128)", "DefLangName", "nvarchar(128)",
                          "AUser", "char(5)", "ARemote", "char(7)"), logins, False)
        Done(TokenDoneInProc, 0, &HC1, logins.Count)
        ResultSet(Columns("LoginName", "nvarchar(128)", "DBName", "nvarchar(128)", "UserName", "nvarchar(128)", "UserOrAlias", "char(8)"), users, False)
        Done(TokenDoneInProc, 0, &HC1, users.Count)
        Return 0
    End Function

    Private Shared Function Columns(ParamArray namesAndTypes() As String) As List(Of TdsColumn)
        Dim list As New List(Of TdsColumn)
        For i As Integer = 0 To namesAndTypes.Length - 2 Step 2
            Dim c As TdsColumn = TdsColumn.FromDeclaredType(namesAndTypes(i + 1))
            c.Name = namesAndTypes(i)
            c.Expression = True
            list.Add(c)
        Next
        Return list
    End Function

    ''' <summary>sp_procedure_params_rowset: a procedure's parameters as OLE DB's PROCEDURE_PARAMETERS rowset.</summary>
    Private Sub SpProcedureParamsRowset(params As List(Of RpcParameter))
        Dim name As String = Convert.ToString(Arg(params, 0, "@procedure_name"))
        Dim proc = LoadProcedure(name)
        Dim rows As New List(Of Object())
        If proc IsNot Nothing Then
            rows.Add(ParameterRow(name, "@RETURN_VALUE", 0, 4, Nothing, New ProcedureParameter With {.Declared = "int"}))
            For i As Integer = 0 To proc.Item1.Count - 1
                Dim p As ProcedureParameter = proc.Item1(i)
                rows.Add(ParameterRow(name, p.Name, i + 1, If(p.Output, 2, 1), p.DefaultText, p))
            Next
        End If
        Dim cols = Columns("PROCEDURE_CATALOG", "nvarchar(128)", "PROCEDURE_SCHEMA", "nvarchar(128)", "PROCEDURE_NAME", "nvarchar(134)",
                           "PARAMETER_NAME", "nvarchar(128)", "ORDINAL_POSITION", "smallint", "PARAMETER_TYPE", "smallint",
                           "PARAMETER_HASDEFAULT", "bit", "PARAMETER_DEFAULT", "nvarchar(255)", "IS_NULLABLE", "bit", "DATA_TYPE", "smallint",
                           "CHARACTER_MAXIMUM_LENGTH", "int", "CHARACTER_OCTET_LENGTH", "int", "NUMERIC_PRECISION", "smallint",
                           "NUMERIC_SCALE", "smallint", "DESCRIPTION", "nvarchar(1)", "TYPE_NAME", "nvarchar(128)", "LOCAL_TYPE_NAME", "nvarchar(128)")
        ResultSet(cols, rows, False)
        Done(TokenDoneInProc, 0, &HC1, rows.Count)
    End Sub

    Private Function ParameterRow(procedure As String, name As String, ordinal As Integer, direction As Integer, defaultText As String, p As ProcedureParameter) As Object()
        Dim m As Match = Regex.Match(p.Declared, "^(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+))?\s*\))?")
        Dim typeName As String = m.Groups(1).Value.ToLowerInvariant()
        Dim length As Integer = If(m.Groups(2).Success, If(m.Groups(2).Value.ToUpperInvariant() = "MAX", Integer.MaxValue, CInt(m.Groups(2).Value)), 1)
        Dim oleType As Integer, precision As Object = DBNull.Value, scale As Object = DBNull.Value
        Dim maxLength As Object = DBNull.Value, octets As Object = DBNull.Value
        Select Case typeName
            Case "int", "integer" : oleType = 3 : precision = 10 : typeName = "int"
            Case "smallint" : oleType = 2 : precision = 5
            Case "tinyint" : oleType = 17 : precision = 3
            Case "bigint" : oleType = 20 : precision = 19
            Case "bit" : oleType = 11
            Case "float" : oleType = 5 : precision = 15
            Case "real" : oleType = 4 : precision = 7
            Case "money", "smallmoney" : oleType = 6 : precision = 19 : scale = 4
            Case "decimal", "numeric"
                oleType = 131 : precision = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 18)
                scale = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
            Case "datetime", "smalldatetime", "date", "datetime2" : oleType = 135
            Case "uniqueidentifier" : oleType = 72
            Case "binary", "varbinary", "image", "timestamp" : oleType = 128 : maxLength = length : octets = length
            Case "char", "varchar", "text" : oleType = 129 : maxLength = length : octets = length
            Case Else : oleType = 130 : maxLength = length : octets = If(length = Integer.MaxValue, length, length * 2)
        End Select
        ' PROCEDURE_SCHEMA is always dbo in this stub, whereas SQL Server reports the schema the
        ' procedure belongs to.
        Return New Object() {Database, "dbo", procedure & ";1", name, CShort(ordinal), CShort(direction), defaultText IsNot Nothing,
                             If(defaultText, CObj(DBNull.Value)), True, CShort(oleType), maxLength, octets,
                             If(precision Is DBNull.Value, precision, CShort(precision)), If(scale Is DBNull.Value, scale, CShort(scale)),
                             DBNull.Value, typeName, typeName}
    End Function

#End Region

End Class

Friend Class ProcedureParameter
    Public Name As String, Declared As String, DefaultText As String
    Public Output As Boolean
End Class
