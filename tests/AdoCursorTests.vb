Imports System.Data.SqlClient
Imports DorteTia.ADOLibrary
Imports Xunit

''' <summary>
''' Server-side cursors of the ADO library (issue 8): recordsets with CursorLocation adUseServer
''' against the SQL Server stand-in that build.sh starts (stubs/SqlServer, SQLSERVER_PORT).
''' </summary>
Public Class AdoCursorTests

    ''' <summary>
    ''' xUnit constructs the class anew for each Fact, so this runs before every test.
    ''' </summary>
    Public Sub New()
        ' Mono has no OleDb, the library's default kind.
        ADOConfig.LibraryKind = ADOLibraryKind.SqlClient
    End Sub

    ''' <summary>Makes table (ID int key, Name) afresh with the rows 1..names.Length.</summary>
    Private Shared Sub MakeTable(table As String, keyed As Boolean, ParamArray names() As String)
        Using cn As New SqlConnection(SaConnectionString)
            cn.Open()
            ' The table is dropped first, so a rerun starts from the same rows. The keyed flag
            ' adds the PRIMARY KEY that server keyset cursors need; the unkeyed case is what the
            ' refusal test uses.
            Dim statements As New List(Of String) From {
                "DROP TABLE IF EXISTS " & table,
                "CREATE TABLE " & table & If(keyed, " (ID int NOT NULL PRIMARY KEY, Name nvarchar(20) NULL)", " (ID int NULL, Name nvarchar(20) NULL)")}
            ' IDs are 1-based positions in names, so ("one", "two") gives the rows 1:'one' and
            ' 2:'two'.
            For i As Integer = 0 To names.Length - 1
                statements.Add(String.Format("INSERT INTO {0} VALUES ({1}, '{2}')", table, i + 1, names(i)))
            Next
            For Each sql As String In statements
                Using cmd As New SqlCommand(sql, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>The table's rows as "ID:Name,...", read past the library.</summary>
    Private Shared Function TableRows(table As String) As String
        Dim result As New List(Of String)
        ' Reading through plain SqlClient on a connection of its own shows what the server holds,
        ' not what the recordset has cached. For example, it yields "1:one,2:TWO,3:three" after
        ' the first update in the edit test.
        Using cn As New SqlConnection(SaConnectionString), cmd As New SqlCommand("SELECT ID, Name FROM " & table & " ORDER BY ID", cn)
            cn.Open()
            Using reader As SqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    result.Add(reader.GetInt32(0) & ":" & reader.GetString(1))
                End While
            End Using
        End Using
        Return String.Join(",", result)
    End Function

    Private Shared Function OpenConnection() As ADOConnection
        Dim cn As New ADOConnection()
        cn.Open(SaConnectionString)
        Return cn
    End Function

    Private Shared Function OpenServerRecordset(cn As ADOConnection, sql As String, cursorType As ADOCursorTypeEnum,
                                                lockType As ADOLockTypeEnum, Optional maxRecords As Integer = 0) As ADORecordset
        Dim rs As New ADORecordset()
        ' CursorLocation and MaxRecords are set before Open because the MaxRecords tests depend on
        ' the cap being in place when the cursor is opened.
        rs.CursorLocation = ADOCursorLocationEnum.adUseServer
        rs.MaxRecords = maxRecords
        rs.Open(sql, cn, cursorType, lockType)
        Return rs
    End Function

    ''' <summary>"ID@AbsolutePosition" of the current row, or "BOF"/"EOF".</summary>
    Private Shared Function Here(rs As ADORecordset) As String
        ' BOF is tested first, so a recordset before its first row reads "BOF" whatever EOF says.
        ' Callers append AbsolutePosition themselves when they want the marker value.
        If rs.BOF Then Return "BOF"
        If rs.EOF Then Return "EOF"
        Return CStr(rs.Fields("ID").Value) & "@" & rs.AbsolutePosition
    End Function

    Private Shared Function ReadAll(rs As ADORecordset) As String
        Dim result As New List(Of String)
        ' Reads from the current row onward and leaves the recordset at EOF. "ID:Name" pairs come
        ' in cursor order.
        Do Until rs.EOF
            result.Add(CStr(rs.Fields("ID").Value) & ":" & CStr(rs.Fields("Name").Value))
            rs.MoveNext()
        Loop
        Return String.Join(",", result)
    End Function

    <Fact>
    Public Sub KeysetRecordsetMovesEveryWay()
        MakeTable("CurKeysetMoves", True, "one", "two", "three", "four", "five")
        Dim cn As ADOConnection = OpenConnection()
        Try
            Dim rs As ADORecordset = OpenServerRecordset(cn, "SELECT ID, Name FROM CurKeysetMoves ORDER BY ID",
                                                         ADOCursorTypeEnum.adOpenKeyset, ADOLockTypeEnum.adLockOptimistic)
            ' A nonzero handle shows that the rows sit in a server cursor. RecordCount of 5 shows
            ' that a keyset cursor knows its size from the start.
            Assert.NotEqual(0, rs.CursorHandle)
            Assert.Equal(5, rs.RecordCount)
            Dim seen As New List(Of String) From {Here(rs)}
            rs.MoveNext() : seen.Add(Here(rs))
            rs.MoveLast() : seen.Add(Here(rs))
            rs.MovePrevious() : seen.Add(Here(rs))
            rs.Move(-2) : seen.Add(Here(rs))
            rs.MoveFirst() : seen.Add(Here(rs))
            rs.AbsolutePosition = 5 : seen.Add(Here(rs))
            ' Moving past the last row gives EOF, and AbsolutePosition then reports -3, which is
            ' ADO's adPosEOF.
            rs.MoveNext() : seen.Add(Here(rs) & rs.AbsolutePosition)
            rs.MovePrevious() : seen.Add(Here(rs))
            rs.MoveFirst() : rs.MovePrevious() : seen.Add(Here(rs) & rs.AbsolutePosition)
            ' Trace: 1@1 at open, MoveNext gives 2@2, MoveLast gives 5@5, MovePrevious gives 4@4,
            ' and Move(-2) gives 2@2. MoveFirst gives 1@1, and setting AbsolutePosition to 5 gives
            ' 5@5. Stepping past the end gives EOF-3, stepping back gives 5@5, and stepping before
            ' row 1 gives BOF-2 (adPosBOF).
            Assert.Equal("1@1,2@2,5@5,4@4,2@2,1@1,5@5,EOF-3,5@5,BOF-2", String.Join(",", seen))
            rs.Close()
        Finally
            cn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub KeysetRecordsetChangesAddsAndDeletesTableRows()
        MakeTable("CurKeysetEdits", True, "one", "two", "three")
        Dim cn As ADOConnection = OpenConnection()
        Try
            Dim rs As ADORecordset = OpenServerRecordset(cn, "SELECT ID, Name FROM CurKeysetEdits ORDER BY ID",
                                                         ADOCursorTypeEnum.adOpenKeyset, ADOLockTypeEnum.adLockOptimistic)
            rs.MoveNext()
            rs.Fields("Name").Value = "TWO"
            ' Update writes the changed row through the cursor at once, which TableRows then sees
            ' on another connection.
            rs.Update()
            Assert.Equal("1:one,2:TWO,3:three", TableRows("CurKeysetEdits"))

            rs.AddNew()
            rs.Fields("ID").Value = 4
            rs.Fields("Name").Value = "four"
            rs.Update()
            Assert.Equal("1:one,2:TWO,3:three,4:four", TableRows("CurKeysetEdits"))
            ' After AddNew and Update, the cursor sits on the new row, which takes position 4 in
            ' the keyset.
            Assert.Equal("4@4", Here(rs))

            rs.MoveFirst()
            rs.Delete()
            Assert.Equal("2:TWO,3:three,4:four", TableRows("CurKeysetEdits"))
            ' The deleted row stays a hole in the keyset: moves step over it, none skips a row.
            rs.MoveNext() : Assert.Equal("2@2", Here(rs))
            rs.MoveLast() : Assert.Equal("4@4", Here(rs))
            ' ID 2 keeps position 2 although row 1 is gone, so AbsolutePosition still counts the
            ' deleted row's slot.
            rs.MoveFirst() : Assert.Equal("2@2", Here(rs))
            rs.Close()
        Finally
            cn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ForwardOnlyReaderTakesMaxRecordsFromEachSelectOfABatch()
        MakeTable("CurReaderBatch", True, "one", "two", "three", "four")
        Dim cn As ADOConnection = OpenConnection()
        Try
            Dim rs As ADORecordset = OpenServerRecordset(cn, "SELECT ID, Name FROM CurReaderBatch ORDER BY ID; SELECT ID, Name FROM CurReaderBatch WHERE ID > 1 ORDER BY ID DESC",
                                                         ADOCursorTypeEnum.adOpenForwardOnly, ADOLockTypeEnum.adLockReadOnly, 2)
            ' A forward-only read-only open gets a data reader instead of a cursor handle, and its
            ' RecordCount is -1 because the row count is unknown.
            Assert.NotNull(rs.DataReader)
            Assert.Equal(-1, rs.RecordCount)
            ' MaxRecords 2 applies to each SELECT of the batch on its own. The first gives 1 and
            ' 2, and the second gives 4 and 3 out of 4, 3 and 2.
            Assert.Equal("1:one,2:two", ReadAll(rs))
            Dim second As ADORecordset = rs.NextRecordset()
            ' NextRecordset closes the recordset it is called on and returns a new one for the
            ' next result.
            Assert.Equal(CInt(ADOObjectStateEnum.adStateClosed), rs.State)
            Assert.Equal("4:four,3:three", ReadAll(second))
            ' After the last result it returns Nothing and closes that recordset as well.
            Assert.Null(second.NextRecordset())
            Assert.Equal(CInt(ADOObjectStateEnum.adStateClosed), second.State)
        Finally
            cn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ClosingTheConnectionClosesItsServerRecordsets()
        MakeTable("CurConnClose", True, "one", "two")
        Dim cn As ADOConnection = OpenConnection()
        Dim keyset As ADORecordset = OpenServerRecordset(cn, "SELECT ID, Name FROM CurConnClose",
                                                         ADOCursorTypeEnum.adOpenKeyset, ADOLockTypeEnum.adLockOptimistic)
        Dim reader As ADORecordset = OpenServerRecordset(cn, "SELECT ID, Name FROM CurConnClose",
                                                         ADOCursorTypeEnum.adOpenForwardOnly, ADOLockTypeEnum.adLockReadOnly)
        Assert.Equal(CInt(ADOObjectStateEnum.adStateOpen), keyset.State)
        Assert.Equal(CInt(ADOObjectStateEnum.adStateOpen), reader.State)
        ' No Try/Finally is used here, because closing the connection is the act under test. Both
        ' kinds of server recordset must be closed by it: the keyset loses its handle and the
        ' reader its DataReader.
        cn.Close()
        Assert.Equal(CInt(ADOObjectStateEnum.adStateClosed), keyset.State)
        Assert.Equal(0, keyset.CursorHandle)
        Assert.Equal(CInt(ADOObjectStateEnum.adStateClosed), reader.State)
        Assert.Null(reader.DataReader)
    End Sub

    <Fact>
    Public Sub KeysetMaxRecordsCapsOnlyTheCursor()
        MakeTable("CurKeysetMax", True, "one", "two", "three", "four", "five")
        Dim cn As ADOConnection = OpenConnection()
        Try
            Dim rs As ADORecordset = OpenServerRecordset(cn, "SELECT ID, Name FROM CurKeysetMax ORDER BY ID",
                                                         ADOCursorTypeEnum.adOpenKeyset, ADOLockTypeEnum.adLockOptimistic, 3)
            ' The keyset holds only the first 3 of the 5 rows.
            Assert.Equal(3, rs.RecordCount)
            Assert.Equal("1:one,2:two,3:three", ReadAll(rs))
            rs.Close()
            ' SET ROWCOUNT is reset after the open: the next command on the connection gets every row.
            Assert.Equal(5, ReadAll(cn.Execute("SELECT ID, Name FROM CurKeysetMax")).Split(","c).Length)
        Finally
            cn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub KeysetMaxRecordsIsResetWhenTheOpenFails()
        MakeTable("CurKeysetMaxFail", True, "one", "two", "three")
        Dim cn As ADOConnection = OpenConnection()
        Try
            ' The misspelt column makes the cursor's open fail.
            Assert.ThrowsAny(Of Exception)(Sub() OpenServerRecordset(cn, "SELECT ID, Nme FROM CurKeysetMaxFail",
                                                                    ADOCursorTypeEnum.adOpenKeyset, ADOLockTypeEnum.adLockOptimistic, 2))
            ' A count of 3 shows the row cap of 2 did not outlive the failed open.
            Assert.Equal(3, ReadAll(cn.Execute("SELECT ID, Name FROM CurKeysetMaxFail")).Split(","c).Length)
        Finally
            cn.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ServerCursorWithoutKeyIsRefusedAndLeavesTheRecordsetClosed()
        MakeTable("CurNoKey", False, "one", "two")
        Dim cn As ADOConnection = OpenConnection()
        Try
            Dim rs As New ADORecordset()
            rs.CursorLocation = ADOCursorLocationEnum.adUseServer
            ' The refusal must come before anything is left open, so the state is closed and the
            ' handle 0 right after the exception.
            Assert.Throws(Of NotSupportedException)(Sub() rs.Open("SELECT ID, Name FROM CurNoKey", cn, ADOCursorTypeEnum.adOpenKeyset, ADOLockTypeEnum.adLockOptimistic))
            Assert.Equal(CInt(ADOObjectStateEnum.adStateClosed), rs.State)
            Assert.Equal(0, rs.CursorHandle)
            ' Closed, it opens again, here as a reader, which needs no key.
            rs.Open("SELECT Name FROM CurNoKey", cn, ADOCursorTypeEnum.adOpenForwardOnly, ADOLockTypeEnum.adLockReadOnly)
            Assert.Equal("one", CStr(rs.Fields("Name").Value))
        Finally
            cn.Close()
        End Try
    End Sub

End Class
