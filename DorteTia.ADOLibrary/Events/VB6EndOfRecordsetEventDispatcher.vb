' Relays an ADO end-of-recordset notification through a three-slot object array: 0 more-data flag,
' 1 event status, 2 recordset. EventHandler and the shared Raise fill the array and pass it on,
' then read slots 0 and 1 back into their ByRef parameters. Dispatch unpacks the slots, calls one
' handler and stores the two ByRef values again.
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.Events

Namespace Events

Public Class VB6EndOfRecordsetEventDispatcher
    Inherits VB6EventDispatcherBase

    Public Sub EventHandler(ByRef fMoreData As Boolean,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)
        Dim args() As Object = {fMoreData, adStatus, pRecordset}
        Interceptor.DispatchEvent(args)
        fMoreData = args(0)
        adStatus = args(1)
    End Sub


    Public Overrides Sub Dispatch(handler As [Delegate], index As Int16, ParamArray args As Object())
        Dim fMoreData As Boolean = args(0)
        Dim adStatus As ADOEventStatusEnum = args(1)
        Dim pRecordset As ADORecordset = args(2)
        ' An index below zero means a single handler with the plain signature. Zero or above means
        ' ArrayEventHandler, which receives the index first.
        If index < 0 Then
            CType(handler, VB6EndOfRecordsetEventHandler).Invoke(
                fMoreData,
                adStatus,
                pRecordset)
        Else
            CType(handler, ArrayEventHandler).Invoke(
                index,
                fMoreData,
                adStatus,
                pRecordset)
        End If
        args(0) = fMoreData ' update modified argument
        args(1) = adStatus ' update modified argument
    End Sub


    ''' <summary>
    ''' The recordset is passed by value, so only the flag and the status can come back from a
    ''' handler.
    ''' </summary>
    Public Delegate Sub ArrayEventHandler(ByRef index As Int16,
                                          ByRef fMoreData As Boolean,
                                          ByRef adStatus As ADOEventStatusEnum,
                                          pRecordset As ADORecordset)

    Public Shared Sub Raise(sender As IVB6Component, eventName As String,
                            ByRef fMoreData As Boolean,
                            ByRef adStatus As ADOEventStatusEnum,
                            pRecordset As ADORecordset)

        Dim args() As Object = {fMoreData, adStatus, pRecordset}
        VB6Utils.DispatchEvent(sender, eventName, args)
        fMoreData = args(0)
        adStatus = args(1)

    End Sub

End Class
End Namespace
