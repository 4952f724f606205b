Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports DorteTia.VB6Library

''' <summary>
''' Contains the Command class i.e. the implementation of the VB6 ADODB.Command class, 
''' using the Library-Kind's member corresponding to the DbConnection.DbCommand .NET abstract class.
''' The native .NET class could be System.Data.OleDb.OleDbCommand, System.Data.SqlClient.SqlCommand, 
''' System.Data.Odbc.OdbcCommand or System.Data.OracleClient.OracleCommand.
''' </summary>
<System.ComponentModel.DefaultProperty("Parameters")>
<ProgId("ADOLibrary.Command")>
<VB6Object("ADODB.Command")>
Public Class ADOCommand
    Inherits ADOElementBase

#Region "m_Command property"

    Friend m_Command As DbCommand

    ''' <summary>
    ''' Library-specific specialization of the Command property.
    ''' </summary>
    Public Sub SetDBCommand(cmd As DbCommand)
        m_Command = cmd
    End Sub
    Public ReadOnly Property Command As DbCommand
        Get
            Return m_Command
        End Get
    End Property
    Public ReadOnly Property OleDbCommand As OleDb.OleDbCommand
        Get
            ' Returns Nothing when the command belongs to another library kind; the rest of
            ' the class uses these properties as kind tests.
            Return TryCast(Command, OleDb.OleDbCommand)
        End Get
    End Property
    Public ReadOnly Property SqlCommand As SqlClient.SqlCommand
        Get
            Return TryCast(Command, SqlClient.SqlCommand)
        End Get
    End Property
    Public ReadOnly Property OdbcCommand As Odbc.OdbcCommand
        Get
            Return TryCast(Command, Odbc.OdbcCommand)
        End Get
    End Property
    Public ReadOnly Property OracleCommand As OracleClient.OracleCommand
        Get
            Return TryCast(Command, OracleClient.OracleCommand)
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance, assigning the <see>ADOConfig.LibraryKind</see>.
    ''' </summary>
    Public Sub New()
        Me.New(ADOConfig.LibraryKind)
        ADOTrace.TraceMethod(Me)
    End Sub

    ''' <summary>
    ''' Initializes a new instance, assigning an explicit <see>LibraryKind</see>.
    ''' </summary>
    Public Sub New(libraryKind As ADOLibraryKind)
        CreateNetObject(libraryKind)
        ' The timeout is set after CreateNetObject because the property writes straight to the
        ' provider command.
        CommandTimeout = 30     ' initializes to a 30 seconds timeout
    End Sub

    ''' <summary>
    ''' Create the native .NET object for a given library kind.
    ''' </summary>
    Protected Overrides Sub CreateNetObject(libraryKind As ADOLibraryKind)
        Select Case libraryKind
            Case ADOLibraryKind.OleDb
                ' An unrecognized library kind leaves m_Command Nothing.
                m_Command = New OleDb.OleDbCommand()
            Case ADOLibraryKind.SqlClient
                m_Command = New SqlClient.SqlCommand()
            Case ADOLibraryKind.Odbc
                m_Command = New Odbc.OdbcCommand()
            Case ADOLibraryKind.OracleClient
                m_Command = New OracleClient.OracleCommand()
        End Select

        MyBase.CreateNetObject(libraryKind)
    End Sub

#End Region

#Region "CommandBehavior"

    Private m_CommandBehavior As CommandBehavior = CommandBehavior.Default

    ''' <summary>
    ''' Gets and sets the <see cref="System.Data.CommandBehavior"/> used when the underlying 
    ''' <see cref="System.Data.Common.DbCommand"/> object returns a data reader.
    ''' </summary>
    Public Property CommandBehavior As CommandBehavior
        Get
            Return m_CommandBehavior
        End Get
        Set(value As CommandBehavior)
            ADOHelpers.CheckEnumValue(value)
            m_CommandBehavior = value
        End Set
    End Property

#End Region

