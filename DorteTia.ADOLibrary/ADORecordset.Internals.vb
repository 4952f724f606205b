' Implements the recordset's internal machinery. It reads and appends long text or binary fields
' in chunks, with a per-field buffer position kept between calls. It builds or caches column
' metadata, and it answers cursor-kind and state checks from whether a DataReader, a DataTable or
' a server cursor handle is present. It copies a recordset together with its settings. It drives
' server cursors through sp_cursor* stored procedure calls made with commands enrolled on the
' active connection. Most members are guards that other members call before touching the current
' row, so the order is usually check first, then read or write.
Imports System.Threading
Imports DorteTia.VB6Library
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.ComponentModel
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Text.RegularExpressions

Partial Public Class ADORecordset
    Inherits ADOElementBase
    Implements IVB6DataSourceSimple

#Region "Module Variables"

    ' stores the underlying data table
    ' a collection of flags to track which columns permit null values.

    ' a parallel array to the DataTable's Columns collection that stores, for each
    ' column, the current buffer position. This is used when reading long
    ' string or binary fields in chunks.


    ' the data table schema

    ' this Object stores whether the recordset has bound controls
    Private m_HasBoundControls As Object

    ' indicates whether the recordset is open

    ' indicates whether the recordset is updateable

    ' indicates whether the current record exists

    ' the cursortype that was set before

    ' the cursortype that was actually used during open

    ' number of records read; DataReader.Read is performed only at the first
    ' actual field access.

#End Region

    ''' <summary>
    ''' Returns the next piece of at most length items of a long field and advances that field's
    ''' buffer position. Once a short read marks the field exhausted, later calls return DBNull.
    ''' Example with a 10-character value and length 4: the calls return 4 characters (position 4),
    ''' 4 (position 8), then 2, which is short, so the position becomes -1.
    ''' </summary>
    Friend Function GetLongFieldChunk(fieldIndex As Integer, length As Integer) As Object
        Dim bufferPosition As Integer = Me.GetBufferPosition(fieldIndex)
        ' A negative position means an earlier call already reached the end of the field.
        If bufferPosition < 0 Then Return DBNull.Value

        Dim result As Object
        Dim numRead As Integer
        Dim isBinaryField As Boolean = Me.Fields(fieldIndex).IsLongBinaryField()

        ' With no DataTable the data comes straight from the reader, which only supports
        ' sequential reads at an offset. Otherwise the whole value is already held in the current
        ' DataRow and is sliced in memory.
        If Me.IsForwardOnlyReadOnly Then
            Me.CheckRecordExists()
            ' caller can choose either getbytes or getchars
            If isBinaryField Then
                Dim chunk(length - 1) As Byte
                ' GetBytes copies from the stored offset. A final read shorter than requested is
                ' trimmed so the caller never sees trailing zero bytes; a read of 0 trims to an
                ' empty array.
                numRead = CInt(Me.DataReader.GetBytes(fieldIndex, bufferPosition, chunk, 0, length))
                If numRead < length Then
                    ReDim Preserve chunk(numRead - 1)
                End If
                result = chunk
            Else
                ' assume string
                Dim chunk(length - 1) As Char
                numRead = CInt(Me.DataReader.GetChars(fieldIndex, bufferPosition, chunk, 0, length))
                If numRead < length Then
                    ReDim Preserve chunk(numRead - 1)
                End If
                result = New String(chunk)
            End If
        Else
            ' fill data table
            Me.CheckRecordIsNotDeleted()
            ' the internal binary buffer is an array of bytes
            If isBinaryField Then
                ' The in-memory path requires the cell to hold exactly a Byte() or String. DBNull
                ' or any other type fails the TryCast and is reported as an invalid context.
                Dim value As Byte() = TryCast(Me.GetCurrentRowField(fieldIndex), Byte())
                If value Is Nothing Then
                    ADOException.InvalidContext()
                End If
                ' The slice is clipped to what remains, e.g. a 10-byte value at position 8 with
                ' length 4 yields 2 bytes.
                numRead = Math.Min(value.Length - bufferPosition, length)
                Dim chunk(numRead - 1) As Byte
                Array.Copy(value, bufferPosition, chunk, 0, numRead)
                result = chunk
            Else
                Dim value As String = TryCast(Me.GetCurrentRowField(fieldIndex), String)
                If value Is Nothing Then
                    ADOException.InvalidContext()
                End If
                numRead = Math.Min(value.Length - bufferPosition, length)
                Dim chunk As String = value.Substring(bufferPosition, numRead)
                result = chunk
            End If
        End If

        ' A value whose length is an exact multiple of length needs one extra call. That call
        ' reads 0 items, returns an empty chunk and only then sets the position to -1.
        If numRead < length Then
            bufferPosition = -1
        Else
            bufferPosition += length
        End If
        ' The position is stored per field index, so each long field is read independently of the
        ' others.
        Me.BufferPositions(fieldIndex) = bufferPosition
        Return result
    End Function

    ''' <summary>
    ''' Appends a chunk to the current row's long field; repeated calls build a value piece by
    ''' piece. The recordset must be updatable and the current record must exist and not be deleted.
    ''' </summary>
    Friend Sub AppendLongFieldChunk(fieldIndex As Integer, data As Object)
        Me.CheckIsUpdatable()
        Me.CheckRecordIsNotDeleted()

        ' GetRealValue is applied before the checks, so the type tests below see the unwrapped
        ' value.
        data = ADOHelpers.GetRealValue(data)
        Dim value As Object = Me.GetCurrentRowField(fieldIndex)
        ' Null data leaves the value unchanged, although the unchanged value is still written back
        ' at the end.
        If data Is Nothing Then
            ' ignore null data
        ElseIf value Is Nothing OrElse value.Equals(DBNull.Value) Then
            value = data
        ElseIf value.GetType IsNot data.GetType Then
            ADOException.WrongArgument()
        Else
            ' append data
            If TypeOf data Is String Then
                value = value.ToString & data.ToString
            ElseIf TypeOf data Is Byte() Then
                Dim dataAsArray() As Byte = DirectCast(data, Byte())
                Dim valueAsArray() As Byte = DirectCast(value, Byte())
                Dim oldLen As Integer = valueAsArray.Length
                ' Grows the existing array and copies the new bytes after the old ones, e.g. 3
                ' bytes plus 2 bytes gives a 5-byte array with the new bytes at indexes 3 and 4.
                ReDim Preserve valueAsArray(oldLen + dataAsArray.Length - 1)
                Array.Copy(dataAsArray, 0, valueAsArray, oldLen, dataAsArray.Length)
                value = valueAsArray
            Else
                ADOException.WrongArgument()
            End If
        End If
        Me.SetCurrentRowField(fieldIndex, value)
    End Sub


