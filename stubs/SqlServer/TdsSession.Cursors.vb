' Stand-in for Microsoft SQL Server: API server cursors (sp_cursoropen, sp_cursorfetch,
' sp_cursor, sp_cursorclose). A keyset cursor keeps the keys of its rows and reads their current
' values at each fetch; a static cursor keeps its rows; a dynamic one runs its query again.
Imports System.Text.RegularExpressions

Partial Friend Class TdsSession

    Private Class ServerCursor
        Public Sql As String, Vars As Dictionary(Of String, Object)
        Public Scroll As Integer
        Public Columns As List(Of TdsColumn)
        Public KeyIndexes As New List(Of Integer)
        ''' <summary>Keyset: the keys; static: the rows; dynamic: Nothing.</summary>
        Public Members As List(Of Object())
        Public Position As Integer, BufferCount As Integer
        Public BaseTable As String = ""
        Public Limit As Integer
    End Class

    Private ReadOnly Cursors As New Dictionary(Of Integer, ServerCursor)
    Private Shared NextCursor As Integer = 180150000

    Private Sub CloseAllCursors()
        Cursors.Clear()
    End Sub

    Private Function GetCursor(params As List(Of RpcParameter)) As ServerCursor
        Dim c As ServerCursor = Nothing
        If params.Count = 0 OrElse Not Cursors.TryGetValue(CInt(params(0).Value), c) Then
            Throw New SqlServerException(16, 16950, "The variable '@cursor' does not currently have a cursor allocated to it.")
        End If
        Return c
    End Function

    ''' <summary>Current rows of the cursor's query, with the key columns.</summary>
    Private Function CursorQuery(c As ServerCursor) As Tuple(Of List(Of TdsColumn), List(Of Object()))
        Using cmd As SqliteCommand = CreateCommand(c.Sql, c.Vars)
            Return RunQuery(cmd, c.Limit, True, False)
        End Using
    End Function

    Private Function KeyOf(c As ServerCursor, row As Object()) As String
        Return String.Join(ChrW(0), c.KeyIndexes.Select(Function(i) Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture)))
    End Function

    Private Function MemberCount(c As ServerCursor) As Integer
        If c.Members IsNot Nothing Then Return c.Members.Count
        Return CursorQuery(c).Item2.Count
    End Function

    ''' <summary>sp_cursoropen @cursor OUTPUT, @stmt, @scrollopt OUTPUT, @ccopt OUTPUT, @rowcount OUTPUT</summary>
    Private Sub SpCursorOpen(params As List(Of RpcParameter))
        Dim statement As String = CStr(params(1).Value).Trim()
        ' A statement that is only a procedure name runs that procedure and sends its results
        ' directly: no cursor is opened and @cursor, @scrollopt and @rowcount are left unset,
        ' whereas SQL Server opens a cursor over the procedure's single SELECT.
        If Regex.IsMatch(statement, "^[\w\.\[\]]+$") Then
            RunUserProcedure(ProcedureKey(statement), New List(Of RpcParameter))
            Return
        End If
        Dim c As New ServerCursor With {.Vars = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)}
        Dim top As Integer = 0
        c.Sql = Translate(statement, Sub(t) top = t)
        c.Limit = If(top > 0 AndAlso (RowCountLimit = 0 OrElse top < RowCountLimit), top, RowCountLimit)
        ' Option bits above 0xFF are masked off, so flags such as AUTO_FETCH and AUTO_CLOSE have
        ' no effect in this stub, unlike SQL Server.
        c.Scroll = If(params.Count > 2 AndAlso params(2).Value IsNot DBNull.Value, CInt(params(2).Value), 1) And &HFF
        Dim result = CursorQuery(c)
        If result Is Nothing Then Throw New SqlServerException(16, 16937, "A server cursor is not allowed on a remote stored procedure or stored procedure with more than one SELECT statement.")
        c.Columns = result.Item1
        For i As Integer = 0 To c.Columns.Count - 1
            If c.Columns(i).IsKey Then c.KeyIndexes.Add(i)
            If c.BaseTable = "" Then c.BaseTable = c.Columns(i).BaseTable
        Next
        If (c.Scroll And 2) <> 0 Then
            c.Members = Nothing
        ElseIf (c.Scroll And 1) <> 0 AndAlso c.KeyIndexes.Count > 0 Then
            c.Members = result.Item2.Select(Function(r) c.KeyIndexes.Select(Function(i) r(i)).ToArray()).ToList()
        Else
            ' A keyset cursor over rows without a key becomes static, as the server tells back.
            If (c.Scroll And 1) <> 0 Then c.Scroll = 8
            c.Members = result.Item2
        End If
        ' @ccopt is never read or written back, so the concurrency option the client asks for is
        ' neither applied nor confirmed as SQL Server does.
        If params.Count > 2 AndAlso params(2).Value IsNot DBNull.Value Then params(2).Value = c.Scroll
        Dim handle As Integer = Threading.Interlocked.Increment(NextCursor)
        Cursors(handle) = c
        params(0).Value = handle
        If params.Count > 4 Then params(4).Value = If(c.Members Is Nothing, -1, c.Members.Count)
    End Sub

    ''' <summary>sp_cursorfetch @cursor, @fetchtype, @rownum, @nrows: the rows of the new fetch buffer.</summary>
    Private Sub SpCursorFetch(params As List(Of RpcParameter))
        Dim c As ServerCursor = GetCursor(params)
        Dim fetchType As Integer = If(params.Count > 1, CInt(params(1).Value), 2)
        Dim rowNumber As Integer = If(params.Count > 2 AndAlso params(2).Value IsNot DBNull.Value, CInt(params(2).Value), 1)
        Dim count As Integer = If(params.Count > 3 AndAlso params(3).Value IsNot DBNull.Value, CInt(params(3).Value), 1)
        Dim total As Integer = MemberCount(c)
        If fetchType = 256 Then
            params(2).Value = c.Position
            params(3).Value = total
            Return
        End If
        Dim start As Integer
        Select Case fetchType And &HFF
            Case 1 : start = 1
            Case 2 : start = If(c.Position = 0, 1, c.Position + c.BufferCount)
            Case 4 : start = c.Position - count
            Case 8 : start = total - count + 1
            Case 16 : start = If(rowNumber < 0, total + rowNumber + 1, rowNumber)
            Case 32 : start = c.Position + rowNumber
            Case 128 : start = c.Position
            Case Else : Throw New SqlServerException(16, 16902, "sp_cursorfetch: The value of the parameter 'fetchtype' is invalid.")
        End Select
        Dim wanted As New List(Of Integer)
        For n As Integer = Math.Max(start, 1) To Math.Min(start + count - 1, total)
            wanted.Add(n)
        Next
        c.Position = If(wanted.Count > 0, wanted(0), If(start > total, total + 1, 0))
        c.BufferCount = wanted.Count
        ResultSet(c.Columns, FetchRows(c, wanted), Browse)
        Done(TokenDoneInProc, 0, &HC1, wanted.Count)
    End Sub

    ''' <summary>The rows at the given positions; a keyset row deleted meanwhile comes as a row of NULLs (a hole).</summary>
    Private Function FetchRows(c As ServerCursor, positions As List(Of Integer)) As List(Of Object())
        Dim rows As New List(Of Object())
        If positions.Count = 0 Then Return rows
        If c.Members IsNot Nothing AndAlso (c.Scroll And 1) = 0 Then
            Return positions.Select(Function(n) c.Members(n - 1)).ToList()
        End If
        Dim current = CursorQuery(c).Item2
        If c.Members Is Nothing Then Return positions.Select(Function(n) current(n - 1)).ToList()
        Dim byKey As New Dictionary(Of String, Object())
        For Each r In current
            byKey(KeyOf(c, r)) = r
        Next
        For Each n In positions
            Dim key As String = String.Join(ChrW(0), c.Members(n - 1).Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
            Dim row As Object() = Nothing
            If Not byKey.TryGetValue(key, row) Then row = c.Columns.Select(Function(x) CObj(DBNull.Value)).ToArray()
            rows.Add(row)
        Next
        Return rows
    End Function

    ''' <summary>sp_cursor @cursor, @optype, @rownum, @table, values: positioned update, delete and insert.</summary>
    Private Sub SpCursor(params As List(Of RpcParameter))
        Dim c As ServerCursor = GetCursor(params)
        Dim opType As Integer = CInt(params(1).Value)
        Dim rowNumber As Integer = If(params.Count > 2, CInt(params(2).Value), 0)
        Dim table As String = If(params.Count > 3, Convert.ToString(params(3).Value), "")
        If table = "" Then table = c.BaseTable
        If table = "" Then Throw New SqlServerException(16, 16929, "The cursor is READ ONLY.")
        Dim values As New List(Of RpcParameter)
        For i As Integer = 4 To params.Count - 1
            values.Add(params(i))
        Next
        ' A @rownum of 0 is treated as 1, so an update or delete touches only the first buffered
        ' row, whereas SQL Server applies it to every row of the fetch buffer.
        Dim position As Integer = c.Position + Math.Max(rowNumber, 1) - 1
        Dim affected As Integer = 0
        ' Only update, delete and insert are carried out; other @optype values such as refresh or
        ' lock do nothing here and report zero rows.
        If (opType And 4) <> 0 Then
            Dim names As New List(Of String), vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To values.Count - 1
                names.Add("[" & BaseName(c, values(i).Name) & "]")
                vars("@v" & i) = values(i).Value
            Next
            Using cmd As SqliteCommand = CreateCommand(String.Format("INSERT INTO [{0}] ({1}) VALUES ({2})", table, String.Join(", ", names),
                                                                     String.Join(", ", vars.Keys)), vars)
                affected = cmd.ExecuteNonQuery()
            End Using
            If c.Members IsNot Nothing Then
                Dim rowId As Long = CLng(QueryRows("SELECT last_insert_rowid()", Nothing)(0)(0))
                Dim added As Object() = FindInserted(c, table, rowId)
                If added IsNot Nothing Then c.Members.Add(added)
            End If
        ElseIf (opType And 3) <> 0 Then
            ' A dynamic cursor finds its row by running its query again.
            Dim rows As List(Of Object()) = If(c.Members, CursorQuery(c).Item2)
            If c.KeyIndexes.Count = 0 OrElse position < 1 OrElse position > rows.Count Then
                Throw New SqlServerException(16, 16931, "There are no rows in the current fetch buffer.")
            End If
            Dim where As New List(Of String), vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim key As Object() = If(c.Members IsNot Nothing AndAlso (c.Scroll And 1) <> 0, rows(position - 1),
                                     c.KeyIndexes.Select(Function(i) rows(position - 1)(i)).ToArray())
            For k As Integer = 0 To c.KeyIndexes.Count - 1
                where.Add(String.Format("[{0}] = @k{1}", c.Columns(c.KeyIndexes(k)).BaseColumn, k))
                vars("@k" & k) = key(k)
            Next
            Dim sql As String
            If (opType And 1) <> 0 Then
                Dim sets As New List(Of String)
                For i As Integer = 0 To values.Count - 1
                    sets.Add(String.Format("[{0}] = @v{1}", BaseName(c, values(i).Name), i))
                    vars("@v" & i) = values(i).Value
                Next
                If sets.Count = 0 Then Done(TokenDoneInProc, 0, 0, 0) : Return
                sql = String.Format("UPDATE [{0}] SET {1} WHERE {2}", table, String.Join(", ", sets), String.Join(" AND ", where))
            Else
                sql = String.Format("DELETE FROM [{0}] WHERE {1}", table, String.Join(" AND ", where))
            End If
            Using cmd As SqliteCommand = CreateCommand(sql, vars)
                affected = cmd.ExecuteNonQuery()
            End Using
            If c.Members Is Nothing Then
            ElseIf (opType And 2) <> 0 AndAlso (c.Scroll And 1) = 0 Then
                c.Members.RemoveAt(position - 1)
                c.BufferCount = 0
            ElseIf (c.Scroll And 1) = 0 Then
                Dim row As Object() = c.Members(position - 1)
                For i As Integer = 0 To values.Count - 1
                    Dim index As Integer = c.Columns.FindIndex(Function(x) x.Name.Equals(values(i).Name.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
                    If index >= 0 Then row(index) = c.Columns(index).Coerce(values(i).Value)
                Next
            End If
        End If
        Done(TokenDoneInProc, 0, 0, affected)
    End Sub

    ''' <summary>The base column that a value named after a cursor column goes into.</summary>
    Private Shared Function BaseName(c As ServerCursor, name As String) As String
        name = name.TrimStart("@"c)
        Dim column As TdsColumn = c.Columns.FirstOrDefault(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        Return If(column IsNot Nothing AndAlso column.BaseColumn <> "", column.BaseColumn, name)
    End Function

    ''' <summary>The keyset entry (or static row) of a row just inserted.</summary>
    Private Function FindInserted(c As ServerCursor, table As String, rowId As Long) As Object()
        Dim rows = QueryRows(String.Format("SELECT * FROM [{0}] WHERE _rowid_ = {1}", table, rowId), Nothing)
        If rows.Count = 0 Then Return Nothing
        Dim names As New List(Of String)
        Using cmd As SqliteCommand = CreateCommand(String.Format("SELECT * FROM [{0}] WHERE 0", table), Nothing), rdr As SqliteDataReader = cmd.ExecuteReader()
            For i As Integer = 0 To rdr.FieldCount - 1
                names.Add(rdr.GetName(i))
            Next
        End Using
        Dim valueOf = Function(col As TdsColumn) As Object
                          Dim index As Integer = names.FindIndex(Function(n) n.Equals(col.BaseColumn, StringComparison.OrdinalIgnoreCase))
                          Return If(index >= 0, col.Coerce(rows(0)(index)), DBNull.Value)
                      End Function
        If (c.Scroll And 1) <> 0 Then Return c.KeyIndexes.Select(Function(i) valueOf(c.Columns(i))).ToArray()
        Return c.Columns.Select(Function(col) valueOf(col)).ToArray()
    End Function

    Private Sub SpCursorClose(params As List(Of RpcParameter))
        GetCursor(params)
        Cursors.Remove(CInt(params(0).Value))
    End Sub

End Class