#Region "IgnoreDataSchema"

    ''' <summary>
    ''' The default is read from ADOConfig when the instance is created.
    ''' </summary>
    Private m_IgnoreDataSchema As Boolean = ADOConfig.IgnoreDataSchema

    ''' <summary>
    ''' Gets and sets a Boolean value that indicates whether the converted 
    ''' <see>ADORecordset</see> should ignore the underlying table schema info.
    ''' </summary>
    Public Property IgnoreDataSchema As Boolean
        Get
            Return m_IgnoreDataSchema
        End Get
        Set(value As Boolean)
            m_IgnoreDataSchema = value
        End Set
    End Property

#End Region

#Region "Parameters management (Params property and Prepare method)"

    Private reader As DbDataReader = Nothing

    ''' <summary>
    ''' Set to True if the parameters have already been prepared.
    ''' </summary>
    Friend ParametersExist As Boolean
    ''' <summary>
    ''' True if the parameter properties have been set and therefore 
    ''' the Command.Parameters collection is up-to-date with the Parameters collection.
    ''' </summary>
    Private ParametersPropertiesExist As Boolean

    ''' <summary>
    ''' Ensures that the Parameters collection has the correct number of parameters 
    ''' and that the SQL command is parameterized if there is at least one parameter. 
    ''' This can be forced, for example before calling the Command.Prepare method.
    ''' </summary>
    Friend Sub EnsureParametersExist(Optional force As Boolean = False)
        If ParametersExist AndAlso Not force Then Return
        ' The flag is raised before any work. A later call without force returns at once, even
        ' when no parameters were created here, for instance because the connection was
        ' closed.
        ParametersExist = True
        ParametersValuesAreSynched = False

        If force Then
            ' Forcing discards both the wrapper collection and the provider's collection, so
            ' both are rebuilt from scratch.
            m_Parameters = Nothing
            Command.Parameters.Clear()
        End If

        ' create one or more parameters if necessary
        If Me.CommandType = ADOCommandTypeEnum.adCmdStoredProc Then
            DeriveStoredProcedureParameters(Me.IgnoreReturnParameter)
        ElseIf ADOConnection IsNot Nothing AndAlso ADOConnection.IsOpen Then
            ' Placeholder parameters are only created once a connection is open. Each gets a
            ' positional name, Param1, Param2, ... in placeholder order, and an @ prefix for
            ' SqlClient so the names match the text built by SetCommandText.
            Dim matches() As Match = ADOHelpers.FindPlaceholderMatches(CommandText, False)
            For i As Integer = 0 To matches.Length - 1
                Dim p As New ADOParameter(Me)
                p.Name = $"Param{i + 1}"
                p.Direction = ADOParameterDirectionEnum.adParamInput
                If SqlCommand IsNot Nothing Then
                    ' add @ for SQL Server
                    p.Name = "@" & p.Name
                End If
                Parameters.Add(p, p.Name)
            Next

            ' infer the parameters properties if the kind of statement is unknown
            If matches.Length > 0 AndAlso ADOHelpers.EvalStatementKind(CommandText, CommandType) = SqlStatementKind.Unknown Then
                ' When the statement kind can't be told from the text, types are inferred from
                ' the SQL right away. Otherwise this waits for EnsureParametersProperties.
                EnsureParametersProperties()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the CommandText of the underlying inner command and assign @Param1, @Param2, ... 
    ''' to all the parameters, in the case of SQL Server.
    ''' </summary>
    Private Sub SetCommandText(cmdText As String)
        ' add the @Param1, @Param2, ... placeholder(s), if necessary
        If SqlCommand IsNot Nothing Then
            Dim matches() As Match = ADOHelpers.FindPlaceholderMatches(cmdText, False)
            ' Loop with decreasing index, so that the text is modified in the right place
            For i = matches.Length - 1 To 0 Step -1
                ' Each placeholder is one character long, so the text after it resumes at pos
                ' + 1. Walking the matches from last to first keeps the earlier Index values
                ' valid while the text grows. Example: "a = ? AND b = ?" becomes "a = @Param1
                ' AND b = @Param2", the same names EnsureParametersExist gives SQL Server
                ' parameters.
                Dim pos As Integer = matches(i).Index
                cmdText = $"{cmdText.Substring(0, pos)}@Param{i + 1}{cmdText.Substring(pos + 1)}"
            Next
        End If
        Command.CommandText = cmdText
    End Sub

    ''' <summary>
    ''' This parameters extraction methods queries the database to extract and populate
    ''' the command's parameters.
    ''' </summary>
    Private Sub DeriveStoredProcedureParameters(ignoreReturnValue As Boolean)
        If ADOConnection.IsSqlServerConnection() Then
            DeriveStoredProcedureParameters_SqlServer(ignoreReturnValue)
            Return
        End If

        Command.CommandType = System.Data.CommandType.StoredProcedure
        Command.CommandText = Me.CommandText

        ' preserve the Transaction property so that the command object can be used within a transaction
        Dim tr = Command.Transaction
        ' EnsureTransaction overwrites Command.Transaction with the connection's current
        ' transaction, so derivation runs inside any pending transaction. The saved value is
        ' put back afterwards.
        EnsureTransaction()

        If OleDbCommand IsNot Nothing Then
            OleDb.OleDbCommandBuilder.DeriveParameters(OleDbCommand)
        ElseIf OdbcCommand IsNot Nothing Then
            Odbc.OdbcCommandBuilder.DeriveParameters(OdbcCommand)
        ElseIf OracleCommand IsNot Nothing Then
            OracleClient.OracleCommandBuilder.DeriveParameters(OracleCommand)
        End If

        ' Only position 0 is checked for a return value parameter.
        If ignoreReturnValue AndAlso Command.Parameters.Count > 0 AndAlso Command.Parameters(0).Direction = ParameterDirection.ReturnValue Then
            Command.Parameters.RemoveAt(0)
        End If

        ' convert the parameters collection into parameter objects
        Dim isSqlServerConn As Boolean = ADOConnection.IsSqlServerConnection()
        Dim p As ADOParameter, dnp As DbParameter
        For Each dnp In Command.Parameters
            p = New ADOParameter(Me, dnp, isSqlServerConn)
            Parameters.Add(p, p.Name)
        Next

        ' restore the command's Transaction property
        Command.Transaction = tr

        ' don't re-execute this method
        ParametersExist = True
        ParametersPropertiesExist = True
    End Sub

    Private Sub DeriveStoredProcedureParameters_SqlServer(ignoreReturnValue As Boolean)
        Dim sql As String = ADOHelpers.DropSquareBrackets(Me.CommandText)
        Dim schema As String = "NULL"
        ' Brackets are dropped first, then the name is split at the first dot:
        ' "[dbo].[MyProc]" gives schema N'dbo' and procedure MyProc. Without a dot the schema
        ' argument is NULL. Embedded quotes are doubled so the names stay inside their N'...'
        ' literals.
        Dim p As Integer = sql.IndexOf("."c)
        If p > 0 Then
            schema = "N'" & sql.Substring(0, p).Replace("'", "''") & "'"
            sql = sql.Substring(p + 1)
        End If
        sql = $"exec sp_procedure_params_rowset N'{sql.Replace("'", "''")}',1,{schema},NULL"

        Dim cmdProc As New ADOCommand(Me.LibraryKind)
        ' The catalog query runs on ServiceConnection rather than on this command's
        ' connection, and takes no transaction.
        cmdProc.ActiveConnection = Me.ADOConnection.ServiceConnection
        cmdProc.Command.CommandText = sql
        Dim dt As New DataTable
        Using dr As DbDataReader = cmdProc.Command.ExecuteReader()
            dt.Load(dr)
        End Using
        ' An empty result is treated as an error, not as a procedure without parameters.
        If dt.Rows.Count = 0 Then
            Throw New Exception("sp_procedure_params_rowset returned zero rows")
        End If

        ' Parameters created earlier from placeholders are discarded, and the catalog rows
        ' replace them entirely.
        Parameters.Clear()

        ' create a named parameter for each row in the metaquery
        Dim dir As ADOParameterDirectionEnum, paramType As ADODataTypeEnum
        Dim maxLen As Object, prec As Object, scale As Object, typeName As String
        Dim attr As Integer
        Dim param As ADOParameter
        For Each row As DataRow In dt.Rows
            dir = CType(row("PARAMETER_TYPE"), ADOParameterDirectionEnum)
            ' With ignoreReturnValue the return value row is skipped, so collection positions
            ' match the procedure's arguments one to one.
            If ignoreReturnValue AndAlso dir = ADOParameterDirectionEnum.adParamReturnValue Then Continue For

            ' assign the standard properties
            maxLen = row("CHARACTER_MAXIMUM_LENGTH")
            prec = row("NUMERIC_PRECISION")
            scale = row("NUMERIC_SCALE")
            typeName = CStr(row("TYPE_NAME"))
            paramType = CType(row("DATA_TYPE"), ADODataTypeEnum)
            Select Case paramType
                Case ADODataTypeEnum.adBinary
                    ' binary parameters may be fixed length
                    paramType = ADODataTypeEnum.adVarBinary
                Case ADODataTypeEnum.adChar
                    paramType = ADODataTypeEnum.adVarChar
                Case ADODataTypeEnum.adWChar
                    paramType = ADODataTypeEnum.adVarWChar
            End Select
            param = New ADOParameter(Me)
            param.Name = CStr(row("PARAMETER_NAME"))
            param.Direction = dir
            param.Type = paramType
            ' DBNull catalog values become 0.
            param.Size = CInt(IIf(ADOHelpers.IsDBNull(maxLen), 0, maxLen))
            param.Precision = CByte(IIf(ADOHelpers.IsDBNull(prec), 0, prec))
            param.NumericScale = CByte(IIf(ADOHelpers.IsDBNull(scale), 0, scale))

            ' compute the Attributes property
            attr = 0
            ' Signed
            attr += CInt(IIf(ADOHelpers.reNumericTypes.IsMatch(typeName), ADOParameterAttributesEnum.adParamSigned, 0))
            ' Nullable
            attr += CInt(IIf(CBool(row("IS_NULLABLE")), ADOParameterAttributesEnum.adParamNullable, 0))
            ' Long
            attr += CInt(IIf(ADOHelpers.reTextTypes.IsMatch(typeName), ADOParameterAttributesEnum.adParamLong, 0))
            ' Each flag is added at most once, so the sum equals a bitwise Or of the flags.
            param.Attributes = attr

            ' add this parameter to the collection
            Parameters.Add(param, param.Name)
        Next

        ' don't re-execute this method
        ParametersExist = True
        ParametersPropertiesExist = True
    End Sub

    ''' <summary>
    ''' Refresh the properties of a given ADOProperties collection.
    ''' </summary>
    Protected Friend Overrides Sub RefreshProperties(properties As ADOProperties)
        properties.Add("Output Stream", ADODataTypeEnum.adVariant, 1537, Nothing)
        properties.Add("Preserve On Commit", ADODataTypeEnum.adBoolean, 1536, True)
        properties.Add("Preserve On Abort", ADODataTypeEnum.adBoolean, 1536, True)
    End Sub

    ''' <summary>
    ''' In various occasions, we can postpone the extraction of actual parameters to 
    ''' when the Params property is accessed, to improve performances.
    ''' </summary>
    Friend Sub EnsureParametersProperties()
        ' ParametersPropertiesExist is raised early and reset below when the text has no
        ' tokens, so a later call tries again. A collection the caller built by hand is never
        ' overwritten.
        If ParametersPropertiesExist Then Return
        If Parameters.BuiltManually Then Return
        ParametersPropertiesExist = True

        ' nothing to do if a SQL stored procedure with auto-detected parameters
        If Me.CommandType = ADOCommandTypeEnum.adCmdStoredProc Then Return

        ' search for the first parameter, if any
        Dim matches As MatchCollection = ADOHelpers.reParam.Matches(Me.CommandText)
        If matches.Count = 0 Then
            ParametersPropertiesExist = False
            Return
        End If

        ' reject parameterized batches
        If CommandText.Contains(";") Then
            For Each m As Match In matches
                ' Only a ";" returned as a token by reParam counts as a statement separator;
                ' the Contains test just skips the scan when there is none.
                If m.Value = ";" Then
                    Throw New Exception("Multiple statements with parameters aren't supported")
                End If
            Next
        End If

        ' is the first keyword a SELECT, DELETE, DELETE FROM or UPDATE ? 
        Select Case matches(0).Value.ToLower().Replace(" ", "")
            ' Spaces are removed from the first token, so "DELETE FROM" and "INSERT INTO"
            ' arrive as "deletefrom" and "insertinto".
            Case "select", "delete", "deletefrom", "update"
                ' SELECT .. WHERE x = ? AND y BETWEEN ? AND ?
                ' DELETE .. WHERE x = ? AND y BETWEEN ? AND ?
                ' UPDATE .. WHERE x = ? AND y BETWEEN ? AND ?
                ExtractParameters_SelectDeleteUpdate(Me.CommandText, matches, 0)

            Case "insert", "insertinto"
                ' INSERT INTO .. VALUES (?, ?, ?)
                ExtractParameters_Insert(Me.CommandText, matches, 0)

            ' matchIndex 1 skips the EXEC keyword, so the procedure name is the token after
            ' it.
            Case "exec", "execute"
                ' Execute a stored procedure, extracting parameters from the stored procedure itself
                ExtractParameters_StoredProcedure(Me.CommandText, matches, 1)

            ' Any other leading word is taken as the procedure name itself.
            Case Else
                ' Execute a stored procedure, extracting parameters from the stored procedure itself
                ExtractParameters_StoredProcedure(Me.CommandText, matches, 0)
        End Select
    End Sub

    ''' <summary>
    ''' The stored procedure is queried so that the correct types and properties can be assigned.
    ''' </summary>
    Private Sub ExtractParameters_StoredProcedure(sql As String, matches As MatchCollection, matchIndex As Integer)
        ' Inferring placeholder types from a procedure needs the SQL Server catalog query.
        If Not ADOConnection.IsSqlServerConnection() Then
            Throw New Exception("Parameterized stored procedures with databases other than Microsoft SQL Server aren't supported")
        End If

        ' extract the number of parameter placeholders (e.g. EXEC spMyProc 123, ?, ?), skipping
        ' question marks inside functions  (e.g. MyFun(?,?))
        Dim cmdProc As ADOCommand
        Dim level As Integer = 0
        Dim spName As String = matches(matchIndex).Value
        ' paramList holds one entry per top-level argument, starting with an empty entry for
        ' the first. An entry becomes "?" once a placeholder is seen in it. hasNamedExpr has
        ' room for 101 arguments, indices 0 to 100.
        Dim paramList As New List(Of String) From {""}
        Dim hasNamedExpr(100) As Boolean
        ' here we track for each parameter whether it is a single placeholder ("?")
        ' or an expression that contains other elements
        For i = matchIndex + 1 To matches.Count - 1
            Dim curMatch As Match = matches(i)
            Dim val As String = curMatch.Value
            Dim pos As Integer = curMatch.Index
            ' Commas nested in brackets or function calls belong to the inner call and don't
            ' start a new argument.
            If val = "," AndAlso level = 0 Then
                ' a comma at the first level marks the begin of another parameter
                paramList.Add("")
                Continue For
            End If

            If val = "?" Then
                paramList(paramList.Count - 1) = "?"
            Else
                ' handle special cases
                If val = "(" OrElse curMatch.Groups("fn").Success Then level += 1 Else If val = ")" Then level -= 1
                hasNamedExpr(paramList.Count - 1) = True   ' stores a marker for the current parameter
            End If
        Next

        ' raise an exception if an expression contains a placeholder
        For i = 0 To paramList.Count - 1
            ' "EXEC spX ?, ?" passes. An argument that mixes "?" with any other token, such as
            ' a function call around it, throws.
            If paramList(i) = "?" AndAlso hasNamedExpr(i) Then
                Throw New Exception("Parameters aren't allowed inside expressions")
            End If
        Next

        ' now prepare a nested command that collects the parameters
        cmdProc = New ADOCommand(Me.LibraryKind)
        cmdProc.ActiveConnection = ActiveConnection
        cmdProc.CommandText = spName
        cmdProc.CommandType = ADOCommandTypeEnum.adCmdStoredProc
        ' clone my transaction in the nested command
        EnsureTransaction()
        cmdProc.Command.Transaction = Me.Command.Transaction
        ' The nested command derives the catalog without the return value, so
        ' cmdProc.Parameters(i) is the procedure's i-th argument and lines up with
        ' paramList(i).
        cmdProc.DeriveStoredProcedureParameters(True)

        ' iterate over placeholders and add the corresponding parameters 
        Dim paramIndex As Integer = -1
        ' Catalog parameters are picked by argument position, outer parameters by placeholder
        ' count. In "EXEC spX 5, ?" the placeholder is argument 1 but outer parameter 0.
        For i = 0 To paramList.Count - 1
            If Not paramList(i) = "?" Then Continue For
            Dim pCmd As ADOParameter = cmdProc.Parameters(i)

            ' initialize the outer parameter from the catalog
            paramIndex += 1
            Dim p As ADOParameter = Parameters(paramIndex)
            ' The collection key is renamed before Name changes, since ChangeName needs the
            ' old name to find the entry.
            Parameters.ChangeName(p, p.Name, pCmd.Name)
            ' Placeholders are always treated as input, whatever direction the catalog
            ' reports.
            p.Direction = ADOParameterDirectionEnum.adParamInput
            p.Name = pCmd.Name
            p.Type = pCmd.Type
            p.Size = pCmd.Size
            p.Precision = pCmd.Precision
            p.NumericScale = pCmd.NumericScale
            p.Attributes = pCmd.Attributes
        Next
    End Sub

    ''' <summary>
    ''' Parses the Sql statement to infer the parameters to use. Adds as many parameters as
    ''' needed to the properties of the Parameters collection.
    ''' </summary>
    Private Sub ExtractParameters_SelectDeleteUpdate(sql As String, matches As MatchCollection, matchIndex As Integer)
        ' this is a finite state machine with 
        '  statuses:  collecting fields, collecting tables names, within a filter expression
        '  state:     tracks the presence of inversions, ranges (BETWEEN and IN) and level
        '
        '
        '  SELECT a, b AS c, ff.d
        '  FROM aaa
        '   LEFT OUTER JOIN bbb ON aaa.a = ? AND aaa.b BETWEEN bbb.c AND ?
        '   LEFT OUTER JOIN fff ff ON ff.id = ?
        '  WHERE (udvc.col = ? OR udvc.col IN (?, ?)) AND ? = 1

        Dim fromPos As Integer = -1, fromText As String = Nothing
        ' fromPos marks the start of the table segment. fromText keeps that segment's text up
        ' to the first WHERE, ORDER, GROUP, HAVING or SET. aliasPos > 0 means the select list
        ' is being read, and it points at the current column's start. levels holds one
        ' ExprLevelInfo per open expression, innermost on top.
        Dim aliasPos As Integer = 0, bracketLevel As Integer = 0
        Dim aliasedColumns As New StringDictionary(Of String)
        Dim paramExpr As New List(Of String)
        Dim joined As Boolean = False
        Dim levels As New Stack(Of ExprLevelInfo)

        For i = matchIndex To matches.Count - 1
            Dim curMatch As Match = matches(i)
            Dim value As String = curMatch.Value
            Dim pos As Integer = curMatch.Index
            If curMatch.Groups("keyw").Success Then
                Select Case value.ToLower.Replace(" ", "")
                    Case "select"
                        ' A SELECT seen before any placeholder restarts the select list, as
                        ' for a subselect without parameters. One seen after a placeholder
                        ' sets joined, and after that any further placeholder throws.
                        If paramExpr.Count = 0 Then
                            ' this is the first select statement or a simple subselect with no parameters
                            fromPos = -1
                            If i + 1 < matches.Count Then aliasPos = matches(i + 1).Index
                        Else
                            ' this is a possibly joined table, follow the parameters association
                            joined = True
                        End If

                    Case "delete", "deletefrom", "update", "from"
                        ' These are the keywords that start a segment of tables.
                        fromPos = pos + value.Length
                        aliasPos = 0

                    Case "where", "order", "group", "having", "set"
                        ' These are the keywords that end a segment of columns and tables
                        If fromPos < 0 Then Throw New Exception("FROM clause missing")
                        If fromText Is Nothing Then
                            ' memorize only the first time an end clause keyword is seen
                            fromText = sql.Substring(fromPos, pos - fromPos)
                        End If
                        While levels.Count > 0
                            levels.Peek.ProcessEnd(pos, sql, paramExpr)
                            levels.Pop()
                        End While
                        levels.Push(New ExprLevelInfo(pos + value.Length))

                    Case "top"
                        ' handle explicit aliases like SELECT TOP 5 ..., SELECT TOP 5 WITH TIES ...
                        If i + 2 < matches.Count Then aliasPos = matches(i + 2).Index

                    Case "as"
                        ' handle explicit aliases like SELECT ... col AS newColName ...
                        If aliasPos > 0 AndAlso bracketLevel = 0 AndAlso i + 1 < matches.Count Then
                            Dim aliasName As String = matches(i + 1).Value
                            Dim expr As String = sql.Substring(aliasPos, pos - aliasPos)
                            If Not aliasedColumns.ContainsKey(aliasName) Then
                                aliasedColumns.Add(aliasName, expr)
                            End If
                        End If

                    Case "exec"
                        ' a sub-statement is parsed as a stored procedure, so never introduce nested subcommands here.
                        If paramExpr.Count > 0 Then Throw New Exception("EXEC keyword not allowed after one or more parameters")
                        ' The rest of the text is parsed as a stored procedure call, and this
                        ' parse ends here.
                        ExtractParameters_StoredProcedure(sql, matches, i + 1)
                        Return
                End Select

            Else
                ' While the select list is read, only brackets and top-level commas matter. A
                ' top-level comma moves aliasPos to the next column.
                If aliasPos > 0 Then
                    ' we are waiting for the alias part in a statement
                    If value.EndsWith("(") Then
                        bracketLevel += 1
                    ElseIf value.EndsWith(")") Then
                        bracketLevel -= 1
                    ElseIf value = "," AndAlso bracketLevel = 0 AndAlso i + 1 < matches.Count Then
                        aliasPos = matches(i + 1).Index
                    End If

                ElseIf levels.Count = 0 Then
                    ' anything is fine

                ElseIf value = "?" Then
                    ' use of a parameter
                    If joined Then Throw New Exception("Parameters related to unrelated (non-JOINED) tables aren't supported")
                    ' A placeholder after a subselect that follows earlier placeholders can't
                    ' be tied to a column of the first FROM list, hence the exception above.
                    levels.Peek.ProcessParam(pos, sql, paramExpr)

                ElseIf value = "(" OrElse curMatch.Groups("fn").Success Then
                    ' detect function invocation and eat enclosing "(" ")"
                    levels.Push(New ExprLevelInfo(pos + value.Length))

                ElseIf value = ")" Then
                    ' close a previous bracket
                    levels.Peek.ProcessEnd(pos, sql, paramExpr)
                    levels.Pop()

                ElseIf curMatch.Groups("and").Success OrElse value = "," Then
                    ' treats AND and OR a common boolean operator, and calls process-end then
                    ' push a new level (BETWEEN and IN keys aren't between the two swinging keywords)
                    Dim level As ExprLevelInfo = levels.Peek
                    ' The AND of "BETWEEN a AND b" doesn't end the expression; only
                    ' BetweenPending is cleared. Commas inside a pending IN list keep the
                    ' current level, so every placeholder in the list is tied to the same
                    ' left-hand side.
                    If ADOHelpers.IsAnyOf(value, {"and"}) AndAlso level.BetweenPending Then
                        level.BetweenPending = False
                        If level.ParamPos > 0 Then
                            ' process the last one, if we are waiting for it
                            level.ProcessEnd(pos, sql, paramExpr)
                        End If
                    ElseIf level.InPending Then
                        ' continue collecting the list of parameters
                    Else
                        ' otherwise push a new level
                        level.ProcessEnd(pos, sql, paramExpr)
                        ' Any other AND, OR or comma closes the current expression and starts
                        ' a new one right after the token.
                        levels.Pop()
                        levels.Push(New ExprLevelInfo(pos + curMatch.Length))
                    End If

                ElseIf curMatch.Groups("cmp").Success Then
                    levels.Peek.ProcessCmp(pos, value)

                ElseIf curMatch.Groups("betw").Success Then
                    levels.Peek.ProcessBetween(pos, value)

                ElseIf curMatch.Groups("in").Success Then
                    levels.Peek.ProcessIn(pos, value)
                End If

            End If
        Next

        ' No clause keyword was seen, so the table segment runs to the end of the text. Levels
        ' are pushed only after a clause keyword, which also sets fromText, so none can be
        ' open in this branch.
        If fromText Is Nothing Then
            ' a subselect at the end of a nested command
            If fromPos < 0 Then Throw New Exception("FROM clause missing")
            fromText = sql.Substring(fromPos)
        ElseIf levels.Count > 0 Then
            ' The last expression ends at the end of the text.
            levels.Peek.ProcessEnd(sql.Length, sql, paramExpr)
        End If

        ' execute a "select ... where 1=0" query and extract the parameters
        ExtractParametersFromSchemaTable(fromText, paramExpr, aliasedColumns)
    End Sub

    ''' <summary>
    ''' Parse the INSERT statement to build the "default" parameter objects.
    ''' </summary>
    Private Sub ExtractParameters_Insert(sql As String, matches As MatchCollection, matchIndex As Integer)
        ' Example: "INSERT INTO t(a, b, c) VALUES (?, 5, ?)" gives tableName " t" and, after
        ' the final loop, paramExpr {"a", "c"}, the columns fed by placeholders.
        Dim tablePos As Integer = -1, tableName As String = Nothing, updColumns As New List(Of String)
        ' states: 0=idle, 1=inside WITH hints, 2=waiting for the column list, 3=in column list, 4=after column list, 5=in VALUES list
        Dim parenLevel As Integer = 0, state As Integer = 0
        ' paramExpr starts with one empty entry for the first value. A comma at depth 1 of the
        ' VALUES list starts the next entry.
        Dim paramExpr As New List(Of String) From {""}

        For i = matchIndex To matches.Count - 1
            Dim curMatch As Match = matches(i)
            Dim value As String = curMatch.Value
            Dim pos As Integer = curMatch.Index

            If curMatch.Groups("keyw").Success Then
                ' handle state transitions
                Select Case value.ToLower.Replace(" ", "")
                    Case "select"
                        ' this is a subselect used as source of the insert, parse it and exit, ignoring any 
                        ' (impossible) additional keyword
                        ExtractParameters_SelectDeleteUpdate(sql, matches, i)
                        Return

                    Case "insert", "insertinto"
                        tablePos = pos + value.Length
                        state = 2

                    Case "from"
                        tablePos = pos + value.Length
                    Case "values"
                        ' VALUES is only accepted right after a closed column list (state 4).
                        ' With no column list (state 2) the statement is rejected, because
                        ' placeholders could not be tied to columns.
                        If state = 2 Then Throw New Exception("INSERT statements require an explicit list of columns")
                        If state <> 4 Then Throw New Exception("Unexpected VALUES keyword")
                        state = 5
                        parenLevel = 0

                    Case "with"
                        ' handle the WITH syntax
                        tableName = sql.Substring(tablePos, pos - tablePos)
                        state = 1
                End Select

            ElseIf state = 1 AndAlso value = "(" Then
                ' handle the WITH syntax, tracking the level
                parenLevel += 1
            ElseIf state = 1 AndAlso value = ")" Then
                ' handle the WITH syntax, tracking the level
                parenLevel -= 1
                If parenLevel = 0 Then state = 2
            ElseIf state = 2 Then
                ' wait for the start of the column list
                If value.Contains("(") Then
                    ' handle a case like INSERT INTO mytable(a, b) VALUES(..)
                    If tableName Is Nothing Then tableName = sql.Substring(tablePos, pos + value.IndexOf("(") - tablePos)
                    state = 3
                End If
            ElseIf state = 3 Then
                ' collect column names
                If value = ")" Then
                    state = 4
                ElseIf value <> "," Then
                    updColumns.Add(value)
                End If
            ElseIf state = 5 Then
                ' extracts expressions like (udvlam_edi.col, udvlam_edi.col2, ? * 1.22, ?)
                If value = "(" Then
                    parenLevel += 1
                ElseIf value = ")" Then
                    parenLevel -= 1
                ElseIf value = "," AndAlso parenLevel = 1 Then
                    paramExpr.Add("")
                    If updColumns.Count < paramExpr.Count Then
                        Throw New Exception("Column count and VALUES count don't match")
                    End If
                ElseIf value = "?" Then
                    paramExpr(paramExpr.Count - 1) = "?"
                Else
                    ' Any other token inside a value marks its column as an expression by
                    ' clearing the column's name. A function token opens a bracket level of
                    ' its own.
                    updColumns(paramExpr.Count - 1) = ""
                    If curMatch.Groups("fn").Success Then parenLevel += 1
                End If
            End If
        Next

        ' check that placeholder and columns count match
        If updColumns.Count <> paramExpr.Count Then
            Throw New Exception("Column count and VALUES count don't match")
        End If
        ' Walking backwards lets RemoveAt drop non-placeholder values without shifting the
        ' entries still to be visited. What remains are the column names of the placeholders,
        ' in order.
        For i = paramExpr.Count - 1 To 0 Step -1
            If paramExpr(i) = "?" Then
                ' A placeholder whose value also holds other tokens has lost its column name,
                ' so it can't be typed and is rejected.
                If updColumns(i).Length = 0 Then Throw New Exception("Parameters aren't allowed inside expressions")
                paramExpr(i) = updColumns(i)
            Else
                paramExpr.RemoveAt(i)
            End If
        Next

        ' execute a "select ... where 1=0" query and extract the parameters
        ExtractParametersFromSchemaTable(tableName, paramExpr, Nothing)
    End Sub

    ''' <summary>
    ''' Runs a "SELECT ... WHERE 1=0" query and use the result table's SchemaTable to
    ''' infer and assign properties to all parameters.
    ''' </summary>
    Private Sub ExtractParametersFromSchemaTable(fromText As String, paramExpr As List(Of String), aliasedColumns As StringDictionary(Of String))
        Dim params() As String = paramExpr.ToArray
        ' Alias names can't be used in a SELECT list run against the FROM text, so each is
        ' replaced by the expression it stands for.
        If aliasedColumns IsNot Nothing AndAlso aliasedColumns.Count > 0 Then
            ' substitute aliased column names with the corresponding column values
            For i As Integer = 0 To params.Length - 1
                If aliasedColumns.ContainsKey(params(i)) Then params(i) = aliasedColumns(params(i))
            Next
        End If

        ' run a fake query to get SchemaTable
        Dim sql As String = String.Join(", ", params)
        ' No expressions give SELECT *. Example: paramExpr {"x", "y"} with fromText " t " runs
        ' "SELECT x, y FROM  t  WHERE 1=0", which returns column metadata and no rows.
        If sql.Length = 0 Then sql = "*"
        sql = $"SELECT {sql} FROM {fromText} WHERE 1=0"
        Dim cmd As New ADOCommand(Me.LibraryKind)
        ' The metadata query runs on ServiceConnection and takes no transaction.
        cmd.ActiveConnection = ADOConnection.ServiceConnection
        cmd.Command.CommandText = sql
        Dim schema As DataTable
        Using dr As DbDataReader = cmd.Command.ExecuteReader(CommandBehavior.SchemaOnly)
            schema = dr.GetSchemaTable()
        End Using

        ' assign the properties of each parameter from the corresponding column in the schema
        For i As Integer = 0 To Parameters.Count - 1
            ' associate a parameter with the corresponding column in the metaquery
            Dim p As ADOParameter = Parameters(i)
            ' Schema row i describes paramExpr(i) and is applied to Parameters(i). The
            ' expression list must therefore be in placeholder order and hold at least as many
            ' entries as Parameters.
            Dim row As DataRow = schema.Rows(i)
            ' the column's data type, used to detect signed and fixed-scale types
            Dim dataType As String = row("DataType").ToString()

            ' assign the standard properties
            p.Size = CInt(row("ColumnSize"))
            ' the NumericScale is reported as 255 for many types
            p.NumericScale = CByte(IIf(ADOHelpers.reNumericScale.IsMatch(dataType), 0, row("NumericScale")))
            p.Precision = CByte(row("NumericPrecision"))
            ' The ADO type comes from the provider-specific type code, so the mapping depends
            ' on LibraryKind.
            p.Type = ADOHelpers.FromProviderDataType(CInt(row("ProviderType")), Me.LibraryKind, p.Size, ADOConnection)

            ' compute the Attributes property
            Dim attr As Integer = 0
            ' Signed
            attr += CInt(IIf(ADOHelpers.reParamSigned.IsMatch(dataType), ADOParameterAttributesEnum.adParamSigned, 0))
            ' Nullable
            attr += CInt(IIf(CBool(row("AllowDBNull")), ADOParameterAttributesEnum.adParamNullable, 0))
            ' Long
            attr += CInt(IIf(CBool(row("IsLong")), ADOParameterAttributesEnum.adParamLong, 0))
            p.Attributes = attr
        Next
    End Sub

    ''' <summary>
    ''' A helper class to track the current pending operation at a given nesting
    ''' level, useful to derive the type and value of a parameter by looking at adjacent
    ''' columns expression.
    ''' </summary>
    Private Class ExprLevelInfo
        ''' <summary>
        ''' Pos is where this expression's text starts. CmpStart and CmpEnd bracket the last
        ''' comparison, BETWEEN or IN token. ParamPos &gt; 0 means a placeholder was seen. A
        ''' position of 0 stands for "not seen", because a real position always lies past the
        ''' leading keyword.
        ''' </summary>
        Public Pos As Integer
        Public CmpStart As Integer
        Public CmpEnd As Integer
        Public BetweenStart As Integer
        Public BetweenEnd As Integer
        Public BetweenPending As Boolean
        Public InPending As Boolean
        Public ParamPos As Integer
        Public Processed As Boolean   ' True if last param has been collected

        Public Sub New(pos As Integer)
            Me.Pos = pos
        End Sub
        Public Sub ProcessCmp(pos As Integer, value As String)
            CmpStart = pos
            CmpEnd = pos + value.Length
        End Sub
        Public Sub ProcessBetween(pos As Integer, value As String)
            CmpStart = pos
            CmpEnd = pos + value.Length
            ' this status variable is used to skip processing of between ... and
            BetweenPending = True
        End Sub
        Public Sub ProcessIn(pos As Integer, value As String)
            CmpStart = pos
            CmpEnd = pos + value.Length
            ' this status variable is used to keep collecting the IN (...) list
            InPending = True
        End Sub
        ''' <summary>
        ''' When the operator is already seen, the left-hand side is the expression: for "x = ?"
        ''' this adds "x". While an IN list is pending, Processed stays False, so each
        ''' placeholder at this level adds the same left-hand side again.
        ''' </summary>
        Public Sub ProcessParam(pos As Integer, sql As String, paramExpr As List(Of String))
            ParamPos = pos
            If CmpStart > 0 Then
                paramExpr.Add(sql.Substring(Me.Pos, CmpStart - Me.Pos).Trim)
                If Not InPending Then Processed = True
            End If
        End Sub
        ''' <summary>
        ''' A placeholder that came before the operator takes the right-hand side, up to the end
        ''' position: for "? = t.col" this adds "t.col". A placeholder with no operator at all
        ''' throws.
        ''' </summary>
        Public Sub ProcessEnd(pos As Integer, sql As String, paramExpr As List(Of String))
            If InPending Then Processed = True
            If ParamPos > 0 AndAlso Not Processed Then
                If CmpEnd = 0 Then Throw New Exception("Comparison operator not found")
                paramExpr.Add(sql.Substring(CmpEnd, pos - CmpEnd).Trim)
                Processed = True
            End If
        End Sub
    End Class

#End Region

#Region "Synch parameters methods"

    Private m_IgnoreReturnParameter As Boolean

    Public Property IgnoreReturnParameter As Boolean
        Get
            Return m_IgnoreReturnParameter
        End Get
        Set(value As Boolean)
            m_IgnoreReturnParameter = value
        End Set
    End Property

    ''' <summary>
    ''' True if the Command.Parameters collection matches the Parameters collection
    ''' and only values have to be copied.
    ''' </summary>
    Friend ParametersValuesAreSynched As Boolean

    ''' <summary>
    ''' Ensures that parameters in the Command.Parameters collection are synchronized
    ''' with the Parameters parameters.
    ''' </summary>
    Friend Sub EnsureParameterSynched()
        ' Fast path: the provider collection already mirrors Parameters one to one and in the
        ' same order, so only values are converted and copied by position.
        If ParametersValuesAreSynched Then
            ' in this case only values are synched
            ' the parameters exist in the collection, and have the same name as this object
            For i As Integer = 0 To Parameters.Count - 1
                Dim p As ADOParameter = Parameters(i)
                Command.Parameters(i).Value = ADOHelpers.ConvertToDatabaseValue(p.Type, p.Value)
            Next
        Else
            ' any reference to the inner parameter objects are now invalid
            Command.Parameters.Clear()
            Dim p As ADOParameter
            Dim dnp As DbParameter
            ' recreate the inner parameters
            For Each p In Parameters
                Dim paramName As String = p.Name
                ' Output and return value parameters are always created, named or not, so
                ' their values can be read back. Input parameters need both a type and a name
                ' here.
                If p.Direction = ADOParameterDirectionEnum.adParamReturnValue OrElse
                    p.Direction = ADOParameterDirectionEnum.adParamOutput Then
                    ' output parameters must be added even with no name
                    dnp = p.CreateNetParameter()
                    Command.Parameters.Add(dnp)
                ElseIf p.Type <> ADODataTypeEnum.adEmpty AndAlso Not String.IsNullOrEmpty(paramName) Then
                    ' get type and name and recreate a new command's parameter object
                    dnp = p.CreateNetParameter()
                    Command.Parameters.Add(dnp)
                Else
                    ' an anonymous parameter must have a well-formed name if the underlying provider is SQL Server
                    If String.IsNullOrEmpty(paramName) Then paramName = $"Param{Command.Parameters.Count + 1}"
                    Parameters.AddWithValue(paramName, p.Value)
                End If
            Next
            ' From here on only values are copied, until CommandText changes or parameters are
            ' rebuilt.
            ParametersValuesAreSynched = True
        End If
    End Sub

    ''' <summary>
    ''' Ensure that the InnerCommand.Transaction reflects the current transaction
    ''' of the Connection object .
    ''' </summary>
    Friend Sub EnsureTransaction()
        ' The innermost open transaction, at the top of the connection's stack, is used. With
        ' none, the reference is cleared so the command doesn't keep a finished transaction.
        If Me.ADOConnection IsNot Nothing AndAlso Me.ADOConnection.Transactions.Count > 0 Then
            Command.Transaction = Me.ADOConnection.Transactions.Peek
        Else
            Command.Transaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Set the CommandText and substitute parameters names in lieu of the placeholders
    ''' if the LibraryKind is SQL Server.
    ''' </summary>
    Private Sub EnsureCommandText(text As String)
        If SqlCommand IsNot Nothing Then
            ' replace the placeholder(s) with the parameter names
            Dim matches() As Match = ADOHelpers.FindPlaceholderMatches(text, False)
            ' Loop with decreasing index, so that the text is modified in the right place
            For i = matches.Length - 1 To 0 Step -1
                Dim pos As Integer = matches(i).Index
                ' Placeholder i takes the name of Parameters(i), so Parameters must hold at
                ' least as many entries as the text has placeholders. A missing @ is prefixed
                ' because SqlClient refers to parameters by name in the text.
                Dim paramName As String = Parameters(i).Name
                If Not paramName.StartsWith("@") Then paramName = $"@{paramName}"
                text = $"{text.Substring(0, pos)}{paramName}{text.Substring(pos + 1)}"
            Next
        End If
        Command.CommandText = text
    End Sub

#End Region

    Friend Sub CopyParameterValues()
        ' copy the parameter values back to the collection, so the app
        ' can read values returned by a stored procedure or scalar functions
        For i As Integer = 0 To Parameters.Count - 1
            ' Values are copied by position, so both collections must be in the same order,
            ' with at least as many provider entries.
            If Command.Parameters(i).Direction <> ParameterDirection.Input Then Parameters(i).Value = ADOHelpers.ToVB6VariantType(Command.Parameters(i).Value)
        Next
    End Sub

#Region "ActiveConnection property"

    Private m_ActiveConnection As ADOConnection

    ''' <summary>
    ''' The property to which the associated Connection object is assigned. Only legal value
    ''' is a string or a <see>Connection</see> object. If a string is assigned, the it must
    ''' look like a connection string, and a <see>Connection</see> object is internally 
    ''' created before opening the session, and internally assigned.
    ''' </summary>
    Public Property ActiveConnection As Object
        Get
            ADOTrace.TraceMethodReturn(Me, m_ActiveConnection)
            Return m_ActiveConnection
        End Get
        Set(value As Object)
            value = ADOHelpers.GetRealValue(value)
            ADOTrace.TraceMethod(Me, value)
            Dim connection As ADOConnection = Nothing
            Dim ado As ADOConnection

            ' Nothing detaches the command. An ADOConnection must be open and of the same
            ' library kind. A string opens a new connection of this command's kind. Anything
            ' else is a type mismatch.
            If value Is Nothing Then
            ElseIf TypeOf value Is ADOConnection Then
                ado = CType(value, ADOConnection)
                ' check that the two are of the same libraryKind
                ADOHelpers.CheckLibraryKind(Me, ado, "LibraryKind property mismatch")
                ' the connection must be open
                If Not ado.IsOpen Then ADOException.SessionRequired()
                connection = ado
            ElseIf TypeOf value Is String Then
                ' open a new connection, using the string as the connection string
                ado = New ADOConnection(Me.LibraryKind, Nothing)
                ado.Open(value.ToString(), Nothing, Nothing, -1)
                connection = ado
            Else
                ADOException.TypeMismatch()
            End If

            m_ActiveConnection = connection
            If connection IsNot Nothing Then
                ' The provider command always follows the wrapper's connection, including
                ' Nothing.
                Command.Connection = connection.Connection
            Else
                Command.Connection = Nothing
            End If
        End Set
    End Property

    Friend ReadOnly Property ADOConnection As ADOConnection
        Get
            Return m_ActiveConnection
        End Get
    End Property

#End Region

#Region "CommandText property"

    Private m_CommandText As String = ""

    ''' <summary>
    ''' Gets and sets the CommandText to be executed.
    ''' </summary>
    Public Property CommandText As String
        Get
            ADOTrace.TraceMethodReturn(Me, m_CommandText)
            Return m_CommandText
        End Get
        Set(value As String)
            ADOTrace.TraceMethod(Me, value)
            value = ADOHelpers.FixNullString(value)
            ' Only a real change resets state. A collection the caller built by hand survives
            ' the change, while an automatic one is dropped so it is rebuilt for the new text.
            If m_CommandText <> value Then
                m_CommandText = value
                ' invalidate the Params property if it wasn't built manually by called Append() or Prepare()
                If Not Parameters.BuiltManually Then
                    m_Parameters = Nothing
                    ParametersExist = False
                End If

                ' the text may have changed and possibly the number of parameters, too
                ParametersValuesAreSynched = False
                ParametersPropertiesExist = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Guess the actual CommandText to use so that more of the same statement can be substituted
    ''' if placeholders are used.
    ''' </summary>
    ''' <param name="secondAttempt">True if this method was already called and the first attempt failed.</param>
    Friend Sub PrepareInnerCommand(Optional secondAttempt As Boolean = False)
        Dim cmdText As String = Me.CommandText
        ' The guess is kept in a local, so CommandType itself stays adCmdUnknown. The tests
        ' run in order: SQL keyword, any whitespace, table or view pattern (first attempt
        ' only), otherwise stored procedure. A second attempt skips the table guess, so a name
        ' that failed as a table is retried as a procedure.
        Dim cmdType As ADOCommandTypeEnum = Me.CommandType

        ' run some heuristics to guess the statement type (protect from accessing CommandType multiple times)
        If cmdType = ADOCommandTypeEnum.adCmdUnknown Then
            ' try to infer from CommandText
            If ADOHelpers.reSqlCommand.IsMatch(cmdText) Then
                ' looks like a CREATE, UPDATE, INSERT, DELETE, ALTER, etc. Clearly a text statement
                cmdType = ADOCommandTypeEnum.adCmdText
            ElseIf ADOHelpers.reSpace.IsMatch(cmdText) Then
                ' if it contains a blank, it is clearly a statement
                cmdType = ADOCommandTypeEnum.adCmdText
            ElseIf Not secondAttempt AndAlso ADOHelpers.reSqlView.IsMatch(cmdText) Then
                ' looks like the name of a table or a view
                cmdType = ADOCommandTypeEnum.adCmdTable
            Else
                ' All the other patterns are likely tables or stored procedures. Defaults 
                ' to stored procedure to the risk of generating an error on a table-name pattern
                cmdType = ADOCommandTypeEnum.adCmdStoredProc
            End If
        End If

        ' if this is a table name, then prepend with a SELECT * FROM statement
        If Me.CommandType = ADOCommandTypeEnum.adCmdTable OrElse Me.CommandType = ADOCommandTypeEnum.adCmdUnknown AndAlso cmdType = ADOCommandTypeEnum.adCmdTable Then
            ' Table names, given explicitly or guessed, are wrapped in a SELECT statement.
            cmdText = ADOHelpers.BuildSelectStatement(cmdText, Nothing, Nothing)
        End If

        ' update the actual command (assign the command type to the net command)
        Command.CommandType = FromADOCommandType(cmdType)
        ' converts CommandText to include parameter placeholders
        SetCommandText(cmdText)

        ' A second attempt only rewrites the text and type; parameters from the first attempt
        ' are kept.
        If Not secondAttempt Then            ' first attempt
            ' create missing parameters
            EnsureParametersExist()
            ' the SQL action may now be build
            EnsureParameterSynched()
            ' the placeholders take the names of the parameters, as in Execute
            EnsureCommandText(cmdText)
        End If
    End Sub

#End Region

#Region "CommandType property"

    Private m_CommandType As ADOCommandTypeEnum = ADOCommandTypeEnum.adCmdUnknown
    ''' <summary>
    ''' Gets and sets the command type.
    ''' </summary>
    Public Property CommandType As ADOCommandTypeEnum
        Get
            ADOTrace.TraceMethodReturn(Me, m_CommandType)
            Return m_CommandType
        End Get
        Set(value As ADOCommandTypeEnum)
            ADOTrace.TraceMethod(Me, value)
            ' The value is validated, with adCmdUnknown accepted, before it is stored.
            FromADOCommandType(value, True)
            m_CommandType = value
        End Set
    End Property

    Friend Function FromADOCommandType(value As ADOCommandTypeEnum, Optional acceptUnknown As Boolean = False) As System.Data.CommandType
        Select Case value
            ' adCmdTable runs as Text because the table name is wrapped in a SELECT before
            ' execution.
            Case ADOCommandTypeEnum.adCmdText, ADOCommandTypeEnum.adCmdTable
                Return System.Data.CommandType.Text
            Case ADOCommandTypeEnum.adCmdStoredProc
                Return System.Data.CommandType.StoredProcedure
            Case ADOCommandTypeEnum.adCmdTableDirect
                Return System.Data.CommandType.TableDirect
            Case ADOCommandTypeEnum.adCmdUnknown
                If acceptUnknown Then
                    ' accepted, defaults to a text command
                Else
                    ADOException.WrongArgument()
                End If
            Case ADOCommandTypeEnum.adCmdFile
                ' not supported
                ADOException.WrongArgument()
            Case Else
                ADOException.WrongArgument()
        End Select
        ' adCmdUnknown, when accepted, runs as a Text command.
        Return System.Data.CommandType.Text
    End Function

    Friend Function ToADOCommandType(value As CommandType, commandText As String) As ADOCommandTypeEnum
        Select Case value
            Case System.Data.CommandType.Text
                ' Text that isn't a SELECT is reported as adCmdTable.
                If ADOHelpers.IsSelectStatement(commandText) Then
                    Return ADOCommandTypeEnum.adCmdText
                Else
                    Return ADOCommandTypeEnum.adCmdTable
                End If
            Case System.Data.CommandType.TableDirect
                Return ADOCommandTypeEnum.adCmdTableDirect
            Case System.Data.CommandType.StoredProcedure
                Return ADOCommandTypeEnum.adCmdStoredProc
            Case Else
                Throw New ArgumentException()
        End Select
    End Function

