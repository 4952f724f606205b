' ADOField stands for one column of an ADORecordset, found by its Index, and keeps no row data of
' its own. Value reads and writes the recordset's current row, goes through an optional
' DataFormat, and converts to and from VB6 variant forms. Size, scale, precision, type and
' attributes come from a local cache when it is set or the recordset is stand-alone; otherwise
' they come from the recordset's schema row for this index. Setters call the recordset's closed
' check before they store anything. The widening operators and the IConvertible members all go
' through Value, so they see formatted values.
Imports DorteTia.VB6Library
Imports DB = System.Data

''' <summary>
''' Represents a column of data
''' </summary>
''' <remarks></remarks>
<System.Serializable(), _
System.ComponentModel.DefaultProperty("Value"), _
System.Runtime.InteropServices.ProgId("ADOLibrary.Field"), VB6ObjectAttribute("ADODB.Field")> _
Public Class ADOField
    Inherits ADOElementBase
    Implements IConvertible

    ''' <summary>
    ''' The owning recordset and the column position. Every value and schema lookup in this class
    ''' goes through these two, so the Index must stay in step with the recordset's column order.
    ''' </summary>
    Friend ReadOnly Recordset As ADORecordset
    Friend ReadOnly Index As Integer

    Private m_Name As String
    ''' <summary>
    ''' A negative value means no local size has been set, so a recordset that is not stand-alone
    ''' reads ColumnSize from the schema instead. A stand-alone recordset returns the stored value
    ''' as it is.
    ''' </summary>
    Private m_DefinedSize As Integer = Integer.MinValue
    ''' <summary>
    ''' -1 means unset. The NumericScale getter raises it to 0 for stand-alone recordsets and reads
    ''' the schema otherwise. The same holds for m_Precision below.
    ''' </summary>
    Private m_NumericScale As Integer = -1
    Private m_Precision As Integer = -1
    ''' <summary>
    ''' adEmpty means the type is not resolved yet. The Type getter fills it from the schema's
    ''' ProviderType the first time it is read and keeps the result.
    ''' </summary>
    Friend m_Type As ADODataTypeEnum = ADODataTypeEnum.adEmpty
    ''' <summary>
    ''' -1 means the attribute bits have not been computed. The Attributes getter builds them once
    ''' from the schema row and caches them here.
    ''' </summary>
    Friend m_Attributes As Integer = -1
    Private m_DataFormat As VB6StdDataFormat
    Private BufferPosition As Long = 0
    Private m_HasDefaultValue As Boolean

    ''' <summary>
    ''' LibraryKind is copied from the recordset so that provider type mapping in the Type getter
    ''' uses the same library kind as its owner.
    ''' </summary>
    Friend Sub New(ByVal recordset As ADORecordset, ByVal name As String, ByVal index As Integer)
        m_Name = name
        Me.Recordset = recordset
        Me.Index = index
        Me.LibraryKind = recordset.LibraryKind
    End Sub

    Private Sub CheckRecordsetIsClosed()
        Recordset.CheckIsClosed()
    End Sub

    Private Sub CheckIsLongField()
        ' Guards GetChunk and AppendChunk. The bit comes from the Attributes getter, which may
        ' compute it from the schema's IsLong column.
        If (Me.Attributes And ADOFieldAttributeEnum.adFldLong) = 0 Then
            ADOException.InvalidContext()
        End If
    End Sub

    Private Function GetSchemaValue(ByVal name As String) As Object
        ' Indexing the DataRow by column name throws if the schema table has no such column.
        ' Callers here pass ColumnSize, NumericScale, NumericPrecision and ProviderType.
        Return Recordset.GetSchemaRow(Index)(name)
    End Function

    Private Sub SetSchemaValue(ByVal name As String, ByVal value As Object)
        Recordset.GetSchemaRow(Index)(name) = value
    End Sub

    ''' <summary>
    ''' Shadows hides any base member with the same name. Fixed-length adBinary counts here as well
    ''' as the variable and long binary types.
    ''' </summary>
    Friend Shadows Function IsLongBinaryField() As Boolean
        Return Me.Type = ADODataTypeEnum.adBinary OrElse Me.Type = ADODataTypeEnum.adVarBinary OrElse Me.Type = ADODataTypeEnum.adLongVarBinary
    End Function

    ''' <summary>
    ''' True only for a newly added row whose field is not nullable. Value and UnformattedValue pass
    ''' this result as the conversion flag to ToVB6VariantType.
    ''' </summary>
    Friend Function ConvertNullIntoEmpty() As Boolean
        Return Recordset.IsAddedRow() AndAlso Not Me.IsNullable()
    End Function

    Friend Function IsNullable() As Boolean
        Return (Me.Attributes And ADOFieldAttributeEnum.adFldIsNullable) <> 0
    End Function

    Friend Function IsKeyField() As Boolean
        Return (Me.Attributes And ADOFieldAttributeEnum.adFldKeyColumn) <> 0
    End Function

    Friend Function IsAutoincrement() As Boolean
        Return (Me.Attributes And ADOFieldAttributeEnum.adFldRowID) <> 0
    End Function

    Friend Function IsTimeStamp() As Boolean
        ' Both conditions are needed: the binary type and the row-version attribute bit.
        Return Me.Type = ADODataTypeEnum.adBinary AndAlso (Me.Attributes And ADOFieldAttributeEnum.adFldRowVersion) <> 0
    End Function

    ''' <summary>
    ''' Represents the name of the Field object.  
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Name() As String
        Get
            TraceMethodReturn(m_Name)
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' Value assigned to the Field object.  
    ''' </summary>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(0)> _
    Public Property Value() As Object
        Get
            ' The order is raw row value, then formatting, then variant conversion. m_DataFormat
            ' is tested directly instead of through the DataFormat property, so that reading Value
            ' does not create a format object.
            Dim fieldValue As Object = GetFieldValue()
            If Not (m_DataFormat Is Nothing) Then
                fieldValue = m_DataFormat.FormatValue(Me, fieldValue)
            End If
            Return ADOHelpers.ToVB6VariantType(fieldValue, ConvertNullIntoEmpty)
        End Get
        Set(ByVal value As Object)
            TraceMethod(value)
            ' The conversion uses Type, which may resolve the type from the schema on first use,
            ' before the value is written into the current row.
            Dim dbValue As Object = ADOHelpers.ConvertToDatabaseValue(Me.Type, value)
            SetFieldValue(dbValue)
        End Set
    End Property

    Private Function GetFieldValue() As Object
        Return Recordset.GetCurrentRowField(Index)
    End Function

    Private Sub SetFieldValue(ByVal value As Object)
        Recordset.SetCurrentRowField(Index, value)
        Return
    End Sub

    Friend ReadOnly Property UnformattedValue() As Object
        Get
            ' Skips DataFormat. ActualSize uses this path so that lengths count the stored data
            ' rather than the formatted text.
            Dim value As Object = GetFieldValue()
            Return ADOHelpers.ToVB6VariantType(value, ConvertNullIntoEmpty)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value in an updatable Recordset object before any changes are made 
    ''' to the underlying record in the database.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property OriginalValue() As Object
        Get
            Recordset.CheckIsUpdatable()
            Dim value As Object = GetOriginalFieldValue()
            ' Here the conversion flag depends only on nullability. Value also requires the row to
            ' be newly added.
            Return ADOHelpers.ToVB6VariantType(value, Not Me.IsNullable)
        End Get
    End Property

    Private Function GetOriginalFieldValue() As Object
        ' A DataRow that is newly added has no Original version, so such rows report DBNull here
        ' instead of throwing.
        If Recordset.CurrentDataViewRow.Row.HasVersion(DB.DataRowVersion.Original) Then
            Return Recordset.CurrentDataViewRow.Row(Index, DB.DataRowVersion.Original)
        Else
            Return DBNull.Value
        End If
    End Function

    ''' <summary>
    ''' Data value currently in the database for a given record. 
    ''' ReadOnly for client-side cursors.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property UnderlyingValue() As Object
        Get
            TraceMethod()
            Recordset.CheckIsUpdatable()
            Dim value As Object = GetUnderlyingFieldValue()
            Return ADOHelpers.ToVB6VariantType(value)
        End Get
    End Property

    Private Function GetUnderlyingFieldValue() As Object
        ' With no resync table, the underlying value falls back to the OriginalValue property,
        ' which also runs its own updatable check and conversion.
        If Recordset.ResyncTable Is Nothing Then
            Return OriginalValue
        Else
            Return Recordset.CurrentResyncTableRow(Index)
        End If
    End Function

    ''' <summary>
    ''' ReadOnly indicates the defined size of the Field object.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DefinedSize() As Integer
        Get
            TraceMethod()
            ' Example: a recordset that is not stand-alone with the default Integer.MinValue reads
            ' the schema's ColumnSize; after DefinedSize = 50 it returns 50 without touching the
            ' schema.
            If Recordset.IsStandAlone() OrElse m_DefinedSize >= 0 Then
                Return m_DefinedSize
            End If
            ' The schema value is an Object and is converted implicitly to Integer on return.
            Return GetSchemaValue("ColumnSize")
        End Get
        Set(ByVal value As Integer)
            TraceMethod(value)
            CheckRecordsetIsClosed()
            m_DefinedSize = value
            ' For recordsets backed by a schema, the new size is also written to the schema row so
            ' that other readers of ColumnSize see it.
            If Not Recordset.IsStandAlone() Then
                SetSchemaValue("ColumnSize", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates the degree of numeric scale of the Field object.  
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NumericScale() As Byte
        Get
            TraceMethod()
            ' Once set through the Byte setter, the value is between 0 and 255, so later reads
            ' always use the local copy.
            If Recordset.IsStandAlone() OrElse m_NumericScale >= 0 Then
                ' A stand-alone field that was never given one, as from SetDataTable, has 0.
                Return Math.Max(m_NumericScale, 0)
            End If
            Return GetSchemaValue("NumericScale")
        End Get
        Set(ByVal value As Byte)
            TraceMethod(value)
            CheckRecordsetIsClosed()
            ' The Byte widens into the Integer field, so any assigned value makes m_NumericScale
            ' non-negative.
            m_NumericScale = value
            If Not Recordset.IsStandAlone() Then
                SetSchemaValue("NumericScale", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates the degree of precision for Numeric values in the Field object. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Precision() As Byte
        Get
            TraceMethod()
            If Recordset.IsStandAlone() OrElse m_Precision >= 0 Then
                ' A stand-alone field that was never given one, as from SetDataTable, has 0.
                Return Math.Max(m_Precision, 0)
            End If
            Return GetSchemaValue("NumericPrecision")
        End Get
        Set(ByVal value As Byte)
            TraceMethod(value)
            CheckRecordsetIsClosed()
            ' Same rule as NumericScale: after any assignment the local precision wins over the
            ' schema's NumericPrecision.
            m_Precision = value
            If Not Recordset.IsStandAlone() Then
                SetSchemaValue("NumericPrecision", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the field's dynamic properties from its schema row. BASECOLUMNNAME, BASETABLENAME and
    ''' IsKey are optional columns: when a column is missing or DBNull, the property falls back to
    ''' an empty string or False.
    ''' </summary>
    Protected Friend Overrides Sub RefreshProperties(ByVal properties As ADOProperties)
        Dim requiredProperty As ADOPropertyAttributesEnum = ADOPropertyAttributesEnum.adPropRequired
        Dim notSupportedProperty As ADOPropertyAttributesEnum = ADOPropertyAttributesEnum.adPropNotSupported
        Dim fieldSchema As DB.DataRow = Recordset.GetSchemaRow(Index)

        Dim basecatalogname As String = Recordset.BaseCatalogName
        Dim basecolumnname As String = ""
        If fieldSchema.Table.Columns.Contains("BaseColumnName") AndAlso Not ADOHelpers.IsDBNull(fieldSchema("BaseColumnName")) Then
            basecolumnname = CStr(fieldSchema("BaseColumnName"))
        End If
        ' Read without a Contains or DBNull check, so the schema table must supply a non-null
        ' IsAutoIncrement value.
        Dim isAutoIncrement As Boolean = CBool(fieldSchema("IsAutoIncrement"))
        Dim basetablename As String = ""
        If fieldSchema.Table.Columns.Contains("BaseTableName") AndAlso Not ADOHelpers.IsDBNull(fieldSchema("BaseTableName")) Then
            basetablename = CStr(fieldSchema("BaseTableName"))
        End If
        Dim isKeyColumn As Boolean = False
        If fieldSchema.Table.Columns.Contains("IsKey") AndAlso Not ADOHelpers.IsDBNull(fieldSchema("IsKey")) Then
            isKeyColumn = CBool(fieldSchema("IsKey"))
        End If
        properties.Add("BASECOLUMNNAME", ADODataTypeEnum.adVarWChar, requiredProperty, basecolumnname)
        properties.Add("BASETABLENAME", ADODataTypeEnum.adVarWChar, requiredProperty, basetablename)
        properties.Add("BASECATALOGNAME", ADODataTypeEnum.adVarWChar, requiredProperty, basecatalogname)
        properties.Add("KEYCOLUMN", ADODataTypeEnum.adBoolean, requiredProperty, isKeyColumn)
        properties.Add("ISAUTOINCREMENT", ADODataTypeEnum.adBoolean, requiredProperty, isAutoIncrement)

        ' Fixed placeholder values for the properties that are registered below as
        ' adPropNotSupported.
        Dim relationCondition As String = ""
        Dim calculationInfo As String = ""
        Dim optimize As Boolean = False

        Dim baseschemaName As String = ""
        ' This column is read without a Contains check, so it must exist, but it may hold DBNull,
        ' which gives an empty name.
        If Not ADOHelpers.IsDBNull(fieldSchema("BaseSchemaName")) Then
            baseschemaName = CStr(fieldSchema("BaseSchemaName"))
        End If
        properties.Add("BASESCHEMANAME", ADODataTypeEnum.adVarWChar, notSupportedProperty, baseschemaName)
        properties.Add("RELATIONCONDITIONS", ADODataTypeEnum.adVarBinary, notSupportedProperty, relationCondition)
        properties.Add("CALCULATIONINFO", ADODataTypeEnum.adVarBinary, notSupportedProperty, calculationInfo)
        properties.Add("OPTIMIZE", ADODataTypeEnum.adBoolean, notSupportedProperty, optimize)
    End Sub

    ''' <summary>
    ''' Indicates the data type of the Field object. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Type() As ADODataTypeEnum
        Get
            TraceMethod()
            ' A closed recordset always reports adEmpty, even if a type is already cached.
            If Not Recordset.IsOpen() Then
                Return ADODataTypeEnum.adEmpty
            End If

            'Backwards compatibility
            If m_Type = ADODataTypeEnum.adEmpty AndAlso Not Recordset.IsStandAlone() Then
                Dim providerType As Integer = GetSchemaValue("ProviderType")
                ' DefinedSize is passed in, which may itself read the schema's ColumnSize. The
                ' mapped result stays cached until the setter replaces it.
                m_Type = ADOHelpers.FromProviderDataType(providerType, LibraryKind, DefinedSize, Recordset.ActiveADOConnection)
            End If

            Return m_Type
        End Get
        Set(ByVal value As ADODataTypeEnum)
            TraceMethod(value)
            CheckRecordsetIsClosed()
            ADOHelpers.EvalStandaloneFieldAttributes(value, 0)
            m_Type = value
            If Not Recordset.IsStandAlone() Then
                ' The ADO enum value is stored in the schema's ProviderType column. The getter
                ' will not map it again, because m_Type is no longer adEmpty, unless adEmpty
                ' itself was assigned.
                SetSchemaValue("ProviderType", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates one or more characteristics of the Field object. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property Attributes() As Integer
        Get
            TraceMethod()
            ' Cached result. Assigning -1 through the setter makes the next read recompute the
            ' bits from the schema.
            If m_Attributes <> -1 Then Return m_Attributes
            ' Starts from 0 before the bits are OR-ed in. m_Attributes is passed ByRef, so each
            ' helper updates the cache directly.
            m_Attributes = 0

            Dim row As DB.DataRow = Recordset.GetSchemaRow(Index)

            ExtractAttributeBit(m_Attributes, row, "IsLong", ADOFieldAttributeEnum.adFldLong)
            ExtractAttributeBit(m_Attributes, row, "AllowDBNull", ADOFieldAttributeEnum.adFldIsNullable)
            ExtractAttributeBit(m_Attributes, row, "IsKey", ADOFieldAttributeEnum.adFldKeyColumn)
            ExtractAttributeBit(m_Attributes, row, "IsRowVersion", ADOFieldAttributeEnum.adFldRowVersion)
            ExtractAttributeBit(m_Attributes, row, "IsAutoincrement", ADOFieldAttributeEnum.adFldRowID)

            ' Trace: IsReadOnly True sets the bit and the XOR then clears it; False or DBNull
            ' leaves it clear and the XOR sets it. If the column is missing, the exception comes
            ' before the XOR, so the bit stays off.
            ExtractAttributeBit(m_Attributes, row, "IsReadOnly", ADOFieldAttributeEnum.adFldUnknownUpdatable, True)

            ExtractFixedAttribute(m_Attributes, row)

            ' The defer bit is added only for long fields read through a server cursor.
            If (m_Attributes And ADOFieldAttributeEnum.adFldLong) <> 0 AndAlso Recordset.IsServerCursor() Then
                m_Attributes = m_Attributes Or ADOFieldAttributeEnum.adFldMayDefer
            End If

            ' A nullable field is always also marked as one that may be null.
            If (m_Attributes And ADOFieldAttributeEnum.adFldIsNullable) <> 0 Then
                m_Attributes = m_Attributes Or ADOFieldAttributeEnum.adFldMayBeNull
            End If

            Return m_Attributes
        End Get
        Set(ByVal value As Integer)
            TraceMethod(value)
            CheckRecordsetIsClosed()
            m_Attributes = value
        End Set
    End Property

    Private Sub ExtractAttributeBit(ByRef attribute As Integer, ByVal row As DB.DataRow, ByVal fieldName As String, ByVal flag As ADOFieldAttributeEnum, Optional ByVal reverseBit As Boolean = False)
        ' Any failure, such as a missing schema column or a value that cannot be made Boolean, is
        ' swallowed and leaves the attribute as it was.
        Try
            If Not DBNull.Value.Equals(row(fieldName)) AndAlso CBool(row(fieldName)) Then
                attribute = attribute Or flag
            End If

            If reverseBit Then
                attribute = attribute Xor flag
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ExtractFixedAttribute(ByRef attribute As Integer, ByVal row As DB.DataRow)
        Try
            ' Provider type codes numerically below adVarChar are treated as fixed length. A
            ' missing or non-numeric ProviderType is swallowed and no bit is set.
            If Not DBNull.Value.Equals(row("ProviderType")) AndAlso CInt(row("ProviderType")) < ADODataTypeEnum.adVarChar Then
                attribute = attribute Or ADOFieldAttributeEnum.adFldFixed
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Indicates the actual size of the Field object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ActualSize() As Integer
        Get
            Recordset.CheckRecordExists(False)
            Dim value As Object = UnformattedValue
            ' A null value has size 0 whatever its type.
            If VB6VariantMethods.IsNull6(value) Then
                Return 0
            End If

            Select Case Me.Type
                Case ADODataTypeEnum.adLongVarBinary, ADODataTypeEnum.adVarBinary
                    ' The variant is unwrapped to get the underlying array, whose element count is
                    ' the size.
                    Return DirectCast(ADOHelpers.FromVB6VariantType(value), Array).Length
                Case ADODataTypeEnum.adChar, ADODataTypeEnum.adVarChar, ADODataTypeEnum.adLongVarChar
                    Return CStr(value).Length
                Case ADODataTypeEnum.adWChar, ADODataTypeEnum.adVarWChar, ADODataTypeEnum.adLongVarWChar
                    ' Wide characters count two bytes each. Example: adVarWChar "abc" gives 6,
                    ' while adVarChar "abc" gives 3.
                    Return CStr(value).Length * 2
                Case Else
                    ' Other types, such as numeric ones, report their defined size instead of a
                    ' measured one.
                    Return DefinedSize
            End Select
        End Get
    End Property

    Public Property DataFormat() As VB6StdDataFormat
        Get
            ' Reading this property creates a format object on first use. From then on
            ' m_DataFormat is never Nothing, so every read of Value passes through FormatValue.
            If m_DataFormat Is Nothing Then
                m_DataFormat = New VB6StdDataFormat
            End If
            Return m_DataFormat
        End Get
        Set(ByVal value As VB6StdDataFormat)
            TraceMethod(value)
            m_DataFormat = value
        End Set
    End Property

    ''' <summary>
    ''' This member isn't supported and always returns 0. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Obsolete("The Status property isn't supported. This replacement property always returns 0.")> _
    Public ReadOnly Property Status() As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Returns all or a portion of the contents of a large data field. 
    ''' </summary>
    ''' <param name="length"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetChunk(ByVal length As Integer) As Object
        TraceMethod(length)
        ' Fails through ADOException.InvalidContext unless the field has the adFldLong attribute.
        ' The chunk is read by the recordset for this column index.
        CheckIsLongField()
        Return Recordset.GetLongFieldChunk(Index, length)
    End Function

    ''' <summary>
    ''' Copies data to a large field that has a Long Binary or Long Character data type. 
    ''' </summary>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Public Sub AppendChunk(ByVal data As Object)
        ' The argument is unwrapped from any variant wrapper first, so tracing and the recordset
        ' both get the real data.
        data = ADOHelpers.GetRealValue(data)
        TraceMethod(data)
        CheckIsLongField()
        Recordset.AppendLongFieldChunk(Index, data)
    End Sub

    Public Property HasDefaultValue() As Boolean
        Get
            ' A plain stored flag. Nothing in this class reads it.
            Return m_HasDefaultValue
        End Get
        Set(ByVal value As Boolean)
            m_HasDefaultValue = value
        End Set
    End Property

    Public Shared Widening Operator CType(ByVal var As VB6Variant) As ADOField
        Return VB6Variant.ConvertToType(Of ADOField)(var)
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOField) As VB6Variant
        Return VB6Variant.ConvertFromType(Of ADOField)(obj)
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOField) As [Byte]
        ' These operators return the Object from Value through implicit late-bound conversion, so
        ' DataFormat formatting and the variant conversion apply before the numeric, date or
        ' string conversion.
        Return obj.Value
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOField) As Short
        Return obj.Value
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOField) As Integer
        Return obj.Value
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOField) As Long
        Return obj.Value
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOField) As Single
        Return obj.Value
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOField) As Double
        Return obj.Value
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOField) As Decimal
        Return obj.Value
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOField) As Date
        Return obj.Value
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOField) As String
        Return obj.Value
    End Operator

    Private ReadOnly Property IConvertibleValue() As System.IConvertible
        Get
            ' A Value that does not implement IConvertible, such as a byte array, gives Nothing
            ' here, and the conversion members below then have no object to call.
            Return TryCast(Me.Value, System.IConvertible)
        End Get
    End Property

    Private Function System_IConvertible_GetTypeCode() As System.TypeCode Implements System.IConvertible.GetTypeCode
        ' The field reports itself as Object, while each To... member below converts the current
        ' Value through IConvertibleValue.
        Return TypeCode.Object
    End Function

    Private Function System_IConvertible_ToBoolean(ByVal provider As System.IFormatProvider) As Boolean Implements System.IConvertible.ToBoolean
        Return IConvertibleValue.ToBoolean(provider)
    End Function

    Private Function System_IConvertible_ToByte(ByVal provider As System.IFormatProvider) As Byte Implements System.IConvertible.ToByte
        Return IConvertibleValue.ToByte(provider)
    End Function

    Private Function System_IConvertible_ToChar(ByVal provider As System.IFormatProvider) As Char Implements System.IConvertible.ToChar
        Return IConvertibleValue.ToChar(provider)
    End Function

    Private Function System_IConvertible_ToDateTime(ByVal provider As System.IFormatProvider) As Date Implements System.IConvertible.ToDateTime
        Return IConvertibleValue.ToDateTime(provider)
    End Function

    Private Function System_IConvertible_ToDecimal(ByVal provider As System.IFormatProvider) As Decimal Implements System.IConvertible.ToDecimal
        Return IConvertibleValue.ToDecimal(provider)
    End Function

    Private Function System_IConvertible_ToDouble(ByVal provider As System.IFormatProvider) As Double Implements System.IConvertible.ToDouble
        Return IConvertibleValue.ToDouble(provider)
    End Function

    Private Function System_IConvertible_ToInt16(ByVal provider As System.IFormatProvider) As Short Implements System.IConvertible.ToInt16
        Return IConvertibleValue.ToInt16(provider)
    End Function

    Private Function System_IConvertible_ToInt32(ByVal provider As System.IFormatProvider) As Integer Implements System.IConvertible.ToInt32
        Return IConvertibleValue.ToInt32(provider)
    End Function

    Private Function System_IConvertible_ToInt64(ByVal provider As System.IFormatProvider) As Long Implements System.IConvertible.ToInt64
        Return IConvertibleValue.ToInt64(provider)
    End Function

    Private Function System_IConvertible_ToSByte(ByVal provider As System.IFormatProvider) As SByte Implements System.IConvertible.ToSByte
        Return IConvertibleValue.ToSByte(provider)
    End Function

    Private Function System_IConvertible_ToSingle(ByVal provider As System.IFormatProvider) As Single Implements System.IConvertible.ToSingle
        Return IConvertibleValue.ToSingle(provider)
    End Function

    Private Function System_IConvertible_ToString(ByVal provider As System.IFormatProvider) As String Implements System.IConvertible.ToString
        Return IConvertibleValue.ToString(provider)
    End Function

    Private Function System_IConvertible_ToType(ByVal conversionType As System.Type, ByVal provider As System.IFormatProvider) As Object Implements System.IConvertible.ToType
        Return IConvertibleValue.ToType(conversionType, provider)
    End Function

    Private Function System_IConvertible_ToUInt16(ByVal provider As System.IFormatProvider) As UShort Implements System.IConvertible.ToUInt16
        Return IConvertibleValue.ToUInt16(provider)
    End Function

    Private Function System_IConvertible_ToUInt32(ByVal provider As System.IFormatProvider) As UInteger Implements System.IConvertible.ToUInt32
        Return IConvertibleValue.ToUInt32(provider)
    End Function

    Private Function System_IConvertible_ToUInt64(ByVal provider As System.IFormatProvider) As ULong Implements System.IConvertible.ToUInt64
        Return IConvertibleValue.ToUInt64(provider)
    End Function
End Class
