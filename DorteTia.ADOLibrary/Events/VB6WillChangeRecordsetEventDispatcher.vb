' Relays an ADO will-change-recordset notification through a three-slot object array: 0 reason, 1
' event status, 2 recordset. EventHandler and the shared Raise fill the array and pass it on, then
' read slot 1 back into their ByRef status. Dispatch unpacks the three slots, invokes one handler
' and puts the status back into slot 1.
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.Events

Namespace Events

Public Class VB6WillChangeRecordsetEventDispatcher
    Inherits VB6EventDispatcherBase

    Public Sub EventHandler(adReason As ADOEventReasonEnum,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)
        Dim args() As Object = {adReason, adStatus, pRecordset}
        Interceptor.DispatchEvent(args)
        adStatus = args(1)
    End Sub


    Public Overrides Sub Dispatch(handler As [Delegate], index As Int16, ParamArray args As Object())
        Dim adReason As ADOEventReasonEnum = args(0)
        Dim adStatus As ADOEventStatusEnum = args(1)
        Dim pRecordset As ADORecordset = args(2)
        ' A negative index selects the plain signature, and zero or more selects
        ' ArrayEventHandler. A handler of the other delegate type makes CType throw
        ' InvalidCastException.
        If index < 0 Then
            CType(handler, VB6WillChangeRecordsetEventHandler).Invoke(
                adReason,
                adStatus,
                pRecordset)
        Else
            CType(handler, ArrayEventHandler).Invoke(
                index,
                adReason,
                adStatus,
                pRecordset)
        End If
        args(1) = adStatus ' update modified argument
    End Sub


    Public Delegate Sub ArrayEventHandler(ByRef index As Int16,
                                          adReason As ADOEventReasonEnum,
                                          ByRef adStatus As ADOEventStatusEnum,
                                          pRecordset As ADORecordset)

    ''' <summary>
    ''' Uses the same layout and copy-back as EventHandler, routed by sender and event name through
    ''' VB6Utils.DispatchEvent.
    ''' </summary>
    Public Shared Sub Raise(sender As IVB6Component, eventName As String, adReason As ADOEventReasonEnum,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)

        Dim args() As Object = {adReason, adStatus, pRecordset}
        VB6Utils.DispatchEvent(sender, eventName, args)
        adStatus = args(1)

    End Sub

End Class
End Namespace
