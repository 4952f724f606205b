Imports System.ComponentModel
Imports System.Threading
Imports DorteTia.VB6Library
Imports System.IO
Imports System.Xml
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports DorteTia.VBMigrationEngine

Partial Public Class ADORecordset
  Inherits ADOElementBase
  Implements IVB6DataSourceSimple

#Region "RefreshProperties"

  '''========================================================================
  ''' <summary>
  ''' Make sure the Properties collection is initialized with all driver relavant properties
  ''' </summary>
  Protected Friend Overrides Sub RefreshProperties(properties As ADOProperties)
    Const commonAccessProperties As ADOPropertyAttributesEnum _
      = ADOPropertyAttributesEnum.adPropRequired Or ADOPropertyAttributesEnum.adPropRead

    ' ADO.NET versions of dynamic properties
    Dim updateCriteria As ADOADCPROP_UPDATECRITERIA_ENUM = ADOADCPROP_UPDATECRITERIA_ENUM.adCriteriaUpdCols
    Dim uniqueTable As String = ""
    Dim uniqueSchema As String = ""
    Dim uniqueCatalog As String = ""
    Dim resyncCommand As String = ""
    Const access As ADOPropertyAttributesEnum = commonAccessProperties Or ADOPropertyAttributesEnum.adPropWrite
    Dim updateResync As ADOADCPROP_UPDATERESYNC_ENUM = ADOADCPROP_UPDATERESYNC_ENUM.adResyncAutoIncrement

    ' Dynamic properties
    properties.Add("Update Criteria", ADODataTypeEnum.adInteger, access, updateCriteria)
    properties.Add("Unique Table", ADODataTypeEnum.adBSTR, access, uniqueTable)
    properties.Add("Unique Schema", ADODataTypeEnum.adBSTR, access, uniqueSchema)
    properties.Add("Unique Catalog", ADODataTypeEnum.adBSTR, access, uniqueCatalog)
    properties.Add("Resync Command", ADODataTypeEnum.adBSTR, access, resyncCommand)
    properties.Add("Update Resync", ADODataTypeEnum.adInteger, access, updateResync)
    properties.Add("Preserve On Commit", ADODataTypeEnum.adBoolean, access, True)
    properties.Add("Preserve On Abort", ADODataTypeEnum.adBoolean, access, True)
  End Sub

#End Region