#Region "Public Features"

    Public Property CommandBehavior As CommandBehavior
        Get
            Return Me.m_CommandBehavior
        End Get
        Set(value As CommandBehavior)
            ' Rejects values outside the CommandBehavior enumeration before storing.
            ADOHelpers.CheckEnumValue(value)

            Me.m_CommandBehavior = value
        End Set
    End Property

    ''' <summary>
    ''' Named in the metadata error message of GetSchemaTable as the setting to change when metadata
    ''' is unavailable.
    ''' </summary>
    Public Property IgnoreDataSchema As Boolean
        Get
            Return Me.m_IgnoreDataSchema
        End Get
        Set(value As Boolean)
            Me.m_IgnoreDataSchema = value
        End Set
    End Property

    Public Property BatchUpdatesSetAllValues As Boolean
        Get
            Return Me.m_BatchUpdatesSetAllValues
        End Get
        Set(value As Boolean)
            Me.m_BatchUpdatesSetAllValues = value
        End Set
    End Property

    Public Property EnforceConstraintsOnLoad As Boolean
        Get
            Return Me.m_EnforceConstraintsOnLoad
        End Get
        Set(value As Boolean)
            Me.m_EnforceConstraintsOnLoad = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new in-memory recordset from a copy of this one's DataTable. The copy can be
    ''' restricted to modified rows and to a filter, and it carries over cursor, lock, paging,
    ''' source and property settings. It needs a DataTable, so a reader-only recordset is rejected
    ''' first.
    ''' </summary>
    Public Function Copy(
            Optional marshalOption As ADOMarshalOptionsEnum =
                    ADOMarshalOptionsEnum.adMarshalAll, Optional [filter] As String = Nothing) As ADORecordset
        If Me.IsForwardOnlyReadOnly Then ADOException.UnsupportedFilterAndSort()

        ' With no DataTable to copy, an empty new recordset is returned and none of the settings
        ' below are carried over.
        If Me.DataTable Is Nothing Then Return New ADORecordset

        ' use the current filter if none is specified
        If [filter] Is Nothing OrElse (IsNumeric([filter]) AndAlso CInt([filter]) = 0) Then
            [filter] = ""
            If TypeOf ADOHelpers.FromVB6VariantType(Me.Filter) Is String Then
                [filter] = CStr(Me.Filter)
            End If
        End If

        ' clones the underlying datatable
        Dim src As DataTable = Me.DataTable
        If marshalOption = ADOMarshalOptionsEnum.adMarshalModifiedOnly Then
            ' GetChanges returns Nothing when no row is modified. Clone then gives an empty table
            ' with the same columns, so the copy still has a structure.
            src = Me.DataTable.GetChanges
            ' no changes: copy the structure only
            If src Is Nothing Then src = Me.DataTable.Clone
        End If
        ' DataTable.Copy duplicates structure and rows, so edits to the new recordset's table do
        ' not touch this one's rows.
        Dim dt As DataTable = src.Copy

        ' apply current filter to the result
        If Not String.IsNullOrEmpty([filter]) Then
            Try
                ' Any failure while converting or applying the filter surfaces as a wrong-argument
                ' error rather than the DataView's own exception.
                dt.DefaultView.RowFilter = Me.ConvertFilterExpression([filter])
            Catch ex As Exception
                ADOException.WrongArgument()
            End Try
            Dim i As Integer
            ' Runs backwards so that RemoveAt does not shift the indexes of rows not yet visited.
            ' Every row that FindDataRow cannot locate in the filtered view is dropped.
            For i = dt.Rows.Count - 1 To 0 Step -1
                If Me.FindDataRow(dt.DefaultView, dt.Rows(i)) < 0 Then dt.Rows.RemoveAt(i)
            Next
        End If

        ' creates a new recordset and copies all relevant internal state
        Dim result As New ADORecordset(Me.LibraryKind, Nothing)
        result.m_DataTable = dt
        result.SchemaTable = Me.SchemaTable
        result.BaseCatalogName = Me.BaseCatalogName
        If Me.ResyncTable IsNot Nothing Then
            ' The resync table is duplicated with Copy rather than assigned, unlike the schema
            ' table above.
            result.ResyncTable = Me.ResyncTable.Copy
        End If

        result.m_CursorLocation = Me.m_CursorLocation
        result.m_CursorType = Me.m_CursorType
        result.m_LockType = Me.m_LockType
        result.m_MaxRecords = Me.m_MaxRecords
        result.m_PageSize = Me.m_PageSize
        result.m_ActiveCommand = Me.m_ActiveCommand
        result.m_ActiveConnection = Me.m_ActiveConnection
        result.m_DataSource = Me.m_DataSource
        result.m_DataMember = Me.m_DataMember
        result.m_Source = Me.m_Source
        result.SourceSql = Me.SourceSql

        ' BOF and EOF are carried over only when both are True, that is, when this recordset has
        ' no current row.
        If Me.BOF AndAlso Me.EOF Then
            result.m_BOF = Me.BOF
            result.m_EOF = Me.EOF
        End If

        ' copy the properties
        result.Properties.Clear()
        Dim p As ADOProperty
        For Each p In Me.Properties
            result.Properties.Add(p.Name, p.Type, p.Attributes, p.Value)
        Next

        result.m_DataAdapter = Me.m_DataAdapter
        result.m_BatchUpdatesSetAllValues = Me.m_BatchUpdatesSetAllValues
        result.m_CommandBehavior = Me.m_CommandBehavior
        result.m_IgnoreDataSchema = Me.m_IgnoreDataSchema
        result.SaveCursorType = Me.SaveCursorType
        result.ColumnAllowDBNull = Me.ColumnAllowDBNull

        result.SavedDestination = Me.SavedDestination

        ' return the resulting recordset
        Return result
    End Function

