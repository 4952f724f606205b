' Implements the public recordset operations for saving, reading out rows, comparing bookmarks,
' cloning, finding, checking capabilities, editing and moving to the next result. They share the
' recordset's DataTable, its filtered and sorted DataView and the current row index, and many of
' them move that index as a side effect. GetRows and GetString advance the cursor past what they
' read, Save returns to row 0, and AddNew and CancelUpdate cooperate through RowIndexBeforeAddNew.
' Edits on a server cursor also go through sp_cursor, while client-side edits stay in DataRow
' states and pass through CheckImplicitUpdateBatch.
Imports DorteTia.VB6Library
Imports System.Threading
Imports System.Data.Common
Imports System.Text
Imports System.IO

Partial Public Class ADORecordset
    Inherits ADOElementBase

#Region "Public Methods"

    ''' <summary>
    ''' The destination can be Nothing, a file name or an ADOStream. Nothing re-saves to the
    ''' previously remembered file name. A new file name must not exist yet. A stream accepts only
    ''' the binary ADTG format.
    ''' </summary>
    Public Sub Save(
            Optional ByVal destination As Object = Nothing,
            Optional ByVal persistFormat As ADOPersistFormatEnum = ADOPersistFormatEnum.adPersistADTG)

        destination = ADOHelpers.GetRealValue(destination)

        ADOTrace.TraceMethod(Me, destination, persistFormat)
        CheckIsOpen()
        ADOHelpers.CheckEnumValue(persistFormat)

        ' Forward-only read-only recordsets are refused here, before any destination is resolved.
        If IsForwardOnlyReadOnly() Then Throw New ArgumentException(
              "The Save method can only be used with client-side cursors.")

        Dim filename As String = TryCast(destination, String)
        Dim stream As ADOStream = TryCast(destination, ADOStream)
        If stream Is Nothing Then
            If destination Is Nothing Then
                destination = SavedDestination
                filename = TryCast(destination, String)
                If filename Is Nothing Then ADOException.IncorrectFilenameSyntax()
                ' A re-save to the remembered file returns without writing when that file no
                ' longer exists. When the file does exist, the FileMode.Create below truncates and
                ' rewrites it.
                If Not File.Exists(filename) Then Return    ' Not already saved
            ElseIf filename IsNot Nothing Then
                filename = ADOHelpers.GetAbsolutePath(filename)
                ' The path is made absolute first, so the existence check and the stored
                ' SavedDestination both refer to the full path.
                If File.Exists(filename) Then ADOException.FileAlreadyExists()
            Else
                ADOException.WrongArgument()
            End If
        ElseIf persistFormat <> ADOPersistFormatEnum.adPersistADTG Then
            ADOException.UnsupportedMember("Only binary format is supported when saving to a Stream object")
        End If

        Dim table As DataTable = DataTable
        ' For a server cursor the active command is run again and its whole result is loaded into
        ' a separate table, leaving the recordset's own DataTable unchanged.
        If IsServerCursor() Then
            Using reader As DbDataReader = GetActiveCommand().ExecuteReader()
                table = New DataTable : table.Load(reader)
            End Using
        End If
        If String.IsNullOrEmpty(table.TableName) Then table.TableName = "TempTable"

        Dim saver As New RecordsetSaveHelper
        saver.FromRecordset(Me, table)

        Dim saveAsXml As Boolean = (persistFormat = ADOPersistFormatEnum.adPersistXML)
        Dim fileStream As Stream = Nothing
        Try
            If stream IsNot Nothing Then
                ' A closed ADOStream is opened with unspecified options so that its underlying
                ' Stream can be written.
                If stream.State = ADOObjectStateEnum.adStateClosed Then
                    stream.Open(Nothing, ADOConnectModeEnum.adModeUnknown, ADOStreamOpenOptionsEnum.adOpenStreamUnspecified, Nothing, Nothing)
                End If
                fileStream = stream.Stream
            Else
                fileStream = New FileStream(filename, FileMode.Create)
            End If
            If saveAsXml Then
                saver.SerializeToXML(fileStream)
            Else
                saver.SerializeToBinary(fileStream)
            End If
        Catch ex As Exception
            Throw
        Finally
            ' When the destination is a stream, filename is Nothing. So only the FileStream
            ' created here is closed. A caller's ADOStream stays open and is rewound to 0, even
            ' when serialization throws.
            If filename IsNot Nothing Then
                If fileStream IsNot Nothing Then fileStream.Close()
            Else
                stream.Position = 0     ' Current position after writing must be zero.
            End If
        End Try

        ' Remembering the destination lets a later Save with no argument write to the same file
        ' again.
        SavedDestination = destination
        SetRowIndex(0)

    End Sub

    ''' <summary>
    ''' rows = -1 reads every remaining record. start 0 or adBookmarkCurrent keeps the position, 1
    ''' or adBookmarkFirst and 2 or adBookmarkLast jump to the ends, and any other value is taken as
    ''' a bookmark. The cursor is left just after the last record read. For example, with 3 fields,
    ''' 5 remaining rows and rows = 2, the result is a 3x2 array and the cursor sits on the third
    ''' row.
    ''' </summary>
    Public Function GetRows(
            Optional ByVal rows As Int32 = -1,
            Optional ByVal start As Object = Nothing,
            Optional ByVal fields As Object = Nothing) As Object(,)

        start = ADOHelpers.GetRealValue(start)
        fields = ADOHelpers.GetRealValue(fields)
        ADOTrace.TraceMethod(Me, rows, start, fields)
        CheckIsOpen()

        ' Any count below -1 is rejected. -1 is turned into Int32.MaxValue so the loop below is
        ' bounded only by EOF.
        If rows < -1 Then ADOException.InvalidContext()
        If rows = -1 Then rows = Int32.MaxValue

        If start IsNot Nothing Then
            If start.Equals(0) OrElse start.Equals(ADOBookmarkEnum.adBookmarkCurrent) Then
                ' Just... ignore start parameter
            ElseIf start.Equals(1) OrElse start.Equals(ADOBookmarkEnum.adBookmarkFirst) Then
                MoveFirst()
            ElseIf start.Equals(2) OrElse start.Equals(ADOBookmarkEnum.adBookmarkLast) Then
                ' Starts at the last row.
                MoveLast()
            Else
                Bookmark = ADOHelpers.ToVB6VariantType(start)
            End If
        End If

        CheckRecordIsNotDeleted()

        ' Column c of the result holds field indexes(c), so the fields argument chooses both the
        ' columns and their order.
        Dim indexes() As Int32 = Me.Fields.GetFieldIndexes(fields, True)
        Dim buffer As New List(Of Object())
        While Not EOF AndAlso buffer.Count < rows
            ' Records in delete edit mode are skipped but still moved past, so they do not count
            ' toward the rows limit.
            If EditMode <> ADOEditModeEnum.adEditDelete Then
                Dim values() As Object = GetCurrentRowFields(indexes)
                buffer.Add(values)
            End If
            MoveNext()
        End While

        Dim fieldCount As Int32 = indexes.Length - 1
        ' The result is column-major, indexed (field, record) as ADO GetRows returns it. With no
        ' rows read, the second dimension has upper bound -1 and the array is empty.
        Dim resultArray(fieldCount, buffer.Count - 1) As Object
        Dim row As Int32 = 0
        For Each copy() As Object In buffer
            For col As Int32 = 0 To fieldCount
                resultArray(col, row) = ADOHelpers.ToVB6VariantType(copy(col))
            Next
            row += 1
        Next
        Return resultArray

    End Function

    ''' <summary>
    ''' Only adClipString is accepted. Every row, including the last, ends with rowDelimeter, and
    ''' Null fields become nullExpr. For example, rows (1,"a") and (2,Null) with the defaults give
    ''' "1" Tab "a" Cr "2" Tab Cr. The cursor ends after the last row written.
    ''' </summary>
    Public Function GetString(
            Optional ByVal stringFormat As ADOStringFormatEnum = ADOStringFormatEnum.adClipString,
            Optional ByVal numRows As Int32 = -1,
            Optional ByVal columnDelimeter As String = vbTab,
            Optional ByVal rowDelimeter As String = vbCr,
            Optional ByVal nullExpr As String = "") As String

        ADOTrace.TraceMethod(Me, stringFormat, numRows, columnDelimeter, rowDelimeter, nullExpr)
        CheckIsOpen()
        CheckRecordIsNotDeleted()
        If numRows < -1 Then ADOException.InvalidContext()
        If numRows = -1 Then numRows = Int32.MaxValue
        If stringFormat <> ADOStringFormatEnum.adClipString Then ADOException.WrongArgument()

        Dim content As New StringBuilder
        Dim rowCount As Int32 = 0
        While Not EOF AndAlso rowCount < numRows
            ' The delimiter starts empty and is switched on after the first field, so no row
            ' begins with a column delimiter.
            Dim delimiter As String = ""
            For Each field As ADOField In Fields
                content.Append(delimiter) : delimiter = columnDelimeter
                Dim value As Object = field.Value
                If value Is Nothing OrElse VB6VariantMethods.IsNull6(value) Then
                    content.Append(nullExpr)
                Else
                    content.Append(value)
                End If
            Next
            content.Append(rowDelimeter)
            rowCount += 1
            MoveNext()
        End While

        Return content.ToString()

    End Function

    ''' <summary>
    ''' Both bookmarks are resolved to row numbers. Equal numbers compare equal. On a server cursor
    ''' unequal rows report only adCompareNotEqual, because no order is given. On a client cursor,
    ''' for example, row1 = 5 and row2 = 3 gives adCompareGreaterThan.
    ''' </summary>
    Public Function CompareBookmarks(ByVal bookmark1 As Object, ByVal bookmark2 As Object) As ADOCompareEnum
        CheckIsBookmarkable()
        bookmark1 = ADOHelpers.GetRealValue(bookmark1) : bookmark2 = ADOHelpers.GetRealValue(bookmark2)
        ADOTrace.TraceMethod(Me, bookmark1, bookmark2)
        Dim row1 As Int32 = GetBookmarkValue(bookmark1, True)
        Dim row2 As Int32 = GetBookmarkValue(bookmark2, True)
        If row1 = row2 Then
            Return ADOCompareEnum.adCompareEqual
        ElseIf IsServerCursor() Then
            Return ADOCompareEnum.adCompareNotEqual
        ElseIf row1 > row2 Then
            Return ADOCompareEnum.adCompareGreaterThan
        Else
            Return ADOCompareEnum.adCompareLessThan
        End If
    End Function

    Public Function Clone(
            Optional ByVal lockType As Int32 = -1) As ADORecordset
        ADOTrace.TraceMethod(Me, lockType)
        CheckIsBookmarkable()
        If lockType = ADOLockTypeEnum.adLockUnspecified Then lockType = Me.LockType Else ADOHelpers.CheckEnumValue(CType(lockType, ADOLockTypeEnum))
        ' MemberwiseClone copies references, so every member the copy must not share with the
        ' source is replaced or reset in the lines that follow.
        Dim copy As ADORecordset = CType(MemberwiseClone(), ADORecordset)
        ' The copy gets its own view but the same DataTable, so row edits through either recordset
        ' are visible in both, while position, filter and sort stay independent.
        copy.m_DataView = New DataView(DataTable)
        copy.m_LockType = CType(lockType, ADOLockTypeEnum)
        copy.SetRowIndex(0)
        copy.Filter = 0 : copy.Sort = ""
        ' Clearing the fields makes the copy build a new collection bound to its own view instead
        ' of sharing the source's.
        copy.m_Fields = Nothing
        ' A stand-alone recordset keeps its column definitions only in its fields, so the
        ' copy's new fields take them over.
        If Standalone Then
            For Each fld As ADOField In copy.Fields
                fld.CopyDefinition(Fields(fld.Index))
            Next
        End If
        ' Properties are re-added by name, type, attributes and value into a new collection, so
        ' setting one on the copy leaves the source unchanged.
        copy.m_Properties = New ADOProperties(copy, True)
        For Each p As ADOProperty In Properties
            copy.Properties.Add(p.Name, p.Type, p.Attributes, p.Value)
        Next
        If IsServerCursor() Then copy.CreateFromServerCursor()
        copy.ActiveCommandIsTemporary = False : copy.ActiveConnectionSetToNothing = False
        copy.BufferPositions = Nothing : copy.EditInProgress = False
        copy.IgnoreMoveEvents = False : copy.SavedDestination = Nothing
        copy.m_BoundControls = New List(Of IVB6BoundControl)() : copy.BindingManager = Nothing
        If m_ActiveCommand IsNot Nothing Then
            ' After MemberwiseClone, copy.m_ActiveCommand is the same command object as the
            ' source's, and the copy gets its own adapter built from it.
            copy.m_DataAdapter = ADOHelpers.CreateDataAdapter(copy.m_ActiveCommand)
        End If
        ' The copy is registered with the connection as a child recordset, like the source.
        If copy.m_ActiveConnection IsNot Nothing Then m_ActiveConnection.AddChildRecordset(copy)
        Return copy
    End Function

    ''' <summary>
    ''' criteria is a DataView row filter expression. The scan starts at the current row or at the
    ''' start bookmark, offset by skipRecords, which is negated for a backward search. It then steps
    ''' one row at a time until a row matches or the cursor reaches BOF or EOF. For example, with
    ''' the current row 4 and skipRecords 1 forward, the first row checked is 5.
    ''' </summary>
    Public Sub Find(
            ByVal criteria As String,
            Optional ByVal skipRecords As Int32 = 0,
            Optional ByVal searchDirection As ADOSearchDirectionEnum = ADOSearchDirectionEnum.adSearchForward,
            Optional ByVal start As Object = Nothing)

        start = ADOHelpers.GetRealValue(start)
        ADOTrace.TraceMethod(Me, criteria, skipRecords, searchDirection, start)
        If IsForwardOnlyReadOnly() Then ADOException.NoBackwardScrolling()
        If IsServerCursor() Then ADOException.UnsupportedServerSideFeature()
        If String.IsNullOrEmpty(criteria) Then ADOException.WrongArgument()
        ADOHelpers.CheckEnumValue(searchDirection)
        If searchDirection = ADOSearchDirectionEnum.adSearchBackward Then skipRecords = -skipRecords

        ' Apply the filter on a new DataView.
        Dim view As New DataView(DataTable, criteria, Sort, DataViewRowState.CurrentRows)

        Dim index As Int32 = RowIndex
        If start IsNot Nothing Then index = GetBookmarkValue(start, True)
        index += skipRecords
        SetRowIndex(index)

        While Not BOF AndAlso Not EOF
            ' A row matches when its DataRow object appears in the filtered view. The comparison
            ' is by reference, not by value.
            If FindDataRow(view, CurrentDataViewRow.Row) >= 0 Then Exit While
            If searchDirection = ADOSearchDirectionEnum.adSearchForward Then
                SetRowIndex(RowIndex + 1)
            Else
                SetRowIndex(RowIndex - 1)
            End If
        End While

        ' A handler can set cause to adStatusUnwantedEvent in the first MoveComplete, and that
        ' suppresses the second one.
        Dim cause As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK
        OnMoveComplete(ADOEventReasonEnum.adRsnMove, Nothing, cause, Me)
        CheckEndOfRecordset(EOF)
        If cause <> ADOEventStatusEnum.adStatusUnwantedEvent Then
            ' Fire another MoveComplete event.
            OnMoveComplete(ADOEventReasonEnum.adRsnMoveLast, Nothing, cause, Me)
        End If

        ' The temporary view exists only for matching and is disposed once the search ends.
        view.Dispose()

    End Sub

    ''' <summary>
    ''' The current index is checked first as a fast path, then the view is scanned linearly. The
    ''' result is the row's position in the view, or -1 if the row is not visible.
    ''' </summary>
    Private Function FindDataRow(ByVal dataView As DataView, ByVal dataRow As DataRow) As Int32
        If m_RowIndex >= 0 AndAlso m_RowIndex < dataView.Count AndAlso
                dataView(m_RowIndex).Row Is dataRow Then Return m_RowIndex
        For row As Int32 = 0 To dataView.Count - 1
            If dataView(row).Row Is dataRow Then Return row
        Next
        Return -1       ' Not in rowView
    End Function

    ' Same as above, but ajusts the filter of the associated dataview if the above failed.
    Private Function FindDataRow(
            ByVal view As DataView,
            ByVal dataRow As DataRow,
            ByRef dataViewRow As DataRowView) As Int32
        Dim index As Int32 = FindDataRow(view, dataRow)
        If index >= 0 Then
            dataViewRow = view(index) : Return index
        End If
        ' Ensure the dataRow is not filtered out
        Dim rowFilter As String = view.RowFilter
        Dim filterState As DataViewRowState = view.RowStateFilter
        view.RowFilter = ""
        view.RowStateFilter = DataViewRowState.Unchanged Or DataViewRowState.Added Or
              DataViewRowState.Deleted Or DataViewRowState.ModifiedCurrent
        index = FindDataRow(view, dataRow)
        If index >= 0 Then dataViewRow = DataView(index)
        DataView.RowFilter = rowFilter : DataView.RowStateFilter = filterState
        Return -1       ' Not in rowView
    End Function

    ''' <summary>
    ''' A base option mask is chosen by cursor type and location. Non-read-only lock types add
    ''' adAddNew, adDelete, adUpdate and adUpdateBatch, and keyset cursors drop adResync. The result
    ''' is True only if every requested bit is in the mask. An unmatched cursor combination leaves
    ''' the mask at 0, so only a request of 0 returns True.
    ''' </summary>
    Public Function Supports(ByVal cursorOptions As ADOCursorOptionEnum) As Boolean
        ADOTrace.TraceMethod(Me, cursorOptions)
        Dim options As Int32
        If IsForwardOnlyCursor() Then
            options = 786432
        ElseIf IsKeysetCursor() Then
            options = 942848
            If LockType <> ADOLockTypeEnum.adLockReadOnly Then
                options = options Or ADOCursorOptionEnum.adAddNew Or ADOCursorOptionEnum.adDelete Or ADOCursorOptionEnum.adUpdate Or ADOCursorOptionEnum.adUpdateBatch
            End If
            options = options And Not ADOCursorOptionEnum.adResync
        ElseIf CursorType = ADOCursorTypeEnum.adOpenDynamic AndAlso CursorLocation = ADOCursorLocationEnum.adUseServer Then
            options = 786944
            If LockType <> ADOLockTypeEnum.adLockReadOnly Then
                options = options Or ADOCursorOptionEnum.adAddNew Or ADOCursorOptionEnum.adDelete Or ADOCursorOptionEnum.adUpdate Or ADOCursorOptionEnum.adUpdateBatch
            End If
        ElseIf CursorType = ADOCursorTypeEnum.adOpenStatic AndAlso CursorLocation = ADOCursorLocationEnum.adUseServer Then
            options = 811776
        ElseIf CursorType = ADOCursorTypeEnum.adOpenStatic AndAlso CursorLocation = ADOCursorLocationEnum.adUseClient Then
            options = 942848
            If LockType <> ADOLockTypeEnum.adLockReadOnly Then
                options = options Or ADOCursorOptionEnum.adAddNew Or ADOCursorOptionEnum.adDelete Or ADOCursorOptionEnum.adUpdate Or ADOCursorOptionEnum.adUpdateBatch
            End If
        End If
        Return (options And cursorOptions) = cursorOptions
    End Function

    Public Sub AddNew(
            Optional ByVal fields As Object = Nothing,
            Optional ByVal values As Object = Nothing)

        fields = ADOHelpers.GetRealValue(fields) : values = ADOHelpers.GetRealValue(values)
        ADOTrace.TraceMethod(Me, fields, values)
        ' fields and values must be given together or both omitted.
        If (fields Is Nothing) <> (values Is Nothing) Then ADOException.WrongArgument()
        CheckIsUpdatable()
        Dim cause As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK
        OnWillChangeRecord(ADOEventReasonEnum.adRsnAddNew, 1, cause, Me)
        ' On a server cursor the local table is emptied after the sp_cursor call, so afterwards it
        ' holds only the row being added.
        If IsServerCursor() Then
            RemoveDataTableConstraints()
            sp_cursor(CursorHandle, CurrentCursorRow)
            DataTable.Rows.Clear()
        End If

        RowIndexBeforeAddNew = RowIndex
        Dim row As DataRow = DataTable.NewRow()
        DataTable.Rows.Add(row)
        Dim currentRowView As DataRowView = Nothing
        Dim showAtIndex As Int32 = FindDataRow(DataView, row, currentRowView)
        CurrentRecordExists = True      ' Before calling SetRowIndex
        If showAtIndex >= 0 Then
            ' When the new row sorts before the current position, the index is shifted by one so
            ' it still points at the same record.
            If showAtIndex < m_RowIndex Then m_RowIndex += 1
            ' The current position is pointed briefly at the new row, with the cached row cleared,
            ' so RecordChangeComplete handlers see it. The position is then restored so
            ' SetRowIndex performs a real move with the adRsnAddNew reason.
            Dim savedRowIndex As Int32 = m_RowIndex
            m_RowIndex = showAtIndex
            m_CurrentDataViewRow = Nothing
            OnRecordChangeComplete(ADOEventReasonEnum.adRsnAddNew, 1, Nothing, cause, Me)
            m_CurrentDataViewRow = Nothing
            m_RowIndex = savedRowIndex
            SetRowIndex(showAtIndex, ADOEventReasonEnum.adRsnAddNew)
        Else
            ' When the filter hides the new row, it becomes current through its row view without
            ' any change to the row index.
            m_CurrentDataViewRow = currentRowView
        End If
        ' A current record now exists, so neither BOF nor EOF may remain set.
        m_BOF = False : m_EOF = False
        If fields IsNot Nothing AndAlso values IsNot Nothing Then SetCurrentRowFields(fields, values)

    End Sub

    Public Sub Delete(
            Optional ByVal affectRecords As ADOAffectEnum = ADOAffectEnum.adAffectCurrent)
        ADOTrace.TraceMethod(Me, affectRecords)
        CheckIsUpdatable() : ADOHelpers.CheckEnumValue(affectRecords)
        ' A server cursor can delete only the current record.
        If IsServerCursor() AndAlso affectRecords <> ADOAffectEnum.adAffectCurrent Then ADOException.InvalidContext()

        Dim cause As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK
        OnWillChangeRecord(ADOEventReasonEnum.adRsnDelete, 1, cause, Me)
        If affectRecords = ADOAffectEnum.adAffectCurrent Then
            If IsServerCursor() Then
                sp_cursor(CursorHandle, 34, 1)
                ' The deleted row stays in the keyset as a hole that moves step over, so the
                ' count, which absolute moves rely on, keeps it.
            End If
            ' The DataRow is only marked Deleted and stays in the table, where CancelUpdate or
            ' CancelBatch can still reject the deletion.
            CurrentDataViewRow.Row.Delete()
            CheckImplicitUpdateBatch()
        ElseIf affectRecords = ADOAffectEnum.adAffectGroup Then
            ' The group case deletes the first RecordCount rows of the view, skipping rows that
            ' are already deleted. Every other affect value is rejected.
            For i As Int32 = 0 To RecordCount - 1
                If DataView(i).Row.RowState <> DataRowState.Deleted Then DataView(i).Delete()
            Next
        Else
            ADOException.InvalidContext()
        End If
        OnRecordChangeComplete(ADOEventReasonEnum.adRsnDelete, 1, Nothing, cause, Me)

    End Sub

    Public Sub Update(Optional ByVal fields As Object = Nothing, Optional ByVal values As Object = Nothing)
        fields = ADOHelpers.GetRealValue(fields) : values = ADOHelpers.GetRealValue(values)
        ADOTrace.TraceMethod(Me, fields, values)
        If (fields Is Nothing) <> (values Is Nothing) Then ADOException.WrongArgument()
        CheckIsUpdatable() : CheckRecordIsUpdatable()

        If fields IsNot Nothing AndAlso values IsNot Nothing Then
            ' Single values are wrapped in one-element arrays, so SetCurrentRowFields always
            ' receives arrays.
            If Not TypeOf fields Is Object() Then fields = New Object() {fields}
            If Not TypeOf values Is Object() Then values = New Object() {values}
            SetCurrentRowFields(fields, values)
        End If

        If IsServerCursor() Then
            sp_cursor(CursorHandle, CurrentCursorRow)
        Else
            CheckImplicitUpdateBatch()
        End If

    End Sub

    Public Sub CancelUpdate()
        ADOTrace.TraceMethod(Me)
        ' Forward-only read-only recordsets have no edits to cancel.
        If IsForwardOnlyReadOnly() Then Exit Sub
        Dim isNewRow As Boolean = (CurrentDataViewRow.Row.RowState = DataRowState.Added)
        ' RejectChanges on an Added row takes it out of the table. That is why the position then
        ' returns to the row that was current before AddNew.
        CurrentDataViewRow.Row.RejectChanges()
        EditInProgress = False
        If isNewRow Then SetRowIndex(RowIndexBeforeAddNew)
    End Sub

    Public Sub Cancel()
        ADOTrace.TraceMethod(Me)
        ' This aborts the thread kept in OpenThread and does nothing else to the recordset's
        ' state.
        ADOHelpers.AbortThread(OpenThread)
    End Sub

    ''' <summary>
    ''' The command text is split into statements and SqlCommandIndex selects the next one. If
    ''' another statement exists, a new recordset with the same settings is opened on it and this
    ''' one is closed. Otherwise, for a stored procedure, this recordset moves on in place. If
    ''' nothing remains, Nothing is returned and this recordset is closed.
    ''' </summary>
    Public Function NextRecordset(Optional ByRef recordsAffected As Integer = -1) As ADORecordset
        ADOTrace.TraceMethod(Me, recordsAffected)
        CheckIsOpen()
        SqlCommandIndex += 1
        Dim sqlCommands() As String = ADOHelpers.SplitSqlStatements(ActiveCommand.CommandText)
        Dim recordset As ADORecordset = Nothing
        If SqlCommandIndex < sqlCommands.Length Then
            ' Create a new recordset for the next SELECT SQL statement.
            recordset = New ADORecordset(LibraryKind, CStr(Nothing))
            ' Synchronously open the recordset.
            recordset.ActiveCommand = ActiveCommand
            recordset.ActiveConnection = ActiveConnection
            recordset.CursorLocation = CursorLocation
            recordset.CursorType = CursorType
            recordset.LockType = LockType
            recordset.MaxRecords = MaxRecords
            ' Copying the index tells the new recordset which statement of the split text to run.
            recordset.SqlCommandIndex = SqlCommandIndex
            ' The connection runs one reader at a time, so this one is closed first.
            If DataReader IsNot Nothing Then DataReader.Close()
            ' The new recordset takes over the command that Open made, which Close below would
            ' otherwise dispose.
            recordset.ActiveCommandIsTemporary = ActiveCommandIsTemporary : ActiveCommandIsTemporary = False
            ' This opens the new recordset synchronously with the copied settings.
            recordset.CreateNetObject(LibraryKind)
        ElseIf ActiveCommand.Command.CommandType = CommandType.StoredProcedure Then
            If CursorLocation = ADOCursorLocationEnum.adUseClient Then
                If CommonDataSet.Tables.Count > 0 Then
                    ' Still handle the remaining data as the current recordset.
                    m_DataTable = CommonDataSet.Tables(0)
                    CommonDataSet.Tables.RemoveAt(0)
                    ApplySortAndFilter(Sort, Filter, False)
                    RemoveDataTableConstraints()
                    m_DataAdapter = Nothing : m_DataView = Nothing
                    recordset = Me
                    recordset.m_Fields = Nothing
                    SetRowIndex(0)
                End If
            ElseIf DataReader IsNot Nothing AndAlso DataReader.NextResult() Then
                recordset = Me
                ' Read positions the reader on the first row of the next result, and EOF is set
                ' when that result has no rows.
                recordset.m_Fields = Nothing : recordset.m_EOF = Not recordset.DataReader.Read()
            End If
        End If
        ' Whenever the result is not this recordset, including Nothing, this recordset is closed.
        If recordset IsNot Me Then Close()
        Return recordset
    End Function

    ''' <summary>
    ''' This works only on client cursors. adAffectCurrent rejects the current row's changes and
    ''' clears its errors. Every other value rejects changes in the whole table. EditInProgress is
    ''' reset either way.
    ''' </summary>
    Public Sub CancelBatch(
            Optional ByVal affectRecords As ADOAffectEnum = ADOAffectEnum.adAffectAll)
        ADOTrace.TraceMethod(Me, affectRecords)
        CheckIsUpdatable()
        If IsServerCursor() Then ADOException.InvalidContext()
        If affectRecords = ADOAffectEnum.adAffectCurrent Then
            CurrentDataViewRow.Row.RejectChanges()
            CurrentDataViewRow.Row.ClearErrors()
        Else
            DataTable.RejectChanges()
        End If
        EditInProgress = False
    End Sub

#End Region

End Class
