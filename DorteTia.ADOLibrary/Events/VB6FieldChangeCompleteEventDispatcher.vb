' Relays an ADO field-change-complete notification through a five-slot object array: 0 field
' count, 1 fields, 2 error, 3 event status, 4 recordset. EventHandler and the shared Raise fill
' the array and pass it on, then read slots 1 and 3 back. Dispatch unpacks the slots, calls one
' handler and stores slots 1 and 3 again.
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.Events

Namespace Events

Public Class VB6FieldChangeCompleteEventDispatcher
    Inherits VB6EventDispatcherBase

    ''' <summary>
    ''' Fields is typed Object, so whatever ends up in slot 1, including Nothing, replaces the
    ''' caller's value.
    ''' </summary>
    Public Sub EventHandler(cFields As Integer,
                            ByRef Fields As Object,
                            pError As ADOError,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)
        Dim args() As Object = {cFields, Fields, pError, adStatus, pRecordset}
        Interceptor.DispatchEvent(args)
        Fields = args(1)
        adStatus = args(3)
    End Sub


    Public Overrides Sub Dispatch(handler As [Delegate], index As Int16, ParamArray args As Object())
        Dim cFields As Integer = args(0)
        Dim Fields As Object = args(1)
        Dim pError As ADOError = args(2)
        Dim adStatus As ADOEventStatusEnum = args(3)
        Dim pRecordset As ADORecordset = args(4)
        ' With a negative index the plain handler signature is used. Otherwise ArrayEventHandler
        ' gets the index first, followed by the same five values in array order.
        If index < 0 Then
            CType(handler, VB6FieldChangeCompleteEventHandler).Invoke(
                cFields,
                Fields,
                pError,
                adStatus,
                pRecordset)
        Else
            CType(handler, ArrayEventHandler).Invoke(
                index,
                cFields,
                Fields,
                pError,
                adStatus,
                pRecordset)
        End If
        ' Only the ByRef pair is written back, so cFields, pError and pRecordset keep their
        ' original slot contents.
        args(1) = Fields
        args(3) = adStatus ' update modified argument
    End Sub


    Public Delegate Sub ArrayEventHandler(ByRef index As Int16,
                                          cFields As Integer,
                                          ByRef Fields As Object,
                                          pError As ADOError,
                                          ByRef adStatus As ADOEventStatusEnum,
                                          pRecordset As ADORecordset)

    ''' <summary>
    ''' Uses the same packing and copy-back as EventHandler, routed by sender and event name through
    ''' VB6Utils.DispatchEvent.
    ''' </summary>
    Public Shared Sub Raise(sender As IVB6Component, eventName As String, cFields As Integer,
                            ByRef Fields As Object,
                            pError As ADOError,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)

        Dim args() As Object = {cFields, Fields, pError, adStatus, pRecordset}
        VB6Utils.DispatchEvent(sender, eventName, args)
        Fields = args(1)
        adStatus = args(3)

    End Sub

End Class
End Namespace
