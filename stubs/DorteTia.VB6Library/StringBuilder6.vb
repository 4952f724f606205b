' Stand-in for the maker's VB6 support library (DorteTia.VB6Library): StringBuilder6, a string
' buffer that its callers use as if it were a String (=, &, &=, Mid, Len, Left, As String).
Imports System.Text

Namespace DorteTia.VB6Library

    Public Class StringBuilder6

        Private ReadOnly varBuffer As New StringBuilder()

        Public Sub New()
        End Sub

        Public Sub New(ByVal parValue As String)
            varBuffer.Append(parValue)
        End Sub

        Public ReadOnly Property Length As Integer
            Get
                Return varBuffer.Length
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return varBuffer.ToString()
        End Function

        Public Shared Widening Operator CType(ByVal parValue As String) As StringBuilder6
            Return New StringBuilder6(parValue)
        End Operator

        Public Shared Widening Operator CType(ByVal parValue As StringBuilder6) As String
            If parValue Is Nothing Then Return Nothing
            Return parValue.ToString()
        End Operator

        ' Appending in place keeps &= cheap; the left operand is handed back.
        Public Shared Operator &(ByVal parLeft As StringBuilder6, ByVal parRight As String) As StringBuilder6
            If parLeft Is Nothing Then parLeft = New StringBuilder6()
            parLeft.varBuffer.Append(parRight)
            Return parLeft
        End Operator

        Public Shared Operator &(ByVal parLeft As String, ByVal parRight As StringBuilder6) As StringBuilder6
            Return New StringBuilder6(parLeft & CStr(parRight))
        End Operator

        Public Shared Operator =(ByVal parLeft As StringBuilder6, ByVal parRight As String) As Boolean
            Return String.Equals(If(CStr(parLeft), ""), If(parRight, ""))
        End Operator

        Public Shared Operator <>(ByVal parLeft As StringBuilder6, ByVal parRight As String) As Boolean
            Return Not parLeft = parRight
        End Operator

    End Class

End Namespace
