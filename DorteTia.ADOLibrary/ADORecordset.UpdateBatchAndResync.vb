Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports DorteTia.VB6Library
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OracleClient

Partial Public Class ADORecordset
    Inherits ADOElementBase
    Implements IVB6DataSourceSimple

#Region " UpdateBatch "

    Public Sub UpdateBatch(Optional ByVal affectRecords As ADOAffectEnum = ADOAffectEnum.adAffectAll)
        ADOTrace.TraceMethod(Me, affectRecords)

        ' Batch updates are only supported on client cursors.
        If IsServerCursor() Then
            ADOException.InvalidContext()
        End If

        ' A group needs an active filter and at least one visible record.
        If (affectRecords = ADOAffectEnum.adAffectGroup) Then
            If Not Me.IsFilterActive Then
                ADOException.InvalidContext()
            ElseIf Me.RecordCount = 0 Then
                ADOException.InvalidContext()
            End If

        ElseIf (affectRecords = ADOAffectEnum.adAffectCurrent) Then
            ' With no current row, or no change on it, there is nothing to write and the call
            ' returns quietly.
            If BOF Then Exit Sub
            If EOF Then Exit Sub
            If CurrentDataViewRow Is Nothing Then Exit Sub
            If CurrentDataViewRow.Row.RowState = DataRowState.Unchanged Then Exit Sub
        End If

        ' no connection: recordset is disconnected
        If ActiveConnection Is Nothing Then
            ' Commits every pending change in the table locally, whatever affectRecords is;
            ' nothing reaches a database.
            DataTable.AcceptChanges()
            Exit Sub
        End If

        ' when using a custom adapter a command is necessary
        If IsCustomDisconnectedRecordset AndAlso ActiveCommand Is Nothing Then
            Throw New Exception("Unspecified command object. Pass a DbCommand reference to SetDataTable.")
        End If

        ' Read by the RowUpdating handler to skip rows outside the requested scope.
        Me.AffectRecords = affectRecords
        Dim conn = ActiveADOConnection
        ' Cleared so RaiseUpdateBatchError reports only errors from this batch.
        conn.Errors.Clear()
        ' save the UpdateCriteria in effect when invoking UpdateBatch
        ' used when later serializing the recordset
        UpdCriteria = UpdateCriteria
        UpdResync = UpdateResync
        UpdatedFieldIndex = 0
        Dim updateErrors As Boolean = False

        ' detect whether command contains a join of two tables
        Dim singleTableNames() As String = Nothing
        Dim singleAutoIncrFieldNames() As String = Nothing
        ' Nothing means no join was found, so a single adapter can write every change.
        If SplitMultiTableSelect(ActiveCommand.Command.CommandText, True, singleTableNames, singleAutoIncrFieldNames) Is Nothing Then
            Try
                ' create an instance of DbCommandBuilder for the active library object model
                Dim cmdBuilder = ADOHelpers.CreateCommandBuilder(DataAdapter)
                ' attach the select command to the current transaction
                If ActiveADOConnection IsNot Nothing AndAlso ActiveADOConnection.Transactions.Count > 0 Then
                    ' Peek takes the innermost transaction. A command on a connection with a
                    ' pending local transaction must carry that transaction, or the builder's
                    ' schema query fails.
                    Dim trx = ActiveADOConnection.Transactions.Peek
                    Dim selectCmd = DataAdapter.SelectCommand
                    If selectCmd.Transaction Is Nothing Then
                        selectCmd.Transaction = trx
                    ElseIf selectCmd.Transaction IsNot trx Then
                        Throw New ArgumentException("Can't reuse the same object for different transactions")
                    End If
                End If
                ' Forces the builder to read key information now, so a SELECT without key
                ' columns throws here and is mapped to MissingKeyFields.
                Dim updateCmd = cmdBuilder.GetUpdateCommand

                ' Without a timestamp field there is no row version to compare, so all columns
                ' are compared instead.
                If UpdCriteria = ADOADCPROP_UPDATECRITERIA_ENUM.adCriteriaTimeStamp AndAlso Not IncludeTimeStampField() Then
                    UpdCriteria = ADOADCPROP_UPDATECRITERIA_ENUM.adCriteriaAllCols
                End If

                ' store the name of the autoincrement column
                AutoIncrementFieldName = Nothing
                If Me.Fields.AutoIncrementField IsNot Nothing Then
                    AutoIncrementFieldName = Fields.AutoIncrementField.Name
                End If

                ' allow deletion of rows in any case
                CanDeleteFromThisTable = True

                ' invoke UpdateBatch
                If UpdateBatch_Core(cmdBuilder, DataTable, True) Then
                    updateErrors = True
                End If

                ' throw an exception if there are outstanding errors
                If updateErrors Then
                    RaiseUpdateBatchError()
                End If
                ' The per-table path only runs when this path was skipped or threw.
                Exit Sub

            Catch ex As InvalidOperationException When ex.Message.EndsWith("SelectCommand that does not return any key column information.")
                ADOException.MissingKeyFields()

            Catch ex As InvalidOperationException
                ' Undoes the timestamp downgrade and falls through to the per-table path
                ' below.
                UpdCriteria = UpdateCriteria
            End Try
        End If

        ' command is SELECT from multiple tables.

        ' First, loop on tables to see if they are all updatable; otherwise, raise an exception.
        Dim allTableNames() As String = Nothing
        Dim autoIncrFieldNames() As String = Nothing
        Dim tableNames() As String = SplitMultiTableSelect(ActiveCommand.Command.CommandText, False, allTableNames, autoIncrFieldNames)
        If tableNames Is Nothing Then
            Throw New InvalidOperationException("Unsupported SQL syntax")
        End If

        ' initialize two lists, to hold a select command with no WHERE condition and the relative DbCommandBuilder
        Dim dbCommands As New List(Of DbCommand)
        Dim dbBuilders As New List(Of DbCommandBuilder)

        ' loop again on tables, creating a permanent DbCommand/DbBuilder pair for each table in query
        For Each tableName In tableNames
            Dim permanentSelectCommand = conn.CreateEnrollCommand(tableName, CommandType.Text)

            Dim linkedAdapter = ADOHelpers.CreateDataAdapter(permanentSelectCommand)
            Dim cmdBuilder = ADOHelpers.CreateCommandBuilder(linkedAdapter)
            Try
                ' All tables are checked in this first loop, so a table without key columns
                ' fails before any table is written.
                Dim updCom = cmdBuilder.GetUpdateCommand
            Catch ex As InvalidOperationException When ex.Message.EndsWith("SelectCommand that does not return any key column information.")
                ADOException.MissingKeyFields()
            End Try
            ' keep a copy for later usage
            dbCommands.Add(permanentSelectCommand)
            dbBuilders.Add(cmdBuilder)
        Next

        ' loop for each update builder
        For i As Integer = 0 To dbCommands.Count - 1
            ' retrieve linked command and build command to be used for UpdateBatch
            Dim selectCmd = dbCommands(i)
            Dim cmdBuilder = dbBuilders(i)
            Dim adapter = cmdBuilder.DataAdapter

            ' get table name and keep only the last part
            Dim strTable() As String = allTableNames(i).Split("."c)
            ' Keeps the last dotted part without quoting, e.g. "Sales.dbo.[Orders]" gives
            ' "Orders".
            Dim table = DropEmbeddingChars(strTable(strTable.Length - 1))
            ' use '' empty string as UniqueTable
            If String.IsNullOrEmpty(UniqueTable) Then
                CanDeleteFromThisTable = True
            ElseIf Not ADOHelpers.IsAnyOf(UniqueTable, table) Then
                CanDeleteFromThisTable = False
            Else
                CanDeleteFromThisTable = True
                If strTable.Length >= 2 Then
                    ' verify that the schema name is the expected one
                    Dim schema = DropEmbeddingChars(strTable(strTable.Length - 2))
                    ' use '' empty string as UniqueSchema
                    If Not String.IsNullOrEmpty(UniqueSchema) _
                        AndAlso Not ADOHelpers.IsAnyOf(UniqueSchema, schema) Then
                        CanDeleteFromThisTable = False
                    End If
                End If
                ' verify that the catalog name is the expected one
                Dim catalog = ActiveADOConnection.DefaultDatabase
                ' Only a three-part name carries a catalog, e.g. "Sales.dbo.Orders" gives
                ' "Sales"; otherwise the connection default database is compared.
                If strTable.Length = 3 Then
                    catalog = DropEmbeddingChars(strTable(0))
                End If
                ' use '' empty string as UniqueCatalog
                If Not String.IsNullOrEmpty(UniqueCatalog) _
                    AndAlso Not ADOHelpers.IsAnyOf(UniqueCatalog, catalog) Then
                    CanDeleteFromThisTable = False
                End If
            End If

            ' store the value of the autoincrement field of the current recordset
            AutoIncrementFieldName = autoIncrFieldNames(i)

            ' accept changes only after the last table has been updated
            Dim acceptChanges As Boolean = (i = dbCommands.Count - 1)
            ' invoke UpdateBatch for this pair of DbCommand/DbBuilder
            If UpdateBatch_Core(cmdBuilder, DataTable, acceptChanges) Then
                updateErrors = True
            End If

            ' release objects
            selectCmd.Dispose()
            cmdBuilder.Dispose()
            adapter.Dispose()
        Next

        ' throw an exception if there are outstanding errors
        If updateErrors Then
            RaiseUpdateBatchError()
        End If

    End Sub

    Private Function DropEmbeddingChars(ByVal tblName As String) As String
        ' Two-character names such as "[]" are left as they are. Only a matching pair at both
        ' ends is stripped, e.g. "[Orders]" gives "Orders".
        If tblName.Length > 2 Then
            If tblName.StartsWith("""") AndAlso tblName.EndsWith("""") OrElse _
                tblName.StartsWith("'") AndAlso tblName.EndsWith("'") OrElse _
                tblName.StartsWith("[") AndAlso tblName.EndsWith("]") Then
                Return tblName.Substring(1, tblName.Length - 2)
            End If
        End If
        Return tblName
    End Function

    ''' <summary>
    ''' Writes the pending changes of sourceTable through the builder's adapter; returns True
    ''' when a row in scope still has errors.
    ''' </summary>
    Private Function UpdateBatch_Core(ByVal cmdBuilder As DbCommandBuilder, ByVal sourceTable As DataTable, _
            ByVal acceptChanges As Boolean) As Boolean
        ' build an Update command and a Refresh command if AutoIncrement fields are involved
        AutoIncreResyncCommand = Nothing
        If (Me.UpdResync And ADOADCPROP_UPDATERESYNC_ENUM.adResyncAutoIncrement) <> 0 _
            And (AutoIncrementFieldName IsNot Nothing) Then

            ' build the command string
            Dim autoIncrCmdText As String = Nothing
            If ActiveADOConnection.IsSqlServerConnection() Then
                autoIncrCmdText = "SELECT @@IDENTITY AS SCOPE_ID_COLUMN"
            ElseIf ActiveADOConnection.IsAccessConnection(Nothing) Then
                autoIncrCmdText = "SELECT @@IDENTITY"
            ElseIf ActiveADOConnection.IsOracleConnection() Then
            End If
            ' With no text for the provider, no resync command exists and inserted rows keep
            ' their client-side values.
            If autoIncrCmdText IsNot Nothing Then
                AutoIncreResyncCommand = ActiveADOConnection.CreateEnrollCommand(autoIncrCmdText, _
                    CommandType.Text)
            End If
        End If

        ' use a CommandBuilder to create Insert, Update, and Delete commands
        ' and assign values to parameters from DataRow version
        Select Case UpdCriteria
            ' Key only: the WHERE clause matches on key columns alone, so the last writer
            ' wins.
            Case ADOADCPROP_UPDATECRITERIA_ENUM.adCriteriaKey
                cmdBuilder.ConflictOption = ConflictOption.OverwriteChanges
            ' Starts like adCriteriaAllCols; the RowUpdating handler then drops unchanged
            ' columns from the check.
            Case ADOADCPROP_UPDATECRITERIA_ENUM.adCriteriaUpdCols
                cmdBuilder.ConflictOption = ConflictOption.CompareAllSearchableValues
            Case ADOADCPROP_UPDATECRITERIA_ENUM.adCriteriaAllCols
                cmdBuilder.ConflictOption = ConflictOption.CompareAllSearchableValues
            Case ADOADCPROP_UPDATECRITERIA_ENUM.adCriteriaTimeStamp
                cmdBuilder.ConflictOption = ConflictOption.CompareRowVersion
        End Select

        cmdBuilder.SetAllValues = Me.BatchUpdatesSetAllValues
        ' execute the ado.DataAdapter.Update method
        Dim adapter = cmdBuilder.DataAdapter
        RegisterDataAdapterHandlers(adapter, True)
        ' A failing row gets a RowError and the batch goes on; failures are collected
        ' afterwards through HasErrors.
        adapter.ContinueUpdateOnError = True
        ' AcceptChangesDuringUpdate is off so row states survive Update: the multi-table path
        ' pushes the same rows once per table, and acceptance is done explicitly below.
        adapter.AcceptChangesDuringUpdate = False
        ' this invokes DataAdapter_RowUpdating and DataAdapter_RowUpdated, sometimes more times
        adapter.Update(sourceTable)
        ' this prevents the ArgumentOutOfRangeException that would be raised 
        ' when calling SetAllValues and SetAllValues = True
        RegisterDataAdapterHandlers(adapter, False)
        ' Also unhooks the builder from the adapter, so it stops generating commands for it.
        cmdBuilder.DataAdapter = Nothing
        ' invalidate the AutoIncreResyncCommand object
        If AutoIncreResyncCommand IsNot Nothing Then
            AutoIncreResyncCommand.Dispose()
        End If

        ' flag row as unmodified if no error
        If acceptChanges Then
            ' Rows with errors keep their pending state for a later retry. Deleted rows are
            ' not accepted here and stay Deleted.
            For Each row As DataRow In sourceTable.Rows
                If row.HasErrors Then
                ElseIf row.RowState = DataRowState.Added OrElse _
                    row.RowState = DataRowState.Modified Then
                    row.AcceptChanges()
                End If
            Next
        End If

        ' check if there are still errors on some row
        Dim hasErrors As Boolean = False
        ' In current-record mode only that row counts, even if other rows carry errors.
        If AffectRecords = ADOAffectEnum.adAffectCurrent Then
            ' in the case of a current record just check that row
            If CheckRowHasErrors(CurrentDataViewRow.Row) Then hasErrors = True
        ElseIf DataTable.HasErrors Then
            ' in the case of a group or all records, check the whole table
            For Each row As DataRow In DataTable.Rows
                If CheckRowHasErrors(row) Then hasErrors = True
            Next
        End If

        ' return True if there was at least one error
        Return hasErrors
    End Function

    ''' <summary>
    ''' Pairs with the message set in DataAdapter_RowUpdating; the text must match exactly to
    ''' get this error number.
    ''' </summary>
    Private Function CheckRowHasErrors(ByVal row As DataRow) As Boolean
        ' check for special error conditions
        ' ADO.NET 1 returns an incorrect error symbol, we need to change it
        If row.HasErrors AndAlso row.RowError = "Empty row cannot be inserted. Row must have at least one column value set." Then
            ActiveADOConnection.Errors.Add(&H80004005, row.RowError, "")
        End If

        Return row.HasErrors
    End Function

    ''' <summary>
    ''' Returns False by default when no field is a timestamp.
    ''' </summary>
    Private Function IncludeTimeStampField() As Boolean
        For Each field As ADOField In Me.Fields
            If field.IsTimeStamp Then Return True
        Next
    End Function

    Private Sub RaiseUpdateBatchError()
        Dim ado As ADOConnection = ActiveADOConnection
        ' The first collected database error is re-raised; rows that failed with no database
        ' error give a multiple-step error.
        If ado.Errors.Count > 0 Then
            Dim firstError As ADOError = ado.Errors.Item(0)
            Err.Raise(firstError.Number, firstError.Source, firstError.Description)
        Else
            ADOException.MultipleStepOperation(&H80040E2F)
        End If
    End Sub

    ''' <summary>
    ''' Attached by reflection because each provider declares its own event handler types.
    ''' Removal works with fresh delegates because delegates compare equal by target and method.
    ''' </summary>
    Private Sub RegisterDataAdapterHandlers(ByVal da As DbDataAdapter, ByVal register As Boolean)
        Dim rowUpdatingHandler As [Delegate] = Nothing, rowUpdatedHandler As [Delegate] = Nothing
        If TypeOf da Is OleDbDataAdapter Then
            rowUpdatingHandler = New Data.OleDb.OleDbRowUpdatingEventHandler(AddressOf OleDbDataAdapter_RowUpdating)
            rowUpdatedHandler = New Data.OleDb.OleDbRowUpdatedEventHandler(AddressOf OleDbDataAdapter_RowUpdated)

        ElseIf TypeOf da Is SqlDataAdapter Then
            rowUpdatingHandler = New SqlRowUpdatingEventHandler(AddressOf SqlDataAdapter_RowUpdating)
            rowUpdatedHandler = New SqlRowUpdatedEventHandler(AddressOf SqlDataAdapter_RowUpdated)

        ElseIf TypeOf da Is OdbcDataAdapter Then
            rowUpdatingHandler = New OdbcRowUpdatingEventHandler(AddressOf OdbcDataAdapter_RowUpdating)
            rowUpdatedHandler = New OdbcRowUpdatedEventHandler(AddressOf OdbcDataAdapter_RowUpdated)
        End If
        Dim evRowUpdating = da.GetType.GetEvent("RowUpdating")
        Dim evRowUpdated = da.GetType.GetEvent("RowUpdated")
        If register Then
            evRowUpdating.AddEventHandler(da, rowUpdatingHandler)
            evRowUpdated.AddEventHandler(da, rowUpdatedHandler)
        Else
            evRowUpdating.RemoveEventHandler(da, rowUpdatingHandler)
            evRowUpdated.RemoveEventHandler(da, rowUpdatedHandler)
        End If
    End Sub

    Private Sub OleDbDataAdapter_RowUpdating(ByVal sender As Object, ByVal e As OleDbRowUpdatingEventArgs)
        DataAdapter_RowUpdating(e.Status, e.Row, e.Command)
    End Sub

    Private Sub SqlDataAdapter_RowUpdating(ByVal sender As Object, ByVal e As SqlRowUpdatingEventArgs)
        DataAdapter_RowUpdating(e.Status, e.Row, e.Command)
    End Sub

    Private Sub OdbcDataAdapter_RowUpdating(ByVal sender As Object, ByVal e As OdbcRowUpdatingEventArgs)
        DataAdapter_RowUpdating(e.Status, e.Row, e.Command)
    End Sub

    Private Sub OleDbDataAdapter_RowUpdated(ByVal sender As Object, ByVal e As OleDbRowUpdatedEventArgs)
        DataAdapter_RowUpdated(e.Status, e.Row, e.Command, e.RecordsAffected, e.Errors)
    End Sub

    Private Sub SqlDataAdapter_RowUpdated(ByVal sender As Object, ByVal e As SqlRowUpdatedEventArgs)
        DataAdapter_RowUpdated(e.Status, e.Row, e.Command, e.RecordsAffected, e.Errors)
    End Sub

    Private Sub OdbcDataAdapter_RowUpdated(ByVal sender As Object, ByVal e As OdbcRowUpdatedEventArgs)
        DataAdapter_RowUpdated(e.Status, e.Row, e.Command, e.RecordsAffected, e.Errors)
    End Sub

    ''' <summary>
    ''' Runs before each row's command is executed; SkipCurrentRow leaves the row pending and
    ''' unsent.
    ''' </summary>
    Private Sub DataAdapter_RowUpdating(ByRef status As UpdateStatus, ByVal row As DataRow, ByVal cmd As DbCommand)
        ' handle details about how changes are pushed back to database
        If AffectRecords = ADOAffectEnum.adAffectCurrent AndAlso CurrentDataViewRow.Row IsNot row Then
            ' only update the current row if AffectRecords = adAffectCurrent
            status = UpdateStatus.SkipCurrentRow
            Exit Sub

        ElseIf AffectRecords = ADOAffectEnum.adAffectGroup AndAlso FindDataRow(DataView, row) < 0 Then
            ' only update rows that are subsumed by the current Filter setting
            status = UpdateStatus.SkipCurrentRow
            Exit Sub

        ElseIf row.RowState = DataRowState.Added AndAlso DataRowIsEmpty(row, cmd) Then
            ' The adapter tries to add an empty row; ignore.
            ' UpdateStatus.ErrorsOccurred. All the DataRows remaining in the DataSet will be 
            '   treated as if they need to be updated to the data source. 
            '   UpdateStatus.Continue. The Command specified is executed and the DataRow remaining 
            '   in the DataSet is processed, with no updating to the data source. The DataRow 
            '   remains in the DataSet. 
            '   UpdateStatus.SkipCurrentRow. The current DataRow is skipped (no updating to 
            '   the data source occurs) and processing continues with the next DataRow remaining 
            '   in the DataSet. 
            '   UpdateStatus.SkipAllRemainingRows. The current DataRow is skipped (no updating 
            '   to the data source occurs) and processing stops. 

            If DataRowIsEmpty(row, Nothing) Then
                ' set this error message to simulate ADO behavior
                row.RowError = "Empty row cannot be inserted. Row must have at least one column value set."
            End If

            status = UpdateStatus.SkipCurrentRow
            Exit Sub

        ElseIf row.RowState = DataRowState.Deleted AndAlso Not CanDeleteFromThisTable Then
            ' UniqueTable property doesn't match
            status = UpdateStatus.SkipCurrentRow
            Exit Sub

        ElseIf UpdCriteria = ADOADCPROP_UPDATECRITERIA_ENUM.adCriteriaUpdCols Then
            ' modify commandtext for use with adCriteriaUpdCols
            If row.RowState = DataRowState.Modified OrElse row.RowState = DataRowState.Deleted Then
                ' Collects the non-key fields to leave out of the concurrency check: the
                ' unchanged ones for an update, all of them for a delete.
                Dim modifiedFields As New List(Of String)
                ' add to the field list all fields that didn't change during current edit
                For Each field As ADOField In Me.Fields
                    If Not field.IsKeyField Then
                        If row.RowState = DataRowState.Deleted OrElse Equals(row.Item(field.Name), row.Item(field.Name, DataRowVersion.Original)) Then
                            modifiedFields.Add(field.Name)
                        End If
                    End If
                Next
                ' create a string with |-separated field names
                Dim fieldNames As String = String.Join("|", modifiedFields.ToArray)

                ' Neutralizes the comparison of each listed field in the generated WHERE
                ' clause, e.g. "([Price] = @p3)" becomes "(1 = 1 OR [Price] = @p3)". A match
                ' needs the bracketed name right after "(" and the placeholder right before
                ' ")". When every non-key field changed, the list is empty and no bracketed
                ' name matches.
                Dim pattern = "(?<=\()\[(" & fieldNames & ")\]" & _
                    "\s*=\s*" & _
                    "(\?|@\w+)(?=\))"

                Dim input = cmd.CommandText
                Dim ret As String = Regex.Replace(input, pattern, "1 = 1 OR $0", _
                    RegexOptions.Singleline Or RegexOptions.IgnoreCase)

                cmd.CommandText = ret
            End If
        End If

        ' remove all errors from row so that we can push back modifications
        If row.HasErrors Then
            row.ClearErrors()
        End If
    End Sub

    Private Sub DataAdapter_RowUpdated(ByRef status As UpdateStatus, ByVal row As DataRow, ByVal cmd As DbCommand, _
        ByVal recordsAffected As Integer, ByVal errors As Exception)
        ' if there were any database-related errors, propagate info about them into the Errors collection
        If errors IsNot Nothing AndAlso TypeOf errors Is DbException Then
            ' get ErrorNumber (reset Errors collection and propagate info to Connection.Errors collection)
            ActiveADOConnection.Errors.FillFromDBException(errors)
            Exit Sub
        End If

        ' retrieve autoincrement field value
        If AutoIncreResyncCommand IsNot Nothing AndAlso row.RowState = DataRowState.Added Then
            ' The column is made writable only while the generated value is stored, then its
            ' ReadOnly flag is restored.
            Dim column As DataColumn = row.Table.Columns.Item(AutoIncrementFieldName)
            Dim isReadOnly As Boolean = column.ReadOnly
            column.ReadOnly = False
            Dim newValue As Object = AutoIncreResyncCommand.ExecuteScalar()
            If Not ADOHelpers.IsDBNull(newValue) Then
                ' CInt throws OverflowException for values outside the Int32 range.
                row.Item(column) = CInt(newValue)
            Else
                row.Item(column) = DBNull.Value
            End If
            column.ReadOnly = isReadOnly
        End If

    End Sub

#End Region

#Region " Requery "

    ''' <summary>
    ''' Reopens with the source, connection, cursor type and lock type of the last Open; only
    ''' options can differ.
    ''' </summary>
    Public Sub Requery(Optional ByVal options As Integer = -1)
        ADOTrace.TraceMethod(Me, options)

        Dim status As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK
        Me.OnWillMove(ADOEventReasonEnum.adRsnRequery, status, Me)
        Me.OnMoveComplete(ADOEventReasonEnum.adRsnRequery, Nothing, status, Me)

        ' Save existing Bound Controls (but do not set the RecordSource property to Nothing)
        Dim savedControls() As IVB6BoundControl = Me.BoundControls.ToArray
        Me.Close()

        ' finally, re-open the recordset
        Dim openSource As Object = OpenArguments(0)
        Dim openConnection As Object = OpenArguments(1)
        Dim openCursorType As ADOCursorTypeEnum = CType(OpenArguments(2), ADOCursorTypeEnum)
        Dim openLockType As ADOLockTypeEnum = CType(OpenArguments(3), ADOLockTypeEnum)
        Me.Open(openSource, openConnection, openCursorType, openLockType, options)
        ' re-add Bound Controls that were removed
        For Each boundControl In savedControls
            Me.AddBoundControl(boundControl)
        Next
    End Sub

#End Region

#Region " Resync "

    Public Sub Resync(Optional ByVal affectRecords As ADOAffectEnum = ADOAffectEnum.adAffectAll, Optional ByVal resyncValues As ADOResyncEnum = ADOResyncEnum.adResyncAllValues)
        ADOTrace.TraceMethod(Me, affectRecords, resyncValues)

        If affectRecords = ADOAffectEnum.adAffectGroup AndAlso Me.RecordCount = 0 Then
        End If

        ' create a temporary ADOCommand and assign it its own transaction
        ' this is to ensure that DbParameters created for one library
        ' will never be used with commands from another library
        Dim activeCnn As ADOConnection = ActiveADOConnection
        If activeCnn IsNot Nothing Then activeCnn.IsOpen()

        ' optionally create a new table that will hold the data from the database
        Dim syncTable As DataTable
        ' Underlying values go into a copy, so current values and pending edits in DataTable
        ' are kept.
        If resyncValues = ADOResyncEnum.adResyncUnderlyingValues Then
            ResyncTable = DataTable.Copy()
            syncTable = ResyncTable
        Else
            ResyncTable = Nothing
            syncTable = DataTable
        End If

        ' create a temporary ADOCommand and DbCommand to execute the query
        Dim adoCmd As New ADOCommand(LibraryKind)
        adoCmd.ActiveConnection = activeCnn
        adoCmd.EnsureTransaction()

        Dim cmd As DbCommand = adoCmd.Command

        Dim recordKeyColumns As New List(Of DataColumn)

        Dim strSelect As String = ResyncCommand
        If String.IsNullOrEmpty(strSelect) Then
            ' build a resync command based on keys
            If Not SourceSql.TrimStart().ToLower().StartsWith("select ") Then
                ADOException.RequiresSelectStatement()
            End If

            strSelect = ADOHelpers.GetStrictSelectText(SourceSql)
            For Each f As ADOField In Fields.KeyFields
                ' The first key gets WHERE and later keys get AND, e.g. " WHERE ID=? AND
                ' Line=?" for OleDb.
                strSelect &= CStr(IIf(cmd.Parameters.Count = 0, " WHERE ", " AND ")) & f.Name & "="
                Dim param = cmd.CreateParameter()
                ' assign parameter name and update SQL command
                Select Case LibraryKind
                    Case ADOLibraryKind.OleDb
                        ' OleDb binds "?" by position, so the name is only a label.
                        param.ParameterName = "Param" & (cmd.Parameters.Count + 1).ToString()
                        strSelect &= "?"

                    Case ADOLibraryKind.SqlClient
                        param.ParameterName = "@p" & (cmd.Parameters.Count + 1).ToString()
                        strSelect &= param.ParameterName

                    Case ADOLibraryKind.Odbc
                        ' Odbc binds "?" by position, as OleDb does.
                        strSelect &= "?"

                    Case ADOLibraryKind.OracleClient

                End Select

                param.SourceColumn = f.Name
                param.DbType = ADOHelpers.FromAdoFieldType(f.Type)
                cmd.Parameters.Add(param)

                ' add column in the PrimaryKey array
                recordKeyColumns.Add(syncTable.Columns(f.Name))
            Next

        Else
            ' user-defined command; it must contain a single parameter

            ' ensure there is only one KeyField
            Dim keyFields() As ADOField = Fields.KeyFields
            If keyFields.Count <> 1 Then
                Throw New SyntaxErrorException("Custom Resync command is only valid when one single key column is present.")
            End If

            ' there must be just one parameter
            Dim placeholderIndex As Integer = strSelect.IndexOf("?")
            ' Exactly one "?" is accepted, and a "?" at position 0 is rejected.
            If placeholderIndex <= 0 OrElse strSelect.LastIndexOf("?") <> placeholderIndex Then
                Throw New SyntaxErrorException("Custom Resync command must include one single ? placeholder")
            End If

            ' now we've found the (only) key column
            Dim keyField As ADOField = keyFields(0)

            ' create a parameter for specific ADO library
            Dim param = cmd.CreateParameter()
            ' assign parameter name and update SQL command
            Select Case LibraryKind
                Case ADOLibraryKind.OleDb
                    param.ParameterName = "Param1"
                Case ADOLibraryKind.SqlClient
                    param.ParameterName = "@p1"
                    ' SqlClient needs a named parameter, so the "?" is replaced with "@p1".
                    strSelect = strSelect.Replace("?", param.ParameterName)

                Case ADOLibraryKind.Odbc

                Case ADOLibraryKind.OracleClient

            End Select

            param.SourceColumn = keyField.Name
            param.DbType = ADOHelpers.FromAdoFieldType(keyField.Type)
            cmd.Parameters.Add(param)

            ' add column in the PrimaryKey array
            recordKeyColumns.Add(syncTable.Columns(keyField.Name))
        End If

        ' prepare the DbCommand and create a related DataAdapter
        cmd.CommandText = strSelect
        ' the Fill command must overwrite the existing values
        Dim da = ADOHelpers.CreateDataAdapter(adoCmd)
        ' Fill replaces both current and original values of rows matched by primary key.
        da.FillLoadOption = LoadOption.OverwriteChanges

        ' save the primary key of the source table
        Dim primaryKey() As DataColumn = DataTable.PrimaryKey

        ' set the primary key for the destination table 
        syncTable.PrimaryKey = recordKeyColumns.ToArray()

        ' loop on each row and update it or create a new one
        Select Case affectRecords
            Case ADOAffectEnum.adAffectCurrent
                ' A server cursor holds its current record in its buffer row.
                ResyncRow(cmd, da, If(IsServerCursor(), CurrentCursorRow, CurrentDataViewRow.Row), syncTable)

            Case ADOAffectEnum.adAffectGroup
                For i As Integer = 0 To DataView.Count - 1
                    ResyncRow(cmd, da, DataView.Item(i).Row, syncTable)
                Next

            Case ADOAffectEnum.adAffectAll, ADOAffectEnum.adAffectAllChapters
                For Each row As DataRow In DataTable.Rows
                    ResyncRow(cmd, da, row, syncTable)
                Next

        End Select

        ' restore the primary key for the source table 
        DataTable.PrimaryKey = primaryKey

        ' reset the RowIndex
        SetRowIndex(0, ADOEventReasonEnum.adRsnResynch)

        da.Dispose()
        cmd.Dispose()
    End Sub

    Private Sub ResyncRow(ByVal cmd As DbCommand, ByVal da As DbDataAdapter, ByVal row As DataRow, ByVal dt As DataTable)
        ' Deleted rows have no current values to read, so they are not refreshed.
        If row.RowState = DataRowState.Deleted Then Exit Sub

        ' change the parameter values according to current row
        For Each param As DbParameter In cmd.Parameters
            ' Each parameter takes the row's key value from its SourceColumn.
            param.Value = row.Item(param.SourceColumn)
        Next
        ' update current row
        da.Fill(dt)

    End Sub

#End Region

#Region " MarshalOptions (read-only, always adMarshalAll) "

    <Obsolete("The MarshalOptions property isn't supported. This replacement property always returns 0-adMarshalAll. Assigning a nonzero value to it throws an exception.")> _
    Public Property MarshalOptions() As ADOMarshalOptionsEnum
        Get
            ' Reading or assigning this property requires an open recordset.
            CheckIsOpen()
            Return ADOMarshalOptionsEnum.adMarshalAll
        End Get

        Set(ByVal Value As ADOMarshalOptionsEnum)
            CheckIsOpen()
            ' Only adMarshalAll is accepted.
            If Value <> ADOMarshalOptionsEnum.adMarshalAll Then
                ADOHelpers.RaiseUnsupportedMember(Me, "The MarshalOptions property isn't supported. This replacement property always returns 0-adMarshalAll. Assigning a nonzero value to it throws an exception.")
            End If
        End Set

    End Property

#End Region

#Region " Index (read-only, always empty string) "

    <Obsolete("The Index property isn't supported. This replacement property always returns an empty string. Assigning it a non-empty string throws an exception.")> _
    Public Property Index() As String
        Get
            Return ""
        End Get

        Set(ByVal Value As String)
            ' Nothing and "" are both accepted.
            If Not String.IsNullOrEmpty(Value) Then
                ADOHelpers.RaiseUnsupportedMember(Me, "The Index property isn't supported. This replacement property always returns an empty string. Assigning it a non-empty string throws an exception.")
            End If
        End Set

    End Property

#End Region

#Region " StayInSync (read-only, always True)"

    <Obsolete("The StayInSync property isn't supported. This replacement property always returns True. Assigning it a False value throws an exception.")> _
    Public Property StayInSync() As Boolean
        Get
            Return True
        End Get

        Set(ByVal Value As Boolean)
            If Not Value Then
                ADOHelpers.RaiseUnsupportedMember(Me, "The StayInSync property isn't supported. This replacement property always returns True. Assigning it a False value throws an exception.")
            End If
        End Set

    End Property

#End Region

#Region " Seek "

    <Obsolete("The Seek method isn't supported. Calls to this method throw a runtime exception.")> _
    Public Sub Seek(ByVal keyValues As Object, Optional ByVal seekOption As ADOSeekEnum = ADOSeekEnum.adSeekFirstEQ)
        ' Unwrapped first so the trace records the real key value; the call always throws
        ' afterwards.
        keyValues = ADOHelpers.GetRealValue(keyValues)

        ADOTrace.TraceMethod(Me, keyValues, seekOption)

        ADOHelpers.RaiseUnsupportedMember(Me, "The Seek method isn't supported. Calls to this method throw a runtime exception.")
    End Sub

#End Region

End Class