#Region "Open"

  '''========================================================================
  ''' <summary>
  ''' Open the recordset and create a valid DataTable
  ''' </summary>
  ''' <param name="source">
  ''' DataReader command text, command, stream or ADO file name
  ''' </param>
  ''' <param name="activeConnection">
  ''' Value that specifies a valid DataTableConnection
  ''' </param>
  ''' <param name="cursorType">
  ''' Value that specifies the type of data to be returned
  ''' </param>
  ''' <param name="lockType">
  ''' Value that determines the type of locking
  ''' </param>
  ''' <param name="options">
  ''' Kind of source argument
  ''' </param>
  Public Sub Open(Optional ByVal source As Object = Nothing, Optional ByVal activeConnection As Object = Nothing,
                  Optional ByVal cursorType As ADOCursorTypeEnum = ADOCursorTypeEnum.adOpenUnspecified,
                  Optional ByVal lockType As ADOLockTypeEnum = ADOLockTypeEnum.adLockUnspecified,
                  Optional ByVal options As Integer = -1)

    ' Deal with older versions
    OpenArguments = {source, activeConnection, cursorType, lockType}

    ' Unwrap VB6 references
    source = ADOHelpers.GetRealValue(source)
    activeConnection = ADOHelpers.GetRealValue(activeConnection)

    ADOTrace.TraceMethod(Me, source, activeConnection, cursorType, lockType, options)

    ' Handle the ADOStream case only case
    Dim sourceStream As ADOStream = TryCast(source, ADOStream)
    If sourceStream IsNot Nothing Then
      ' Check args
      If sourceStream.State = ADOObjectStateEnum.adStateClosed OrElse activeConnection IsNot Nothing Then ADOException.WrongArgument()

      ' Create the temp object
      Dim helper As New RecordsetSaveHelper
      helper.DeserializeFromBinary(sourceStream.Stream)

      ' And require helper to populate the recordset
      helper.ToRecordset(Me)

      ' Just set the informational properties
      m_CursorLocation = ADOCursorLocationEnum.adUseClient
      m_CursorType = ADOCursorTypeEnum.adOpenStatic
      m_LockType = ADOLockTypeEnum.adLockBatchOptimistic

      ' Done
      Exit Sub
    End If

    ' In a persistent session, we must save the source argument
    Dim savedActiveConnection = activeConnection
    If source Is Nothing Then source = Me.Source
    If activeConnection Is Nothing Then activeConnection = Me.ActiveConnection
    If cursorType = ADOCursorTypeEnum.adOpenUnspecified Then cursorType = Me.CursorType
    If m_Fields IsNot Nothing AndAlso Me.Fields.Count > 0 AndAlso source Is Nothing AndAlso activeConnection Is Nothing Then
      ' Detect a standalone recordset (Fields are present but no connection or source)
      Open_Standalone()
      Exit Sub
    End If

    ' Forget current fields if any and remember the source argument
    m_Fields = Nothing

    Dim command As ADOCommand = TryCast(source, ADOCommand)
    Dim sqlText As String = TryCast(source, String)
    Dim connection As ADOConnection = TryCast(activeConnection, ADOConnection)
    Dim connectionString As String = TryCast(activeConnection, String)

    ' Handle options
    Const commandTypeMask As Integer = ADOCommandTypeEnum.adCmdText Or ADOCommandTypeEnum.adCmdTable _
                    Or ADOCommandTypeEnum.adCmdStoredProc Or ADOCommandTypeEnum.adCmdUnknown _
                    Or ADOCommandTypeEnum.adCmdFile Or ADOCommandTypeEnum.adCmdTableDirect
    Dim optionsType As ADOCommandTypeEnum = ADOCommandTypeEnum.adCmdUnknown
    ' Note: Don't check for valid(!) options here, this is done in Command.Execute
    If options <> ADOExecuteOptionEnum.adOptionUnspecified AndAlso (options And commandTypeMask) <> 0 Then
      optionsType = CType(options And commandTypeMask, ADOCommandTypeEnum)
    End If

    ' When options is unknown but a valid file name is specified, consider it is a file name
    Try
      If optionsType = ADOCommandTypeEnum.adCmdUnknown AndAlso Not String.IsNullOrEmpty(sqlText) AndAlso
           activeConnection Is Nothing AndAlso File.Exists(ADOHelpers.GetAbsolutePath(sqlText)) Then
        optionsType = ADOCommandTypeEnum.adCmdFile
      End If
    Catch ex As Exception
      ' Just do nothing, a wrong file name is catched later
    End Try

    ' Handle File case
    If optionsType = ADOCommandTypeEnum.adCmdFile Then

      ' Check correctness
      Dim fileName As String = ADOHelpers.GetAbsolutePath(sqlText)

      ' And require helper to populate the recordset
      Dim helper As New RecordsetSaveHelper
      helper.DeserializeFromFile(fileName)

      ' And require helper to populate the recordset
      helper.ToRecordset(Me)

      ' Just set the informational properties
      SavedDestination = fileName
      m_CursorLocation = ADOCursorLocationEnum.adUseClient
      m_CursorType = ADOCursorTypeEnum.adOpenStatic
      m_LockType = ADOLockTypeEnum.adLockBatchOptimistic

      ' Done
      Exit Sub
    End If

    ' We do not remember the temporary Sql source
    If Me.Source Is Nothing Then Me.Source = source

    ' Check for forward-only/read-only case
    SourceSql = sqlText
    If command IsNot Nothing Then SourceSql = command.CommandText

    ' As a side effect, we can now adjust SourceSql with Options
    ' therefore, check for cursoring requirements now
    Dim adStatus = ADOEventStatusEnum.adStatusOK
    If connection IsNot Nothing Then
      connection.OnWillExecute(SourceSql, cursorType, lockType, options, adStatus, Nothing, Me, connection)
      ' Eventually Reflect SourceSql back to varSource var
      If command IsNot Nothing Then
        command.CommandText = SourceSql
      Else
        sqlText = SourceSql
      End If
    End If

    If lockType = ADOLockTypeEnum.adLockUnspecified Then lockType = Me.LockType
    If options = ADOExecuteOptionEnum.adOptionUnspecified Then options = 0
    If options <> ADOExecuteOptionEnum.adOptionUnspecified AndAlso (options And commandTypeMask) <> 0 Then
      optionsType = CType(options And commandTypeMask, ADOCommandTypeEnum)
    End If

    If command IsNot Nothing Then
      command.CommandText = SourceSql
    Else
      sqlText = SourceSql
    End If
    ' Resolve all defaults now

    Dim effectiveLocation As ADOCursorLocationEnum = Me.CursorLocation
    If Not CursorLocationHasBeenAssigned AndAlso connection IsNot Nothing Then
      effectiveLocation = connection.CursorLocation
    End If

    ' Check for forward-only/read-only case
    If effectiveLocation = ADOCursorLocationEnum.adUseServer _
  AndAlso cursorType = ADOCursorTypeEnum.adOpenStatic _
  AndAlso lockType <> ADOLockTypeEnum.adLockReadOnly _
    Then
      ' Coerce other static cursors to keyset
      cursorType = ADOCursorTypeEnum.adOpenKeyset

    ElseIf connection IsNot Nothing _
  AndAlso Not connection.IsSqlServerConnection() _
  AndAlso effectiveLocation = ADOCursorLocationEnum.adUseServer _
  AndAlso cursorType = ADOCursorTypeEnum.adOpenForwardOnly _
  AndAlso lockType <> ADOLockTypeEnum.adLockReadOnly _
    Then
      ' In other backends than SQL Server, server cursors cannot be forward only
      cursorType = ADOCursorTypeEnum.adOpenKeyset
    End If

    If command IsNot Nothing Then
      If savedActiveConnection IsNot Nothing AndAlso savedActiveConnection IsNot command.ActiveConnection Then
        ADOException.CannotChangeActiveConnection()
      Else
        connection = CType(command.ActiveConnection, ADOConnection)
        ' Communicate connection back to varActiveConnection
        activeConnection = connection
      End If
      'If command has been specified, below cursor settings must be reset
      effectiveLocation = ADOCursorLocationEnum.adUseClient
      cursorType = ADOCursorTypeEnum.adOpenStatic
      If lockType = ADOLockTypeEnum.adLockPessimistic Then lockType = ADOLockTypeEnum.adLockBatchOptimistic
    End If

    ' Check all parameters
    If source Is Nothing Then
      ADOException.Raise(-2147217908, Nothing, Nothing)
    ElseIf command Is Nothing AndAlso sqlText Is Nothing Then
      ADOException.WrongArgument()
    End If
    If activeConnection Is Nothing Then
      ADOException.InvalidConnection()
    ElseIf connection Is Nothing AndAlso connectionString Is Nothing Then
      ADOException.WrongArgument()
    ElseIf connection IsNot Nothing AndAlso Not connection.IsOpen() Then
      ADOException.InvalidConnection()
    End If
    If effectiveLocation = ADOCursorLocationEnum.adUseServer Then
      If Not String.IsNullOrEmpty(Sort) OrElse IsFilterActive() Then
        ADOException.UnsupportedFilterAndSort()
      End If
    End If

    ' Open the connection if needed
    If connection Is Nothing AndAlso connectionString IsNot Nothing Then
      connection = New ADOConnection(LibraryKind, connectionString)
      connection.Open(Nothing, Nothing, Nothing, -1)
    End If

    ' Check cursor type support
    ADOHelpers.CheckCursorType(connection, cursorType, effectiveLocation, lockType)

    ' Communicate Types back to public exposure
    Me.LockType = lockType
    SaveCursorType = Me.CursorType
    Me.CursorType = cursorType

    ' Now, ensure that we have a command in place. This is especially required by async execution
    If command Is Nothing Then
      command = New ADOCommand(connection.LibraryKind) With {
          .ActiveConnection = connection, .CommandText = sqlText, .CommandType = optionsType,
          .CommandTimeout = connection.CommandTimeout
      }
      ActiveCommandIsTemporary = True
    ElseIf (options And commandTypeMask) <> 0 Then
      ' Basic command type takes precedence
      command.CommandType = optionsType
    End If

    ' Remember activeCommand
    ActiveCommand = command

    ' Prepare args
    Dim args As Object() = {connection, adStatus, options, effectiveLocation}

    ' At this point, all is ready for pending for a connection
    If Not ADOHelpers.IsAsyncCommand(options) Then
      OpenCore(args)
    Else
      OpenThread = New Thread(AddressOf OpenCore)
      OpenThread.Start(args)
    End If

  End Sub

  Private Sub OpenCore(args As Object)

    ' Get the args
    Dim argsArray = CType(args, Object())
    Dim connection = CType(argsArray(0), ADOConnection)
    Dim adStatus = CType(CInt(argsArray(1)), ADOEventStatusEnum)
    Dim options As Integer = CInt(argsArray(2))
    Dim requestedLocation As ADOCursorLocationEnum = CType(CInt(argsArray(3)), ADOCursorLocationEnum)
    Dim savedCursorLocation As ADOCursorLocationEnum = Me.CursorLocation
    Me.CursorLocation = requestedLocation

    Try
      ' Get the reader
      CreateNetObject(LibraryKind)

      ' Check for success
      m_ActiveConnection = CType(ActiveCommand.ActiveConnection, ADOConnection)
      If m_ActiveConnection IsNot Nothing Then m_ActiveConnection.AddChildRecordset(Me)

      ' Reinit the thread
      OpenThread = Nothing

      ' End of process
      connection.OnExecuteComplete(m_RecordCount, Nothing, adStatus, ActiveCommand, Me, connection)

      ' Possibly perform initial fetch
      If (options And (ADOExecuteOptionEnum.adAsyncFetch Or ADOExecuteOptionEnum.adAsyncFetchNonBlocking)) <> 0 Then
        OnFetchComplete(Nothing, adStatus, Me)
      End If

      If IsForwardOnlyReadOnly() Then
        adStatus = ADOEventStatusEnum.adStatusOK
        OnWillChangeRecordset(ADOEventReasonEnum.adRsnMove, adStatus, Me)
        OnRecordsetChangeComplete(ADOEventReasonEnum.adRsnMove, Nothing, adStatus, Me)
      End If

      ' In standard cursor mode, eventually open a virtual firsst/last row
      adStatus = ADOEventStatusEnum.adStatusOK
      OnWillMove(ADOEventReasonEnum.adRsnMove, adStatus, Me)
      OnMoveComplete(ADOEventReasonEnum.adRsnMove, Nothing, adStatus, Me)

    Catch ex As ThreadAbortException
      OpenThread = Nothing
      m_CursorLocation = savedCursorLocation
      m_ActiveCommand = Nothing
      connection.OnExecuteComplete(-1, Nothing, adStatus, ActiveCommand, Me, connection)
    Catch ex As Exception
      ' restore previous state
      OpenThread = Nothing
      m_CursorLocation = savedCursorLocation
      m_ActiveCommand = Nothing
      ' Notify error
      Dim errorStatus As ADOEventStatusEnum = ADOEventStatusEnum.adStatusErrorsOccurred
      connection.OnExecuteComplete(-1, New ADOError(ex), errorStatus, ActiveCommand, Me, connection)
      Throw ex
    End Try
  End Sub

  ''' <summary>
  ''' Returns a DataTable from a binary or xml format
  ''' </summary>
  Private Function ReadDataTable(fileName As String) As DataTable
    If Not File.Exists(fileName) Then ADOException.FileCannotBeFound(fileName)
    Dim inputStream As New FileStream(fileName, FileMode.Open)
    Dim ext As String = Path.GetExtension(fileName)
    Dim xmlFormat As Boolean = ADOHelpers.IsAnyOf(ext, ".xml")
    Try
      Return ReadDataTable(inputStream, xmlFormat)
    Catch ex As Exception
      inputStream.Position = 0
      Return ReadDataTable(inputStream, Not xmlFormat)
    Finally
      If inputStream IsNot Nothing Then inputStream.Close()
    End Try
  End Function

  Private Function ReadDataTable(sourceStream As ADOStream) As DataTable
    Try
      Return ReadDataTable(sourceStream.Stream, False)
    Catch ex As Exception
      sourceStream.Position = 0
      Return ReadDataTable(sourceStream.Stream, True)
    End Try
  End Function

  Private Function ReadDataTable(stream As Stream, xmlFormat As Boolean) As DataTable
    Dim table As New DataTable
    If xmlFormat Then
      table.ReadXmlSchema(stream)
      table.ReadXml(stream)
    Else
      Dim formatter As New BinaryFormatter With {.Binder = New RecordsetSaveHelper.SavedTypesBinder}
      table = CType(formatter.Deserialize(stream), DataTable)
    End If
    Return table
  End Function