#End Region

#Region "Non-public (Internal) Features"

    ' access the schema table or compute it if not already available. Set the datatable schema
    Friend Function GetSchemaTable(Optional dataTable As DataTable = Nothing,
            Optional dataReader As DbDataReader = Nothing) As DataTable

        If Me.SchemaTable Is Nothing Then
            If Me.IsStandAlone Then
                Return Me.GetSchemaTableStandalone(dataTable)
            End If

            If dataReader Is Nothing Then dataReader = Me.DataReader
            Try
                ' The error raised depends on the cursor kind. A reader-only recordset gets a
                ' short message; others are told that the connection may be closed and
                ' IgnoreDataSchema may help.
                Me.SchemaTable = dataReader.GetSchemaTable
            Catch ex As Exception When Me.IsForwardOnlyReadOnly
                Throw New Exception("Unable to read field metadata")
            Catch ex As Exception
                Throw New Exception(
                        "Metadata aren't available, possibly because " &
                        "the connection is closed. You can force metadata availability " &
                        "by ensuring that IgnoreDataSchema property is False before " &
                        "opening the recordset.")
            End Try

            ' Without a DataTable, only the schema is cached and no columns are created;
            ' sp_cursorfetch relies on this.
            If dataTable IsNot Nothing AndAlso Me.SchemaTable Is Nothing = False Then
                Dim hasHiddenColumn As Boolean =
                            Me.SchemaTable.Columns.Contains("IsHidden")
                Dim hasReadOnlyColumn As Boolean =
                            Me.SchemaTable.Columns.Contains("IsReadOnly")
                Dim hasAutoIncrementColumn As Boolean =
                            Me.SchemaTable.Columns.Contains("IsAutoIncrement")

                ' add a column to the data table for each schema row
                For Each row As DataRow In Me.SchemaTable.Rows

                    ' ignore hidden columns
                    If hasHiddenColumn AndAlso row.IsNull("IsHidden") = False AndAlso CBool(row("IsHidden")) Then
                        Continue For
                    End If

                    ' create a new DataTableColumn and add it to our DataTable Columns collection
                    Dim column As DataColumn
                    Dim columnName As String = CStr(row("ColumnName"))
                    ' Duplicate names get the first free numeric suffix from 1 to 99, e.g. a
                    ' second "ID" becomes "ID1" and a third "ID2".
                    If dataTable.Columns.Contains(columnName) Then
                        ' ensure that column names aren't duplicated
                        For i As Integer = 1 To 99
                            If dataTable.Columns.Contains(columnName & i.ToString) = False Then
                                columnName = columnName & i.ToString
                                Exit For
                            End If
                        Next
                    End If
                    column = New DataColumn(columnName, DirectCast(row("DataType"), Type))
                    ' A missing AllowDBNull value is treated as permitting nulls.
                    column.AllowDBNull = (row.IsNull("AllowDBNull") OrElse CBool(row("AllowDBNull")))
                    If hasReadOnlyColumn Then
                        column.ReadOnly = (row.IsNull("IsReadOnly") = False AndAlso CBool(row("IsReadOnly")))
                    End If
                    If hasAutoIncrementColumn Then
                        column.AutoIncrement = (row.IsNull("IsAutoIncrement") = False AndAlso CBool(row("IsAutoIncrement")))
                    End If
                    dataTable.Columns.Add(column)
                Next

                ' remove constraints
                Me.RemoveDataTableConstraints()

            End If
        End If

        Return Me.SchemaTable
    End Function

    ''' <summary>
    ''' Row indexes follow the schema table, which includes any hidden columns skipped in the
    ''' DataTable.
    ''' </summary>
    Friend Function GetSchemaRow(rowIndex As Integer) As DataRow
        Return Me.GetSchemaTable().Rows(rowIndex)
    End Function

    ''' <summary>
    ''' Builds a schema table with a reader-style layout from the Fields collection alone, for
    ''' recordsets not attached to a provider. The result is cached in SchemaTable like a reader's
    ''' schema.
    ''' </summary>
    Private Function GetSchemaTableStandalone(dataTable As DataTable) As DataTable
        Dim result As New DataTable("SchemaTable")   ' named like a reader's schema table, as XML persistence needs

        result.Columns.Add("ColumnName", GetType(String))
        result.Columns.Add("ColumnOrdinal", GetType(Integer))
        result.Columns.Add("ColumnSize", GetType(Integer))
        result.Columns.Add("NumericPrecision", GetType(Int16))
        result.Columns.Add("NumericScale", GetType(Int16))
        result.Columns.Add("DataType", GetType(Type))
        result.Columns.Add("ProviderType", GetType(Integer))
        result.Columns.Add("IsLong", GetType(Boolean))
        result.Columns.Add("AllowDBNull", GetType(Boolean))
        result.Columns.Add("IsReadOnly", GetType(Boolean))
        result.Columns.Add("IsRowVersion", GetType(Boolean))
        result.Columns.Add("IsUnique", GetType(Boolean))
        result.Columns.Add("IsKey", GetType(Boolean))
        result.Columns.Add("IsAutoIncrement", GetType(Boolean))
        result.Columns.Add("BaseSchemaName", GetType(String))
        result.Columns.Add("BaseCatalogName", GetType(String))
        result.Columns.Add("SchemaMapping Unsorted Index", GetType(Integer))

        For i As Integer = 0 To Me.Fields.Count - 1
            Dim fld As ADOField = Me.Fields(i)
            Dim row As DataRow = result.NewRow
            row("ColumnName") = fld.Name
            ' The ordinal is the field's position in Fields.
            row("ColumnOrdinal") = i
            row("ColumnSize") = fld.DefinedSize
            row("NumericPrecision") = fld.Precision
            row("NumericScale") = fld.NumericScale
            row("DataType") = ADOHelpers.NetTypeFromAdoFieldType(fld.m_Type)
            ' With no provider, the type kept is the ADO type itself.
            row("ProviderType") = fld.m_Type
            row("IsLong") = (fld.Attributes And ADOFieldAttributeEnum.adFldLong) <> 0
            row("AllowDBNull") = (fld.Attributes And ADOFieldAttributeEnum.adFldIsNullable) <> 0
            ' Read-only is the absence of the updatable attribute bit, so a field with no
            ' attributes set is reported read-only.
            row("IsReadOnly") = (fld.Attributes And ADOFieldAttributeEnum.adFldUpdatable) = 0
            row("IsRowVersion") = (fld.Attributes And ADOFieldAttributeEnum.adFldRowVersion) <> 0
            ' IsUnique and IsKey both come from the key-column bit, so they always agree here.
            row("IsUnique") = (fld.Attributes And ADOFieldAttributeEnum.adFldKeyColumn) <> 0
            row("IsKey") = (fld.Attributes And ADOFieldAttributeEnum.adFldKeyColumn) <> 0
            row("IsAutoIncrement") = fld.Attributes And ADOFieldAttributeEnum.adFldRowID
            result.Rows.Add(row)
        Next i

        Me.SchemaTable = result
        Return Me.SchemaTable
    End Function

    ' this property stores the HasBoundControls property
    Public Property HasBoundControls As Boolean
        Get
            If Me.m_BindingManager IsNot Nothing Then Return True
            If Me.m_HasBoundControls Is Nothing Then
                Return Me.BoundControls.Count > 0
            Else
                Return CBool(Me.m_HasBoundControls)
            End If
        End Get
        Set(value As Boolean)
            Me.m_HasBoundControls = value
        End Set
    End Property

    ''' <summary>
    ''' Because of the Conditional attribute, calls to this method are compiled only when the
    ''' UseVariables symbol is defined. Without it, the cached open and updatable flags are not
    ''' refreshed.
    ''' </summary>
    <Conditional("UseVariables")>
    Private Sub SetIsOpen()
        Me.RecordsetIsOpen = (Me.DataReader IsNot Nothing OrElse
                    Me.DataTable IsNot Nothing OrElse Me.CursorHandle <> 0)
        ' Stand-alone recordsets count as updatable whatever their lock type.
        Me.RecordsetIsUpdateable = (Me.IsOpen AndAlso
                    (Me.Standalone OrElse Me.LockType <> ADOLockTypeEnum.adLockReadOnly))
    End Sub

    ''' <summary>
    ''' Compiled only under UseVariables, like SetIsOpen. It must run after RecordsetIsOpen is set,
    ''' since it reads that flag.
    ''' </summary>
    <Conditional("UseVariables")>
    Private Sub SetRecordExists()
        Me.CurrentRecordExists = (Me.RecordsetIsOpen AndAlso Not Me.BOF AndAlso Not Me.EOF)
    End Sub

    ' returns whether the recordset is in stand-alone state (not connected to a database)
    Friend Function IsStandAlone() As Boolean
        ' A closed recordset also counts as stand-alone, so schema requests on it use the Fields
        ' collection.
        Return (Me.Standalone OrElse Me.IsOpen = False)
    End Function

    ' returns whether the recordset is open
    Friend Function IsOpen() As Boolean
        ' Open means holding any one of a reader, a DataTable or a server cursor handle; the same
        ' test as SetIsOpen but computed live.
        Return Me.DataReader IsNot Nothing OrElse Me.DataTable IsNot Nothing OrElse Me.CursorHandle <> 0
    End Function

    ' checks that the recordset is closed
    Friend Sub CheckIsClosed()
        If Me.IsOpen Then ADOException.ObjectIsOpen()
    End Sub

    ' checks that the recordset is open
    Friend Sub CheckIsOpen()
        If Me.IsOpen = False Then ADOException.ObjectIsClosed()
    End Sub

    ' checks that the recordset is connected
    Friend Sub CheckIsConnected()
        If Me.ActiveConnection Is Nothing Then ADOException.ObjectIsClosed()
    End Sub

    ' checks that a non-read-only recordset is open
    Friend Sub CheckIsUpdatable()
        Me.CheckIsOpen()
        ' Same updatable rule as SetIsOpen, computed live instead of from RecordsetIsUpdateable.
        If (Me.Standalone OrElse Me.LockType <> ADOLockTypeEnum.adLockReadOnly) = False Then
            ADOException.UpdateNotSupported()
        End If
    End Sub

    ' check whether a current record exists
    Friend Sub CheckRecordExists(Optional checkIsNotDeleted As Boolean = False)
        ' Only BOF and EOF are tested; callers that also need a non-deleted row use
        ' CheckRecordIsNotDeleted.
        If Me.BOF OrElse Me.EOF Then
            ADOException.NoCurrentRecord()
        End If
    End Sub

    ' performs the pending read on the DataReader
    Private Sub CheckPendingRead()
        ' The first reader Read is deferred until a field is actually accessed. The count is set
        ' before Read so this runs at most once per reader position.
        If Me.ReadRecordsCount = 0 Then
            Me.ReadRecordsCount = 1
            Me.DataReader.Read()
        End If
    End Sub

    ' check whether a current record exists and is not deleted
    Friend Sub CheckRecordIsNotDeleted()
        Me.CheckRecordExists()
        If Me.EditMode = ADOEditModeEnum.adEditDelete Then
            ADOException.CurrentRowIsDeleted()
        End If
    End Sub

    ' check whether a current record is deleted (or missing)
    Friend Sub CheckRecordIsUpdatable()
        Me.CheckRecordIsNotDeleted()  ' implies checking whether the record exists
        Dim updatable As Boolean = (Me.Standalone OrElse Me.LockType <> ADOLockTypeEnum.adLockReadOnly)
        ' The cached flag is compared only to raise a debug warning. The decision below uses the
        ' value computed here.
        If updatable <> Me.RecordsetIsUpdateable Then
            ' this is just a warning
            DebugHelpers.ConditionalBreak(1, "WARNING: RecordsetIsUpdateable doesn't match the actual recordset status")
        End If
        If updatable = False Then
            ADOException.UpdateNotSupported()
        End If
    End Sub

    ' ensure that the recordset supports bookmarks
    Friend Sub CheckIsBookmarkable()
        Me.CheckIsOpen()
        ' Reader-only recordsets and dynamic cursors reject bookmarks.
        If Me.IsForwardOnlyReadOnly OrElse Me.IsDynamicCursor Then
            ADOException.BookmarksNotSupported()
        End If
    End Sub

    ' checks that a previous Open() on async mode has completed
    Friend Sub CheckMemberIsAvailable()
        ' A non-null OpenThread means an asynchronous Open is still running, so members that
        ' depend on its result are refused.
        If Me.OpenThread IsNot Nothing Then
            ADOException.MemberNotYetAvailable()
        End If
    End Sub

    ' if true, the recordset is forward-only and read-only
    Friend Function IsForwardOnlyReadOnly() As Boolean
        ' Having no DataTable means data is read straight from the DataReader, which can only move
        ' forward and cannot be edited.
        Return Me.DataTable Is Nothing
    End Function

    ' if true, the recordset uses a SERVER-SIDE cursor
    Friend Function IsServerCursor() As Boolean
        ' Server cursors hold both a DataTable for fetched rows and a nonzero handle from
        ' sp_cursoropen.
        Return Me.DataTable IsNot Nothing AndAlso Me.CursorHandle <> 0
    End Function

    ' if true the recordset uses a SERVER-SIDE FORWARD-ONLY cursor
    Friend Function IsForwardOnlyCursor() As Boolean
        Return Me.IsServerCursor AndAlso Me.CursorType = ADOCursorTypeEnum.adOpenForwardOnly
    End Function

    ' if true the recordset uses a SERVER-SIDE STATIC cursor
    Friend Function IsStaticCursor() As Boolean
        ' Unlike IsServerCursor, this tests the requested cursor location, not whether a handle
        ' exists.
        Return Me.CursorType = ADOCursorTypeEnum.adOpenStatic AndAlso
                Me.CursorLocation = ADOCursorLocationEnum.adUseServer
    End Function

    ' if true the recordset uses a keyset cursor
    Friend Function IsKeysetCursor() As Boolean
        Return Me.CursorType = ADOCursorTypeEnum.adOpenKeyset
    End Function

    ' if true the recordset uses either a keyset or a static cursor
    Friend Function IsKeysetOrStaticCursor() As Boolean
        Return Me.IsKeysetCursor OrElse Me.IsStaticCursor
    End Function

    ' if true the recordset uses a DYNAMIC cursor
    Friend Function IsDynamicCursor() As Boolean
        ' A forward-only cursor that is not read-only is treated as dynamic.
        Return Me.CursorType = ADOCursorTypeEnum.adOpenDynamic OrElse
                (Me.CursorType = ADOCursorTypeEnum.adOpenForwardOnly AndAlso
                      Me.LockType <> ADOLockTypeEnum.adLockReadOnly)
    End Function

    ' if true the recordset uses a CLIENT-SIDE cursor
    Friend Function IsClientCursor() As Boolean
        Return Me.DataTable IsNot Nothing AndAlso Me.CursorHandle = 0
    End Function

    ' returns True if the Filter property has a value
    Friend Function IsFilterActive() As Boolean
        ' A numeric Filter of 0 means no filter; any non-numeric value, such as a criteria string,
        ' counts as active.
        Return (Me.Filter IsNot Nothing AndAlso
                (Not IsNumeric(Me.Filter) OrElse CInt(Me.Filter) <> 0))
    End Function

    ''' <summary>
    ''' Decides whether a row has nothing worth inserting. With a command, only the columns bound to
    ''' its parameters through SourceColumn are checked. Without one, every column is checked. A
    ''' missing row is reported as not empty.
    ''' </summary>
    Private Function DataRowIsEmpty(row As DataRow, Optional cmd As DbCommand = Nothing) As Boolean
        If row Is Nothing Then Return False
        If cmd IsNot Nothing Then
            ' if there are no parameters and the command text ends with DEFAULT VALUES,
            ' the row is considered empty
            If cmd.Parameters.Count = 0 AndAlso cmd.CommandText.EndsWith("DEFAULT VALUES") Then
                Return True
            End If
            ' if all row values are empty, then  return True
            For Each param As DbParameter In cmd.Parameters
                Dim value As Object = row(param.SourceColumn)
                If Me.ValueIsEmpty(value) = False Then Return False
            Next
        Else
            For Each col As DataColumn In row.Table.Columns
                Dim value As Object = row(col)
                If Me.ValueIsEmpty(value) = False Then Return False
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Null, DBNull, blank or whitespace strings, numeric zero, False, Date.MinValue and Guid.Empty
    ''' count as empty. Any other type counts as non-empty and triggers a debug break.
    ''' </summary>
    Private Function ValueIsEmpty(value As Object) As Boolean
        ' determine whether value is null or empty
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return True
        If TypeOf value Is String Then
            Return value.ToString.Trim.Length = 0
        ElseIf TypeOf value Is Integer OrElse TypeOf value Is Long OrElse
                TypeOf value Is Short OrElse TypeOf value Is Byte Then
            Return CLng(value) = 0
        ElseIf TypeOf value Is Single OrElse TypeOf value Is Double Then
            Return CDbl(value) = 0
        ElseIf TypeOf value Is Decimal Then
            Return CDec(value) = 0
        ElseIf TypeOf value Is Boolean Then
            Return value.Equals(False)
        ElseIf TypeOf value Is Date Then
            Return value.Equals(Date.MinValue)
        ElseIf TypeOf value Is Guid Then
            Return value.Equals(Guid.Empty)
        Else
            DebugHelpers.ConditionalBreak(1, "WARNING: missing test in ValueIsEmpty")
            Return False
        End If
    End Function

    ' coverts a number or bookmark value, possibly an enum value, to a valid datarow index
    Friend Function GetBookmarkValue(value As Object, acceptEnums As Boolean) As Integer
        ' Converts bookmarks and optional positional constants to an index in the current
        ' DataView. Any value that cannot be mapped ends in a wrong-argument error.
        value = ADOHelpers.GetRealValue(value)
        If acceptEnums Then
            ' handle enums
            If value Is Nothing OrElse CInt(value) = ADOBookmarkEnum.adBookmarkCurrent Then
                Return Me.RowIndex()
            ElseIf CInt(value) = ADOBookmarkEnum.adBookmarkFirst Then
                Return 0
            ElseIf CInt(value) = ADOBookmarkEnum.adBookmarkLast Then
                Return Me.RecordCount - 1
            End If
        End If

        ' bookmark values are Double numbers; the row in the datatable is found
        ' by subtracting BookmarkDelta
        Try
            If TypeOf value Is Double Then
                ' A bookmark is BookmarkDelta plus the row's DataTable index. For example, a
                ' bookmark equal to BookmarkDelta + 3 names DataTable row 3, and FindDataRow
                ' returns that row's position in the filtered or sorted view, which can differ
                ' from 3 or be missing.
                Dim index As Integer = CInt(value)
                If index < 0 Then
                    ' should never happen
                    Return index
                ElseIf index - BookmarkDelta >= 0 AndAlso index - BookmarkDelta < Me.DataTable.Rows.Count Then
                    index = Me.FindDataRow(Me.DataView, DataTable.Rows(index - BookmarkDelta))
                    If index >= 0 Then Return index
                End If
            End If
        Catch ex As Exception
        End Try
        ' Non-Double values, out-of-range indexes, rows absent from the view and conversion errors
        ' all end here.
        ADOException.WrongArgument()
        Return 0
    End Function

    Friend Function GetActiveCommand() As DbCommand
        Dim result As DbCommand = Me.ActiveCommand.Command
        ' Fills in CommandText from the ADO command when the underlying DbCommand has none yet, so
        ' the returned command can be executed directly.
        If String.IsNullOrEmpty(result.CommandText) Then result.CommandText = Me.ActiveCommand.CommandText
        Return result
    End Function

    ' executes a textual command, optionally returning its result
    Friend Function ExecuteTextCommand(sql As String,
            Optional wantResultset As Boolean = False) As DataTable
        Dim cn As ADOConnection = Me.ActiveCommand.ADOConnection
        ' The command comes from the connection's CreateEnrollCommand and is disposed when the
        ' method returns.
        Using cmd As DbCommand = cn.CreateEnrollCommand(sql, CommandType.Text)
            If wantResultset = False Then
                cmd.ExecuteNonQuery()
                Return Nothing
            End If
            ' read the result in a DataTable
            Using reader As DbDataReader = cmd.ExecuteReader
                Dim table As DataTable = New DataTable()
                ' The whole result is loaded before the reader and command are disposed, so the
                ' returned table no longer depends on the connection.
                table.Load(reader)
                Return table
            End Using
        End Using
    End Function

#Region "ADO.NET sp_Cursor* Emulator"

    Private Function CreateDBCommand(procedureName As String) As DbCommand
        Dim cn As ADOConnection = Me.ActiveCommand.ADOConnection
        Dim conn As DbConnection = cn.Connection
        ' The return-value parameter is added first, so it sits at index 0. Each procedure wrapper
        ' below therefore reads its @pN outputs at parameter index N.
        Dim result As DbCommand = cn.CreateEnrollCommand(procedureName, CommandType.StoredProcedure)

        ' add the standard return value
        Me.CreateDbParameter(result, "@RETURN_VALUE", DbType.Int32, 4, ParameterDirection.ReturnValue)
        Return result
    End Function

    Private Function CreateDbParameter(cmd As DbCommand,
            name As String, type As DbType,
            Optional size As Integer = -1, Optional direction As ParameterDirection = ParameterDirection.Input,
            Optional value As Object = Nothing) As DbParameter
        ' Int32 parameters always get size 4, whatever is passed.
        If type = DbType.Int32 Then
            size = 4
        ElseIf type = DbType.String AndAlso size <= 0 AndAlso value IsNot Nothing Then
            ' A string parameter with no size given is sized to its value, e.g. a 120-character
            ' SQL text gets size 120. A size of 0 or less is left for the provider to choose.
            size = value.ToString.Length
        End If
        Dim result As DbParameter = cmd.CreateParameter()
        result.ParameterName = name
        result.DbType = type
        result.Direction = direction
        If size > 0 Then
            result.Size = size
        End If
        If value IsNot Nothing Then
            result.Value = value
        End If
        cmd.Parameters.Add(result)
        Return result
    End Function


#Region "Undocumented Stored Procedures"

    ''' <summary>
    ''' Opens a server cursor for the SQL text. It returns the handle and the row count through
    ''' ByRef, along with the scroll and concurrency options as set by the server after the call,
    ''' which may differ from the values passed in.
    ''' </summary>
    Private Sub sp_cursoropen(sql As String,
                    ByRef cursorHandle As Integer, ByRef scrollOpt As Integer, ByRef concurrencyOpt As Integer,
                    ByRef recordCount As Integer)
        Using cmd As DbCommand = Me.CreateDBCommand("sp_cursoropen")
            Me.CreateDbParameter(cmd, "@p1", DbType.Int32, , ParameterDirection.Output)
            Me.CreateDbParameter(cmd, "@p2", DbType.String, , ParameterDirection.Input, sql)
            Me.CreateDbParameter(cmd, "@p3", DbType.Int32, , ParameterDirection.InputOutput, scrollOpt)
            Me.CreateDbParameter(cmd, "@p4", DbType.Int32, , ParameterDirection.InputOutput, concurrencyOpt)
            Me.CreateDbParameter(cmd, "@p5", DbType.Int32, , ParameterDirection.Output)
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery()
            ' Index 1 is @p1 because index 0 holds the return value added by CreateDBCommand.
            cursorHandle = CInt(cmd.Parameters.Item(1).Value)
            scrollOpt = CInt(cmd.Parameters.Item(3).Value)
            concurrencyOpt = CInt(cmd.Parameters.Item(4).Value)
            recordCount = CInt(cmd.Parameters.Item(5).Value)
        End Using
    End Sub

    ''' <summary>
    ''' Errors while closing are swallowed, so closing an already invalid handle does not raise. The
    ''' command is disposed either way.
    ''' </summary>
    Private Sub sp_cursorclose(cursorHandle As Integer)
        Dim cmd As DbCommand = Me.CreateDBCommand("sp_cursorclose")
        Me.CreateDbParameter(cmd, "@p1", DbType.Int32, , ParameterDirection.Input, cursorHandle)
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' ignore errors
        End Try
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' For fetch type 256 it only returns the position and row count through ByRef and gives
    ''' Nothing. For every other type it returns the fetched rows as a new DataTable.
    ''' </summary>
    Private Function sp_cursorfetch(cursorHandle As Integer, fetchType As Integer,
            Optional ByRef rowNumber As Integer = 1, Optional ByRef numRows As Integer = 1) As DataTable
        Using cmd As DbCommand = Me.CreateDBCommand("sp_cursorfetch")
            Me.CreateDbParameter(cmd, "@p1", DbType.Int32, , ParameterDirection.Input, cursorHandle)
            Me.CreateDbParameter(cmd, "@p2", DbType.Int32, , ParameterDirection.Input, fetchType)
            If fetchType = 256 Then
                ' this fetch type returns the row number and the number of rows
                Me.CreateDbParameter(cmd, "@p3", DbType.Int32, , ParameterDirection.InputOutput)
                Me.CreateDbParameter(cmd, "@p4", DbType.Int32, , ParameterDirection.InputOutput)
                cmd.ExecuteNonQuery()
                rowNumber = CInt(cmd.Parameters.Item(3).Value)
                numRows = CInt(cmd.Parameters.Item(4).Value)
                Return Nothing

            Else
                ' all other fetch types return the rows
                Me.CreateDbParameter(cmd, "@p3", DbType.Int32, , ParameterDirection.Input, rowNumber)
                Me.CreateDbParameter(cmd, "@p4", DbType.Int32, , ParameterDirection.Input, numRows)
                Using reader As DbDataReader = cmd.ExecuteReader(CommandBehavior.KeyInfo)
                    ' read the result in a DataTable
                    If Me.SchemaTable Is Nothing Then GetSchemaTable(Nothing, reader)
                    Dim table As DataTable = New DataTable()
                    table.Load(reader)
                    Return table
                End Using
            End If
        End Using
    End Function

    Private Sub sp_cursor(cursorHandle As Integer, operationType As Integer, rowNumber As Integer)
        ' The handle, operation and row number are integers formatted into the statement text, and
        ' the statement is run through ExecuteTextCommand without reading a result.
        Dim commandText As String = String.Format("EXEC sp_cursor {0},{1},{2},N''", cursorHandle, operationType, rowNumber)
        Me.ExecuteTextCommand(commandText)
    End Sub

#End Region

#End Region

#End Region

End Class
