' Stand-in for the maker's VB6 support library (DorteTia.VB6Library.Events): the VB6 event
' delegates of migrated controls and the dispatchers that raise them through VB6Utils.DispatchEvent.

Namespace DorteTia.VB6Library.Events

    Public Delegate Sub VB6EventHandler()
    Public Delegate Sub VB6ByrefShortEventHandler(ByRef value As Short)
    Public Delegate Sub VB6CancelEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub VB6MouseEventHandler(ByVal Button As Short, ByVal Shift As Short, ByVal X As Single, ByVal Y As Single)
    Public Delegate Sub VB6KeyEventHandler(ByRef KeyCode As Short, ByVal Shift As Short)
    Public Delegate Sub VB6KeyPressEventHandler(ByRef KeyAscii As Short)
    Public Delegate Sub VB6DragDropEventHandler(ByVal Source As System.Windows.Forms.Control, ByVal X As Single, ByVal Y As Single)
    Public Delegate Sub VB6DragOverEventHandler(ByVal Source As System.Windows.Forms.Control, ByVal X As Single, ByVal Y As Single, ByVal State As Short)
    Public Delegate Sub VB6OLEStartDragEventHandler(ByRef Data As VB6DataObject, ByRef AllowedEffects As Integer)
    Public Delegate Sub VB6OLECompleteDragEventHandler(ByRef Effect As Integer)
    Public Delegate Sub VB6OLEDragOverEventHandler(ByRef Data As VB6DataObject, ByRef Effect As Integer, ByRef Button As Short, ByRef Shift As Short, ByRef X As Single, ByRef Y As Single, ByRef State As Short)
    Public Delegate Sub VB6OLEGiveFeedbackEventHandler(ByRef Effect As Integer, ByRef DefaultCursors As Boolean)
    Public Delegate Sub VB6OLEDragDropEventHandler(ByRef Data As VB6DataObject, ByRef Effect As Integer, ByRef Button As Short, ByRef Shift As Short, ByRef X As Single, ByRef Y As Single)
    Public Delegate Sub VB6OLESetDataEventHandler(ByRef Data As VB6DataObject, ByRef DataFormat As Short)

    ''' <summary>Hands the arguments of an intercepted event to a dispatcher, for one handler.</summary>
    Public Class VB6EventInterceptor

        Public Sub New(ByVal dispatcher As VB6EventDispatcherBase, ByVal handler As [Delegate], ByVal index As Short)
            Me.Dispatcher = dispatcher
            Me.Handler = handler
            Me.Index = index
        End Sub

        Public ReadOnly Property Dispatcher As VB6EventDispatcherBase
        Public ReadOnly Property Handler As [Delegate]
        Public ReadOnly Property Index As Short

        Public Sub DispatchEvent(ByVal args As Object())
            Dispatcher.Dispatch(Handler, Index, args)
        End Sub

    End Class

    ''' <summary>
    ''' The base of an event's dispatcher: Dispatch calls a handler with the arguments unpacked
    ''' (the plain delegate for a single control, the array delegate with the index otherwise).
    ''' </summary>
    Public MustInherit Class VB6EventDispatcherBase

        Public Property Interceptor As VB6EventInterceptor

        Public MustOverride Sub Dispatch(ByVal handler As [Delegate], ByVal index As Short, ByVal ParamArray args As Object())

    End Class

    Public Class VB6EventDispatcher

        Public Shared Sub Raise(ByVal sender As Object, ByVal eventName As String)
            VB6Utils.DispatchEvent(sender, eventName)
        End Sub

    End Class

    Public Class VB6ByrefShortEventDispatcher

        Public Shared Sub Raise(ByVal sender As Object, ByVal eventName As String, ByRef value As Short)
            Dim args As Object() = {value}
            VB6Utils.DispatchEvent(sender, eventName, args)
            value = CShort(args(0))
        End Sub

    End Class

End Namespace