#End Region

#Region "Handle standalone recordset"

  ''' <summary>
  ''' Called to build a fresh DataTable from filled in Fields
  ''' </summary>
  Private Sub Open_Standalone()
    ' Set the standalone property
    Standalone = True

    ' Empty values of all current columns
    Dim table As New DataTable
    For Each field As ADOField In Me.Fields
      Dim column As DataColumn = table.Columns.Add(field.Name)
      Dim adoType = field.m_Type
      column.DataType = ADOHelpers.NetTypeFromAdoFieldType(adoType)
      ' Set maxlength property for string columns
      If column.DataType Is GetType(System.String) AndAlso field.DefinedSize > 0 Then
        column.MaxLength = field.DefinedSize
      End If
      ' Set bits in the field attributes
      field.Attributes = ADOHelpers.EvalStandaloneFieldAttributes(adoType, field.Attributes)
      column.AllowDBNull = (field.Attributes And (ADOFieldAttributeEnum.adFldIsNullable Or ADOFieldAttributeEnum.adFldMayBeNull)) <> 0
    Next

    ' Eventually remembers the new Table
    m_DataTable = table
    ' The new table has no rows, so the recordset opens at both BOF and EOF.
    m_BOF = True : m_EOF = True

    ' Remove any possible constraint
    RemoveDataTableConstraints()

    ' Set some internal properties
    m_CursorLocation = ADOCursorLocationEnum.adUseClient
    m_CursorType = ADOCursorTypeEnum.adOpenStatic
    m_LockType = ADOLockTypeEnum.adLockBatchOptimistic
    Standalone = True
  End Sub

#End Region

#Region "Close"

  '''========================================================================
  ''' <summary>
  ''' Closes an open RowSet and optionally.
  ''' </summary>
  Public Sub Close()
    ADOTrace.TraceMethod(Me)
    CheckIsOpen()

    ' No custom code is necessary there
    If IsServerCursor() Then
      sp_cursorclose(CursorHandle)
    End If

    ' Release a command created during Open
    If m_ActiveCommand IsNot Nothing Then
      ' If the command has been assigned by Recordset.Open, release it
      If ActiveCommandIsTemporary Then
        m_ActiveCommand.Dispose()
        m_ActiveCommand = Nothing
      Else
        ' Otherwise, we must ensure that command parameters are uptodate
        m_ActiveCommand.CopyParameterValues()
      End If
    End If

    ' delete bound controls
    For Each ctrl As IVB6BoundControl In BoundControls.ToArray()
      RemoveBoundControl(ctrl)
    Next

    Dispose(True)

    ' Remember to restore all original properties values
    CursorType = SaveCursorType

    ' Setting Filter with a numeric value deletes any filter
    If IsNumeric(Filter) Then m_Filter = 0

    ' Notify
    OnRecordsetChangeComplete(ADOEventReasonEnum.adRsnClose, Nothing, ADOEventStatusEnum.adStatusOK, Me)
  End Sub

#End Region

#Region "Navigation"

  '''========================================================================
  ''' <summary>
  ''' Moves to the first record
  ''' </summary>
  Public Sub MoveFirst()
    ADOTrace.TraceMethod(Me)
    CheckIsOpen()

    If IsForwardOnlyReadOnly() Then
      Dim adStatus = ADOEventStatusEnum.adStatusOK
      If Not AtFirstRecord Then
        OnWillMove(ADOEventReasonEnum.adRsnMoveFirst, adStatus, Me)
      End If
      ' Close the previous data reader and reopen it
      If Not AtFirstRecord Then
        DataReader.Close()
        CreateNetObject(LibraryKind)
      End If
      OnMoveComplete(ADOEventReasonEnum.adRsnMoveFirst, Nothing, adStatus, Me)
    ElseIf IsServerCursor() Then
      SqlServerCursorMove(ADOEventReasonEnum.adRsnMoveFirst, 0, 0, True)
    Else
      SetRowIndex(0, ADOEventReasonEnum.adRsnMoveFirst)
    End If
  End Sub

  '''========================================================================
  ''' <summary>
  ''' Moves to the last record
  ''' </summary>
  Public Sub MoveLast()
    ADOTrace.TraceMethod(Me)
    CheckIsOpen()

    If IsForwardOnlyReadOnly() Then
      ' Error, since we are in fwdonly mode
      ADOException.NoBackwardFetching()
    ElseIf IsServerCursor() Then
      SqlServerCursorMove(ADOEventReasonEnum.adRsnMoveLast, 0, 0, True)
    Else
      SetRowIndex(RecordCount - 1, ADOEventReasonEnum.adRsnMoveLast)
    End If
  End Sub

  '''========================================================================
  ''' <summary>
  ''' Moves to the next record
  ''' </summary>
  Public Sub MoveNext()
    ADOTrace.TraceMethod(Me)
    CheckIsOpen()

    If IsForwardOnlyReadOnly() Then
      Dim adStatus = ADOEventStatusEnum.adStatusOK
      OnWillMove(ADOEventReasonEnum.adRsnMoveNext, adStatus, Me)
      OnWillChangeRecordset(ADOEventReasonEnum.adRsnMove, adStatus, Me)
      CheckPendingRead()
      ' Just proceed with the reader
      AtFirstRecord = False
      m_EOF = Not DataReader.Read()
      ReadRecordsCount += 1
      If MaxRecords > 0 AndAlso ReadRecordsCount > MaxRecords Then
        m_EOF = True
      End If
      Dim changeStatus = ADOEventStatusEnum.adStatusOK
      If EOF Then changeStatus = ADOEventStatusEnum.adStatusErrorsOccurred
      OnRecordsetChangeComplete(ADOEventReasonEnum.adRsnMove, Nothing, changeStatus, Me)
      CheckEndOfRecordset(EOF, ADOEventStatusEnum.adStatusOK, ADOEventReasonEnum.adRsnMoveNext, False)
      OnMoveComplete(ADOEventReasonEnum.adRsnMoveNext, Nothing, adStatus, Me)
    ElseIf IsServerCursor() Then
      SqlServerCursorMove(ADOEventReasonEnum.adRsnMoveNext, 0, 0, True)
    Else
      Dim newIndex As Integer
      If BOF Then
        newIndex = 0
      ElseIf (DataView.RowStateFilter And DataViewRowState.Deleted) <> 0 Then
        newIndex = RowIndex + 1
      ElseIf EditMode = ADOEditModeEnum.adEditDelete Then
        newIndex = RowIndex
      Else
        Dim rowState As DataRowState = CurrentDataViewRow.Row.RowState
        If rowState = DataRowState.Deleted OrElse rowState = DataRowState.Detached Then
          ' When current row is deleted, the next one is at the same position
          newIndex = RowIndex
        Else
          newIndex = RowIndex + 1
        End If
      End If
      ' Process (will force EOF if necessary)
      SetRowIndex(newIndex, ADOEventReasonEnum.adRsnMoveNext)
    End If
  End Sub

  '''========================================================================
  ''' <summary>
  ''' Moves to the previous record
  ''' </summary>
  Public Sub MovePrevious()
    ADOTrace.TraceMethod(Me)
    CheckIsOpen()

    If IsForwardOnlyReadOnly() Then
      ' Error, since we are in fwdonly mode
      ADOException.InvalidContext()
    ElseIf IsServerCursor() Then
      SqlServerCursorMove(ADOEventReasonEnum.adRsnMovePrevious, 0, 0, True)
    Else
      ' Process (will force EOF if necessary)
      CheckEndOfRecordset(BOF, ADOEventStatusEnum.adStatusOK, ADOEventReasonEnum.adRsnMovePrevious, False)

      If BOF Then
        ' Cannot move back at BOF
        ADOException.NoCurrentRecord()
      ElseIf EOF Then
        SetRowIndex(RecordCount - 1, ADOEventReasonEnum.adRsnMovePrevious)
      Else
        SetRowIndex(RowIndex - 1, ADOEventReasonEnum.adRsnMovePrevious)
      End If
    End If
  End Sub

  '''========================================================================
  ''' <summary>
  ''' Moves a specified number of records in either the forward or
  ''' backward direction, or to a bookmarked record.
  ''' </summary>
  Public Sub Move(ByVal numRecords As Integer, Optional ByVal start As Object = Nothing)
    start = ADOHelpers.GetRealValue(start)
    ADOTrace.TraceMethod(Me, numRecords, start)
    CheckIsOpen()

    If IsForwardOnlyReadOnly() Then
      ' Error, since we are in fwdonly mode
      If numRecords < 0 Then ADOException.FetchingBackwardsNotSupported()
      ' Bookmarks cannot be used
      If start IsNot Nothing Then ADOException.BookmarksNotSupported()

      Dim adStatus = ADOEventStatusEnum.adStatusOK
      OnWillMove(ADOEventReasonEnum.adRsnMove, adStatus, Me)
      ' Perform move by doing repeated Movenext requests
      For i As Integer = 1 To numRecords
        MoveNext()
        If EOF Then Exit For
      Next
      OnMoveComplete(ADOEventReasonEnum.adRsnMove, Nothing, adStatus, Me)
    ElseIf IsServerCursor() Then
      CheckIsBookmarkable()
      ' Translate relative to absolute
      If start Is Nothing Then start = ADOBookmarkEnum.adBookmarkCurrent
      Select Case CInt(start)
        Case ADOBookmarkEnum.adBookmarkFirst : numRecords += 1
        Case ADOBookmarkEnum.adBookmarkCurrent : numRecords = AbsolutePosition + numRecords
        Case ADOBookmarkEnum.adBookmarkLast : numRecords = RecordCount + numRecords
      End Select
      SqlServerCursorMove(ADOEventReasonEnum.adRsnMove, numRecords, 0, True)
    Else
      ' SourceCode has been validated for integer variants
      Dim currentIndex As Integer = GetBookmarkValue(start, True)
      SetRowIndex(currentIndex + numRecords, ADOEventReasonEnum.adRsnMove)
    End If
  End Sub

