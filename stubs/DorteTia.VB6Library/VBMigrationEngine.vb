' Stand-in for the maker's migration tooling (DorteTia.VBMigrationEngine), which the support
' classes of migrated controls (VB6ObjectSupportBase) are given while a VB6 form is translated: a
' component's named properties, and the replacement of a binary property (held in the form's
' .frx bytes) by its value.

Namespace DorteTia.VB6Library

    ''' <summary>The base of a class that adjusts a control's properties while a form is translated.</summary>
    Public MustInherit Class VB6ObjectSupportBase

        Public MustOverride Function ParseProperties(ByVal objInfo As Object) As Object

    End Class

End Namespace

Namespace DorteTia.VBMigrationEngine

    ''' <summary>A control of a VB6 form and its properties by name.</summary>
    Public Class VBComponentInfo

        Public ReadOnly Property Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function GetPropertyValue(Of T)(ByVal name As String, ByVal defaultValue As T) As T
            Dim value As Object = Nothing
            If Properties.TryGetValue(name, value) AndAlso value IsNot Nothing Then Return CType(value, T)
            Return defaultValue
        End Function

        Public Sub RenameProperty(ByVal oldName As String, ByVal newName As String)
            Dim value As Object = Nothing
            If Not Properties.TryGetValue(oldName, value) Then Return
            Properties.Remove(oldName)
            Properties(newName) = value
        End Sub

    End Class

    ''' <summary>What a support class gets: the component and the bytes of the form's .frx file.</summary>
    Public Class ControlSupportInfo

        Public Property Component As New VBComponentInfo
        Public Property FileBytes As Byte()

    End Class

    Public NotInheritable Class ResourceUtils

        ''' <summary>
        ''' Replaces a property whose value is an offset into the .frx bytes ("file.frx":offset)
        ''' by the block stored there (a 4-byte length, then the data); False when there is none.
        ''' </summary>
        Public Shared Function ReplaceBinaryProperty(ByVal component As VBComponentInfo, ByVal name As String, ByVal fileBytes As Byte(), ByVal format As DorteTia.VB6Library.VB6BinaryFormat, ByVal defaultValue As Object) As Boolean
            Dim value As Object = Nothing
            If Not component.Properties.TryGetValue(name, value) OrElse value Is Nothing Then Return False
            Dim text As String = value.ToString()
            Dim colon As Integer = text.LastIndexOf(":"c)
            Dim offset As Integer
            If fileBytes Is Nothing OrElse colon < 0 OrElse Not Integer.TryParse(text.Substring(colon + 1), Globalization.NumberStyles.HexNumber, Nothing, offset) OrElse offset + 4 > fileBytes.Length Then
                component.Properties(name) = defaultValue
                Return False
            End If
            Dim length As Integer = BitConverter.ToInt32(fileBytes, offset)
            Dim data(Math.Max(0, Math.Min(length, fileBytes.Length - offset - 4)) - 1) As Byte
            Array.Copy(fileBytes, offset + 4, data, 0, data.Length)
            component.Properties(name) = data
            Return True
        End Function

    End Class

End Namespace
