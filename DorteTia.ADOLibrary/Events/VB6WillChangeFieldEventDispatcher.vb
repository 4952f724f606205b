' Relays an ADO will-change-field notification through a four-slot object array: 0 field count, 1
' fields, 2 event status, 3 recordset. EventHandler and the shared Raise fill the array and pass
' it on, then read slots 1 and 2 back into their ByRef parameters. Dispatch unpacks the slots,
' invokes one handler and stores the fields object and status again.
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.Events

Namespace Events

Public Class VB6WillChangeFieldEventDispatcher
    Inherits VB6EventDispatcherBase

    Public Sub EventHandler(cFields As Integer,
                            ByRef Fields As Object,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)
        Dim args() As Object = {cFields, Fields, adStatus, pRecordset}
        Interceptor.DispatchEvent(args)
        Fields = args(1)
        adStatus = args(2)
    End Sub


    Public Overrides Sub Dispatch(handler As [Delegate], index As Int16, ParamArray args As Object())
        Dim cFields As Integer = args(0)
        ' Fields stays an untyped Object, so no conversion happens here and a handler may swap in
        ' a different object.
        Dim Fields As Object = args(1)
        Dim adStatus As ADOEventStatusEnum = args(2)
        Dim pRecordset As ADORecordset = args(3)
        If index < 0 Then
            CType(handler, VB6WillChangeFieldEventHandler).Invoke(
                cFields,
                Fields,
                adStatus,
                pRecordset)
        Else
            CType(handler, ArrayEventHandler).Invoke(
                index,
                cFields,
                Fields,
                adStatus,
                pRecordset)
        End If
        args(1) = Fields
        args(2) = adStatus ' update modified argument
    End Sub


    ''' <summary>
    ''' The index is ByRef in this signature, but Dispatch passes its own parameter and never writes
    ''' it into args. A handler's change to it therefore stays local.
    ''' </summary>
    Public Delegate Sub ArrayEventHandler(ByRef index As Int16,
                                          cFields As Integer,
                                          ByRef Fields As Object,
                                          ByRef adStatus As ADOEventStatusEnum,
                                          pRecordset As ADORecordset)

    Public Shared Sub Raise(sender As IVB6Component, eventName As String, cFields As Integer,
                            ByRef Fields As Object,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)

        Dim args() As Object = {cFields, Fields, adStatus, pRecordset}
        VB6Utils.DispatchEvent(sender, eventName, args)
        Fields = args(1)
        adStatus = args(2)

    End Sub

End Class
End Namespace
