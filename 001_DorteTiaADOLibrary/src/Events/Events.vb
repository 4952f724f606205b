Namespace Events
    ''' <summary>
    ''' adStatus is ByRef, so a status the handler sets reaches the caller.
    ''' </summary>
    Public Delegate Sub VB6WillChangeRecordEventHandler(ByVal adReason As ADOEventReasonEnum, ByVal cRecords As Integer, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
    Public Delegate Sub VB6WillChangeRecordsetEventHandler(ByVal adReason As ADOEventReasonEnum, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
End Namespace
