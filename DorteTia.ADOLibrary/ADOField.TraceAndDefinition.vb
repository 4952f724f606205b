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

    ' takes over the column definition of the same field of another recordset (the one cloned)
    Friend Sub CopyDefinition(ByVal source As ADOField)
        m_Type = source.m_Type
        m_DefinedSize = source.m_DefinedSize
        m_Precision = source.m_Precision
        m_NumericScale = source.m_NumericScale
        m_Attributes = source.m_Attributes
    End Sub

    ' takes its column definition from its row of a stand-alone recordset's schema
    Friend Sub CopyDefinition(ByVal schemaRow As DataRow)
        m_Type = CType(schemaRow("ProviderType"), ADODataTypeEnum)
        m_DefinedSize = CInt(schemaRow("ColumnSize"))
        m_Precision = CInt(schemaRow("NumericPrecision"))
        m_NumericScale = CInt(schemaRow("NumericScale"))
    End Sub

End Class
