' Stand-in for the maker's VB6 support library (DorteTia.VB6Library): the Variant and runtime
' helpers that the ADO library calls (VB6Variant, VB6VariantMethods, VB6Array, VB6Support,
' VB6Config, VB6Errors, VB6Methods, DebugHelpers).
Imports System.Reflection

Namespace DorteTia.VB6Library

    ''' <summary>A VB6 Variant: a box around any value.</summary>
    Public Class VB6Variant

        Public Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal value As Object)
            Me.Value = value
        End Sub

        Public Shared Function ConvertToType(Of T)(ByVal v As VB6Variant) As T
            If v Is Nothing OrElse v.Value Is Nothing Then Return Nothing
            Return CType(v.Value, T)
        End Function

        Public Shared Function ConvertFromType(Of T)(ByVal o As T) As VB6Variant
            Return New VB6Variant(o)
        End Function

        Public Overrides Function ToString() As String
            If Value Is Nothing Then Return ""
            Return Value.ToString()
        End Function

    End Class

    ''' <summary>VB6's IsNull, IsEmpty and IsMissing for values that may be wrapped in a VB6Variant.</summary>
    Public Module VB6VariantMethods

        ''' <summary>The text that stands for an omitted Optional argument.</summary>
        Private Const MissingValueText As String = "(Missing Value)" & vbVerticalTab & vbFormFeed

        Public Function GetVB6VariantValue(ByVal value As Object) As Object
            Dim v As VB6Variant = TryCast(value, VB6Variant)
            If v IsNot Nothing Then Return GetVB6VariantValue(v.Value)
            Return value
        End Function

        Public Function IsNull6(ByVal value As Object) As Boolean
            Return TypeOf GetVB6VariantValue(value) Is DBNull
        End Function

        Public Function IsEmpty6(ByVal value As Object) As Boolean
            Return GetVB6VariantValue(value) Is Nothing
        End Function

        Public Function IsMissing6(ByVal value As Object) As Boolean
            value = GetVB6VariantValue(value)
            Return TypeOf value Is Missing OrElse (TypeOf value Is String AndAlso CStr(value) = MissingValueText)
        End Function

    End Module

    Public Interface IVB6Array
        Function ToArray() As Array
    End Interface

    ''' <summary>A VB6 array: a list of elements that can give a plain .NET array.</summary>
    Public Class VB6Array(Of T)
        Inherits List(Of T)
        Implements IVB6Array

        Public Sub New()
        End Sub

        Public Sub New(ByVal items As IEnumerable(Of T))
            MyBase.New(items)
        End Sub

        Public Shadows Function ToArray() As T()
            Return MyBase.ToArray()
        End Function

        Private Function IVB6Array_ToArray() As Array Implements IVB6Array.ToArray
            Return ToArray()
        End Function

    End Class

    Public NotInheritable Class VB6Support

        ''' <summary>The bytes of a string as VB6 kept them: UTF-16, two bytes a character.</summary>
        Public Shared Function StringToByteArray6(ByVal value As String) As Byte()
            If value Is Nothing Then Return New Byte() {}
            Return System.Text.Encoding.Unicode.GetBytes(value)
        End Function

        ''' <summary>Nothing becomes "", and the text stops at its first NUL character.</summary>
        Public Shared Function FixNullString0(ByVal value As String) As String
            If value Is Nothing Then Return ""
            Dim i As Integer = value.IndexOf(ChrW(0))
            If i >= 0 Then Return value.Substring(0, i)
            Return value
        End Function

    End Class

    Public NotInheritable Class VB6Config

        ''' <summary>Whether a member that the library does not support throws or is ignored.</summary>
        Public Shared Property ThrowOnUnsupportedMembers As Boolean = False

    End Class

    ''' <summary>VB6's run-time errors, raised through Err as VB6 code expects them.</summary>
    Public NotInheritable Class VB6Errors

        Public Shared Sub InvalidPropertyValue(Optional ByVal obj As Object = Nothing)
            Err.Raise(380, SourceOf(obj), "Invalid property value")
        End Sub

        Public Shared Sub InvalidProcedureCall(Optional ByVal obj As Object = Nothing)
            Err.Raise(5, SourceOf(obj), "Invalid procedure call or argument")
        End Sub

        Public Shared Sub UnsupportedMember(ByVal obj As Object, ByVal message As String)
            If VB6Config.ThrowOnUnsupportedMembers Then Throw New NotSupportedException(message)
        End Sub

        Private Shared Function SourceOf(ByVal obj As Object) As String
            If obj Is Nothing Then Return ""
            Return obj.GetType().Name
        End Function

    End Class

    Public Module VB6Methods

        ''' <summary>VB6's App object: the parts of it that callers read.</summary>
        Public NotInheritable Class VB6App

            Public Property HelpFile As String = ""

        End Class

        Public ReadOnly Property App6 As New VB6App

        Public Function MsgBox6(ByVal prompt As Object, Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal title As Object = Nothing) As MsgBoxResult
            Return MsgBox(prompt, buttons, title)
        End Function

    End Module

    Public NotInheritable Class DebugHelpers

        ''' <summary>Up to this level a ConditionalBreak writes its message to the trace listeners.</summary>
        Public Shared Property BreakLevel As Integer = 0

        Public Shared Sub ConditionalBreak(ByVal level As Integer, ByVal message As String)
            If level > BreakLevel Then Return
            Trace.WriteLine(message)
            If Debugger.IsAttached Then Debugger.Break()
        End Sub

    End Class

End Namespace