#End Region

#Region "State"

  '''========================================================================
  ''' <summary>
  ''' Indicates if cursor is at the beginning of the file
  ''' </summary>
  Public ReadOnly Property BOF As Boolean
    Get
      ADOTrace.TraceMethod(Me)
      CheckIsOpen()
      Return m_BOF
    End Get
  End Property

  '''========================================================================
  ''' <summary>
  ''' Indicates if cursor is at the end of the file
  ''' </summary>
  Public ReadOnly Property EOF As Boolean
    Get
      ADOTrace.TraceMethod(Me)
      CheckIsOpen()
      Return m_EOF
    End Get
  End Property

  '''========================================================================
  ''' <summary>
  ''' Indicates the number of records within the Recordset.
  ''' </summary>
  Public ReadOnly Property RecordCount As Integer
    Get
      ADOTrace.TraceMethod(Me)

      If IsForwardOnlyReadOnly() Then
        '         Provider cannot determine the number of records.
        Return -1

      ElseIf IsServerCursor() Then
        ' A custom method is required there
        If Not IsFilterActive() Then
          ' Unfiltered case, we must count the number of records in the table
          ' Note: normally this is already done in Open, but we could have reopen
          ' the recordset when temporary changes are made
          Return m_RecordCount
        End If
      Else
        ' Delegate 
        Return DataView.Count
      End If
    End Get
  End Property

  '''========================================================================
  ''' <summary>
  ''' Describes whether or not the ADO Object is open or closed.
  ''' </summary>
  Public ReadOnly Property State As Integer
    Get
      ADOTrace.TraceMethod(Me)
      If IsOpen() Then
        Return ADOObjectStateEnum.adStateOpen
      ElseIf OpenThread IsNot Nothing Then
        Return ADOObjectStateEnum.adStateExecuting
      Else
        Return ADOObjectStateEnum.adStateClosed
      End If
    End Get
  End Property

  '''========================================================================
  ''' <summary>
  ''' Indicates the edit status of the current record.
  ''' </summary>
  Public ReadOnly Property EditMode As ADOEditModeEnum
    Get
      ADOTrace.TraceMethod(Me)
      If IsForwardOnlyReadOnly() Then
        Return ADOEditModeEnum.adEditNone
      Else
        Dim row As DataRow = CurrentDataViewRow.Row
        Select Case row.RowState
          Case DataRowState.Modified
            If EditInProgress Then Return ADOEditModeEnum.adEditInProgress Else Return ADOEditModeEnum.adEditNone
          Case DataRowState.Added : Return ADOEditModeEnum.adEditAdd
          Case DataRowState.Deleted : Return ADOEditModeEnum.adEditDelete
          Case Else : Return ADOEditModeEnum.adEditNone
        End Select
      End If
    End Get
  End Property

  '''========================================================================
  ''' <summary>
  ''' Fires the WillChangeRecord event
  ''' </summary>
  Private Function FireWillChangeRecord(ByVal adReason As ADOEventReasonEnum, ByVal cRecords As Integer,
                  ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset) As Boolean
    ' Firing Willchangerecord is inhibited while in edit mode
    If EditInProgress Then Return False
    OnWillChangeRecord(adReason, cRecords, adStatus, pRecordset)
    Return True
  End Function

  '''========================================================================
  ''' <summary>
  ''' Indicates the number of pages that will be composed of pagesize records.
  ''' </summary>
  Public ReadOnly Property PageCount As Integer
    Get
      ADOTrace.TraceMethod(Me)
      CheckIsOpen()

      If IsForwardOnlyReadOnly() OrElse IsDynamicCursor() Then
        ' Provider cannot determine the number of pages.
        Return -1
      Else
        Return (RecordCount + (PageSize - 1)) \ PageSize
      End If
    End Get
  End Property

  '''========================================================================
  ''' <summary>
  ''' Indicates the status of the current record with respect to batch updates
  ''' </summary>
  Public ReadOnly Property Status As Integer
    Get
      ADOTrace.TraceMethod(Me)
      CheckIsOpen()

      If IsForwardOnlyReadOnly() Then Return ADORecordStatusEnum.adRecOK

      Dim recordStatus As ADORecordStatusEnum
      Dim row As DataRow = CurrentDataViewRow.Row
      recordStatus = ADORecordStatusEnum.adRecUnmodified

      ' Server cursors only know about deleted rows
      If IsServerCursor() Then
        If row.RowState = DataRowState.Deleted Then Return ADORecordStatusEnum.adRecDBDeleted
        Return ADORecordStatusEnum.adRecOK
      End If

      Select Case row.RowState
        Case DataRowState.Unchanged : recordStatus = ADORecordStatusEnum.adRecUnmodified
        Case DataRowState.Added : recordStatus = ADORecordStatusEnum.adRecNew
        Case DataRowState.Deleted : recordStatus = ADORecordStatusEnum.adRecDeleted
        Case DataRowState.Modified : recordStatus = ADORecordStatusEnum.adRecModified
        Case DataRowState.Detached : recordStatus = ADORecordStatusEnum.adRecNew
      End Select

      ' Flag concurrency violations reported by the last batch update
      If row.HasErrors AndAlso row.RowError.StartsWith("Concurrency violation:") Then
        recordStatus = recordStatus Or ADORecordStatusEnum.adRecConcurrencyViolation
      End If

      Return recordStatus
    End Get
  End Property

  '''========================================================================
  ''' <summary>
  ''' A Bookmark uniquely identifies the current record, 
  ''' and is valid on a Clone.
  ''' </summary>
  Public Property AbsolutePosition As Integer
    Get
      ADOTrace.TraceMethod(Me)
      CheckIsOpen()

      ' See if forward-only cursor case
      If IsForwardOnlyReadOnly() Then Return ADOAbsEnum.adPosUnknown

      ' Handle SqlServer specific case
      If IsServerCursor() Then

        ' The recordset is open in dynamic mode ...
        If IsDynamicCursor() Then
          '... the property returns adPosUnknown for dynamic cursors
          Return ADOAbsEnum.adPosUnknown

        ElseIf IsAddedRow() Then
          ' If the added row is the current row, it's index is -1 with respect to original index
          ' we then must publish a ValueNotAvailable (per MS spec)
          ADOException.ValueNotAvailable()

        ElseIf RecordCount = 0 Then
          ' This is when the recordset is empty, and the ADO doument says that we shall return adPosUnknown
          Return ADOAbsEnum.adPosUnknown

        ElseIf CursorRow = 0 Then
          ' This is when the CursorRow has been passed before first row
          ' It is set to zero when MovePrevious on first row, or MovePrevious past firt row
          Return ADOAbsEnum.adPosBOF

        ElseIf CursorRow > RecordCount Then
          ' This is when CursorRow has been moved past EOF
          Return ADOAbsEnum.adPosEOF

        Else
          ' We must return the current absolute position in server cursor mode
          Return CursorRow
        End If

      Else
        With Me
          ' Case of an empty recordset, both BOF and EOF are set
          ' simulate a virtual last record, with RecordCount+1
          If .BOF Then
            ' Otherwise, set position to the empty recordset case
            If .EOF Then Return ADOAbsEnum.adPosUnknown Else Return ADOAbsEnum.adPosBOF
          Else
            ' Do not take care of EOF condition, since it is handled properly below
            If .EOF Then Return ADOAbsEnum.adPosEOF Else Return .RowIndex + 1
          End If
        End With
      End If
    End Get

    Set(ByVal value As Integer)
      ADOTrace.TraceMethod(Me, value)
      CheckIsBookmarkable()

      If value <= 0 Then
        ' Can only be set to a convenient value
        ADOException.WrongArgument()
      ElseIf IsServerCursor() Then
        SqlServerCursorMove(ADOEventReasonEnum.adRsnMove, value, 0, True)
      Else
        SetRowIndex(value - 1, CType(0, ADOEventReasonEnum))
      End If
    End Set
  End Property

  '''========================================================================
  ''' <summary>
  ''' A Bookmark uniquely identifies the current record, 
  ''' and is valid on a Clone.
  ''' </summary>
  Public Property Bookmark As Object
    Get
      ADOTrace.TraceMethod(Me)

      ' Check that the recordset can have bookmark
      CheckIsBookmarkable()

      ' Get the absolute position
      Dim result As Double = AbsolutePosition
      If AbsolutePosition > 0 Then
        result = DataTable.Rows.IndexOf(CurrentDataViewRow.Row) + BookmarkDelta
      End If
      Return result
    End Get

    Set(ByVal value As Object)
      ADOTrace.TraceMethod(Me, value)

      ' Check that the recordset can have bookmark
      CheckIsBookmarkable()

      AbsolutePosition = GetBookmarkValue(value, False) + 1
    End Set
  End Property

  '''========================================================================
  ''' <summary>
  ''' A Bookmark uniquely identifies the current record, 
  ''' and is valid on a Clone.
  ''' </summary>
  Public Property BookmarkFast As Object
    Get
      ADOTrace.TraceMethod(Me)

      ' Check that the recordset can have bookmark
      CheckIsBookmarkable()

      ' Get the absolute position
      Dim result As Double = AbsolutePosition
      If result >= 0 Then result += BookmarkDelta

      Return result
    End Get

    Set(ByVal value As Object)
      ADOTrace.TraceMethod(Me, value)

      ' Check that the recordset can have bookmark
      CheckIsBookmarkable()

      AbsolutePosition = GetBookmarkValue(value, False) + 1
    End Set
  End Property

#End Region

End Class
