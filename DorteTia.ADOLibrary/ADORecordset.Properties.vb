' Maps ADO-style recordset behaviour onto an in-memory DataTable and DataView, and onto SQL Server
' server cursors driven by text commands. Before any server-cursor move, SqlServerCursorMove calls
' sp_cursor, which writes the current row's pending change back as an "EXEC sp_cursor" statement.
' It then fetches one row with sp_cursorfetch into m_DataTable, skipping empty or filtered-out
' rows, and recomputes CursorRow, BOF and EOF. The Sort and Filter setters both go through
' ApplySortAndFilter. For string filters, ConvertFilterExpression first rewrites the ADO filter
' text into DataView RowFilter syntax. After a change, position returns to the first record. Most
' option setters may only run while the recordset is closed (CheckIsClosed).
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.OracleClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Imports DorteTia.VB6Library
Imports ADODB = DorteTia.ADOLibrary

''' <summary>
''' This class implements a rectangular collection of fields and records.
''' </summary>
Partial Public Class ADORecordset
    Inherits ADOElementBase
    Implements IVB6DataSourceSimple

#Region "Private/Protected"

    ''' <summary>
    ''' Writes the pending change of one fetched row back through the server cursor as a single text
    ''' statement built on CursorHandle, then marks the row as accepted. Deleted rows and rows with
    ''' no detectable change send nothing.
    ''' </summary>
    Private Sub sp_cursor(ByVal handle As Integer, ByVal dr As DataRow)
        Dim i As Integer
        Dim st As DataRowState
        Dim sb As StringBuilder
        Dim col As DataColumn
        Dim s As String, value As Object
        Dim f As ADOField
        Dim dat As DateTime
        Dim data As Byte()
        Dim sbBinary As StringBuilder
        Dim j As Integer
        Dim sql As String

        If dr Is Nothing Then
            Return
        End If

        st = dr.RowState
        If st = DataRowState.Deleted Then
            Return
        End If

        ' detect changed values when relationships are not used
        If st = DataRowState.Unchanged AndAlso HasBoundControls() Then
            ' A row can report Unchanged while controls are bound, so every field is compared with
            ' its Original version. The first difference treats the row as Modified.
            For i = 0 To Fields.Count - 1
                If Not Object.Equals(dr(i), dr(i, DataRowVersion.Original)) Then
                    st = DataRowState.Modified
                    Exit For
                End If
            Next
        End If

        ' Returns before AcceptChanges, so an unchanged row is left exactly as it was.
        If st = DataRowState.Unchanged Then
            Return
        End If

        sb = New StringBuilder()
        ' The modified and added headers differ only in their fixed numeric arguments. Each column
        ' assignment is appended afterwards as ", @name=value".
        If st = DataRowState.Modified Then
            sb.AppendFormat("EXEC sp_cursor {0},33,1,N''", CursorHandle)
        ElseIf st = DataRowState.Added Then
            sb.AppendFormat("EXEC sp_cursor {0},4,0,N''", CursorHandle)
            ' When the record count is known (non-negative), an insert grows it by one and moves
            ' CursorRow to the new last position. For example, a count of 10 becomes 11 and
            ' CursorRow becomes 11.
            If RecordCount >= 0 Then
                m_RecordCount += 1
                CursorRow = RecordCount
            End If
        End If
        i = 0
        For Each col In dr.Table.Columns
            ' Auto-increment columns are never part of the assignment list, for inserts or
            ' updates.
            If col.AutoIncrement Then
                Continue For
            End If

            value = dr(col)
            ' For updates, only columns whose current value differs from the Original version are
            ' sent.
            If st = DataRowState.Modified Then
                ' only modified values
                If Object.Equals(value, dr(col, DataRowVersion.Original)) Then
                    Continue For
                End If

            ElseIf st = DataRowState.Added Then
                ' For inserts, a null column is left out when the field is nullable, a timestamp
                ' or has a default. Otherwise an empty string, or Guid.Empty for Guid columns, is
                ' sent in place of NULL.
                If TypeOf value Is DBNull Then
                    f = Fields(col.ColumnName)
                    If (f.IsNullable() OrElse f.IsTimeStamp() OrElse f.HasDefaultValue) Then
                        Continue For
                    End If

                    ' we know that any attempt to insert value to an identity or computed column will fail
                    value = ""
                    If col.DataType Is GetType(Guid) Then
                        value = Guid.Empty
                    End If
                End If
            ElseIf TypeOf value Is DBNull Then
                ' Rows in any other state never send nulls.
                Continue For
            End If

            ' compute param value
            s = value.ToString()
            ' A DBNull only gets here from an updated row whose Original value was not null, so it
            ' is written as the literal NULL.
            If TypeOf value Is DBNull Then
                s = "NULL"
            ElseIf TypeOf value Is String Then
                ' Strings become Unicode literals with embedded quotes doubled, e.g. O'Neil
                ' becomes N'O''Neil'.
                s = String.Format("N'{0}'", s.Replace("'", "''"))
            ElseIf TypeOf value Is DateTime Then
                dat = CDate(value)
                ' Date parts are written without zero padding, and fractional seconds are dropped.
                s = String.Format("'{0}-{1}-{2} {3}:{4}:{5}'", dat.Year, dat.Month, dat.Day, dat.Hour, dat.Minute, dat.Second)
            ElseIf TypeOf value Is Boolean Then
                ' Booleans are sent as 1 or 0.
                s = IIf(value.Equals(True), 1, 0).ToString()
            ElseIf (TypeOf value Is Single) OrElse (TypeOf value Is Double) OrElse (TypeOf value Is Decimal) Then
                ' Str always uses a period as the decimal point and prefixes non-negative numbers
                ' with a space, which Trim removes.
                s = Str(value).Trim() ' Infinity, -Infinity and NaN are handled correctly
            ElseIf TypeOf value Is Guid Then
                s = String.Format("'{0}'", value)
            ElseIf TypeOf value Is Byte() Then
                ' Byte arrays become a hexadecimal binary literal, two upper-case digits per byte,
                ' e.g. bytes 1 and 171 give 0x01AB.
                data = CType(value, Byte())
                sbBinary = New StringBuilder()
                sbBinary.Append("0x")
                For j = 0 To data.Length - 1
                    sbBinary.AppendFormat("{0:X2}", data(j))
                Next
                s = sbBinary.ToString()
            End If

            ' Types not handled above use their ToString text. The column name is used as the
            ' parameter name exactly as it stands.
            sb.AppendFormat(", @{0}={1}", col.ColumnName, s)
            ' Counts the assignments actually appended.
            i += 1
        Next

        ' A row whose only differences are in skipped columns sends no statement at all.
        If i > 0 Then
            sql = sb.ToString()
            ExecuteTextCommand(sql, False)
        End If

        ' Runs whether or not a statement was sent, so the same edits are not written again on the
        ' next move.
        dr.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Moves the server cursor for the given reason and reports the final target row back through
    ''' rowNumber. Pending edits of the current row are flushed first. The target row and fetch
    ''' opcode are chosen, and one row is fetched, stepping past empty or filtered-out rows.
    ''' CursorRow is then clamped, BOF/EOF are derived, and move events are raised.
    ''' </summary>
    Friend Sub SqlServerCursorMove(ByVal reason As ADOEventReasonEnum, Optional ByRef rowNumber As Integer = 0, _
                                   Optional ByRef rowCount As Integer = 0, Optional ByVal fireEvent As Boolean = True)
        Dim opcode As Integer
        Dim increment As Integer
        Dim dtCurrent As DataTable
        Dim [continue] As Boolean
        Dim changeStatus As ADOEventStatusEnum
        Dim status As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK

        If fireEvent Then
            OnWillMove(reason, status, Me)
            If IsDynamicCursor() Then
                OnWillChangeRecordset(ADOEventReasonEnum.adRsnMove, status, Me)
            End If
        End If

        ' Must run before the fetch, because the fetch clears and refills m_DataTable and would
        ' discard the unsaved values of the current row.
        sp_cursor(CursorHandle, CurrentCursorRow)
        EditInProgress = False
        increment = 0

        ' MoveFirst and Requery target row 1 stepping forward. MoveNext targets CursorRow+1
        ' stepping forward, and MovePrevious targets CursorRow-1 stepping back. MoveLast targets
        ' RecordCount stepping back. adRsnMove keeps the caller's rowNumber and never steps. Any
        ' other reason throws.
        Select Case reason
            Case ADOEventReasonEnum.adRsnRequery, ADOEventReasonEnum.adRsnMoveFirst
                opcode = 1
                rowNumber = 1
                increment = 1
            Case ADOEventReasonEnum.adRsnMoveNext
                opcode = 2
                rowNumber = CursorRow + 1
                increment = 1

                ' Forward-only cursors use a different fetch opcode for MoveNext.
                If CursorType = ADOCursorTypeEnum.adOpenForwardOnly Then
                    opcode = 32
                End If
            Case ADOEventReasonEnum.adRsnMovePrevious
                opcode = 4
                rowNumber = CursorRow - 1
                increment = -1
            Case ADOEventReasonEnum.adRsnMoveLast
                opcode = 8
                rowNumber = RecordCount
                increment = -1
            Case ADOEventReasonEnum.adRsnMove
                opcode = 16
            Case Else
                Throw New ArgumentException()
        End Select

        Do
            [continue] = False
            ' Keyset and static cursors always fetch with opcode 16 at the computed absolute row.
            ' The opcode chosen above is used only for other cursor types.
            If IsKeysetOrStaticCursor() Then
                ' handle absolute positioning
                If (BOF AndAlso rowNumber < 0) OrElse (EOF AndAlso RecordCount >= 0 AndAlso rowNumber > RecordCount) Then
                    ' Moving further back from BOF, or past a known count from EOF, runs
                    ' end-of-recordset handling before the fetch is attempted.
                    CheckEndOfRecordset(True, status, reason, True)
                End If

                dtCurrent = sp_cursorfetch(CursorHandle, 16, rowNumber, 1)
            Else
                dtCurrent = sp_cursorfetch(CursorHandle, opcode, rowNumber, 1)
            End If
            ' The first fetch adopts the fetched table as is. Later fetches clear and merge into
            ' the same DataTable instance, so objects that already reference it keep working.
            If m_DataTable Is Nothing Then
                m_DataTable = dtCurrent
                m_DataView = Nothing
            Else
                m_DataTable.Clear()
                m_DataTable.Merge(dtCurrent)
            End If
            ' Forces the cached current view row to be looked up again for the new contents.
            m_CurrentDataViewRow = Nothing

            ' An empty fetched row is deleted and the next row in the same direction is fetched.
            ' For example, MoveNext from row 5 with rows 6 and 7 empty fetches 6, 7 and then 8.
            If DataRowIsEmpty(CurrentCursorRow, Nothing) Then
                CurrentCursorRow.Delete()
                If increment <> 0 Then
                    rowNumber += increment
                    [continue] = True
                End If
            ElseIf IsFilterActive() AndAlso FindDataRow(DataView, CurrentCursorRow) < 0 Then
                ' whe move is soft then DataView could not contains the current element
                If increment <> 0 Then
                    ' A row hidden by the filter also steps, but only while rowNumber stays within
                    ' 0..m_RecordCount. For example, with a count of 10 and row 10 filtered out,
                    ' MoveNext tries 11 and the loop stops there.
                    rowNumber += increment
                    [continue] = (rowNumber >= 0 AndAlso rowNumber <= m_RecordCount)
                End If
            End If
        Loop While [continue]

        ' Clamps to the BOF slot 0 or the EOF slot count+1. For example, with 10 records a target
        ' of 12 becomes 11 and -1 becomes 0.
        CursorRow = rowNumber
        If CursorRow < 0 Then
            CursorRow = 0
        ElseIf m_RecordCount >= 0 AndAlso CursorRow > m_RecordCount Then
            CursorRow = m_RecordCount + 1
        End If

        ' A fetched row clears both flags. For keyset and static cursors, an empty set or an
        ' overshoot from the opposite end sets both; otherwise row 0 sets BOF and rows past the
        ' count set EOF. Dynamic cursors decide by direction, and other reasons set both.
        If Not CurrentCursorRow Is Nothing Then
            m_BOF = False
            m_EOF = False
        ElseIf IsKeysetOrStaticCursor() Then
            If m_RecordCount = 0 OrElse (BOF AndAlso CursorRow > m_RecordCount) OrElse (EOF AndAlso CursorRow <= 0) Then
                m_BOF = True
                m_EOF = True
            ElseIf CursorRow = 0 Then
                m_BOF = True
            ElseIf CursorRow > m_RecordCount Then
                m_EOF = True
            End If
        ElseIf IsDynamicCursor() Then
            If reason = ADOEventReasonEnum.adRsnMovePrevious Then
                m_BOF = True
            ElseIf reason = ADOEventReasonEnum.adRsnMoveNext Then
                m_EOF = True
            Else
                m_BOF = True
                m_EOF = True
            End If
        End If

        If fireEvent Then

            ' Dynamic cursors report a recordset change, flagged as errors-occurred when the move
            ' ended at EOF.
            If IsDynamicCursor() Then
                changeStatus = ADOEventStatusEnum.adStatusOK
                If EOF Then
                    changeStatus = ADOEventStatusEnum.adStatusErrorsOccurred
                End If
                OnRecordsetChangeComplete(ADOEventReasonEnum.adRsnMove, Nothing, changeStatus, Me)

            End If

            ' adjust the current row if EOF is reached
            CheckEndOfRecordset((EOF OrElse BOF), ADOEventStatusEnum.adStatusOK, reason, False)
        End If

        ' update binding context positions
        UpdateBindingContextPosition(0)

        ' MoveComplete is still raised when events are suppressed, but with reason 0.
        If Not (fireEvent) Then
            reason = CType(0, ADOEventReasonEnum)
        End If
        OnMoveComplete(reason, Nothing, status, Me)
    End Sub

    ''' <summary>
    ''' Created on first access and reused for the life of the recordset.
    ''' </summary>
    <DispId(0)> _
    Public ReadOnly Property Fields() As ADOFields
        Get
            If (m_Fields Is Nothing) Then
                m_Fields = New ADOFields(Me)
            End If
            Return m_Fields
        End Get
    End Property

    ''' <summary>
    ''' Default property, so rs(index) reaches a field. The setter writes into the field's Value.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Default Public Property [_Field](ByVal index As Object) As ADOField
        Get
            Return Fields(index)

        End Get
        Set(ByVal value As ADOField)
            Fields(index).Value = value
        End Set
    End Property

    ''' <summary>
    ''' Can only be changed while closed. The flag records that a location was chosen explicitly.
    ''' </summary>
    Public Property CursorLocation() As ADOCursorLocationEnum
        Get
            ADOTrace.TraceMethodReturn(Me, m_CursorLocation)
            Return m_CursorLocation

        End Get
        Set(ByVal value As ADOCursorLocationEnum)
            ADOTrace.TraceMethod(Me, value)
            Me.CheckIsClosed()
            Me.m_CursorLocation = value
            Me.CursorLocationHasBeenAssigned = True

        End Set
    End Property

    ''' <summary>
    ''' Can only be changed while closed, and the value is checked against the enum.
    ''' </summary>
    Public Property CursorType() As ADOCursorTypeEnum
        Get
            ADOTrace.TraceMethodReturn(Me, m_CursorType)
            Return m_CursorType

        End Get
        Set(ByVal value As ADOCursorTypeEnum)
            ADOTrace.TraceMethod(Me, value)
            Me.CheckIsClosed()
            ADOHelpers.CheckEnumValue(value)
            Me.m_CursorType = value

        End Set
    End Property

    ''' <summary>
    ''' Same rules as CursorType: closed only, and the enum value is validated.
    ''' </summary>
    Public Property LockType() As ADOLockTypeEnum
        Get
            ADOTrace.TraceMethodReturn(Me, m_LockType)
            Return m_LockType

        End Get
        Set(ByVal value As ADOLockTypeEnum)
            ADOTrace.TraceMethod(Me, value)
            Me.CheckIsClosed()
            ADOHelpers.CheckEnumValue(value)
            Me.m_LockType = value

        End Set
    End Property

    ''' <summary>
    ''' Accepts Nothing, an open ADOConnection, or a connection string. A string opens a new
    ''' connection of the same LibraryKind, and anything else raises WrongArgument.
    ''' </summary>
    Public Property ActiveConnection() As Object
        Get
            ADOTrace.TraceMethodReturn(Me, m_ActiveConnection)
            Return m_ActiveConnection
        End Get
        Set(ByVal value As Object)
            Dim conn As ADOConnection
            value = ADOHelpers.GetRealValue(value)
            ADOTrace.TraceMethod(Me, value)
            conn = TryCast(value, ADOConnection)

            If (value Is Nothing) Then
                Me.m_ActiveConnection = Nothing
            ElseIf (Not conn Is Nothing) Then
                ' A closed connection object is rejected rather than stored.
                If Not (conn.IsOpen()) Then
                    ADOException.InvalidConnection()
                End If
                Me.m_ActiveConnection = conn
            ElseIf (TypeOf value Is String) Then
                conn = New ADOConnection(LibraryKind, CStr(value))
                conn.Open(Nothing, Nothing, Nothing, -1)
                Me.m_ActiveConnection = conn
            Else
                ADOException.WrongArgument()
            End If

            ' Keeps the active command on the same connection as the recordset.
            If Not Me.m_ActiveCommand Is Nothing Then
                Me.m_ActiveCommand.ActiveConnection = Me.m_ActiveConnection
            End If

            ' Lets the ActiveCommand getter return Nothing once the connection has been cleared.
            ActiveConnectionSetToNothing = (Me.m_ActiveConnection Is Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when the active connection is not an ADOConnection.
    ''' </summary>
    Friend ReadOnly Property ActiveADOConnection() As ADOConnection
        Get
            Return TryCast(ActiveConnection, ADOConnection)

        End Get
    End Property

    Public Property ActiveCommand() As ADOCommand
        Get
            ADOTrace.TraceMethodReturn(Me, m_ActiveCommand)
            If (ActiveConnectionSetToNothing) Then
                Return Nothing
            End If
            Return m_ActiveCommand
        End Get
        Protected Friend Set(ByVal value As ADOCommand)
            ADOTrace.TraceMethod(Me, value)
            m_ActiveCommand = value
        End Set
    End Property

    ''' <summary>
    ''' When a command was assigned, the getter returns its CommandText. The setter accepts only a
    ''' string or an ADOCommand, and only while closed.
    ''' </summary>
    Public Property Source() As Object
        Get
            ADOTrace.TraceMethod(Me)
            If TypeOf m_Source Is String Then
                Return ADOHelpers.FixNullString(m_Source)
            ElseIf TypeOf m_Source Is ADOCommand Then
                Return DirectCast(m_Source, ADOCommand).CommandText
            Else
                Return m_Source
            End If

        End Get
        Set(ByVal value As Object)
            value = ADOHelpers.GetRealValue(value)
            ADOTrace.TraceMethod(Me, value)
            Me.CheckIsClosed()
            If Not (TypeOf value Is String) AndAlso Not (TypeOf value Is ADOCommand) Then
                ADOException.WrongArgument()
            End If
            Me.m_Source = value

        End Set
    End Property

    ''' <summary>
    ''' Must be non-negative. Zero leaves queries untouched in ApplyMaxRecords.
    ''' </summary>
    Public Property MaxRecords() As Integer
        Get
            ADOTrace.TraceMethodReturn(Me, m_MaxRecords)
            Return m_MaxRecords

        End Get
        Set(ByVal value As Integer)
            ADOTrace.TraceMethod(Me, value)
            ADOHelpers.CheckNonNegative(value)
            Me.m_MaxRecords = value

        End Set
    End Property

    ''' <summary>
    ''' Caps the row count of a SELECT for Access and SQL Server connections by rewriting its TOP
    ''' clause to the smaller of the existing TOP and MaxRecords. With MaxRecords 50, "TOP 100"
    ''' becomes TOP 50, a SELECT without TOP gets TOP 50, and TOP 20 stays 20.
    ''' </summary>
    Private Function ApplyMaxRecords(ByVal sql As String) As String
        If Me.MaxRecords <= 0 Then
            Return sql
        End If

        Dim conn As ADOConnection
        ' Requires ActiveCommand to be set whenever MaxRecords is positive.
        conn = TryCast(ActiveCommand.ActiveConnection, ADOConnection)
        If conn Is Nothing OrElse (Not conn.IsAccessConnection(Nothing) AndAlso Not conn.IsSqlServerConnection()) Then
            Return sql
        End If

        Dim m As Match

        m = ADOHelpers.reSelectTop.Match(sql)
        If Not (m.Success) Then
            Return sql
        End If

        Dim top As Integer
        top = Integer.MaxValue
        ' An empty "top" group means the query has no TOP, so Integer.MaxValue is used and
        ' MaxRecords always wins.
        If (m.Groups("top").Value.Length > 0) Then
            top = CInt(m.Groups("top").Value)
        End If

        If top > Me.MaxRecords Then
            top = Me.MaxRecords
        End If

        ' Regex.Replace rewrites every match of the pattern with the same TOP value.
        sql = ADOHelpers.reSelectTop.Replace(sql, "SELECT TOP " + top.ToString() + " ")
        Return sql
    End Function

    ''' <summary>
    ''' The setter rejects filters on an open forward-only read-only recordset, then reapplies with
    ''' the current Sort and moves back to the first record.
    ''' </summary>
    Public Property Filter() As Object
        Get
            ADOTrace.TraceMethodReturn(Me, m_Filter)
            Return ADOHelpers.ToVB6VariantType(m_Filter)
        End Get
        Set(ByVal value As Object)
            ADOTrace.TraceMethod(Me, value)

            If IsOpen() AndAlso IsForwardOnlyReadOnly() Then
                ADOException.UnsupportedFilterAndSort()
            End If

            ApplySortAndFilter(Me.Sort, value, True)
        End Set
    End Property

    ''' <summary>
    ''' Applies a sort and either a string filter or a numeric filter group to the DataView. Both
    ''' are only stored while no DataTable exists yet. Nothing or an empty string is treated as
    ''' numeric 0.
    ''' </summary>
    Private Sub ApplySortAndFilter(ByVal sort As String, ByVal filter As Object, ByVal resetPosition As Boolean)
        Dim value As Object

        sort = ADOHelpers.FixNullString(sort)
        filter = ADOHelpers.GetRealValue(filter)
        If (filter Is Nothing) OrElse filter.Equals("") Then
            filter = 0
        End If

        If DataTable Is Nothing Then
            m_Sort = sort
            m_Filter = filter
            Return
        End If

        ' Makes sorting and string filter comparisons case-insensitive.
        DataTable.CaseSensitive = False

        Try
            DataView.Sort = sort
        Catch ex As IndexOutOfRangeException
            ADOException.WrongCollectionIndex()
        End Try

        If (TypeOf filter Is String) Then
            Try
                ' Any failure in converting or applying the expression is reported as
                ' WrongArgument.
                DataView.RowFilter = ConvertFilterExpression(filter.ToString())
                DataView.RowStateFilter = DataViewRowState.CurrentRows
            Catch ex As Exception
                ADOException.WrongArgument()
            End Try
        ElseIf (TypeOf filter Is Array) Then
            ADOException.UnsupportedFilterValue()
        ElseIf IsNumeric(filter) Then
            filter = CInt(filter)
            ' Starts as None, so a number not listed below shows no rows.
            value = DataViewRowState.None

            Select Case CInt(filter)
                Case ADOFilterGroupEnum.adFilterNone
                    ' Removing the filter shows all current rows again.
                    value = DataViewRowState.CurrentRows
                    ' remove the filter
                    Exit Select

                Case ADOFilterGroupEnum.adFilterPendingRecords
                    value = DataViewRowState.ModifiedCurrent Or DataViewRowState.Added Or DataViewRowState.Deleted
                    Exit Select

                Case ADOFilterGroupEnum.adFilterAffectedRecords
                    ' When AffectRecords is -1, the value stays None and no rows are shown.
                    If AffectRecords <> -1 Then
                        value = DataViewRowState.ModifiedCurrent
                    End If
                    Exit Select

                Case ADOFilterGroupEnum.adFilterConflictingRecords
                    ADOException.UnsupportedMember("adFilterConflictingRecords enum value isn't currently supported")
                    If AffectRecords <> -1 Then
                        value = DataViewRowState.ModifiedCurrent Or DataViewRowState.Added Or DataViewRowState.Deleted
                    End If
                    Exit Select

                Case ADOFilterGroupEnum.adFilterFetchedRecords
                    ' Shows the original versions of the fetched rows.
                    value = DataViewRowState.OriginalRows
                    Exit Select

                Case ADOFilterGroupEnum.adFilterPredicate
                    ADOException.UnsupportedFilterValue()
                    Exit Select

            End Select

            DataView.RowStateFilter = DirectCast(value, DataViewRowState)
            ' A numeric filter replaces any previous string filter.
            DataView.RowFilter = ""
        End If

        ' Stored only after the view has accepted both settings.
        m_Sort = sort
        m_Filter = filter

        ' set current record to first record
        If resetPosition Then
            ' Server cursors refetch from the first row, while client data moves to index 0.
            If (IsServerCursor()) Then
                SqlServerCursorMove(ADOEventReasonEnum.adRsnRequery)
            Else
                SetRowIndex(0, ADOEventReasonEnum.adRsnRequery)
            End If

        End If
    End Sub

#Region "Support for filter convertion"

    ''' <summary>
    ''' Tokenizes an ADO filter with reToken, rewrites tokens in place and rejoins them with single
    ''' spaces. #date# constants become quoted strings, numbers lose thousands separators, and
    ''' Parent and Child are bracketed. For example, "a = 1 OR b = 2 AND c = 3" becomes "(a = 1 OR b
    ''' = 2) AND c = 3".
    ''' </summary>
    Private Function ConvertFilterExpression(ByVal expression As String) As String

        Dim m As MatchCollection
        m = ADOHelpers.reToken.Matches(expression)
        Dim parenthesisDepth As Integer = 0
        Dim orCount As Integer = 0

        Dim tokens(m.Count - 1) As String
        For i As Integer = 0 To m.Count - 1
            tokens(i) = m(i).Value
        Next i
        ' now start to convert filter expression
        Dim token As String, columnName As String, colonna As ADOField, expr As String
        For i As Integer = 0 To tokens.Length - 1
            token = tokens(i)
            ' Needs a token on each side; the token before the operator is taken as the column
            ' name.
            If ADOHelpers.IsAnyOf(token, "=", "<>") AndAlso i > 0 AndAlso i + 1 < tokens.Length Then
                ' handles NULL expressions
                If ADOHelpers.IsAnyOf(tokens(i + 1), "NULL") Then
                    columnName = ADOHelpers.DropSquareBrackets(tokens(i - 1))
                    ' Fields lookup of the column named in the expression.
                    colonna = Fields(columnName)
                    ' fix the field name depending from its data type
                    Select Case colonna.Type
                        Case ADODataTypeEnum.adBSTR, ADODataTypeEnum.adChar, _
                            ADODataTypeEnum.adLongVarChar, ADODataTypeEnum.adLongVarWChar, _
                             ADODataTypeEnum.adVarChar, ADODataTypeEnum.adVarWChar
                            ' do nothing
                        Case Else
                            ' convert any field to strings
                            columnName = String.Format("CONVERT({0}, 'System.String')", columnName)
                    End Select
                    ' Both sides are replaced with the same quoted literal, so a null column
                    ' compares equal to it. Non-string columns are converted to strings first so
                    ' that ISNULL's types match.
                    tokens(i - 1) = String.Format("ISNULL({0}, {1})", columnName, "'°°§§##@@'")
                    tokens(i + 1) = "'°°§§##@@'"
                ElseIf ADOHelpers.IsAnyOf(tokens(i + 1), "'1'", "'0'") Then
                    ' handles boolean expressions
                    columnName = ADOHelpers.DropSquareBrackets(tokens(i - 1))
                    colonna = Fields(columnName)
                    If colonna.Type = ADODataTypeEnum.adBoolean Then
                        ' Only boolean columns are affected, e.g. Active = '1' becomes Active =
                        ' True.
                        tokens(i + 1) = IIf(tokens(i + 1).Contains("1"), "True", "False")
                    End If
                End If

            ElseIf token.StartsWith("#") AndAlso token.EndsWith("#") Then
                ' replace date constants
                tokens(i) = token.Replace("'", "''").Replace("#", "'")

            ElseIf token.Contains(",") AndAlso ADOHelpers.reNumber.IsMatch(token) Then
                ' strip out thousands separators for numbers
                tokens(i) = token.Replace(",", "")
            ElseIf token = "(" Then
                ' Depth of the token currently being scanned, used as the reference level for AND
                ' wrapping.
                parenthesisDepth += 1
            ElseIf token = ")" Then
                parenthesisDepth -= 1
            ElseIf ADOHelpers.IsAnyOf(token, "OR") Then
                ' AND wrapping is only attempted once an OR has been seen earlier in the
                ' expression.
                orCount += 1
            ElseIf ADOHelpers.IsAnyOf(token, "AND") AndAlso orCount > 0 Then
                ' must wrap logical tokens
                Dim currDepth As Integer = parenthesisDepth
                ' orIndex records an OR found at the current depth. parenstart is where the
                ' wrapped left operand begins, 0 if the scan reaches the start.
                Dim orIndex As Integer = -1
                Dim parenstart As Integer = 0

                ' Scans backwards from the token before AND to find where its left operand begins.
                For j As Integer = i - 1 To 0 Step -1
                    expr = tokens(j)

                    ' look out for a closed subexpression
                    If expr.EndsWith(")") AndAlso Not expr.StartsWith("ISNULL(") Then
                        ' Going backwards, a token ending in ")" opens a nested subexpression.
                        ' ISNULL tokens built above are excluded because they are self-contained.
                        currDepth += 1

                    ElseIf expr.StartsWith("(") Then
                        ' An opening token either closes a nested subexpression or, once below the
                        ' starting depth, marks the boundary of the enclosing group.
                        currDepth -= 1
                        parenstart = j

                        ' If this is a closing parenthesis, bail out now
                        If currDepth < parenthesisDepth Then
                            Exit For
                        End If
                    ElseIf (currDepth <= parenthesisDepth) Then
                        ' Look out for boundary token
                        If ADOHelpers.IsAnyOf(expr, "AND") Then
                            ' If we've got the entire AND subexpression
                            parenstart = j + 1
                            ' An earlier AND at this depth ends the operand just after it.
                            Exit For

                        ElseIf ADOHelpers.IsAnyOf(expr, "OR") Then
                            ' Track the top-most OR at this depth - no need to
                            ' wrap sub expressions
                            orIndex = j
                        End If
                    End If
                Next j

                ' Wrapping is applied only when an OR lies inside the operand; otherwise the
                ' tokens are left as they are.
                If orIndex >= 0 Then
                    tokens(parenstart) = "(" & tokens(parenstart)
                    tokens(i - 1) &= ")"
                End If

            ElseIf ADOHelpers.IsAnyOf(token, "Parent", "Child") Then
                tokens(i) = String.Format("[{0}]", token)
            End If
        Next i

        ' Combine tokens at last
        Return String.Join(" ", tokens)
    End Function

    ''' <summary>
    ''' Walks from index in steps of increment (+1 or -1) and returns the first token that is not
    ''' blank after trimming, or -1 when the array edge is reached first.
    ''' </summary>
    Private Function ConvertFilterExpression_FindToken(ByVal tokens As String(), ByVal index As Integer, _
                                                       ByVal increment As Integer) As Integer

        Dim parenthesisDepth As Integer = 0
        While index + increment >= 0 AndAlso index + increment < tokens.Length
            index += increment
            If tokens(index) = "(" Then
                parenthesisDepth += 1
            ElseIf tokens(index) = ")" Then
                parenthesisDepth -= 1
            End If
            If tokens(index).Trim.Length > 0 Then
                ' we need only the first token with len > 0
                Return index
            End If
        End While
        Return -1
    End Function

    ''' <summary>
    ''' Joins tokens startIndex..endIndex inclusive, each followed by a space, and blanks them in
    ''' the caller's array. For example, "a", "=", "1" gives "a = 1 " and leaves three empty
    ''' strings.
    ''' </summary>
    Private Function ConvertFilterExpression_GetClearTokens(ByVal tokens As String(), ByVal startIndex As Integer, _
                            ByVal endIndex As Integer) As String

        Dim tokenText As New StringBuilder()
        For i As Integer = startIndex To endIndex
            tokenText.Append(tokens(i)).Append(" "c)
            tokens(i) = ""
        Next
        Return tokenText.ToString()

    End Function

#End Region

    ''' <summary>
    ''' The setter has the same guard as Filter, keeps the current Filter and resets the position to
    ''' the first record.
    ''' </summary>
    Public Property [Sort]() As String
        Get
            ADOTrace.TraceMethodReturn(Me, m_Sort)
            Return m_Sort

        End Get
        Set(ByVal value As String)
            ADOTrace.TraceMethod(Me, value)

            If IsOpen() AndAlso IsForwardOnlyReadOnly() Then
                ADOException.UnsupportedFilterAndSort()
            End If

            ApplySortAndFilter(value, Me.Filter, True)
        End Set
    End Property

    Public Property PageSize() As Integer
        Get
            ADOTrace.TraceMethodReturn(Me, m_PageSize)
            Return m_PageSize

        End Get
        Set(ByVal value As Integer)
            ADOTrace.TraceMethod(Me, value)
            ' A page holds at least one record.
            If value <= 0 Then ADOException.WrongArgument()
            ' Used as the divisor in AbsolutePage, which is why it must stay positive.
            Me.m_PageSize = value

        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no validation or tracing.
    ''' </summary>
    Public Property CacheSize() As Integer
        Get
            Return m_CacheSize
        End Get
        Set(ByVal Value As Integer)
            m_CacheSize = Value
        End Set
    End Property

    Public Property DataMember() As String
        Get
            ADOTrace.TraceMethodReturn(Me, m_DataMember)
            Return m_DataMember
        End Get
        Set(ByVal value As String)
            ADOTrace.TraceMethod(Me, value)
            ' A null value is stored through FixNullString.
            Me.m_DataMember = ADOHelpers.FixNullString(value)
        End Set
    End Property

    Public Property DataSource() As Object
        Get
            ADOTrace.TraceMethodReturn(Me, m_DataSource)
            Return m_DataSource

        End Get
        Set(ByVal value As Object)
            value = ADOHelpers.GetRealValue(value)
            ADOTrace.TraceMethod(Me, value)

            ' Only Nothing is accepted; any other value raises WrongArgument before being stored.
            If (value Is Nothing) Then
            Else
                ADOException.WrongArgument()
            End If

            Me.m_DataSource = value
        End Set
    End Property

    ''' <summary>
    ''' These Friend properties read and write entries of the dynamic Properties collection by name,
    ''' converting the stored value on read.
    ''' </summary>
    Friend Property UpdateCriteria() As ADOADCPROP_UPDATECRITERIA_ENUM
        Get
            Return CType(CInt(Me.Properties("Update Criteria").Value), ADOADCPROP_UPDATECRITERIA_ENUM)
        End Get
        Set(ByVal value As ADOADCPROP_UPDATECRITERIA_ENUM)
            Me.Properties("Update Criteria").Value = value
        End Set
    End Property

    Friend Property UpdateResync() As ADOADCPROP_UPDATERESYNC_ENUM
        Get
            Return CType(CInt(Me.Properties("Update Resync").Value), ADOADCPROP_UPDATERESYNC_ENUM)
        End Get
        Set(ByVal value As ADOADCPROP_UPDATERESYNC_ENUM)
            Me.Properties("Update Resync").Value = value
        End Set
    End Property

    Friend Property UniqueTable() As String
        Get
            Return CStr(Me.Properties("Unique Table").Value)
        End Get
        Set(ByVal value As String)
            Me.Properties("Unique Table").Value = value
        End Set
    End Property

    Friend Property UniqueSchema() As String
        Get
            Return CStr(Me.Properties("Unique Schema").Value)
        End Get
        Set(ByVal value As String)
            Me.Properties("Unique Schema").Value = value
        End Set
    End Property

    Friend Property UniqueCatalog() As String
        Get
            Return CStr(Me.Properties("Unique Catalog").Value)
        End Get
        Set(ByVal value As String)
            Me.Properties("Unique Catalog").Value = value
        End Set
    End Property

    Friend Property ResyncCommand() As String
        Get
            Return CStr(Me.Properties("Resync Command").Value)
        End Get
        Set(ByVal value As String)
            Me.Properties("Resync Command").Value = value
        End Set
    End Property

    ''' <summary>
    ''' A negative AbsolutePosition is passed through unchanged. Otherwise pages are 1-based: with
    ''' PageSize 10, positions 1-10 are page 1 and 11 is page 2. Setting page 3 moves to position
    ''' 21.
    ''' </summary>
    Public Property AbsolutePage() As Integer
        Get
            ADOTrace.TraceMethod(Me)
            Me.CheckIsOpen()
            If Me.AbsolutePosition < 0 Then
                Return Me.AbsolutePosition
            Else
                Return ((Me.AbsolutePosition - 1) \ Me.PageSize) + 1
            End If
        End Get
        Set(ByVal value As Integer)

            ADOTrace.TraceMethod(Me, value)
            Me.CheckIsOpen()
            Me.AbsolutePosition = ((value - 1) * Me.PageSize) + 1
        End Set
    End Property

#End Region

End Class
