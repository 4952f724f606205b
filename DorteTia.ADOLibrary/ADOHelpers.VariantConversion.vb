Partial Friend Module ADOHelpers

    ' convert a value to a VB6 variant: a variant holds the value itself, and Null becomes
    ' Empty (Nothing) when asked
    Friend Function ToVB6VariantType(ByVal value As Object, ByVal convertNullToEmpty As Boolean) As Object
        value = GetRealValue(value)
        If convertNullToEmpty AndAlso TypeOf value Is DBNull Then Return Nothing
        Return value
    End Function

End Module