#End Region

#Region "CommandTimeout Property"

    ''' <summary>
    ''' Gets and sets the time in seconds to wait for an inner command execute-method call.
    ''' A value of 0 means no limit.
    ''' </summary>
    Public Property CommandTimeout As Integer
        Get
            ADOTrace.TraceMethodReturn(Me, Command.CommandTimeout)
            Return Command.CommandTimeout
        End Get
        Set(value As Integer)
            ADOTrace.TraceMethod(Me, value)
            ' Negative timeouts are rejected. The value is held only by the provider command.
            ADOHelpers.CheckNonNegative(value)
            Command.CommandTimeout = value
        End Set
    End Property

#End Region

#Region "Name property"

    Private m_Name As String

    ''' <summary>
    ''' Gets and sets the name for the ADOCommand object.
    ''' </summary>
    Public Property Name As String
        Get
            ADOTrace.TraceMethodReturn(Me, m_Name)
            Return m_Name
        End Get
        Set(value As String)
            ADOTrace.TraceMethod(Me, value)
            ' The name can only be changed while no connection is assigned.
            If ActiveConnection IsNot Nothing Then ADOException.InvalidContext()
            m_Name = value
        End Set
    End Property

#End Region

#Region "Parameters property"

    Private m_Parameters As ADOParameters     ' an ADOParameter collection

    ''' <summary>
    ''' Gets the ADOParameter collection property.
    ''' </summary>
    <DispId(0)>
    Public ReadOnly Property Parameters As ADOParameters
        Get
            ' lazily initialized 
            If m_Parameters Is Nothing Then m_Parameters = New ADOParameters(Me)
            Return m_Parameters
        End Get
    End Property

