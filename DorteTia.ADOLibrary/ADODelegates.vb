' The delegates of the ADO objects' events (adStatus is ByRef, so a handler can cancel or
' silence the event).

Public Delegate Sub ADOWillConnectEventHandler(ByRef connectionString As String, ByRef userID As String, ByRef password As String, ByRef options As Integer, ByRef adStatus As ADOEventStatusEnum, ByVal pConnection As ADOConnection)
''' <summary>
''' One signature carries an ADOError next to the status and the connection, so a handler can read
''' the error and still set adStatus.
''' </summary>
Public Delegate Sub ADOConnectionEventHandler(ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pConnection As ADOConnection)
Public Delegate Sub ADODisconnectEventHandler(ByRef adStatus As ADOEventStatusEnum, ByVal pConnection As ADOConnection)
Public Delegate Sub ADOBeginTransCompleteEventHandler(ByVal transactionLevel As Integer, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pConnection As ADOConnection)
''' <summary>
''' Source, cursor type, lock type and options are ByRef, so a handler can assign new values into
''' the caller's variables; the command, recordset and connection arrive ByVal.
''' </summary>
Public Delegate Sub ADOWillExecuteEventHandler(ByRef source As String, ByRef cursorType As ADOCursorTypeEnum, ByRef lockType As ADOLockTypeEnum, ByRef options As Integer, ByRef adStatus As ADOEventStatusEnum, ByVal pCommand As ADOCommand, ByVal pRecordset As ADORecordset, ByVal pConnection As ADOConnection)
Public Delegate Sub ADOExecuteCompleteEventHandler(ByVal recordsAffected As Integer, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pCommand As ADOCommand, ByVal pRecordset As ADORecordset, ByVal pConnection As ADOConnection)
''' <summary>
''' fMoreData is ByRef, so a handler can set it and the caller sees the new Boolean.
''' </summary>
Public Delegate Sub ADOEndOfRecordsetEventHandler(ByRef fMoreData As Boolean, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
Public Delegate Sub ADOFetchCompleteEventHandler(ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
Public Delegate Sub ADORecordsetMoveChangeCompleteEventHandler(ByVal adReason As ADOEventReasonEnum, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
Public Delegate Sub ADOWillChangeRecordsetEventHandler(ByVal adReason As ADOEventReasonEnum, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
''' <summary>
''' fields is typed Object, so the signature does not check what it holds; cFields is a separate
''' count passed ByVal.
''' </summary>
Public Delegate Sub ADOFieldChangeCompleteEventHandler(ByVal cFields As Integer, ByVal fields As Object, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
Public Delegate Sub ADOWillChangeFieldEventHandler(ByVal cFields As Integer, ByVal fields As Object, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
Public Delegate Sub ADORecordChangeCompleteEventHandler(ByVal adReason As ADOEventReasonEnum, ByVal cRecords As Integer, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
''' <summary>
''' Like its Complete counterpart without pError; here only adStatus is ByRef.
''' </summary>
Public Delegate Sub ADOWillChangeRecordEventHandler(ByVal adReason As ADOEventReasonEnum, ByVal cRecords As Integer, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)

''' <summary>A case-insensitive dictionary keyed by name.</summary>
Friend Class StringDictionary(Of T)
    Inherits Dictionary(Of String, T)

    Public Sub New()
        ' OrdinalIgnoreCase compares characters without culture rules, so "Name" and "NAME" reach
        ' the same entry, and adding the second throws ArgumentException, as Dictionary does for
        ' any duplicate key.
        MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub

End Class
