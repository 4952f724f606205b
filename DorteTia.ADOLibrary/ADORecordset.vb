Imports System.Data
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports DorteTia.VB6Library
Imports System.ComponentModel

<Serializable()> _
<ProgId("ADOLibrary.Recordset")> _
<VB6ObjectAttribute("ADODB.Recordset")> _
<DefaultProperty("_FieldValue")> _
Partial Public Class ADORecordset
    Inherits ADOElementBase
    Implements IVB6DataSourceSimple

    ''' <summary>
    ''' Filled from the connection's DefaultDatabase by CreateFromDataReader and
    ''' CreateFromDataAdapter.
    ''' </summary>
    Friend BaseCatalogName As String
    <NonSerialized()> _
    Private CursorRow As Integer

    <NonSerialized()> _
    Friend Standalone As Boolean
    Private SourceSql As String
    Friend ResyncTable As DataTable

    Private OpenArguments() As Object
    Private IsCustomDisconnectedRecordset As Boolean

    Private RowIndexBeforeAddNew As Integer
    ''' <summary>
    ''' Lazily created by CommonDataSet and used only as a temporary host for loaded tables, so they
    ''' can be loaded with EnforceConstraints switched off.
    ''' </summary>
    <ThreadStatic()> _
    Private m_CommonDataSet As DataSet

    <NonSerialized()> _
    Private m_DataReader As DbDataReader
    <NonSerialized()> _
    Private m_DataAdapter As DbDataAdapter
    ''' <summary>
    ''' Holds the rows for the client and adapter paths; DataView is built over its DefaultView.
    ''' </summary>
    Private m_DataTable As DataTable
    <NonSerialized()> _
    Private m_DataView As DataView
    <NonSerialized()> _
    Private m_CursorHandle As Integer

    <NonSerialized()> _
    Private SqlCommandIndex As Integer
    ''' <summary>
    ''' Zero-based index into DataView; SetRowIndex treats values below 0 as BOF and values at or
    ''' past RecordCount as EOF.
    ''' </summary>
    <NonSerialized()> _
    Friend m_RowIndex As Integer
    <NonSerialized()> _
    Friend IgnoreMoveEvents As Boolean

    ''' <summary>
    ''' Cache of DataView(m_RowIndex), filled on first use by CurrentDataViewRow and cleared by
    ''' every SetRowIndex.
    ''' </summary>
    <NonSerialized()> _
    Private m_CurrentDataViewRow As DataRowView
    <NonSerialized()> _
    Private m_CurrentResyncTableRow As DataRow

    Private m_AllowImplicitUpdateBatch As Boolean = ADOConfig.AllowImplicitUpdateBatch

    ''' <summary>
    ''' Once this is non-Nothing, the original null rules have been captured, and later loads only
    ''' clear constraints without taking a new snapshot.
    ''' </summary>
    Private ColumnAllowDBNull() As Boolean
    ''' <summary>
    ''' Lazily sized to the field count by GetBufferPosition and reset to Nothing on every move, so
    ''' each record starts with all positions at zero.
    ''' </summary>
    <NonSerialized()> _
    Private BufferPositions() As Integer

    <NonSerialized()> _
    Private m_CommandBehavior As CommandBehavior = CommandBehavior.Default
    Private m_IgnoreDataSchema As Boolean = ADOConfig.IgnoreDataSchema
    Private m_BatchUpdatesSetAllValues As Boolean = ADOConfig.BatchUpdatesSetAllValues
    Private m_EnforceConstraintsOnLoad As Boolean = ADOConfig.EnforceConstraintsOnLoad
    Friend SchemaTable As DataTable

    <NonSerialized()> _
    Private RecordsetIsOpen As Boolean
    <NonSerialized()> _
    Private RecordsetIsUpdateable As Boolean
    <NonSerialized()> _
    Private CurrentRecordExists As Boolean

    Private Const BookmarkDelta As Integer = 10

    '----------------------------------------------------

    Friend m_Fields As ADOFields

    Private m_CursorLocation As ADOCursorLocationEnum = ADOCursorLocationEnum.adUseServer
    Private CursorLocationHasBeenAssigned As Boolean

    ''' <summary>
    ''' Forward-only and read-only together are the combination that CreateNetObject sends down the
    ''' data reader path instead of opening a server cursor.
    ''' </summary>
    Private m_CursorType As ADOCursorTypeEnum = ADOCursorTypeEnum.adOpenForwardOnly
    Private SaveCursorType As ADOCursorTypeEnum
    Private m_LockType As ADOLockTypeEnum = ADOLockTypeEnum.adLockReadOnly
    Private m_PageSize As Integer = 10
    Private m_CacheSize As Integer = 1
    <NonSerialized()> _
    Private m_ActiveConnection As ADOConnection = Nothing
    <NonSerialized()> _
    Private ActiveConnectionSetToNothing As Boolean
    <NonSerialized()> _
    Private m_ActiveCommand As ADOCommand
    <NonSerialized()> _
    Private ActiveCommandIsTemporary As Boolean
    Private m_Source As Object 'ADOCommand, String (not stored)
    Private m_MaxRecords As Integer = 0
    Private m_Filter As Object = ADOFilterGroupEnum.adFilterNone
    Private m_Sort As String = ""
    <NonSerialized()> _
    Private m_DataMember As String = ""
    <NonSerialized()> _
    Private m_DataSource As Object
    <NonSerialized()> _
    Private m_BOF As Boolean
    <NonSerialized()> _
    Private m_EOF As Boolean
    ''' <summary>
    ''' Stays -1 until sp_cursoropen is handed it to fill when a server cursor is opened.
    ''' </summary>
    <NonSerialized()> _
    Private m_RecordCount As Integer = -1
    <NonSerialized()> _
    Private EditInProgress As Boolean
    Friend OpenThread As Threading.Thread
    Private AtFirstRecord As Boolean
    Private ReadRecordsCount As Integer
    Private SavedDestination As Object 'Recordset
    <NonSerialized()> _
    Private UpdCriteria As ADOADCPROP_UPDATECRITERIA_ENUM
    <NonSerialized()> _
    Private UpdResync As ADOADCPROP_UPDATERESYNC_ENUM
    <NonSerialized()> _
    Private AutoIncrementFieldName As String
    <NonSerialized()> _
    Private CanDeleteFromThisTable As Boolean
    <NonSerialized()> _
    Private AutoIncreResyncCommand As DbCommand
    <NonSerialized()> _
    Private UpdatedFieldIndex As Integer
    <NonSerialized()> _
    Private AffectRecords As Integer = -1

    '----------------------------------------------------
    ' events

    'RecordsetEvents
    Public Event EndOfRecordset As ADOEndOfRecordsetEventHandler
    Public Event FetchComplete As ADOFetchCompleteEventHandler
    Public Event FetchProgress(ByVal Progress As Integer, ByVal MaxProgress As Integer, ByVal adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
    Public Event MoveComplete As ADORecordsetMoveChangeCompleteEventHandler
    Public Event WillMove As ADOWillChangeRecordsetEventHandler

    'RecordsetChangeEvents
    Public Event FieldChangeComplete As ADOFieldChangeCompleteEventHandler
    Public Event WillChangeField As ADOWillChangeFieldEventHandler
    Public Event RecordChangeComplete As ADORecordChangeCompleteEventHandler
    Public Event WillChangeRecord As ADOWillChangeRecordEventHandler
    Public Event RecordsetChangeComplete As ADORecordsetMoveChangeCompleteEventHandler
    Public Event WillChangeRecordset As ADOWillChangeRecordsetEventHandler

    Private m_BoundControls As New List(Of IVB6BoundControl)()
    Public Event DataSourceOpen As EventHandler Implements IVB6DataSourceSimple.DataSourceOpen
    Public Event DataSourceClose As EventHandler Implements IVB6DataSourceSimple.DataSourceClose
    Private m_BindingManager As System.Windows.Forms.BindingManagerBase

    <NonSerialized()> _
    Private SaveSplitMultiTableSelect() As String
    <NonSerialized()> _
    Private SaveTableNames() As String
    <NonSerialized()> _
    Private SaveAutoIncrFieldNames() As String
    <NonSerialized()> _
    Private SaveCommandText As String = ""

    '----------------------------------------------------
    ' ADO.NET objects

    Private ReadOnly Property CommonDataSet() As DataSet
        Get
            ' Created on first access and then reused for every later load by this instance.
            If m_CommonDataSet Is Nothing Then
                m_CommonDataSet = New DataSet()
            End If
            Return m_CommonDataSet
        End Get
    End Property

    Public ReadOnly Property DataReader() As DbDataReader
        Get
            Return m_DataReader
        End Get
    End Property

    Public ReadOnly Property OleDbDataReader() As System.Data.OleDb.OleDbDataReader
        Get
            ' Each typed accessor returns Nothing when the reader or adapter came from a different
            ' provider, because TryCast does not throw on a type mismatch.
            Return TryCast(DataReader, System.Data.OleDb.OleDbDataReader)
        End Get
    End Property

    Public ReadOnly Property SqlDataReader() As System.Data.SqlClient.SqlDataReader
        Get
            Return TryCast(DataReader, System.Data.SqlClient.SqlDataReader)
        End Get
    End Property

    Public ReadOnly Property OdbcDataReader() As System.Data.Odbc.OdbcDataReader
        Get
            Return TryCast(DataReader, System.Data.Odbc.OdbcDataReader)
        End Get
    End Property

    Public ReadOnly Property OracleDataReader() As System.Data.OracleClient.OracleDataReader
        Get
            Return TryCast(DataReader, System.Data.OracleClient.OracleDataReader)
        End Get
    End Property

    Public ReadOnly Property DataAdapter() As DbDataAdapter
        Get
            Return m_DataAdapter
        End Get
    End Property

    Public ReadOnly Property OleDbDataAdapter() As System.Data.OleDb.OleDbDataAdapter
        Get
            Return TryCast(DataAdapter, System.Data.OleDb.OleDbDataAdapter)
        End Get
    End Property

    Public ReadOnly Property SqlDataAdapter() As System.Data.SqlClient.SqlDataAdapter
        Get
            Return TryCast(DataAdapter, System.Data.SqlClient.SqlDataAdapter)
        End Get
    End Property

    Public ReadOnly Property OdbcDataAdapter() As System.Data.Odbc.OdbcDataAdapter
        Get
            Return TryCast(DataAdapter, System.Data.Odbc.OdbcDataAdapter)
        End Get
    End Property

    Public ReadOnly Property OracleDataAdapter() As System.Data.OracleClient.OracleDataAdapter
        Get
            Return TryCast(DataAdapter, System.Data.OracleClient.OracleDataAdapter)
        End Get
    End Property

    Public Property DataTable() As DataTable
        Get
            Return m_DataTable
        End Get
        Friend Set(ByVal value As DataTable)
            m_DataTable = value
            ' A view built over an earlier table is dropped, so DataView builds it again.
            m_DataView = Nothing
        End Set
    End Property

    Public ReadOnly Property DataView() As DataView
        Get
            ' The view is cached until the DataTable setter or CreateFromServerCursor clears it.
            ' It is the table's DefaultView, so its Sort and RowFilter are shared with any other
            ' code using that default view.
            If m_DataView Is Nothing Then
                m_DataView = DataTable.DefaultView
            End If
            Return m_DataView
        End Get
    End Property

    Public ReadOnly Property CursorHandle() As Integer
        Get
            Return m_CursorHandle
        End Get
    End Property

    Public ReadOnly Property CurrentCursorRow() As DataRow
        Get
            ' IsAddedRow uses this for server cursors; it returns the first row of DataTable, or
            ' Nothing when there is no table or it is empty.
            If DataTable IsNot Nothing AndAlso DataTable.Rows.Count > 0 Then
                Return DataTable.Rows(0)
            End If
            Return Nothing
        End Get
    End Property

    '----------------------------------------------------
    ' default constructor

    Public Sub New()
        ' The parameterless form takes its library kind from ADOConfig and records a trace entry
        ' for the new instance.
        Me.New(ADOConfig.LibraryKind)
        ADOTrace.TraceMethod(Me)
    End Sub

    Public Sub New(ByVal connectionString As String)
        Me.New(ADOConfig.LibraryKind, connectionString)
    End Sub

    Public Sub New(ByVal libraryKind As ADOLibraryKind, Optional ByVal connectionString As String = Nothing)
        ' SetLibraryKind runs with the optional connection string before the LibraryKind property
        ' is assigned.
        SetLibraryKind(libraryKind, connectionString)
        Me.LibraryKind = libraryKind
    End Sub

    '----------------------------------------------------
    ' create

    Protected Overrides Sub CreateNetObject(ByVal libraryKind As ADOLibraryKind)
        ' The full command text is kept so that it can be restored after a MaxRecords-limited
        ' single statement has been executed.
        Dim commandText As String = ActiveCommand.CommandText
        Dim commandTexts As String() = ADOHelpers.SplitSqlStatements(commandText)

        ' A multi-statement batch with a server location is forced to forward-only read-only,
        ' which steers it away from CreateFromServerCursor and into the reader path below.
        If commandTexts.Length > 1 AndAlso CursorLocation = ADOCursorLocationEnum.adUseServer Then
            ' Server cursors do not support multiple SQL statements
            If CursorType <> ADOCursorTypeEnum.adOpenForwardOnly OrElse _
                LockType <> ADOLockTypeEnum.adLockReadOnly Then
                CursorType = ADOCursorTypeEnum.adOpenForwardOnly
                LockType = ADOLockTypeEnum.adLockReadOnly
            End If
        End If

        ' Example: adUseServer with adOpenKeyset and adLockOptimistic opens a server cursor, while
        ' adUseClient on a connection that is not Oracle uses the data reader and loads every row
        ' into a DataTable.
        If CursorLocation = ADOCursorLocationEnum.adUseServer AndAlso _
            (CursorType <> ADOCursorTypeEnum.adOpenForwardOnly OrElse _
             LockType <> ADOLockTypeEnum.adLockReadOnly) Then

            If commandTexts.Length > 1 Then
                ADOException.ProviderNotCapableOfPerformingRequestedOperation()
            End If

            CreateFromServerCursor()
        ElseIf CursorLocation = ADOCursorLocationEnum.adUseClient AndAlso ActiveCommand.ADOConnection.IsOracleConnection() Then
            CreateFromDataAdapter()
        Else
            ' create from firehose data reader
            ActiveCommand.CommandText = ApplyMaxRecords(commandTexts(SqlCommandIndex))

            ' KeyInfo is the default for the client location, so the loaded DataTable gets the key
            ' column information needed for write-back. The server location uses the configured
            ' CommandBehavior instead.
            Dim cmdBehavior As CommandBehavior = CommandBehavior.KeyInfo
            ' CommandBehavior applies only to the server location. With the client location
            ' every row is read into a DataTable, with the key columns marked for write-back.
            If CursorLocation = ADOCursorLocationEnum.adUseServer Then
                cmdBehavior = Me.CommandBehavior
            End If

            ' The reader runs only the statement at SqlCommandIndex, limited by MaxRecords.
            Dim reader As DbDataReader = ActiveCommand.CreateDataReader(cmdBehavior)

            ' Restoring the original text before CreateFromDataReader means the adapter built
            ' there from ActiveCommand sees the full, unlimited command text.
            ActiveCommand.CommandText = commandText
            CreateFromDataReader(libraryKind, reader, 0)

        End If
        ' The opening move events are raised once for all three paths, and any exception thrown by
        ' a handler is swallowed so that it cannot fail the open.
        Try
            OnWillMove(ADOEventReasonEnum.adRsnMove, ADOEventStatusEnum.adStatusCantDeny, Me)
            OnMoveComplete(ADOEventReasonEnum.adRsnMove, Nothing, ADOEventStatusEnum.adStatusOK, Me)
        Catch ex As Exception
            ' see MoveFirst logic
        End Try
    End Sub

    Friend Sub CreateFromDataReader(ByVal libraryKind As ADOLibraryKind, ByVal reader As DbDataReader, Optional ByVal commandIndex As Integer = 0)
        m_DataReader = reader
        Me.BaseCatalogName = ActiveCommand.ADOConnection.DefaultDatabase

        If CursorLocation = ADOCursorLocationEnum.adUseServer Then
            ' For the server location the reader stays open and is read row by row. BOF and EOF
            ' both start as True only when the result has no rows.
            m_EOF = Not reader.HasRows
            m_BOF = m_EOF
            AtFirstRecord = True
            ReadRecordsCount = 0

        Else

            ' When constraints are not to be enforced during the load, the new table is placed
            ' alone in the shared DataSet with EnforceConstraints off. Load then does not reject
            ' rows that break keys or null rules.
            m_DataTable = New DataTable
            If Not EnforceConstraintsOnLoad Then
                CommonDataSet.EnforceConstraints = False
                CommonDataSet.Tables.Clear()
                CommonDataSet.Tables.Add(m_DataTable)
            End If
            ' Schema is applied before Load so that column types and keys come from the provider's
            ' schema rather than being inferred only from the reader.
            If Not IgnoreDataSchema Then
                GetSchemaTable(m_DataTable, Nothing)
            End If
            ' OverwriteChanges loads each row as Unchanged, so nothing is pending for UpdateBatch
            ' right after the open.
            m_DataTable.Load(reader, LoadOption.OverwriteChanges)
            ApplySortAndFilter(Me.Sort, Me.Filter, False)
            ' Constraints are removed after the load and nullable columns are relaxed, so later
            ' edits are checked by CheckColumnConstraint instead of by the DataTable itself.
            RemoveDataTableConstraints()
            If Not EnforceConstraintsOnLoad Then
                ' Detaches the main table again so that it does not stay inside the shared
                ' DataSet.
                CommonDataSet.Tables.Remove(m_DataTable)
            End If
            m_DataAdapter = ADOHelpers.CreateDataAdapter(ActiveCommand)
            ' With reason 0, SetRowIndex raises the move events but does not run the
            ' EndOfRecordset check.
            SetRowIndex(0)

            ' For stored procedures, each further result set is loaded into its own table in
            ' CommonDataSet. DataTable.Load advances to the next result and closes the reader
            ' after the last one, which ends the loop.
            If m_ActiveCommand IsNot Nothing AndAlso m_ActiveCommand.CommandType = ADOCommandTypeEnum.adCmdStoredProc Then
                While Not reader.IsClosed
                    Dim resultTable As New DataTable()
                    CommonDataSet.Tables.Add(resultTable)
                    If Not IgnoreDataSchema Then
                        GetSchemaTable(resultTable, reader)
                    End If
                    resultTable.Load(reader, LoadOption.OverwriteChanges)
                End While
                ' Parameter values are copied only after the reader has closed, because output
                ' parameters are not available while it is still open.
                m_ActiveCommand.CopyParameterValues()

            End If
        End If

        MyBase.CreateNetObject(libraryKind)
    End Sub

    Friend Sub CreateFromServerCursor()
        ' ADO cursor and lock enum values are passed through unchanged, except that static,
        ' forward-only and optimistic or batch-optimistic locks are replaced with fixed codes.
        Dim lockTypeValue As Integer
        Dim cursorTypeValue As Integer = CInt(Me.CursorType)
        If cursorTypeValue = CInt(ADOCursorTypeEnum.adOpenStatic) Then cursorTypeValue = &H8
        If cursorTypeValue = CInt(ADOCursorTypeEnum.adOpenForwardOnly) Then cursorTypeValue = &H2
        lockTypeValue = CInt(Me.LockType)
        If Me.LockType = ADOLockTypeEnum.adLockOptimistic OrElse Me.LockType = ADOLockTypeEnum.adLockBatchOptimistic Then lockTypeValue = &H4

        ' Example: adOpenKeyset with adLockOptimistic gives a lock code of &H4 from the line
        ' above, plus &H4000 here, making &H4004.
        If Me.CursorType = ADOCursorTypeEnum.adOpenKeyset AndAlso Me.LockType <> ADOLockTypeEnum.adLockReadOnly Then
            lockTypeValue = lockTypeValue + &H4000
        End If

        Dim sql As String
        ' SET ROWCOUNT caps the rows for the cursor open. The Finally block resets it to 0 even if
        ' the open throws, so the connection is not left capped.
        If MaxRecords > 0 Then
            sql = String.Format("SET ROWCOUNT {0}", MaxRecords)
            Me.ExecuteTextCommand(sql, False)
        End If
        Try
            sp_cursoropen(ActiveCommand.CommandText, m_CursorHandle, cursorTypeValue, lockTypeValue, m_RecordCount)
            m_DataView = Nothing
        Catch ex As Exception When ex.Message.EndsWith("is a table object.")
            sp_cursoropen("SELECT * FROM " & ActiveCommand.CommandText, m_CursorHandle, cursorTypeValue, lockTypeValue, m_RecordCount)
        Finally
            If MaxRecords > 0 Then
                Me.ExecuteTextCommand("SET ROWCOUNT 0", False)
            End If
        End Try

        ' Positions the cursor on its first row, which also makes Fields available for the key
        ' check below.
        SqlServerCursorMove(ADOEventReasonEnum.adRsnMoveFirst, 0, 0, False)

        ' Without any key field, or without a non-nullable key among them, the cursor is closed
        ' and all cursor state is cleared before throwing, so no half-open recordset remains.
        If Me.Fields.KeyFields.Count() = 0 OrElse Not Me.Fields.ContainsNonNullableKey Then
            sp_cursorclose(m_CursorHandle)
            m_CursorHandle = 0
            m_DataTable = Nothing : SchemaTable = Nothing : m_Fields = Nothing
            Throw New NotSupportedException("Server-side cursors must include at least one non-nullable key column.")
        End If

        MyBase.CreateNetObject(Me.LibraryKind)
    End Sub

    Friend Sub CreateFromDataAdapter()
        ' Used only for client-side Oracle connections; the rows are filled through an adapter
        ' instead of being read with a reader.
        Me.BaseCatalogName = ActiveCommand.ADOConnection.DefaultDatabase

        m_DataTable = New DataTable
        If Not EnforceConstraintsOnLoad Then
            CommonDataSet.EnforceConstraints = False
            CommonDataSet.Tables.Clear()
            CommonDataSet.Tables.Add(m_DataTable)
        End If
        Dim fillAdapter As DbDataAdapter
        Dim commandText As String = ActiveCommand.CommandText
        ' The limited text is copied to both the ADOCommand and its underlying command so that the
        ' adapter fills using the capped statement.
        ActiveCommand.CommandText = ApplyMaxRecords(commandText)
        ActiveCommand.Command.CommandText = ActiveCommand.CommandText 'avoid: cannot fill DataTable if command returns multiple result sets
        fillAdapter = ADOHelpers.CreateDataAdapter(ActiveCommand)
        fillAdapter.Fill(m_DataTable)
        ' The fill adapter is disposed here; the adapter kept for later updates is rebuilt below
        ' from the restored original text.
        fillAdapter.Dispose()
        ApplySortAndFilter(Me.Sort, Me.Filter, False)
        RemoveDataTableConstraints()
        If Not EnforceConstraintsOnLoad Then
            CommonDataSet.Tables.Remove(m_DataTable)
        End If

        ActiveCommand.CommandText = commandText
        m_DataAdapter = ADOHelpers.CreateDataAdapter(ActiveCommand)
        SetRowIndex(0)

        If m_ActiveCommand IsNot Nothing AndAlso m_ActiveCommand.CommandType = ADOCommandTypeEnum.adCmdStoredProc Then
            ' Stored procedure output parameters are copied once the fill has finished.
            m_ActiveCommand.CopyParameterValues()
        End If


        MyBase.CreateNetObject(LibraryKind)
    End Sub

    Private Sub RemoveDataTableConstraints()
        ' Later loads only clear constraints and keep the first snapshot. Example: a column with
        ' AllowDBNull False is recorded as False here and relaxed to True, and
        ' CheckColumnConstraint later rejects Null for that field.
        If ColumnAllowDBNull IsNot Nothing Then
            Me.DataTable.Constraints.Clear()
            Return
        End If

        Dim columnCount As Integer = Me.DataTable.Columns.Count
        ReDim ColumnAllowDBNull(columnCount - 1)
        For columnIndex As Integer = 0 To columnCount - 1
            Dim column As DataColumn = Me.DataTable.Columns(columnIndex)
            ColumnAllowDBNull(columnIndex) = column.AllowDBNull
            If Not ColumnAllowDBNull(columnIndex) Then
                column.AllowDBNull = True
            End If
        Next columnIndex
        Me.DataTable.Constraints.Clear()
    End Sub

    ''' <summary>
    ''' Attaches a caller-supplied DataTable as a standalone, disconnected recordset, optionally
    ''' with a command used to write changes back.
    ''' </summary>
    Public Sub SetDataTable(ByVal table As DataTable, Optional ByVal command As Data.Common.DbCommand = Nothing, Optional ByVal lockType As Short = -1)
        If table Is Nothing Then
            Throw New ArgumentException("DataTable must be non-Nothing")
        End If

        Me.DataTable = table
        ' The move to row 0 happens right after the table is assigned, so BOF/EOF reflect the new
        ' table's row count.
        SetRowIndex(0, ADOEventReasonEnum.adRsnMove)
        Me.Standalone = True
        Me.IsCustomDisconnectedRecordset = True
        ' The lock type is changed only when the argument differs from adLockUnspecified.
        If lockType <> ADOLockTypeEnum.adLockUnspecified Then
            Me.m_LockType = CType(lockType, ADOLockTypeEnum)
        End If

        If command IsNot Nothing Then
            ' Wraps the caller's DbCommand in a new ADOCommand, copying its text and type and,
            ' when an ADOConnection is active, its connection and timeout.
            Dim newCommand As New ADOCommand(Me.LibraryKind)
            newCommand.CommandText = command.CommandText
            newCommand.CommandType = newCommand.ToADOCommandType(command.CommandType, command.CommandText)

            Dim connection As ADOConnection = TryCast(Me.ActiveConnection, ADOConnection)
            If connection IsNot Nothing Then
                newCommand.ActiveConnection = Me.ActiveConnection
                newCommand.CommandTimeout = connection.CommandTimeout
            End If

            ' The wrapper uses the caller's own command object directly, and
            ' ActiveCommandIsTemporary marks the wrapper as not supplied by the user.
            newCommand.m_Command = command
            Me.ActiveCommandIsTemporary = True
            Me.ActiveCommand = newCommand

            ' The adapter built from this command is the one used to write changes back for the
            ' attached table.
            m_DataAdapter = ADOHelpers.CreateDataAdapter(ActiveCommand)
        End If


    End Sub

    '----------------------------------------------------

    Public ReadOnly Property RowIndex() As Integer
        Get
            ' While an edit is in progress, the edited row can shift within a sorted or filtered
            ' view. It is then found again by row identity, and the old index is kept when the row
            ' is no longer in the view.
            If Me.EditInProgress Then
                If Me.m_RowIndex >= 0 AndAlso Me.m_RowIndex < Me.DataView.Count AndAlso Me.CurrentDataViewRow IsNot Me.DataView(Me.m_RowIndex) Then
                    Dim index As Integer = FindDataRow(Me.DataView, Me.CurrentDataViewRow.Row)
                    If index >= 0 Then
                        m_RowIndex = index
                    End If
                End If
            End If

            Return Me.m_RowIndex
        End Get
    End Property

    '----------------------------------------------------

    Private Sub SetRowIndex(ByVal value As Integer, Optional ByVal reason As ADOEventReasonEnum = 0)
        'called from: Let RowCursor (for sp_cursormove) after fetch, from Move*, Update*

        Dim status As ADOEventStatusEnum
        ' AddNew is reported to move listeners as a plain move.
        Dim moveReason As ADOEventReasonEnum = reason
        If moveReason = ADOEventReasonEnum.adRsnAddNew Then moveReason = ADOEventReasonEnum.adRsnMove
        status = ADOEventStatusEnum.adStatusOK
        OnWillMove(moveReason, status, Me)

        ' Runs before the index changes, so an implicit UpdateBatch applies to the record being
        ' left, judged by its BOF/EOF state.
        CheckImplicitUpdateBatch()

        Me.m_RowIndex = value
        ' A row being added may not yet be counted, so BOF and EOF are both forced to False for
        ' it.
        If reason = ADOEventReasonEnum.adRsnAddNew Then
            m_BOF = False
            m_EOF = False
        Else
            ' Example: with RecordCount 3, a value of 3 gives EOF True and BOF False, and a value
            ' of -1 gives BOF True. With RecordCount 0, both are True for any value.
            m_BOF = (value < 0 OrElse Me.RecordCount = 0)
            m_EOF = (value >= Me.RecordCount OrElse Me.RecordCount = 0)
        End If
        ' Dropping the cached rows and buffer positions makes the next field access read from the
        ' new position.
        m_CurrentDataViewRow = Nothing
        m_CurrentResyncTableRow = Nothing
        BufferPositions = Nothing
        EditInProgress = False

        UpdateBindingContextPosition(value)

        ' The EndOfRecordset check runs only for move reasons; AddNew and the reason 0 used after
        ' loads skip it.
        Select Case reason
            Case ADOEventReasonEnum.adRsnMove, ADOEventReasonEnum.adRsnMoveFirst, ADOEventReasonEnum.adRsnMoveNext, ADOEventReasonEnum.adRsnMovePrevious, ADOEventReasonEnum.adRsnMoveLast
                CheckEndOfRecordset(m_BOF OrElse m_EOF, status, moveReason, False)
        End Select

        OnMoveComplete(moveReason, Nothing, status, Me)
    End Sub

    ''' <summary>
    ''' Sends the current row to the database before a move, but only for client-side static
    ''' optimistic recordsets that have a connection and are positioned on a record.
    ''' </summary>
    Private Sub CheckImplicitUpdateBatch()
        ' implicit UpdateBatch
        If Me.AllowImplicitUpdateBatch _
            AndAlso Me.CursorLocation = ADOCursorLocationEnum.adUseClient _
            AndAlso Me.CursorType = ADOCursorTypeEnum.adOpenStatic _
            AndAlso Me.LockType = ADOLockTypeEnum.adLockOptimistic _
            AndAlso Me.ActiveADOConnection IsNot Nothing _
            AndAlso Not Me.BOF AndAlso Not Me.EOF Then
            Me.UpdateBatch(ADOAffectEnum.adAffectCurrent)
        End If
    End Sub

    '----------------------------------------------------

    Friend ReadOnly Property CurrentDataViewRow() As DataRowView
        Get
            ' The record is checked for existence before indexing, so an out-of-range index is
            ' reported by CheckRecordExists rather than by the DataView indexer.
            If m_CurrentDataViewRow Is Nothing Then
                CheckRecordExists(False)

                m_CurrentDataViewRow = Me.DataView(Me.m_RowIndex)
            End If
            Return m_CurrentDataViewRow
        End Get
    End Property

    Friend ReadOnly Property CurrentResyncTableRow() As DataRow ' find corresponding row in Resync DataTable
        Get
            ' Finds the matching row by a linear scan, comparing every PrimaryKey column by name
            ' with Object.Equals. While no match is found, the cache stays Nothing and the next
            ' call scans again.
            If m_CurrentResyncTableRow Is Nothing AndAlso Me.ResyncTable IsNot Nothing Then
                Dim currentRow As DataRow = Me.CurrentDataViewRow.Row
                For Each row As DataRow In Me.ResyncTable.Rows
                    Dim columnName As String
                    Dim ok As Boolean = True
                    For Each column As DataColumn In Me.ResyncTable.PrimaryKey
                        columnName = column.ColumnName
                        If Not Object.Equals(row(columnName), currentRow(columnName)) Then ok = False : Exit For
                    Next column

                    If ok Then
                        m_CurrentResyncTableRow = row
                        Exit For
                    End If
                Next row
            End If

            Return m_CurrentResyncTableRow
        End Get
    End Property

#Region "_Fields16"
    Friend Function GetCurrentRowField(ByVal fieldIndex As Integer) As Object
        ' A forward-only read-only recordset reads the value by ordinal from the live reader;
        ' every other recordset reads from the current DataRowView after checking that the row is
        ' not deleted.
        If IsForwardOnlyReadOnly() Then
            CheckRecordExists(False)
            CheckPendingRead()
            Return DataReader.GetValue(fieldIndex)
        Else
            CheckRecordIsNotDeleted()
            Return CurrentDataViewRow(fieldIndex)
        End If
    End Function
    Friend Sub SetCurrentRowField(ByVal fieldIndex As Integer, ByVal value As Object)
        ' The value is unwrapped before any checks, so the checks and the assignment both see the
        ' underlying value.
        value = ADOHelpers.GetRealValue(value)

        CheckRecordIsUpdatable()

        ' A read-only column is rejected before any event is raised.
        If CurrentDataViewRow.Row.Table.Columns(fieldIndex).ReadOnly Then
            ADOException.MultipleStepOperation(-2147217887)
        End If

        Dim eventReason As ADOEventReasonEnum = ADOEventReasonEnum.adRsnUpdate
        Dim status As ADOEventStatusEnum
        ' WillChangeRecord is raised before WillChangeField. RecordChangeComplete is raised later
        ' only if FireWillChangeRecord returned True.
        Dim changeRecord As Boolean = FireWillChangeRecord(eventReason, 1, ADOEventStatusEnum.adStatusOK, Me)
        status = ADOEventStatusEnum.adStatusOK
        Dim changedFields() As Object = New Object() {Me.Fields(fieldIndex)}
        OnWillChangeField(1, changedFields, status, Me)

        Dim currentRow As DataRow = Me.CurrentDataViewRow.Row
        Dim deleteRow As Boolean = False
        Dim savedError As Exception = Nothing
        ' An exception from CheckColumnConstraint leaves deleteRow False and is rethrown after the
        ' completion events. One raised by the assignment after the check returned True is only
        ' reported through FieldChangeComplete.
        Try
            deleteRow = CheckColumnConstraint(currentRow, fieldIndex, value)
            ' EditInProgress is set before the assignment so that RowIndex can find the row again
            ' if the change re-sorts the view.
            Me.EditInProgress = True
            currentRow.Item(fieldIndex) = value
            OnFieldChangeComplete(1, changedFields, Nothing, status, Me)
        Catch ex As Exception
            If Not deleteRow Then savedError = ex
            OnFieldChangeComplete(1, changedFields, New ADOError(ex), ADOEventStatusEnum.adStatusErrorsOccurred, Me)
        End Try

        If changeRecord Then OnRecordChangeComplete(eventReason, 1, Nothing, status, Me)

        If savedError IsNot Nothing Then Throw savedError
    End Sub

    Friend Function GetCurrentRowFields(ByVal fieldNames As Object) As Object()
        ' Names are resolved to indexes first, then each value is read through GetCurrentRowField
        ' in the same order.
        Dim fieldIndexes() As Integer = Me.Fields.GetFieldIndexes(fieldNames, False)
        Dim values(fieldIndexes.Length - 1) As Object
        For i As Integer = 0 To fieldIndexes.Length - 1
            values(i) = GetCurrentRowField(fieldIndexes(i))
        Next i
        Return values
    End Function

    'SetCurrentRowFields(Array("Price", "Title"), "30,30 All Rights!")
    Friend Sub SetCurrentRowFields(ByVal fieldNames As Object, ByVal values As Object)
        ' The values argument must unwrap to an Object array, otherwise WrongArgument is raised
        ' before any event fires.
        Dim fieldIndexes() As Integer = Me.Fields.GetFieldIndexes(fieldNames, False)
        Dim fieldCount As Integer = fieldIndexes.Length
        Dim realValues() As Object = TryCast(ADOHelpers.GetRealValue(values), Object())
        If realValues Is Nothing Then ADOException.WrongArgument()

        Dim eventReason As ADOEventReasonEnum = ADOEventReasonEnum.adRsnUpdate
        Dim changeRecord As Boolean = FireWillChangeRecord(eventReason, 1, ADOEventStatusEnum.adStatusOK, Me)
        Dim status As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK

        Dim fieldIndex As Integer
        Dim changedFields(fieldIndexes.Length - 1) As Object
        For fieldIndex = 0 To fieldCount - 1
            changedFields(fieldIndex) = Me.Fields(fieldIndexes(fieldIndex))
        Next fieldIndex
        OnWillChangeField(fieldCount, changedFields, status, Me)

        Me.EditInProgress = True

        'fetch values
        Dim oldValues(fieldCount - 1) As Object
        Dim currentRow As DataRow = Me.CurrentDataViewRow.Row
        Dim columnIndex As Integer
        Dim deleteRow As Boolean
        Dim savedError As Exception = Nothing
        ' Each field's old value is saved before it is written. Example: with three fields and a
        ' failure on the third, the first two are reset to their saved values and the status
        ' becomes adStatusErrorsOccurred.
        For fieldIndex = 0 To fieldCount - 1
            columnIndex = fieldIndexes(fieldIndex)
            oldValues(fieldIndex) = currentRow(columnIndex)
            deleteRow = False
            Try
                deleteRow = CheckColumnConstraint(currentRow, columnIndex, realValues(fieldIndex))

                currentRow(columnIndex) = realValues(fieldIndex)
            Catch ex As Exception
                If Not deleteRow Then savedError = ex
                'restore values
                For i As Integer = 0 To fieldIndex - 1
                    currentRow(fieldIndexes(i)) = oldValues(i)
                Next i
                status = ADOEventStatusEnum.adStatusErrorsOccurred
                Exit For
            End Try
        Next fieldIndex

        'only one OnFieldChangeComplete is raised 
        OnFieldChangeComplete(fieldCount, changedFields, Nothing, status, Me)

        If changeRecord Then
            OnRecordChangeComplete(eventReason, 1, Nothing, status, Me)
        End If

        If savedError IsNot Nothing Then Throw savedError
    End Sub

#End Region

#Region "_NewEnum16"

    ''' <summary>
    ''' Read by CheckImplicitUpdateBatch on every move; its initial value comes from ADOConfig.
    ''' </summary>
    Public Property AllowImplicitUpdateBatch() As Boolean
        Get
            Return m_AllowImplicitUpdateBatch
        End Get
        Set(ByVal value As Boolean)
            m_AllowImplicitUpdateBatch = value
        End Set
    End Property

#End Region

#Region "_Recordset16"

    Private Function CheckColumnConstraint(ByVal row As DataRow, ByVal columnIndex As Integer, ByVal value As Object) As Boolean
        ' The check applies only after RemoveDataTableConstraints has taken its snapshot. Null
        ' written to a column that was originally non-nullable raises NonNullableColumn; otherwise
        ' the result is True.
        If ColumnAllowDBNull IsNot Nothing Then
            If Not ColumnAllowDBNull(columnIndex) AndAlso VB6VariantMethods.IsNull6(value) Then ADOException.NonNullableColumn()
        End If
        Return True
    End Function

    Friend Function IsAddedRow() As Boolean
        ' Forward-only read-only recordsets never report an added row. Server cursors check the
        ' row from CurrentCursorRow, and client recordsets check the current view row's RowState.
        If IsForwardOnlyReadOnly() Then Return False

        If IsServerCursor() Then
            Return CurrentCursorRow IsNot Nothing AndAlso CurrentCursorRow.RowState = DataRowState.Added
        Else
            Return Me.CurrentDataViewRow.Row.RowState = DataRowState.Added
        End If
    End Function

    Private Function GetBufferPosition(ByVal fieldIndex As Integer) As Integer
        ' The array is allocated on first use with one zeroed entry per field, and is discarded
        ' again on each SetRowIndex.
        If BufferPositions Is Nothing Then ReDim BufferPositions(Me.Fields.Count - 1)
        Return BufferPositions(fieldIndex)
    End Function
#End Region


End Class
