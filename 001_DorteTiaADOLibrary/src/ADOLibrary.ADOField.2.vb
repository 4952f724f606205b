Imports System.Reflection

Partial Public Class ADOField

    ' traces the property or method that called this one, with its arguments
    Private Sub TraceMethod(ByVal ParamArray args() As Object)
        ADOTrace.TraceMember(Me, Missing.Value, args)
    End Sub

    ' traces the property or method that called this one, with the value it returns
    Private Sub TraceMethodReturn(ByVal returnValue As Object)
        ADOTrace.TraceMember(Me, returnValue, New Object() {})
    End Sub

End Class
