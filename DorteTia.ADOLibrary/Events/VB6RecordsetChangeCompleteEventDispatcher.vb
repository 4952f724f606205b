' Relays an ADO recordset-change-complete notification through a four-slot object array: 0 reason,
' 1 error, 2 event status, 3 recordset. EventHandler and the shared Raise fill the array and pass
' it on, then read slot 2 back into their ByRef status. Dispatch unpacks the four slots, invokes
' one handler and puts the possibly changed status back into slot 2.
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.Events

Namespace Events

Public Class VB6RecordsetChangeCompleteEventDispatcher
    Inherits VB6EventDispatcherBase

    Public Sub EventHandler(adReason As ADOEventReasonEnum,
                            pError As ADOError,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)
        Dim args() As Object = {adReason, pError, adStatus, pRecordset}
        Interceptor.DispatchEvent(args)
        adStatus = args(2)
    End Sub


    Public Overrides Sub Dispatch(handler As [Delegate], index As Int16, ParamArray args As Object())
        Dim adReason As ADOEventReasonEnum = args(0)
        Dim pError As ADOError = args(1)
        Dim adStatus As ADOEventStatusEnum = args(2)
        Dim pRecordset As ADORecordset = args(3)
        ' Index -1 calls the plain signature. Index 0 or higher calls ArrayEventHandler, which
        ' receives the index before the four values.
        If index < 0 Then
            CType(handler, VB6RecordsetChangeCompleteEventHandler).Invoke(
                adReason,
                pError,
                adStatus,
                pRecordset)
        Else
            CType(handler, ArrayEventHandler).Invoke(
                index,
                adReason,
                pError,
                adStatus,
                pRecordset)
        End If
        args(2) = adStatus ' update modified argument
    End Sub


    Public Delegate Sub ArrayEventHandler(ByRef index As Int16,
                                          adReason As ADOEventReasonEnum,
                                          pError As ADOError,
                                          ByRef adStatus As ADOEventStatusEnum,
                                          pRecordset As ADORecordset)

    ''' <summary>
    ''' Routes by sender and event name through VB6Utils.DispatchEvent instead of the inherited
    ''' Interceptor, with the same slot layout as EventHandler.
    ''' </summary>
    Public Shared Sub Raise(sender As IVB6Component, eventName As String, adReason As ADOEventReasonEnum,
                            pError As ADOError,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)

        Dim args() As Object = {adReason, pError, adStatus, pRecordset}
        VB6Utils.DispatchEvent(sender, eventName, args)
        adStatus = args(2)

    End Sub

End Class
End Namespace
