' Relays an ADO record-change-complete notification through a five-slot object array: 0 reason, 1
' record count, 2 error, 3 event status, 4 recordset. EventHandler and the shared Raise fill the
' array and pass it on, then read back only slot 3, because adStatus is their single ByRef
' parameter. Dispatch unpacks the slots, invokes one handler and stores adStatus into slot 3.
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.Events

Namespace Events

Public Class VB6RecordChangeCompleteEventDispatcher
    Inherits VB6EventDispatcherBase

    Public Sub EventHandler(adReason As ADOEventReasonEnum,
                            cRecords As Integer,
                            pError As ADOError,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)
        ' Slot positions here must line up with the reads in Dispatch. Moving one element shifts
        ' every conversion there.
        Dim args() As Object = {adReason, cRecords, pError, adStatus, pRecordset}
        Interceptor.DispatchEvent(args)
        adStatus = args(3)
    End Sub


    Public Overrides Sub Dispatch(handler As [Delegate], index As Int16, ParamArray args As Object())
        ' Each assignment from Object converts a slot to its declared type. A slot holding a value
        ' of an unrelated type fails at this point, before any handler runs.
        Dim adReason As ADOEventReasonEnum = args(0)
        Dim cRecords As Integer = args(1)
        Dim pError As ADOError = args(2)
        Dim adStatus As ADOEventStatusEnum = args(3)
        Dim pRecordset As ADORecordset = args(4)
        ' A negative index picks the plain delegate, and any other value picks ArrayEventHandler.
        If index < 0 Then
            CType(handler, VB6RecordChangeCompleteEventHandler).Invoke(
                adReason,
                cRecords,
                pError,
                adStatus,
                pRecordset)
        Else
            CType(handler, ArrayEventHandler).Invoke(
                index,
                adReason,
                cRecords,
                pError,
                adStatus,
                pRecordset)
        End If
        args(3) = adStatus ' update modified argument
    End Sub


    Public Delegate Sub ArrayEventHandler(ByRef index As Int16,
                                          adReason As ADOEventReasonEnum,
                                          cRecords As Integer,
                                          pError As ADOError,
                                          ByRef adStatus As ADOEventStatusEnum,
                                          pRecordset As ADORecordset)

    Public Shared Sub Raise(sender As IVB6Component, eventName As String, adReason As ADOEventReasonEnum,
                            cRecords As Integer,
                            pError As ADOError,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)

        Dim args() As Object = {adReason, cRecords, pError, adStatus, pRecordset}
        VB6Utils.DispatchEvent(sender, eventName, args)
        adStatus = args(3)

    End Sub

End Class
End Namespace
