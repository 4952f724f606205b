Imports System.IO
Imports DorteTia.ADOLibrary
Imports Xunit

''' <summary>The ADO library's recordset jobs that need no server (issue 6), through ADORecordset, ADOFields and ADOField.</summary>
Public Class AdoTests

    ''' <summary>
    ''' Each test gets a new instance, so SqlClient is selected again before every test.
    ''' </summary>
    Public Sub New()
        ' Mono has no OleDb, the library's default kind.
        ADOConfig.LibraryKind = ADOLibraryKind.SqlClient
    End Sub

    ''' <summary>An open in-memory recordset with IDs 1..count, names "Item<n>" and prices n * 1.5.</summary>
    Private Shared Function MakeRecordset(Optional ByVal count As Integer = 5) As ADORecordset
        ' Appending fields before an Open with no source gives an in-memory recordset with these
        ' three columns.
        Dim rs As New ADORecordset()
        rs.Fields.Append("ID", ADODataTypeEnum.adInteger)
        rs.Fields.Append("Name", ADODataTypeEnum.adVarWChar, 20)
        rs.Fields.Append("Price", ADODataTypeEnum.adCurrency)
        rs.Open()
        For i As Integer = 1 To count
            rs.AddNew()
            rs.Fields("ID").Value = i
            rs.Fields("Name").Value = "Item" & i
            ' The decimal prices are 1.5, 3.0, 4.5, 6.0 and 7.5 for IDs 1 to 5, which the Find and
            ' Filter tests depend on.
            rs.Fields("Price").Value = i * 1.5D
            ' The added rows stay pending until UpdateBatch; FilterGroupsSelectPendingRecordsOnly
            ' counts all five as pending.
            rs.Update()
        Next
        Return rs
    End Function

    Private Shared Function IDs(ByVal rs As ADORecordset) As String
        Dim result As New List(Of String)
        ' MoveFirst is skipped when there are no records, so an empty or fully filtered recordset
        ' gives an empty string. The list follows the current Filter and Sort.
        If rs.RecordCount > 0 Then rs.MoveFirst()
        Do Until rs.EOF
            result.Add(CStr(rs.Fields("ID").Value))
            rs.MoveNext()
        Loop
        Return String.Join(",", result)
    End Function

    <Fact>
    Public Sub InMemoryRecordsetIsEditedAndClosed()
        Dim rs As ADORecordset = MakeRecordset()
        ' UpdateBatch settles the five added rows, so only the edits below are pending.
        rs.UpdateBatch()
        rs.MoveFirst()
        rs.Fields("Name").Value = "First"
        rs.Update()
        rs.MoveNext()
        rs.Delete()
        ' After deleting record 2, MoveNext lands on record 3, Item3.
        rs.MoveNext()
        rs.Fields("Name").Value = "Dropped"
        ' CancelUpdate drops the unsaved Name, so record 3 keeps Item3.
        rs.CancelUpdate()
        Assert.Equal("Item3", rs.Fields("Name").Value)
        rs.AddNew()
        rs.Fields("ID").Value = 99
        ' Cancelling an AddNew discards the new row entirely, so no ID 99 appears.
        rs.CancelUpdate()
        rs.UpdateBatch()
        Assert.Equal("1,3,4,5", IDs(rs))
        rs.MoveFirst()
        Assert.Equal("First", rs.Fields("Name").Value)

        Dim closed As Boolean = False
        ' The DataSourceClose event is raised by Close.
        AddHandler rs.DataSourceClose, Sub(s, e) closed = True
        rs.Close()
        Assert.Equal(CInt(ADOObjectStateEnum.adStateClosed), rs.State)
        Assert.True(closed)
    End Sub

    <Fact>
    Public Sub NavigationMovesThroughRecordsPagesAndClones()
        Dim rs As ADORecordset = MakeRecordset()
        Assert.Equal(5, rs.RecordCount)
        rs.MoveFirst()
        ' Move(3) counts from the current record, so from ID 1 it reaches ID 4.
        rs.Move(3)
        Assert.Equal(4, rs.Fields("ID").Value)
        rs.Move(-2)
        ' AbsolutePosition is 1-based: two back from 4 is position 2.
        Assert.Equal(2, rs.AbsolutePosition)
        rs.MoveLast()
        rs.MovePrevious()
        Assert.Equal(4, rs.Fields("ID").Value)
        rs.AbsolutePosition = 1
        Assert.Equal(1, rs.Fields("ID").Value)
        rs.PageSize = 2
        ' Five records in pages of 2 make pages {1,2}, {3,4} and {5}, so there are three pages.
        Assert.Equal(3, rs.PageCount)
        rs.AbsolutePage = 3
        ' Setting AbsolutePage moves to that page's first record, here ID 5.
        Assert.Equal(5, rs.Fields("ID").Value)

        ' The clone shares the rows with rs but has its own current position. rs stays on ID 5
        ' while the clone edits the first record, and rs then sees that edit.
        Dim copy As ADORecordset = rs.Clone()
        Assert.Equal(5, copy.RecordCount)
        copy.MoveFirst()
        copy.Fields("Name").Value = "ViaClone"
        Assert.Equal(ADODataTypeEnum.adVarWChar, copy.Fields("Name").Type)
        Assert.Equal(5, rs.Fields("ID").Value)
        rs.MoveFirst()
        Assert.Equal("ViaClone", rs.Fields("Name").Value)
    End Sub

    ''' <summary>A static recordset over a table of its own moves by position and reads its fields.</summary>
    <Fact>
    Public Sub SetDataTableStaticRecordsetMovesByPosition()
        Dim rs As New ADORecordset()
        rs.CursorType = ADOCursorTypeEnum.adOpenStatic
        ' Copy gives the second recordset a table of its own rather than the source's.
        rs.SetDataTable(MakeRecordset(3).DataTable.Copy())
        ' A static cursor allows setting the absolute position directly.
        rs.AbsolutePosition = 2
        Assert.Equal(2, rs.AbsolutePosition)
        Assert.Equal(2, rs.Fields("ID").Value)
    End Sub

    <Fact>
    Public Sub SetDataTableAgainShowsTheNewTablesRows()
        Dim rs As New ADORecordset()
        rs.SetDataTable(MakeRecordset(3).DataTable.Copy())
        ' The second call replaces the first table, so the count is 5, not 3 and not 8.
        rs.SetDataTable(MakeRecordset(5).DataTable.Copy())
        Assert.Equal(5, rs.RecordCount)
    End Sub

    <Fact>
    Public Sub BookmarksReturnToTheirRecordAndCompareByPosition()
        Dim rs As ADORecordset = MakeRecordset()
        rs.MoveFirst()
        rs.MoveNext()
        Dim second As Object = rs.Bookmark
        rs.MoveLast()
        Dim last As Object = rs.Bookmark
        ' Bookmarks compare by record position: record 2 is before record 5.
        Assert.Equal(ADOCompareEnum.adCompareLessThan, rs.CompareBookmarks(second, last))
        Assert.Equal(ADOCompareEnum.adCompareGreaterThan, rs.CompareBookmarks(last, second))
        Assert.Equal(ADOCompareEnum.adCompareEqual, rs.CompareBookmarks(last, rs.Bookmark))
        ' Assigning a bookmark makes its record current.
        rs.Bookmark = second
        Assert.Equal(2, rs.Fields("ID").Value)

        ' A clone shares the bookmarks of the recordset it was made from.
        Dim copy As ADORecordset = rs.Clone()
        ' A bookmark taken from rs is valid on the clone.
        copy.Bookmark = last
        Assert.Equal(5, copy.Fields("ID").Value)
    End Sub

    <Fact>
    Public Sub VB6BookmarksCompareWithNothingOnTheLeft()
        Dim row As DataRow = New DataTable().NewRow()
        Dim bmLeeg As VB6Bookmark = Nothing
        ' With Nothing on the left, = gives False and <> gives True, rather than an exception.
        Assert.False(bmLeeg = New VB6Bookmark(row))
        Assert.True(bmLeeg <> New VB6Bookmark(row))
        ' KeepAlive keeps the row reachable until the comparisons above have run.
        GC.KeepAlive(row)
    End Sub

    <Fact>
    Public Sub FindFilterAndSortSelectAndOrderRecords()
        Dim rs As ADORecordset = MakeRecordset()
        rs.MoveFirst()
        ' Find searches forward from the current record, so starting at ID 1 the first Item3 is ID
        ' 3.
        rs.Find("Name = 'Item3'")
        Assert.Equal(3, rs.Fields("ID").Value)
        ' The search starts at ID 3 (price 4.5), and the first price above 5 is ID 4 (6.0).
        rs.Find("Price > 5")
        Assert.Equal(4, rs.Fields("ID").Value)
        ' Searching backward from ID 4 with no skip, only ID 1 (1.5) has a price below 2.
        rs.Find("Price < 2", 0, ADOSearchDirectionEnum.adSearchBackward)
        Assert.Equal(1, rs.Fields("ID").Value)
        ' With no match, the recordset is left at EOF.
        rs.Find("Name = 'None'")
        Assert.True(rs.EOF)

        ' Prices of 3 or more select IDs 2 to 5, and excluding Item4 leaves 2, 3 and 5.
        rs.Filter = "Price >= 3 AND Name <> 'Item4'"
        Assert.Equal("2,3,5", IDs(rs))
        ' The * wildcard in LIKE matches all five names.
        rs.Filter = "Name LIKE 'Item*'"
        Assert.Equal(5, rs.RecordCount)
        rs.Filter = ADOFilterGroupEnum.adFilterNone
        rs.Sort = "Price DESC"
        Assert.Equal("5,4,3,2,1", IDs(rs))
    End Sub

    <Fact>
    Public Sub FilterGroupsSelectPendingRecordsOnly()
        Dim rs As ADORecordset = MakeRecordset()
        rs.Filter = ADOFilterGroupEnum.adFilterPendingRecords
        Assert.Equal(5, rs.RecordCount)
        rs.Filter = ADOFilterGroupEnum.adFilterNone
        rs.UpdateBatch()
        rs.MoveFirst()
        ' Only the field is assigned, with no Update call, yet the pending-records filter below
        ' counts the record.
        rs.Fields("Price").Value = 9D
        rs.Filter = ADOFilterGroupEnum.adFilterPendingRecords
        Assert.Equal("1", IDs(rs))
        rs.Filter = ADOFilterGroupEnum.adFilterAffectedRecords
        Assert.Equal(0, rs.RecordCount)
        rs.Filter = ADOFilterGroupEnum.adFilterNone
        Assert.Equal(5, rs.RecordCount)
    End Sub

    <Fact>
    Public Sub GetRowsAndGetStringReadTheRecords()
        Dim rs As ADORecordset = MakeRecordset()
        rs.MoveFirst()
        ' The array is indexed (field, record), so it is 3 by 5, and (1, 2) is the Name of the
        ' third record.
        Dim all As Object(,) = CType(rs.GetRows(), Object(,))
        Assert.Equal(3, all.GetLength(0))
        Assert.Equal(5, all.GetLength(1))
        Assert.Equal("Item3", all(1, 2))
        ' Reading every row leaves the recordset at EOF.
        Assert.True(rs.EOF)

        rs.MoveFirst()
        ' Two rows are read from the current record, with the fields in the order given, so index
        ' 0 is Name and index 1 is ID. Afterwards the current record is the third.
        Dim some As Object(,) = CType(rs.GetRows(2, 0, New Object() {"Name", "ID"}), Object(,))
        Assert.Equal("Item2", some(0, 1))
        Assert.Equal(2, some(1, 1))
        Assert.Equal(3, rs.Fields("ID").Value)

        rs.MoveFirst()
        ' Each row ends with the row delimiter, which is why the text ends with "|". Nulls would
        ' show as "-".
        Dim text As String = rs.GetString(ADOStringFormatEnum.adClipString, 2, ";", "|", "-")
        ' The commas are replaced because the decimal separator follows the current culture.
        Assert.Equal("1;Item1;1.5|2;Item2;3.0|", text.Replace(",", "."))
    End Sub

    <Fact>
    Public Sub GetRowsFromTheLastBookmarkReadsTheLastRecord()
        Dim rs As ADORecordset = MakeRecordset()
        ' A row count of -1 reads every remaining row. Starting at the last bookmark, that is one
        ' record, ID 5.
        Dim last As Object(,) = CType(rs.GetRows(-1, ADOBookmarkEnum.adBookmarkLast), Object(,))
        Assert.Equal(1, last.GetLength(1))
        Assert.Equal(5, last(0, 0))
    End Sub

    <Theory>
    <InlineData(ADOPersistFormatEnum.adPersistADTG)>
    <InlineData(ADOPersistFormatEnum.adPersistXML)>
    Public Sub SaveToFileAndOpenKeepsDataAndPendingChanges(ByVal format As ADOPersistFormatEnum)
        ' A GUID in the file name keeps runs from sharing a temp file.
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "AdoTests-" & Guid.NewGuid().ToString("N") & ".dat")
        Try
            Dim rs As ADORecordset = MakeRecordset()
            rs.UpdateBatch()
            rs.MoveFirst()
            rs.Fields("Name").Value = "Pending"
            ' The file is written with one pending edit on top of the settled rows.
            rs.Save(fileName, format)

            Dim back As New ADORecordset()
            ' Open is given only the file name, and the same call reads back both persist formats.
            back.Open(fileName)
            Assert.Equal(5, back.RecordCount)
            Assert.Equal("Pending", back.Fields("Name").Value)
            Assert.Equal(ADODataTypeEnum.adCurrency, back.Fields("Price").Type)
            back.Filter = ADOFilterGroupEnum.adFilterPendingRecords
            ' The pending edit survives the round trip as one pending record.
            Assert.Equal(1, back.RecordCount)
            back.Filter = ADOFilterGroupEnum.adFilterNone
            back.MoveLast()
            back.Fields("Price").Value = 1D
            Assert.Equal(1D, back.Fields("Price").Value)
        Finally
            ' Finally deletes the file even when an assertion fails.
            File.Delete(fileName)
        End Try
    End Sub

    ''' <summary>
    ''' Deserializing any instance sets the shared flag, which lets the test tell whether Open built
    ''' objects from the file.
    ''' </summary>
    <Serializable>
    Private Class BuiltMarker
        Public Shared Built As Boolean
        <Runtime.Serialization.OnDeserialized>
        Private Sub Done(ByVal context As Runtime.Serialization.StreamingContext)
            Built = True
        End Sub
    End Class

    ''' <summary>A binary file that holds no saved recordset is refused before anything in it is built.</summary>
    <Fact>
    Public Sub OpenOfAnotherBinaryFileBuildsNothingFromIt()
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "AdoTests-" & Guid.NewGuid().ToString("N") & ".dat")
        Try
            Using stream As New FileStream(fileName, FileMode.Create)
                ' The file holds an ordinary BinaryFormatter object rather than a saved recordset.
                Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(stream, New BuiltMarker())
            End Using
            Assert.ThrowsAny(Of Exception)(Sub() Call New ADORecordset().Open(fileName))
            ' The flag stays False, so the marker was never deserialized.
            Assert.False(BuiltMarker.Built)
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub SaveToAMissingFolderThrowsTheFileError()
        ' The folder part is a new GUID that is never created, so the library's Save raises the
        ' framework's DirectoryNotFoundException for it.
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "AdoTests-" & Guid.NewGuid().ToString("N"), "rs.dat")
        Assert.Throws(Of DirectoryNotFoundException)(Sub() MakeRecordset().Save(fileName))
    End Sub

    <Fact>
    Public Sub SaveToStreamAndOpenFromIt()
        Dim rs As ADORecordset = MakeRecordset()
        rs.MoveFirst()
        rs.Fields("Name").Value = "Streamed"
        Dim stream As New ADOStream()
        stream.Open()
        rs.Save(stream, ADOPersistFormatEnum.adPersistADTG)
        ' Save leaves the stream at position 0, so Open can read it back without a rewind.
        Assert.Equal(0, stream.Position)

        Dim back As New ADORecordset()
        back.Open(stream)
        Assert.Equal(5, back.RecordCount)
        back.MoveFirst()
        Assert.Equal("Streamed", back.Fields("Name").Value)
    End Sub

    <Fact>
    Public Sub EventsFollowMovesAndChanges()
        Dim rs As ADORecordset = MakeRecordset()
        Dim log As New List(Of String)
        AddHandler rs.WillMove, Sub(reason, ByRef status, r) log.Add("WillMove " & reason.ToString())
        AddHandler rs.MoveComplete, Sub(reason, er, ByRef status, r) log.Add("MoveComplete")
        AddHandler rs.WillChangeRecord, Sub(reason, n, ByRef status, r) log.Add("WillChangeRecord " & reason.ToString())
        AddHandler rs.WillChangeField, Sub(n, fields, ByRef status, r) log.Add("WillChangeField " & n)
        AddHandler rs.FieldChangeComplete, Sub(n, fields, er, ByRef status, r) log.Add("FieldChangeComplete")
        AddHandler rs.RecordChangeComplete, Sub(reason, n, er, ByRef status, r) log.Add("RecordChangeComplete")
        AddHandler rs.EndOfRecordset, Sub(ByRef more, ByRef status, r) log.Add("EndOfRecordset")
        rs.MoveFirst()
        ' Assigning a field, without calling Update, raises WillChangeRecord with adRsnUpdate and
        ' then WillChangeField for field 1 (Name).
        rs.Fields("Name").Value = "E"
        rs.MoveLast()
        ' Moving past the last record raises EndOfRecordset between WillMove and MoveComplete.
        rs.MoveNext()
        Assert.Equal(New String() {
            "WillMove adRsnMoveFirst", "MoveComplete",
            "WillChangeRecord adRsnUpdate", "WillChangeField 1", "FieldChangeComplete", "RecordChangeComplete",
            "WillMove adRsnMoveLast", "MoveComplete",
            "WillMove adRsnMoveNext", "EndOfRecordset", "MoveComplete"}, log.ToArray())

        ' Both field events get the fields themselves, also when Update sets several.
        Dim willFields As Object() = Nothing
        ' This handler is added alongside the logging one and keeps the fields argument as an
        ' Object array.
        AddHandler rs.WillChangeField, Sub(n, fields, ByRef status, r) willFields = CType(fields, Object())
        rs.MoveFirst()
        ' Update with two arrays sets both fields at once, and the fields reach the event in the
        ' order named, so index 1 is Price.
        rs.Update(New Object() {"Name", "Price"}, New Object() {"Both", 2D})
        Assert.Equal("Price", CType(willFields(1), ADOField).Name)
    End Sub

    <Fact>
    Public Sub CancellingAWillEventStopsTheOperation()
        Dim rs As ADORecordset = MakeRecordset()
        rs.MoveFirst()
        Dim completeStatus As ADOEventStatusEnum
        AddHandler rs.MoveComplete, Sub(reason, er, ByRef status, r) completeStatus = status
        ' The status is ByRef, so setting it to cancel in the handler reaches the recordset.
        Dim cancelMove As ADOWillChangeRecordsetEventHandler = Sub(reason, ByRef status, r) status = ADOEventStatusEnum.adStatusCancel
        AddHandler rs.WillMove, cancelMove
        ' A cancelled move raises an error, stays on ID 1, and reports adStatusErrorsOccurred to
        ' MoveComplete.
        Assert.Equal(-2147217842, ErrorNumberOf(Sub() rs.MoveLast()))
        Assert.Equal(1, rs.Fields("ID").Value)
        Assert.Equal(ADOEventStatusEnum.adStatusErrorsOccurred, completeStatus)
        ' The handler is removed so that later moves are not cancelled.
        RemoveHandler rs.WillMove, cancelMove

        AddHandler rs.WillChangeField, Sub(n, fields, ByRef status, r) status = ADOEventStatusEnum.adStatusCancel
        ' Cancelling WillChangeField makes the assignment fail and leaves the value unchanged.
        Assert.Equal(-2147217842, ErrorNumberOf(Sub() rs.Fields("Name").Value = "Not"))
        Assert.Equal("Item1", rs.Fields("Name").Value)
    End Sub

    <Fact>
    Public Sub StreamReadsAndWritesTextLinesAndBytes()
        Dim stream As New ADOStream()
        stream.Open()
        ' adWriteLine adds a CR LF after the text, as the full read below shows.
        stream.WriteText("one", ADOStreamWriteEnum.adWriteLine)
        stream.WriteText("two", ADOStreamWriteEnum.adWriteLine)
        stream.WriteText("three")
        Assert.True(stream.EOS)
        stream.Position = 0
        ' -2 reads one line, without its separator.
        Assert.Equal("one", stream.ReadText(-2))
        ' SkipLine passes "two", so the next read starts at "three".
        stream.SkipLine()
        Assert.Equal("th", stream.ReadText(2))
        Assert.Equal("ree", stream.ReadText())
        stream.Position = 0
        Assert.Equal("one" & vbCrLf & "two" & vbCrLf & "three", stream.ReadText())
        ' Position and Size count bytes. In the default Unicode charset, 6 bytes are "one", which
        ' the reloaded file shows.
        stream.Position = 6
        stream.SetEOS()
        Assert.Equal(6, stream.Size)

        Dim fileName As String = Path.Combine(Path.GetTempPath(), "AdoTests-" & Guid.NewGuid().ToString("N") & ".txt")
        Try
            stream.SaveToFile(fileName)
            ' Saving again to a file that now exists raises 3004.
            Assert.Equal(3004, ErrorNumberOf(Sub() stream.SaveToFile(fileName)))
            Dim loaded As New ADOStream()
            loaded.Open()
            loaded.LoadFromFile(fileName)
            Assert.Equal("one", loaded.ReadText())
        Finally
            File.Delete(fileName)
        End Try

        Dim bytes As New ADOStream()
        bytes.Open()
        bytes.Type = ADOStreamTypeEnum.adTypeBinary
        bytes.Write(New Byte() {1, 2, 3, 4, 5})
        bytes.Position = 1
        ' Read(2) from position 1 returns bytes 2 and 3 and advances the position to 3.
        Assert.Equal(New Byte() {2, 3}, CType(bytes.Read(2), Byte()))
        Assert.Equal(3, bytes.Position)
        Dim copy As New ADOStream()
        copy.Open()
        bytes.Position = 0
        ' CopyTo copies 4 bytes starting at the source's current position, 0.
        bytes.CopyTo(copy, 4)
        Assert.Equal(4, copy.Size)
    End Sub

    <Fact>
    Public Sub StreamReadsTextInItsUnicodeCharset()
        Dim stream As New ADOStream()
        stream.Open()
        ' The bytes are UTF-16, so ReadText(1) consumes two bytes for one character.
        stream.Write(Text.Encoding.Unicode.GetBytes("abc"))
        stream.Position = 0
        Assert.Equal("a", stream.ReadText(1))
        Assert.Equal("bc", stream.ReadText())
    End Sub

    <Fact>
    Public Sub ErrorsCarryAdoNumbers()
        Dim rs As New ADORecordset()
        ' A recordset that was never opened raises 3704.
        Assert.Equal(3704, ErrorNumberOf(Sub() rs.MoveFirst()))
        rs = MakeRecordset()
        ' A field name that does not exist raises 3265.
        Assert.Equal(3265, ErrorNumberOf(Sub() rs.Fields("Missing").Value = 1))
        rs.MoveLast()
        rs.MoveNext()
        ' Reading a field at EOF raises 3021, and so does MoveNext there.
        Assert.Equal(3021, ErrorNumberOf(Sub() rs.Fields("Name").Value.ToString()))
        Assert.Equal(3021, ErrorNumberOf(Sub() rs.MoveNext()))
        rs.Close()
        ' After Close, even reading EOF raises 3704.
        Assert.Equal(3704, ErrorNumberOf(Sub() rs.EOF.ToString()))
    End Sub

    <Fact>
    Public Sub BofAndEofAtTheEdges()
        ' With no records, BOF and EOF are both True and the position is unknown.
        Dim rs As ADORecordset = MakeRecordset(0)
        Assert.True(rs.BOF AndAlso rs.EOF)
        Assert.Equal(CInt(ADOAbsEnum.adPosUnknown), rs.AbsolutePosition)

        rs = MakeRecordset(2)
        rs.MoveFirst()
        ' MovePrevious from the first record sets BOF, not EOF, and a second MovePrevious then
        ' raises 3021.
        rs.MovePrevious()
        Assert.True(rs.BOF)
        Assert.False(rs.EOF)
        Assert.Equal(CInt(ADOAbsEnum.adPosBOF), rs.AbsolutePosition)
        Assert.Equal(3021, ErrorNumberOf(Sub() rs.MovePrevious()))
        ' MoveNext from BOF returns to the first record.
        rs.MoveNext()
        Assert.Equal(1, rs.Fields("ID").Value)
        rs.MoveLast()
        rs.MoveNext()
        Assert.True(rs.EOF)
        Assert.Equal(CInt(ADOAbsEnum.adPosEOF), rs.AbsolutePosition)
        ' MovePrevious from EOF returns to the last record.
        rs.MovePrevious()
        Assert.Equal(2, rs.Fields("ID").Value)
    End Sub

    <Fact>
    Public Sub AdoTypesMapToDotNetTypesAndBack()
        ' types(i) and expected(i) are matched by index, and each field is named "F" plus that
        ' index.
        Dim types As ADODataTypeEnum() = {ADODataTypeEnum.adInteger, ADODataTypeEnum.adSmallInt, ADODataTypeEnum.adBigInt,
            ADODataTypeEnum.adDouble, ADODataTypeEnum.adCurrency, ADODataTypeEnum.adBoolean, ADODataTypeEnum.adDate,
            ADODataTypeEnum.adGUID, ADODataTypeEnum.adVarWChar, ADODataTypeEnum.adVarBinary}
        Dim expected As Type() = {GetType(Integer), GetType(Short), GetType(Long), GetType(Double), GetType(Decimal),
            GetType(Boolean), GetType(Date), GetType(Guid), GetType(String), GetType(Byte())}
        Dim rs As New ADORecordset()
        For i As Integer = 0 To types.Length - 1
            rs.Fields.Append("F" & i, types(i), 16)
        Next
        rs.Open()
        rs.AddNew()
        ' The string "42" is converted to the Integer column's type on assignment, as the final
        ' assertion shows.
        rs.Fields("F0").Value = "42"
        rs.Fields("F5").Value = True
        For i As Integer = 0 To types.Length - 1
            ' Each ADO type maps to a DataTable column type, and the field reports the same ADO
            ' type back.
            Assert.Equal(expected(i), rs.DataTable.Columns(i).DataType)
            Assert.Equal(types(i), rs.Fields(i).Type)
        Next
        Assert.IsType(Of Integer)(rs.Fields("F0").Value)
    End Sub

    <Fact>
    Public Sub TracingShowsTheCallsMade()
        ' Trace output is collected in a StringWriter through a listener that is removed again in
        ' Finally.
        Dim output As New StringWriter()
        Dim listener As New TextWriterTraceListener(output)
        Trace.Listeners.Add(listener)
        Try
            ' Tracing is turned off again in Finally, so other tests are not traced.
            ADOTrace.Enabled = True
            Dim rs As ADORecordset = MakeRecordset(1)
            rs.MoveFirst()
        Finally
            ADOTrace.Enabled = False
            Trace.Listeners.Remove(listener)
        End Try
        ' The listener is flushed before the text is read.
        listener.Flush()
        Dim text As String = output.ToString()
        ' The trace is written as VB code with numbered variable names, which is why the patterns
        ' use \d+.
        Assert.Matches("Dim rs\d+ As New ADORecordset\(\)", text)
        Assert.Matches("rs\d+\.Fields\.Append\(""Price"", ADODataTypeEnum\.adCurrency", text)
        Assert.Matches("rs\d+\.MoveFirst\(\)", text)
    End Sub

End Class
