' Relays an ADO will-change-record notification through a four-slot object array: 0 reason, 1
' record count, 2 event status, 3 recordset. EventHandler and the shared Raise fill the array and
' pass it on, then read slot 2 back into their ByRef status. Dispatch unpacks the slots, invokes
' one handler and writes the status back into slot 2.
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.Events

Namespace Events

Public Class VB6WillChangeRecordEventDispatcher
    Inherits VB6EventDispatcherBase

    Public Sub EventHandler(adReason As ADOEventReasonEnum,
                            cRecords As Integer,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)
        Dim args() As Object = {adReason, cRecords, adStatus, pRecordset}
        Interceptor.DispatchEvent(args)
        ' Reading slot 2 after the call is the only route by which a status set during dispatch
        ' reaches this method's caller.
        adStatus = args(2)
    End Sub


    Public Overrides Sub Dispatch(handler As [Delegate], index As Int16, ParamArray args As Object())
        Dim adReason As ADOEventReasonEnum = args(0)
        Dim cRecords As Integer = args(1)
        Dim adStatus As ADOEventStatusEnum = args(2)
        Dim pRecordset As ADORecordset = args(3)
        ' A negative index selects the plain delegate, and any other value selects
        ' ArrayEventHandler with the index first.
        If index < 0 Then
            CType(handler, VB6WillChangeRecordEventHandler).Invoke(
                adReason,
                cRecords,
                adStatus,
                pRecordset)
        Else
            CType(handler, ArrayEventHandler).Invoke(
                index,
                adReason,
                cRecords,
                adStatus,
                pRecordset)
        End If
        args(2) = adStatus ' update modified argument
    End Sub


    Public Delegate Sub ArrayEventHandler(ByRef index As Int16,
                                          adReason As ADOEventReasonEnum,
                                          cRecords As Integer,
                                          ByRef adStatus As ADOEventStatusEnum,
                                          pRecordset As ADORecordset)

    Public Shared Sub Raise(sender As IVB6Component, eventName As String, adReason As ADOEventReasonEnum,
                            cRecords As Integer,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)

        Dim args() As Object = {adReason, cRecords, adStatus, pRecordset}
        VB6Utils.DispatchEvent(sender, eventName, args)
        adStatus = args(2)

    End Sub

End Class
End Namespace
