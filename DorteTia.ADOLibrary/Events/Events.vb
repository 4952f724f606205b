Namespace Events
    ''' <summary>
    ''' adStatus is ByRef, so a status the handler sets reaches the caller.
    ''' </summary>
    Public Delegate Sub VB6WillChangeRecordEventHandler(ByVal adReason As ADOEventReasonEnum, ByVal cRecords As Integer, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
    ''' <summary>
    ''' The recordset-level counterpart takes no record count, and its status is still passed back
    ''' through ByRef.
    ''' </summary>
    Public Delegate Sub VB6WillChangeRecordsetEventHandler(ByVal adReason As ADOEventReasonEnum, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
    ''' <summary>
    ''' Description and fCancelDisplay are ByRef, so a handler can rewrite the error text or set the
    ''' cancel flag, and the invoker reads both after the call.
    ''' </summary>
    Public Delegate Sub VB6AdoDataErrorEventHandler(ByVal ErrorNumber As Integer, ByRef Description As String, ByVal Scode As Integer, ByVal Source As String, ByVal HelpFile As String, ByVal HelpContext As Integer, ByRef fCancelDisplay As Boolean)
    ''' <summary>
    ''' fMoreData is ByRef alongside adStatus, so a handler returns a second value to the invoker.
    ''' </summary>
    Public Delegate Sub VB6EndOfRecordsetEventHandler(ByRef fMoreData As Boolean, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
    ''' <summary>
    ''' Fields is ByRef Object, so a handler may replace the whole value rather than only change its
    ''' contents.
    ''' </summary>
    Public Delegate Sub VB6FieldChangeCompleteEventHandler(ByVal cFields As Integer, ByRef Fields As Object, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
    ''' <summary>
    ''' pError is ByVal, so reassigning it inside a handler does not reach the invoker.
    ''' </summary>
    Public Delegate Sub VB6RecordChangeCompleteEventHandler(ByVal adReason As ADOEventReasonEnum, ByVal cRecords As Integer, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
    Public Delegate Sub VB6RecordsetChangeCompleteEventHandler(ByVal adReason As ADOEventReasonEnum, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
    Public Delegate Sub VB6WillChangeFieldEventHandler(ByVal cFields As Integer, ByRef Fields As Object, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
    ''' <summary>
    ''' With several handlers attached, each one sees the cancel value left by the previous one, and
    ''' the invoker gets the last one.
    ''' </summary>
    Public Delegate Sub VB6BindingCollectionErrorEventHandler(ByVal errNumber As Integer, ByVal description As String, ByVal bind As VB6Binding, ByRef cancel As Boolean)
End Namespace
