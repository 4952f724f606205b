' Relays an ADO data-error notification through one seven-element object array with fixed slots: 0
' error number, 1 description, 2 scode, 3 source, 4 help file, 5 help context, 6 cancel-display
' flag. EventHandler and the shared Raise pack their arguments into that array and hand it on,
' then copy slots 1 and 6 back into their ByRef parameters. Dispatch unpacks the same slots,
' invokes one handler and stores slots 1 and 6 again, so edits a handler makes return through the
' array.
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.Events

Namespace Events

Public Class VB6AdoDataErrorEventDispatcher
    Inherits VB6EventDispatcherBase

    Public Sub EventHandler(ErrorNumber As Integer,
                            ByRef Description As String,
                            Scode As Integer,
                            Source As String,
                            HelpFile As String,
                            HelpContext As Integer,
                            ByRef fCancelDisplay As Boolean)
        Dim args() As Object = {ErrorNumber, Description, Scode, Source, HelpFile, HelpContext, fCancelDisplay}
        Interceptor.DispatchEvent(args)
        Description = args(1)
        fCancelDisplay = args(6)
    End Sub


    ''' <summary>
    ''' A negative index selects the plain handler signature, and any other value selects
    ''' ArrayEventHandler with the index passed first. For example, -1 calls the plain form and 3
    ''' passes 3 along. A handler of the other delegate type makes CType throw InvalidCastException.
    ''' </summary>
    Public Overrides Sub Dispatch(handler As [Delegate], index As Int16, ParamArray args As Object())
        Dim ErrorNumber As Integer = args(0)
        Dim Description As String = args(1)
        Dim Scode As Integer = args(2)
        Dim Source As String = args(3)
        Dim HelpFile As String = args(4)
        Dim HelpContext As Integer = args(5)
        Dim fCancelDisplay As Boolean = args(6)
        If index < 0 Then
            CType(handler, VB6AdoDataErrorEventHandler).Invoke(
                ErrorNumber,
                Description,
                Scode,
                Source,
                HelpFile,
                HelpContext,
                fCancelDisplay)
        Else
            CType(handler, ArrayEventHandler).Invoke(
                index,
                ErrorNumber,
                Description,
                Scode,
                Source,
                HelpFile,
                HelpContext,
                fCancelDisplay)
        End If
        ' A ParamArray given an existing array receives that array itself, so these writes are
        ' what the caller reads back.
        args(1) = Description
        args(6) = fCancelDisplay ' update modified argument
    End Sub


    Public Delegate Sub ArrayEventHandler(ByRef index As Int16,
                                          ErrorNumber As Integer,
                                          ByRef Description As String,
                                          Scode As Integer,
                                          Source As String,
                                          HelpFile As String,
                                          HelpContext As Integer,
                                          ByRef fCancelDisplay As Boolean)

    ''' <summary>
    ''' Packs and copies back like EventHandler, but routes by sender and event name through
    ''' VB6Utils.DispatchEvent.
    ''' </summary>
    Public Shared Sub Raise(sender As IVB6Component, eventName As String, ErrorNumber As Integer,
                            ByRef Description As String,
                            Scode As Integer,
                            Source As String,
                            HelpFile As String,
                            HelpContext As Integer,
                            ByRef fCancelDisplay As Boolean)

        Dim args() As Object = {ErrorNumber, Description, Scode, Source, HelpFile, HelpContext, fCancelDisplay}
        VB6Utils.DispatchEvent(sender, eventName, args)
        Description = args(1)
        fCancelDisplay = args(6)

    End Sub

End Class
End Namespace
