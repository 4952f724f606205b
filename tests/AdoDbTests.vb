Imports DorteTia.ADOLibrary
Imports Xunit

''' <summary>
''' The ADO library's database jobs (issue 7, jobs 1-8) with LibraryKind SqlClient against the
''' SQL Server stand-in in stubs/SqlServer, which build.sh starts on SQLSERVER_PORT (default 14330).
''' </summary>
Public Class AdoDbTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test starts with SqlClient
    ''' selected whatever ran before it.
    ''' </summary>
    Public Sub New()
        ' Mono has no OleDb, the library's default kind.
        ADOConfig.LibraryKind = ADOLibraryKind.SqlClient
    End Sub

    ''' <summary>An open connection with a new table (ID identity key, Name, Price) holding the given names at price 1.5.</summary>
    Private Shared Function OpenWithTable(ByVal table As String, ParamArray names() As String) As ADOConnection
        ' The caller owns the returned connection and closes it. IDENTITY(1,1) numbers the rows in
        ' the order the names are given, so "a", "b", "c" get IDs 1, 2, 3, and the tests below
        ' rely on that. MONEY is the column type that comes back as adCurrency.
        Dim cn As New ADOConnection()
        cn.Open(SaConnectionString)
        cn.Execute("CREATE TABLE " & table & " (ID INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(30), Price MONEY)")
        For Each name As String In names
            ' Each name is placed into the SQL text as a literal, and every row gets the same
            ' price of 1.5.
            cn.Execute("INSERT INTO " & table & " (Name, Price) VALUES ('" & name & "', 1.5)")
        Next
        Return cn
    End Function

    ''' <summary>The rows of a query as "col|col;col|col", through a recordset that is closed again.</summary>
    Private Shared Function Rows(ByVal cn As ADOConnection, ByVal sql As String) As String
        ' Reads the recordset forward until EOF, joining each row's field values in column order.
        ' A database null is written as "NULL". For example, rows (a, 9.25) and (b, 4) in a MONEY
        ' column give "a|9.2500;b|4.0000". A query with no rows gives an empty string.
        Dim rs As ADORecordset = cn.Execute(sql)
        Dim result As New List(Of String)
        Do Until rs.EOF
            Dim values As New List(Of String)
            For Each field As ADOField In rs.Fields
                values.Add(If(IsDBNull(field.Value), "NULL", CStr(field.Value)))
            Next
            result.Add(String.Join("|", values))
            rs.MoveNext()
        Loop
        ' The recordset is closed before returning, so the caller gets only the string and the
        ' connection has no recordset left open from this read.
        rs.Close()
        Return String.Join(";", result)
    End Function

    <Fact>
    Public Sub ConnectionOpensWithBothKindsOfStringAndCloses()
        Dim cn As New ADOConnection()
        ' The string is set through ConnectionString first, so Open is called without arguments.
        cn.ConnectionString = SaConnectionString
        cn.Open()
        ' State is compared as an Integer, which is why the enum value is converted with CInt.
        Assert.Equal(CInt(ADOObjectStateEnum.adStateOpen), cn.State)
        ' The string names no catalog here, and the connection reports master as its database.
        Assert.Equal("master", cn.DefaultDatabase)
        ' Provider reads SQLOLEDB even though the library kind is SqlClient.
        Assert.Equal("SQLOLEDB", cn.Provider)
        ' The user is read back from the connection's Properties by its connection-string key.
        Assert.Equal("sa", cn.Properties("User ID").Value)
        cn.Close()
        Assert.Equal(CInt(ADOObjectStateEnum.adStateClosed), cn.State)

        ' An OLE DB-style string, with the credentials given to Open.
        cn.Open("Provider=SQLOLEDB;Data Source=" & StandInServer & ";Initial Catalog=tempdb", "sa", SaPassword)
        ' The Initial Catalog in the OLE DB-style string becomes DefaultDatabase, while the user
        ' and password come from the extra arguments to Open.
        Assert.Equal("tempdb", cn.DefaultDatabase)
        ' Setting DefaultDatabase on an open connection switches it to another database, and the
        ' new value is read back.
        cn.DefaultDatabase = "master"
        Assert.Equal("master", cn.DefaultDatabase)
        cn.Close()
    End Sub

    ''' <summary>An Access string's Mode is taken before the provider sees the string (SqlClient refuses it).</summary>
    <Fact>
    Public Sub AccessStringsModeReadWriteGivesModeReadWrite()
        Dim cn As New ADOConnection()
        ' Open throws, yet Mode is still read afterwards.
        Assert.Throws(Of ArgumentException)(Sub() cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=shop.mdb;Mode=ReadWrite"))
        Assert.Equal(ADOConnectModeEnum.adModeReadWrite, cn.Mode)
    End Sub

    <Fact>
    Public Sub WrongPasswordLeavesTheServersErrorInErrors()
        Dim cn As New ADOConnection()
        ' ErrorNumberOf yields the number raised by the failed Open; the assertions below compare
        ' it with the number stored in Errors.
        Dim number As Integer = ErrorNumberOf(Sub() cn.Open("Provider=SQLOLEDB;Data Source=" & StandInServer & ";User ID=sa;Password=wrong"))
        Assert.Equal(-2147217900, number)
        ' A failed Open leaves the connection closed, not half-open.
        Assert.Equal(CInt(ADOObjectStateEnum.adStateClosed), cn.State)
        ' Exactly one error is kept. It holds ADO's number in Number, the server's own code in
        ' NativeError, and the server's message text in Description.
        Assert.Equal(1, cn.Errors.Count)
        Assert.Equal(-2147217900, cn.Errors(0).Number)
        Assert.Equal(18456, cn.Errors(0).NativeError)
        Assert.Contains("Login failed", cn.Errors(0).Description)
    End Sub

    <Fact>
    Public Sub ExecuteReportsRecordsAffectedAndSelectGivesARecordset()
        Dim table As String = NewName("exe")
        Dim cn As ADOConnection = OpenWithTable(table)
        ' affected is passed by reference and receives the row count of each statement in turn.
        Dim affected As Object = Nothing
        cn.Execute("INSERT INTO " & table & " (Name, Price) VALUES ('a', 1)", affected)
        Assert.Equal(1, CInt(affected))
        ' INSERT ... SELECT with UNION ALL inserts two rows in one statement, so the count is 2.
        cn.Execute("INSERT INTO " & table & " (Name, Price) SELECT 'b', 2 UNION ALL SELECT 'c', 3", affected)
        Assert.Equal(2, CInt(affected))
        ' Prices are now a=1, b=2, c=3, so only b and c match and become 20 and 30.
        cn.Execute("UPDATE " & table & " SET Price = Price * 10 WHERE Price > 1", affected)
        Assert.Equal(2, CInt(affected))
        ' Only b (20) and c (30) are left after this DELETE, which the SELECT below then reads in
        ' name order.
        cn.Execute("DELETE FROM " & table & " WHERE Name = 'a'", affected)
        Assert.Equal(1, CInt(affected))

        Dim rs As ADORecordset = cn.Execute("SELECT Name, Price FROM " & table & " ORDER BY Name")
        Assert.Equal(CInt(ADOObjectStateEnum.adStateOpen), rs.State)
        Assert.Equal("b", rs.Fields("Name").Value)
        ' The MONEY value comes back in a type that CDec turns into 20.
        Assert.Equal(20D, CDec(rs.Fields("Price").Value))
        rs.MoveNext()
        ' Fields can be taken by position as well as by name, and index 0 is Name in this SELECT.
        Assert.Equal("c", rs.Fields(0).Value)
        rs.MoveNext()
        ' The second MoveNext passes c, the last row.
        Assert.True(rs.EOF)
        ' MoveFirst runs the query again.
        rs.MoveFirst()
        Assert.Equal("b", rs.Fields("Name").Value)
        rs.Close()
        cn.Close()
    End Sub

    <Fact>
    Public Sub CommandWithPlaceholdersTakesAppendedParametersOrAnArray()
        Dim table As String = NewName("cmd")
        Dim cn As ADOConnection = OpenWithTable(table, "a", "b", "c")
        ' Prices become ID * 2, so a=2, b=4, c=6.
        cn.Execute("UPDATE " & table & " SET Price = ID * 2")
        Dim cmd As New ADOCommand()
        cmd.ActiveConnection = cn
        ' Each ? is filled from the Parameters collection by position, not by name.
        cmd.CommandText = "SELECT Name FROM " & table & " WHERE Price > ? AND Name <> ? ORDER BY Name"
        ' With Price > 2 and Name <> 'c', a (price 2) fails the first test and c the second, which
        ' leaves only b.
        cmd.Parameters.Append(cmd.CreateParameter("Price", ADODataTypeEnum.adCurrency, ADOParameterDirectionEnum.adParamInput, 0, 2))
        cmd.Parameters.Append(cmd.CreateParameter("Name", ADODataTypeEnum.adVarWChar, ADOParameterDirectionEnum.adParamInput, 30, "c"))
        Dim rs As ADORecordset = cmd.Execute()
        Assert.Equal("b", rs.Fields("Name").Value)
        rs.MoveNext()
        Assert.True(rs.EOF)
        rs.Close()

        ' The array's values take the parameters' places.
        rs = cmd.Execute(Nothing, New Object() {1, "b"})
        Assert.Equal("a", rs.Fields("Name").Value)
        rs.MoveNext()
        Assert.Equal("c", rs.Fields("Name").Value)
        rs.Close()
        cn.Close()
    End Sub

    <Fact>
    Public Sub AppendedParameterWithoutATypeSendsItsValue()
        Dim table As String = NewName("cnt")
        Dim cn As ADOConnection = OpenWithTable(table, "a", "b")
        Dim cmd As New ADOCommand()
        cmd.ActiveConnection = cn
        cmd.CommandText = "SELECT Name FROM " & table & " WHERE Name = ?"
        ' Only a name and a value are given, with no type, direction or size, and the string is
        ' still sent as the parameter's value.
        cmd.Parameters.Append(cmd.CreateParameter("Name", value:="b"))
        Dim rs As ADORecordset = cmd.Execute()
        Assert.Equal("b", rs.Fields("Name").Value)
        rs.Close()
        cn.Close()
    End Sub

    <Fact>
    Public Sub RefreshInfersThePlaceholdersTypesFromTheirColumns()
        Dim table As String = NewName("inf")
        Dim cn As ADOConnection = OpenWithTable(table, "a")
        Dim cmd As New ADOCommand()
        cmd.ActiveConnection = cn
        cmd.CommandText = "UPDATE " & table & " SET Price = ? WHERE Name = ?"
        ' Refresh builds the parameters from the text. The first ? is assigned to Price (MONEY, so
        ' adCurrency), and the second is compared with Name (NVARCHAR(30), so adVarWChar of size
        ' 30).
        cmd.Parameters.Refresh()
        Assert.Equal(2, cmd.Parameters.Count)
        Assert.Equal(ADODataTypeEnum.adCurrency, cmd.Parameters(0).Type)
        Assert.Equal(ADODataTypeEnum.adVarWChar, cmd.Parameters(1).Type)
        Assert.Equal(30, cmd.Parameters(1).Size)
        Dim affected As Object = Nothing
        ' The array gives the values in placeholder order, setting a's price to 9.25. One row is
        ' changed.
        cmd.Execute(affected, New Object() {9.25D, "a"})
        Assert.Equal(1, CInt(affected))

        ' An INSERT's placeholders take the types of the listed columns.
        Dim insert As New ADOCommand()
        insert.ActiveConnection = cn
        insert.CommandText = "INSERT INTO " & table & " (Name, Price) VALUES (?, ?)"
        ' The placeholders follow the column list (Name, Price), not the table's column order.
        insert.Parameters.Refresh()
        Assert.Equal(ADODataTypeEnum.adVarWChar, insert.Parameters(0).Type)
        Assert.Equal(ADODataTypeEnum.adCurrency, insert.Parameters(1).Type)
        ' The integer 4 goes into the currency parameter, and the listing below shows it as
        ' 4.0000.
        insert.Execute(Nothing, New Object() {"b", 4})
        Assert.Equal("a|9.2500;b|4.0000", Rows(cn, "SELECT Name, Price FROM " & table & " ORDER BY ID"))
        cn.Close()
    End Sub

    <Fact>
    Public Sub StoredProcedureTakesItsParametersFromTheServer()
        Dim table As String = NewName("spt"), proc As String = NewName("spp")
        Dim cn As ADOConnection = OpenWithTable(table, "a", "b")
        cn.Execute("UPDATE " & table & " SET Price = 7 WHERE Name = 'b'")
        ' The procedure has one input, one OUTPUT parameter and a RETURN value of 3.
        cn.Execute("CREATE PROCEDURE " & proc & " @Name NVARCHAR(30), @Price MONEY OUTPUT AS BEGIN " &
                   "SELECT @Price = Price FROM " & table & " WHERE Name = @Name; RETURN 3 END")
        Dim cmd As New ADOCommand()
        cmd.ActiveConnection = cn
        cmd.CommandText = proc
        cmd.CommandType = ADOCommandTypeEnum.adCmdStoredProc
        ' For a stored procedure, Refresh gets the list from the server. The return value comes
        ' first, then the declared parameters in order, which makes three in all.
        cmd.Parameters.Refresh()
        Assert.Equal(3, cmd.Parameters.Count)
        Assert.Equal(ADOParameterDirectionEnum.adParamReturnValue, cmd.Parameters(0).Direction)
        Assert.Equal("@Name", cmd.Parameters(1).Name)
        Assert.Equal(ADODataTypeEnum.adVarWChar, cmd.Parameters(1).Type)
        Assert.Equal(ADOParameterDirectionEnum.adParamOutput, cmd.Parameters(2).Direction)
        Assert.Equal(ADODataTypeEnum.adCurrency, cmd.Parameters(2).Type)

        ' Parameters are looked up by their server names, including the @.
        cmd.Parameters("@Name").Value = "b"
        ' After Execute, the return value and the OUTPUT value are copied back into the
        ' parameters. b's price was set to 7 above, so @Price reads 7.
        cmd.Execute()
        Assert.Equal(3, CInt(cmd.Parameters(0).Value))
        Assert.Equal(7D, CDec(cmd.Parameters("@Price").Value))
        cn.Close()
    End Sub

    <Fact>
    Public Sub ClientRecordsetWritesBackOnlyTheRowsChangedAndDeleted()
        Dim table As String = NewName("cli")
        ' The table has four rows with IDs 1..4, all priced 1.5.
        Dim cn As ADOConnection = OpenWithTable(table, "a", "b", "c", "d")
        Dim rs As New ADORecordset()
        rs.CursorLocation = ADOCursorLocationEnum.adUseClient
        ' With adCmdTable, the source is a table name rather than a query. With a client cursor,
        ' RecordCount is known right after Open.
        rs.Open(table, cn, ADOCursorTypeEnum.adOpenStatic, ADOLockTypeEnum.adLockOptimistic, ADOCommandTypeEnum.adCmdTable)
        Assert.Equal(4, rs.RecordCount)
        ' The rows share their prices, so only the key tells them apart.
        rs.Fields("Price").Value = 2.25D
        ' With adLockOptimistic, each Update is written to the table at once, here for the row
        ' with ID 1.
        rs.Update()
        rs.MoveNext()
        ' MoveNext reached ID 2 (b), and Delete removes it from the table.
        rs.Delete()
        rs.AddNew()
        rs.Fields("Name").Value = "e"
        rs.Fields("Price").Value = 9
        ' The new row gets the next identity value, 5.
        rs.Update()
        ' The new row's identity is read back.
        Assert.Equal(5, CInt(rs.Fields("ID").Value))
        ' b is gone, only a's price changed, and c and d keep 1.5. This shows each write reached
        ' only its own row.
        Assert.Equal("1|a|2.2500;3|c|1.5000;4|d|1.5000;5|e|9.0000", Rows(cn, "SELECT * FROM " & table & " ORDER BY ID"))

        cn.Execute("DELETE FROM " & table & " WHERE Name = 'd'")
        ' Requery reruns the source, so the row deleted by the other statement disappears: a, c
        ' and e are left.
        rs.Requery()
        Assert.Equal(3, rs.RecordCount)
        rs.Close()
        cn.Close()
    End Sub

    <Fact>
    Public Sub BatchRecordsetWritesOnUpdateBatchAndCancelsAndResyncs()
        Dim table As String = NewName("bat")
        Dim cn As ADOConnection = OpenWithTable(table, "a", "b", "c")
        Dim rs As New ADORecordset()
        rs.CursorLocation = ADOCursorLocationEnum.adUseClient
        ' With adLockBatchOptimistic, the edit, the delete and the new row stay in the recordset
        ' until UpdateBatch.
        rs.Open("SELECT * FROM " & table & " ORDER BY ID", cn, ADOCursorTypeEnum.adOpenStatic, ADOLockTypeEnum.adLockBatchOptimistic)
        rs.Fields("Name").Value = "A"
        rs.Update()
        ' MoveLast lands on c (ID 3), which is the row deleted.
        rs.MoveLast()
        rs.Delete()
        rs.AddNew()
        rs.Fields("Name").Value = "d"
        rs.Update()
        ' Nothing reaches the table before UpdateBatch.
        Assert.Equal("a;b;c", Rows(cn, "SELECT Name FROM " & table & " ORDER BY ID"))
        ' The three pending changes are sent together. The new row d takes identity 4, not 3,
        ' because identity values continue past the deleted row.
        rs.UpdateBatch()
        Assert.Equal("A;b;d", Rows(cn, "SELECT Name FROM " & table & " ORDER BY ID"))
        ' After UpdateBatch, the current record is still the added row, and its identity has been
        ' read back.
        Assert.Equal(4, CInt(rs.Fields("ID").Value))

        rs.MoveFirst()
        rs.Fields("Name").Value = "dropped"
        rs.Update()
        ' CancelBatch drops the pending "dropped" edit, so the recordset shows A again and the
        ' table is never touched.
        rs.CancelBatch()
        rs.MoveFirst()
        Assert.Equal("A", rs.Fields("Name").Value)
        Assert.Equal("A;b;d", Rows(cn, "SELECT Name FROM " & table & " ORDER BY ID"))

        ' Resync (of a query's recordset) reads what another statement wrote.
        cn.Execute("UPDATE " & table & " SET Price = 42 WHERE ID = 1")
        ' The current record is ID 1 after MoveFirst, and Resync reads its new price from the
        ' table.
        rs.Resync()
        Assert.Equal(42D, CDec(rs.Fields("Price").Value))
        rs.Close()
        cn.Close()
    End Sub

    ''' <summary>A recordset of two tables, ordered, writes each change to its own table.</summary>
    <Fact>
    Public Sub JoinedRecordsetWithOrderByWritesToBothTables()
        Dim table As String = NewName("jna"), other As String = NewName("jnb")
        Dim cn As ADOConnection = OpenWithTable(table, "a", "b")
        cn.Execute("CREATE TABLE " & other & " (Code INT PRIMARY KEY, Note NVARCHAR(30))")
        cn.Execute("INSERT INTO " & other & " VALUES (7, 'x')")
        Dim rs As New ADORecordset()
        rs.CursorLocation = ADOCursorLocationEnum.adUseClient
        ' Two rows in the first table joined with one row in the second give two rows, ordered by
        ' ID. The first row pairs a with the note x.
        rs.Open("SELECT ID, Name, Code, Note FROM " & table & " CROSS JOIN " & other & " ORDER BY ID", cn, ADOCursorTypeEnum.adOpenStatic, ADOLockTypeEnum.adLockBatchOptimistic)
        rs.Fields("Name").Value = "A"
        rs.Fields("Note").Value = "y"
        rs.Update()
        ' One batch holds changes to both tables. Name goes to the first table through ID, and
        ' Note goes to the second through Code.
        rs.UpdateBatch()
        Assert.Equal("A;b", Rows(cn, "SELECT Name FROM " & table & " ORDER BY ID"))
        Assert.Equal("y", Rows(cn, "SELECT Note FROM " & other))
        rs.Close()
        cn.Close()
    End Sub

    ''' <summary>
    ''' A client recordset of a command with a placeholder: reading the command's schema must not
    ''' leave the session in SET FMTONLY, so the edit reaches the table.
    ''' </summary>
    <Fact>
    Public Sub ClientRecordsetOfACommandWithAPlaceholderWritesItsEdit()
        Dim table As String = NewName("cpr")
        Dim cn As ADOConnection = OpenWithTable(table, "a", "b")
        Dim cmd As New ADOCommand()
        cmd.ActiveConnection = cn
        cmd.CommandText = "SELECT * FROM " & table & " WHERE ID >= ?"
        ' ID >= 2 selects only b.
        cmd.Parameters.Append(cmd.CreateParameter("ID", ADODataTypeEnum.adInteger, ADOParameterDirectionEnum.adParamInput, 0, 2))
        Dim rs As New ADORecordset()
        rs.CursorLocation = ADOCursorLocationEnum.adUseClient
        ' No connection is passed, and the recordset runs on the command's ActiveConnection.
        rs.Open(cmd, Nothing, ADOCursorTypeEnum.adOpenStatic, ADOLockTypeEnum.adLockOptimistic)
        rs.Fields("Name").Value = "B"
        rs.Update()
        ' Only b changed, which shows the UPDATE ran normally after the schema was read.
        Assert.Equal("a;B", Rows(cn, "SELECT Name FROM " & table & " ORDER BY ID"))
        rs.Close()
        cn.Close()
    End Sub

    ''' <summary>Resync adAffectCurrent refreshes the current record only, then moves to the first.</summary>
    <Fact>
    Public Sub ResyncOfTheCurrentRecordRefreshesThatRecord()
        Dim table As String = NewName("rsc")
        Dim cn As ADOConnection = OpenWithTable(table, "a", "b", "c")
        Dim rs As New ADORecordset()
        rs.CursorLocation = ADOCursorLocationEnum.adUseClient
        rs.Open("SELECT * FROM " & table & " ORDER BY ID", cn, ADOCursorTypeEnum.adOpenStatic, ADOLockTypeEnum.adLockOptimistic)
        ' Move(2) from the first record lands on the third, c.
        rs.Move(2)
        ' All names become upper case in the table, but the recordset still holds the old values.
        cn.Execute("UPDATE " & table & " SET Name = UPPER(Name)")
        rs.Resync(ADOAffectEnum.adAffectCurrent)
        ' The first record still shows the old lower-case name, because only the current record
        ' was refreshed.
        Assert.Equal("a", rs.Fields("Name").Value)
        rs.MoveLast()
        ' The third record is the one that was refreshed, so it shows the new value C.
        Assert.Equal("C", rs.Fields("Name").Value)
        rs.Close()
        cn.Close()
    End Sub

    <Fact>
    Public Sub TransactionRollsBackACommandAndARecordsetAndCommits()
        Dim table As String = NewName("trn")
        Dim cn As ADOConnection = OpenWithTable(table, "a")
        ' BeginTrans returns the new nesting level, 1.
        Assert.Equal(1, cn.BeginTrans())
        Dim cmd As New ADOCommand()
        cmd.ActiveConnection = cn
        cmd.CommandText = "INSERT INTO " & table & " (Name) VALUES (?)"
        ' The command and the recordset below both run on cn, and so inside the same transaction.
        cmd.Execute(Nothing, New Object() {"b"})
        Dim rs As New ADORecordset()
        rs.CursorLocation = ADOCursorLocationEnum.adUseClient
        rs.Open("SELECT * FROM " & table, cn, ADOCursorTypeEnum.adOpenStatic, ADOLockTypeEnum.adLockOptimistic)
        ' The recordset sees b, which is not yet committed, because it reads through the same
        ' connection.
        Assert.Equal(2, rs.RecordCount)
        rs.AddNew()
        rs.Fields("Name").Value = "c"
        rs.Update()
        rs.Close()
        ' Rolling back removes both b, inserted by the command, and c, inserted through the
        ' recordset.
        cn.RollbackTrans()
        Assert.Equal("a", Rows(cn, "SELECT Name FROM " & table))

        cn.BeginTrans()
        cmd.Execute(Nothing, New Object() {"d"})
        cn.CommitTrans()
        ' Only the committed d joins a.
        Assert.Equal("a;d", Rows(cn, "SELECT Name FROM " & table & " ORDER BY ID"))
        cn.Close()
    End Sub

    <Fact>
    Public Sub ErrorsCarryADOsNumbers()
        Dim cn As New ADOConnection()
        cn.Open(SaConnectionString)
        ' A statement the server refuses: ADO's number, the server's in NativeError.
        Assert.Equal(-2147217900, ErrorNumberOf(Sub() cn.Execute("SELECT * FROM " & NewName("missing"))))
        ' The Errors collection keeps the server's own code next to the ADO number returned above.
        Assert.Equal(208, cn.Errors(0).NativeError)
        ' No transaction to end; a second one at once (SqlClient holds one).
        Assert.Equal(-2147168242, ErrorNumberOf(Sub() cn.CommitTrans()))
        Assert.Equal(-2147168242, ErrorNumberOf(Sub() cn.RollbackTrans()))
        cn.BeginTrans()
        Assert.Equal(-2147168237, ErrorNumberOf(Sub() cn.BeginTrans()))
        ' The first transaction is still open after the refused BeginTrans, so it is rolled back
        ' before Close.
        cn.RollbackTrans()
        cn.Close()
        ' Closed: 3704.
        Assert.Equal(3704, ErrorNumberOf(Sub() cn.Execute("SELECT 1")))
    End Sub

    <Fact>
    Public Sub OpenSchemaListsTablesAndColumns()
        Dim table As String = NewName("sch")
        Dim cn As ADOConnection = OpenWithTable(table)
        ' The restriction array follows catalog, schema, table order, so only the third element
        ' limits the list to this table.
        Dim rs As ADORecordset = cn.OpenSchema(ADOSchemaEnum.adSchemaTables, New Object() {Nothing, Nothing, table})
        Assert.Equal(1, rs.RecordCount)
        Assert.Equal(table, rs.Fields("TABLE_NAME").Value)
        Assert.Equal("BASE TABLE", rs.Fields("TABLE_TYPE").Value)
        rs.Close()

        rs = cn.OpenSchema(ADOSchemaEnum.adSchemaColumns, New Object() {Nothing, Nothing, table})
        Dim columns As New List(Of String)
        Do Until rs.EOF
            ' DATA_TYPE is read as the server's type name, such as "int".
            columns.Add(CStr(rs.Fields("COLUMN_NAME").Value) & " " & CStr(rs.Fields("DATA_TYPE").Value))
            rs.MoveNext()
        Loop
        ' The columns come back in the order the table declares them.
        Assert.Equal({"ID int", "Name nvarchar", "Price money"}, columns.ToArray())
        rs.Close()
        cn.Close()
    End Sub

    <Fact>
    Public Sub ConnectionRaisesItsEvents()
        Dim table As String = NewName("evt")
        Dim log As New List(Of String)
        Dim cn As New ADOConnection()
        ' Every handler only appends to the log, so the final array checks both which events were
        ' raised and in what order.
        AddHandler cn.WillConnect, Sub(ByRef cs As String, ByRef user As String, ByRef pw As String, ByRef options As Integer, ByRef status As ADOEventStatusEnum, pc As ADOConnection) log.Add("WillConnect")
        AddHandler cn.ConnectComplete, Sub(e As ADOError, ByRef status As ADOEventStatusEnum, pc As ADOConnection) log.Add("ConnectComplete " & status.ToString())
        ' Only the statement's first word is logged, which keeps the expected entries short.
        AddHandler cn.WillExecute, Sub(ByRef source As String, ByRef ct As ADOCursorTypeEnum, ByRef lt As ADOLockTypeEnum, ByRef options As Integer, ByRef status As ADOEventStatusEnum, pcmd As ADOCommand, prs As ADORecordset, pc As ADOConnection) log.Add("WillExecute " & source.Split(" "c)(0))
        ' CREATE TABLE and PRINT report -1 as affected, while the INSERT reports 1.
        AddHandler cn.ExecuteComplete, Sub(affected As Integer, e As ADOError, ByRef status As ADOEventStatusEnum, pcmd As ADOCommand, prs As ADORecordset, pc As ADOConnection) log.Add("ExecuteComplete " & affected)
        AddHandler cn.BeginTransComplete, Sub(level As Integer, e As ADOError, ByRef status As ADOEventStatusEnum, pc As ADOConnection) log.Add("BeginTransComplete " & level)
        AddHandler cn.CommitTransComplete, Sub(e As ADOError, ByRef status As ADOEventStatusEnum, pc As ADOConnection) log.Add("CommitTransComplete")
        AddHandler cn.RollbackTransComplete, Sub(e As ADOError, ByRef status As ADOEventStatusEnum, pc As ADOConnection) log.Add("RollbackTransComplete")
        AddHandler cn.InfoMessage, Sub(e As ADOError, ByRef status As ADOEventStatusEnum, pc As ADOConnection) log.Add("InfoMessage " & e.Description)
        AddHandler cn.Disconnect, Sub(ByRef status As ADOEventStatusEnum, pc As ADOConnection) log.Add("Disconnect")
        cn.Open(SaConnectionString)
        cn.BeginTrans()
        cn.Execute("CREATE TABLE " & table & " (ID INT)")
        cn.CommitTrans()
        cn.BeginTrans()
        cn.Execute("INSERT INTO " & table & " VALUES (1)")
        cn.RollbackTrans()
        ' The PRINT text arrives through InfoMessage, between the statement's WillExecute and its
        ' ExecuteComplete.
        cn.Execute("PRINT 'hello'")
        cn.Close()
        ' Both BeginTransComplete entries show level 1, because the first transaction ended before
        ' the second began. Disconnect comes from Close.
        Assert.Equal({"WillConnect", "ConnectComplete adStatusOK",
                      "BeginTransComplete 1", "WillExecute CREATE", "ExecuteComplete -1", "CommitTransComplete",
                      "BeginTransComplete 1", "WillExecute INSERT", "ExecuteComplete 1", "RollbackTransComplete",
                      "WillExecute PRINT", "InfoMessage hello", "ExecuteComplete -1", "Disconnect"}, log.ToArray())
    End Sub

    ''' <summary>An asynchronous open (option 16) that fails reports its error in ConnectComplete alone.</summary>
    <Fact>
    Public Sub FailedAsynchronousOpenRaisesConnectCompleteWithItsError()
        Dim cn As New ADOConnection()
        ' The event is set from the handler, so the test thread can wait for the asynchronous
        ' work.
        Dim done As New Threading.ManualResetEvent(False), result As ADOEventStatusEnum
        AddHandler cn.ConnectComplete, Sub(e As ADOError, ByRef status As ADOEventStatusEnum, pc As ADOConnection)
                                           ' A missing error is logged as OK; otherwise the status
                                           ' passed to the handler is kept.
                                           result = If(e Is Nothing, ADOEventStatusEnum.adStatusOK, status)
                                           done.Set()
                                       End Sub
        ' Option 16 makes Open asynchronous. With the wrong password, the failure is reported in
        ' the event rather than thrown here.
        cn.Open("Provider=SQLOLEDB;Data Source=" & StandInServer & ";User ID=sa;Password=wrong", Nothing, Nothing, 16)
        ' The wait gives up after 10 seconds, and the assertion then fails instead of hanging.
        Assert.True(done.WaitOne(10000))
        Threading.Thread.Sleep(200)
        Assert.Equal(ADOEventStatusEnum.adStatusErrorsOccurred, result)
        Assert.Equal(CInt(ADOObjectStateEnum.adStateClosed), cn.State)
    End Sub

    ''' <summary>An asynchronous Execute (option 16), ok or failed, leaves the command closed once complete.</summary>
    <Fact>
    Public Sub AsynchronousExecuteEndsInStateClosed()
        Dim cn As New ADOConnection()
        cn.Open(SaConnectionString)
        ' An AutoResetEvent resets after each WaitOne, so each pass of the loop waits for its own
        ' ExecuteComplete.
        Dim done As New Threading.AutoResetEvent(False), errors As New List(Of String)
        AddHandler cn.ExecuteComplete, Sub(affected As Integer, e As ADOError, ByRef status As ADOEventStatusEnum, pcmd As ADOCommand, prs As ADORecordset, pc As ADOConnection)
                                           errors.Add(If(e Is Nothing, "", e.Description))
                                           done.Set()
                                       End Sub
        Dim cmd As New ADOCommand()
        cmd.ActiveConnection = cn
        ' The first statement succeeds and the second names a table that does not exist.
        For Each sql As String In {"SET NOCOUNT OFF", "SELECT * FROM " & NewName("missing")}
            cmd.CommandText = sql
            cmd.Execute(Nothing, Nothing, 16)
            Assert.True(done.WaitOne(10000))
            Threading.Thread.Sleep(200)
            Assert.Equal(CInt(ADOObjectStateEnum.adStateClosed), cmd.State)
        Next
        ' Errors are logged in run order, with an empty string for the statement that succeeded.
        Assert.Equal("", errors(0))
        Assert.Contains("Invalid object name", errors(1))
        cn.Close()
    End Sub

End Class