#End Region

    Friend ExecuteThread As Thread

    Public ReadOnly Property State As Integer
        Get
            ADOTrace.TraceMethodReturn(Me, 0)
            ' 4 = executing, 0 = closed
            If ExecuteThread Is Nothing Then Return ADOObjectStateEnum.adStateClosed Else Return ADOObjectStateEnum.adStateExecuting
        End Get
    End Property

    ' constant from MSDN that indicates that the Dialect property is Standard SQL
    Private Const SqlDialectGuid As String = "{C8B521FB-5CF3-11CE-ADE5-00AA0044773D}"

    <Obsolete("The CommandStream property isn't supported. This replacement property always returns Nothing. Assigning it a non-Nothing value throws an exception.")>
    Public Property CommandStream As Object
        Get
            Return Nothing
        End Get
        Set(value As Object)
            If value IsNot Nothing Then
                ADOHelpers.RaiseUnsupportedMember(Me, "The CommandStream property isn't supported. This replacement property always " &
                                                  "returns Nothing. Assigning it a non-Nothing value throws an exception.")
            End If
        End Set
    End Property

    <Obsolete("The Dialect property isn't supported. This replacement property always the GUID corrisponding to Standard SQL dialect, and throws if a different value is assigned.")>
    Public Property Dialect As String
        Get
            Return SqlDialectGuid
        End Get
        Set(value As String)
            ' The comparison uses the upper-cased value, so the GUID is accepted in any letter
            ' case. Nothing is rejected.
            If value Is Nothing OrElse value.ToUpper() <> SqlDialectGuid Then
                ADOHelpers.RaiseUnsupportedMember(Me, "The Dialect property isn't supported. This replacement property always " &
                                                  "the GUID corrisponding to Standard SQL dialect, and throws if a different value is assigned.")
            End If
        End Set
    End Property

    <Obsolete("The NamedParameters property isn't supported. This replacement property always returns False. Assigning True to it throws an exception.")>
    Public Property NamedParameters As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                ADOHelpers.RaiseUnsupportedMember(Me, "The NamedParameters property isn't supported. This replacement property always " &
                                                  "returns False. Assigning True to it throws an exception.")
            End If
        End Set
    End Property

    <Obsolete("The CommandPrepared property isn't supported. This replacement property always returns False. Assigning True to it throws an exception.")>
    Public Property Prepared As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                ADOHelpers.RaiseUnsupportedMember(Me, "The CommandPrepared property isn't supported. This replacement property always " &
                                                  "returns False. Assigning True to it throws an exception.")
            End If
        End Set
    End Property

    Public Function CreateParameter(Optional name As String = Nothing,
                                    Optional type As ADODataTypeEnum = ADODataTypeEnum.adEmpty,
                                    Optional direction As ADOParameterDirectionEnum = ADOParameterDirectionEnum.adParamInput,
                                    Optional size As Integer = 0,
                                    Optional value As Object = Nothing) As ADOParameter
        value = ADOHelpers.GetRealValue(value)
        ADOTrace.TraceMethod(name, type, direction, size, value)
        Dim p As New ADOParameter(Me)
        p.Name = name
        p.Type = type
        p.Direction = direction
        ' A size of 0 or less leaves the parameter's default size. A missing value leaves
        ' Value unassigned.
        If size > 0 Then p.Size = size
        ' assign the value only if specified
        If value IsNot Nothing Then p.Value = ADOHelpers.ToVB6VariantType(value)
        ADOTrace.TraceReturn(Me, p)
        Return p
    End Function

    ''' <summary>
    ''' Executes the query, SQL statement, or stored procedure specified in the CommandText property and 
    ''' returns a Recordset object containing any returned records.
    ''' </summary>
    Public Function Execute(Optional ByRef recordsAffected As Object = Nothing,
                            Optional parameters As Object = Nothing,
                            Optional options As Integer = -1) As ADORecordset
        ADOTrace.TraceMethod(Me, recordsAffected, parameters, options)

        ' modify the Options if necessary
        If options = ADOExecuteOptionEnum.adOptionUnspecified Then options = 0

        ' save the current CommandType, it can be temporarily changed
        Dim previousCommandType As ADOCommandTypeEnum = CommandType

        ' the command type bits in the options
        Dim all As ADOCommandTypeEnum = ADOCommandTypeEnum.adCmdText Or ADOCommandTypeEnum.adCmdTable Or
                                        ADOCommandTypeEnum.adCmdStoredProc Or ADOCommandTypeEnum.adCmdTableDirect
        ' Command type bits in options override CommandType for this call. ExecuteCore puts
        ' the previous value back only when a database error occurs.
        If (options And all) <> 0 Then CommandType = CType(options And all, ADOCommandTypeEnum)

        ' determine the type of the SQL statement, if possible
        Dim stmtKind As SqlStatementKind
        ' The no-records flag wins over the stream flag when both are set.
        If (options And ADOExecuteOptionEnum.adExecuteNoRecords) <> 0 Then
            ' if the "no records" flag is on, this is definitely an action with no Recordset return
            stmtKind = SqlStatementKind.Action
        ElseIf (options And ADOExecuteOptionEnum.adExecuteStream) <> 0 Then
            ' if the stream flag is on, this is definitely a statement that returns a stream
            stmtKind = SqlStatementKind.StreamReturning
        Else
            ' otherwise try to detect the type of SQL statement
            stmtKind = ADOHelpers.EvalStatementKind(Me.CommandText, CommandType)
        End If

        ' ensure that parameters are valid and have a value, if specified
        EnsureParametersExist()
        ' Parameters are built and copied to the provider before WillExecute fires.
        EnsureParameterSynched()

        ' fire the WillExecute event
        Dim evstat As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK
        Dim newCommandText As String = Me.CommandText
        Dim newCursorType As ADOCursorTypeEnum = ADOHelpers.EvalCursorType(Me.ADOConnection.CursorLocation)
        Dim newLockType As ADOLockTypeEnum = ADOHelpers.EvalLockType(Me.ADOConnection.CursorLocation)
        ADOConnection.OnWillExecute(newCommandText, newCursorType, newLockType, options, evstat, Me, Nothing, ADOConnection)
        ' take into account changes applied through the reference parameters
        EnsureCommandText(newCommandText)
        EnsureTransaction()

        ' SqlClient doesn't support TableDirect commands, so that combination is rejected
        ' before execution.
        If Me.CommandType = ADOCommandTypeEnum.adCmdTableDirect AndAlso Me.ADOConnection.IsSqlServerConnection() Then
            ADOException.WrongArgument()
        End If

        ' assign an ADO-CommandType to the underlying .NET-CommandType CommandType
        Command.CommandType = FromADOCommandType(CommandType, True)

        ' assign the parameters values, if any
        Dim values() As Object = Me.Parameters.GetValues()
        ' An Object() argument replaces all values by position. It must match Parameters.Count
        ' and contain no Nothing entries. Other array types are rejected, and a single value
        ' needs exactly one parameter. These values go to the provider parameters without
        ' conversion.
        If parameters Is Nothing Then
            ' the Values() array assigned above is already OK
        ElseIf TypeOf parameters Is Object() Then
            values = CType(parameters, Object())
            If values.Length <> Me.Parameters.Count OrElse Array.IndexOf(values, Nothing) >= 0 Then ADOException.MissingParameter()
            ' assign all parameters
            For i As Integer = 0 To values.Length - 1
                Command.Parameters(i).Value = values(i)
            Next
        ElseIf TypeOf (parameters) Is Array Then
            ADOException.WrongArrayParameterType()
        Else
            ' check that there is only one parameter
            If Me.Parameters.Count <> 1 Then ADOException.MissingParameter()
            ' a single value is assigned to the only parameter
            Command.Parameters(0).Value = parameters
        End If

        Dim recordsAffectedFromInnerCommand As Integer = -1, rs As ADORecordset = Nothing

        ' pack the arguments for the method that executes the command
        Dim args() As Object = New Object() {stmtKind, recordsAffectedFromInnerCommand, rs, evstat, previousCommandType}

        ' Execute the command
        If ADOHelpers.IsAsyncCommand(options) Then
            ' In async mode the slots are read right after the thread starts, without waiting,
            ' so the caller gets whatever ExecuteCore has written by then.
            ExecuteThread = New Thread(AddressOf ExecuteCore)
            ExecuteThread.Start(args)
        Else
            ExecuteCore(args)
        End If
        ' the args array can be updated by the async command, so retrieve values here
        recordsAffectedFromInnerCommand = CInt(args(1))
        rs = CType(args(2), ADORecordset)

        ' return values
        recordsAffected = recordsAffectedFromInnerCommand
        ' create a dummy object if records may be returned
        If rs Is Nothing AndAlso (options And ADOExecuteOptionEnum.adExecuteNoRecords) = 0 Then rs = New ADORecordset()

        ' return the ADORecordset object
        Return rs
    End Function

    Private Sub ExecuteCore(args As Object)
        ' unpack the arguments passed by the Execute method
        Dim arguments() As Object = CType(args, Object())
        Dim stmtKind As SqlStatementKind = CType(arguments(0), SqlStatementKind)
        Dim recordsAffectedFromInnerCommand As Integer = CInt(arguments(1))
        Dim rs As ADORecordset = CType(arguments(2), ADORecordset)
        Dim evstat As ADOEventStatusEnum = CType(arguments(3), ADOEventStatusEnum)
        Dim previousCommandType As ADOCommandTypeEnum = CType(arguments(4), ADOCommandTypeEnum)

        Dim dataReader As DbDataReader = Nothing

        ' clear errors from previous executions
        Me.ADOConnection.Errors.Clear()

        Try
            If stmtKind = SqlStatementKind.RecordsReturning Then
                dataReader = Me.Command.ExecuteReader(Me.CommandBehavior)
            ElseIf stmtKind = SqlStatementKind.Action Then
                recordsAffectedFromInnerCommand = Me.Command.ExecuteNonQuery()
            ElseIf stmtKind = SqlStatementKind.StreamReturning Then
                dataReader = Me.Command.ExecuteReader(Me.CommandBehavior)
            Else
                Try
                    ' Unknown statements are tried as readers. A SqlClient error ending in "
                    ' is a table object." means the text was a bare table name, so it is
                    ' retried as SELECT * FROM, and CommandType becomes adCmdTable.
                    dataReader = Me.Command.ExecuteReader(Me.CommandBehavior)
                Catch ex As SqlClient.SqlException When ex.Message.EndsWith(" is a table object.")
                    ' transform a table into a query and repeat the call, if necessary
                    Me.CommandType = ADOCommandTypeEnum.adCmdTable
                    Me.Command.CommandText = "SELECT * FROM " & Me.CommandText
                    dataReader = Me.Command.ExecuteReader(Me.CommandBehavior)
                End Try
            End If

            ' Output parameter values are copied back only when no reader remains open, since
            ' ADO.NET providers fill them in after the reader is closed.
            If dataReader Is Nothing Then
                ' copy the parameter values to support proper handling of output parameters
                CopyParameterValues()
            ElseIf stmtKind = SqlStatementKind.StreamReturning Then
                ' collect text from all records and assign it to the stream
                Dim sb As New System.Text.StringBuilder
                ' Column 0 of every row is concatenated into the ADOStream held by the Output
                ' Stream property, which must be set before executing. The stream is rewound
                ' to 0 so the caller reads from the start.
                While dataReader.Read()
                    sb.Append(dataReader(0))
                End While
                Dim stream As ADOStream = CType(Properties("Output Stream").Value, ADOStream)
                stream.WriteText(sb.ToString, ADOStreamWriteEnum.adWriteChar)
                stream.Position = 0
                dataReader.Close()
                ' copy the parameter values to support proper handling of output parameters
                CopyParameterValues()
            ElseIf dataReader.FieldCount <= 0 Then
                ' if no records were actually returned (e.g. UPDATE command executed), the
                ' the cursor is closed
                recordsAffectedFromInnerCommand = dataReader.RecordsAffected
                dataReader.Close()
                ' copy the parameter values to support proper handling of output parameters
                CopyParameterValues()
            Else
                ' create a new recordset if the command return records (e.g. SELECT)
                rs = New ADORecordset(Me.LibraryKind, Nothing)
                rs.SynchronizingObject = Me.SynchronizingObject
                rs.ActiveCommand = Me

                ' copy ActiveConnection, so that the recordset can be updated in batch mode
                rs.ActiveConnection = Me.ActiveConnection
                rs.CursorLocation = Me.ADOConnection.CursorLocation
                rs.IgnoreDataSchema = Me.IgnoreDataSchema

                ' make sure that the CursorType is set to adOpenStatic when CursorLocation is adUseClient.
                If Me.ADOConnection.CursorLocation = ADOCursorLocationEnum.adUseClient Then
                    ' Client-side cursors are always static.
                    rs.CursorType = ADOCursorTypeEnum.adOpenStatic
                End If

                rs.CreateFromDataReader(Me.LibraryKind, dataReader, 0)
            End If

            ' raise the ExecuteComplete event
            Me.ADOConnection.OnExecuteComplete(recordsAffectedFromInnerCommand, Nothing, evstat, Me, rs, Me.ADOConnection)

        Catch e As DbException
            ' Only a DbException becomes ADO errors and an ExecuteComplete event, and the
            ' first collected error is the one raised. m_CommandType is set directly, skipping
            ' the setter's validation and trace.
            ' save the error and collapse errors
            Me.ADOConnection.Errors.FillFromDBException(e)
            Dim adoErr As ADOError = Me.ADOConnection.Errors(0)
            ' OnExecuteComplete clears ExecuteThread, so the kind of execution is read first: an
            ' asynchronous one reports its error through ExecuteComplete alone.
            Dim isAsync As Boolean = Thread.CurrentThread Is ExecuteThread
            ' raise the ExecuteComplete event
            Me.ADOConnection.OnExecuteComplete(recordsAffectedFromInnerCommand, adoErr, ADOEventStatusEnum.adStatusErrorsOccurred, Me, rs, Me.ADOConnection)
            ' restore the CommandType value in case of error
            m_CommandType = previousCommandType
            ' re-throw the exception
            If Not isAsync Then Err.Raise(adoErr.Number, adoErr.Source, adoErr.Description)
        End Try

        ' return the values to the caller
        arguments(1) = recordsAffectedFromInnerCommand
        arguments(2) = rs
    End Sub

    Public Sub Cancel()
        ADOTrace.TraceMethod(Me)
        ' Cancel acts on the worker thread started by an asynchronous Execute.
        ADOHelpers.AbortThread(ExecuteThread)
    End Sub

#Region "Dispose methods"

    Protected Overrides Sub Dispose(disposing As Boolean)
        ADOTrace.TraceMethod(Me, disposing)
        If disposing Then
            If m_Command IsNot Nothing Then m_Command.Dispose()
            m_Command = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Support for implicit casting"

    Public Shared Widening Operator CType(var As VB6Variant) As ADOCommand
        Return VB6Variant.ConvertToType(Of ADOCommand)(var)
    End Operator

    ' in .NET variants are objects
    Public Shared Widening Operator CType(obj As ADOCommand) As VB6Variant
        Return VB6Variant.ConvertFromType(Of ADOCommand)(obj)
    End Operator

#End Region

End Class
