Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.ComponentModel
Imports DorteTia.VB6Library

''' <summary>
''' Fields of a recordset, built from its data reader or data table when the recordset is open.
''' </summary>
<Serializable, VB6ObjectAttribute("ADODB.Fields"), DefaultProperty("Item")>
Public Class ADOFields

    Inherits ADOCollection(Of ADOField)

#Region "Fields"

    Protected Friend ReadOnly Recordset As ADORecordset

#End Region

#Region "Constructor"

    ''' <summary>
    ''' A closed recordset yields an empty collection, which Append and Delete can then edit. An
    ''' open recordset with no DataTable (outside forward-only mode) also yields no fields.
    ''' </summary>
    Protected Friend Sub New(ByVal recordset As ADORecordset)
        MyBase.New(True)

        Me.Recordset = recordset
        recordset.CheckMemberIsAvailable()

        ' The Fields collection can be populated only with an open Recordset.
        If Not recordset.IsOpen() Then Exit Sub

        ' Dispatch the creation of fields between the Forward Only and the generic methods.
        If recordset.IsForwardOnlyReadOnly() Then
            CreateFromDataReader(Recordset.DataReader)
        Else
            If recordset.DataTable IsNot Nothing Then CreateFromDataTable(Recordset.DataTable)
        End If
    End Sub

    Private Sub CreateFromDataReader(ByVal reader As DbDataReader)
        ' VisibleFieldCount leaves out hidden columns. Each field's index is its ordinal among
        ' the visible columns.
        For i As Integer = 0 To reader.VisibleFieldCount - 1
            Dim fieldName As String = reader.GetName(i)
            Dim field As New ADOField(Recordset, fieldName, i)
            Add(field, fieldName)
        Next
    End Sub

    Private Sub CreateFromDataTable(ByVal table As DataTable)
        For i As Integer = 0 To table.Columns.Count - 1
            Dim fieldName As String = table.Columns(i).ColumnName
            Dim field As New ADOField(Recordset, fieldName, i)
            Add(field, fieldName)
        Next
    End Sub

    ''' <summary>
    ''' Append and Delete are allowed only while the recordset is closed. Otherwise they raise
    ''' InvalidContext.
    ''' </summary>
    Private Sub CheckRecordsetIsClosed()
        ' This method is called by Append and Delete, to check that the Fields collection is read/write.
        If Recordset.IsOpen() Then ADOException.InvalidContext()
    End Sub

#End Region

#Region "Helper methods"

    ''' <summary>
    ''' Strings are always looked up as names, so "1" means a field named "1", not index 1.
    ''' Numbers must fall in 0 to Count − 1; with three fields, 0 to 2 are valid. Anything else
    ''' raises WrongCollectionIndex.
    ''' </summary>
    Friend Function GetFieldIndex(ByVal fieldNameOrIndex As Object) As Integer
        fieldNameOrIndex = ADOHelpers.GetRealValue(fieldNameOrIndex)

        Dim fieldName As String = TryCast(fieldNameOrIndex, String)
        If fieldName IsNot Nothing Then Return Me(fieldName).Index

        If IsNumeric(fieldNameOrIndex) Then
            Dim index As Integer = CInt(fieldNameOrIndex)
            ' When specified by index, the numbering is zero-based.
            If index >= 0 AndAlso index < Count Then Return index
        End If

        ' Neither valid name nor valid index.
        ADOException.WrongCollectionIndex()
    End Function

    ''' <summary>
    ''' With acceptNothing, Nothing means every field; with Count 3 that gives {0,1,2}. An
    ''' Integer() array is returned without a range check. An Object() array is resolved item by
    ''' item. Any other input, including Nothing without acceptNothing, raises WrongArgument.
    ''' </summary>
    Friend Function GetFieldIndexes(ByVal fieldNamesOrIndexes As Object, Optional ByVal acceptNothing As Boolean = False) As Integer()
        fieldNamesOrIndexes = ADOHelpers.GetRealValue(fieldNamesOrIndexes)

        ' Special case for no arguments.
        If fieldNamesOrIndexes Is Nothing AndAlso acceptNothing Then
            Dim allIndexes(Count - 1) As Integer
            For i As Integer = 0 To Count - 1
                allIndexes(i) = i
            Next
            Return allIndexes
        End If

        ' Special case for an array of integers.
        If TypeOf fieldNamesOrIndexes Is Integer() Then
            Return DirectCast(fieldNamesOrIndexes, Integer())
        End If

        fieldNamesOrIndexes = ADOHelpers.GetRealValue(fieldNamesOrIndexes)
        Dim namesOrIndexes As Object() = TryCast(fieldNamesOrIndexes, Object())
        If namesOrIndexes Is Nothing Then
            ADOException.WrongArgument()
        End If

        Dim indexes(namesOrIndexes.Length - 1) As Integer
        For i As Integer = 0 To namesOrIndexes.Length - 1
            indexes(i) = GetFieldIndex(namesOrIndexes(i))
        Next

        Return indexes
    End Function

#End Region

#Region "Friend properties"

    ''' <summary>
    ''' Computed once per instance and cached. ContainsNonNullableKey is set only while this
    ''' list is built, so it reads False until KeyFields has been read.
    ''' </summary>
    Friend ReadOnly Property KeyFields As ADOField()
        Get
            If m_KeyFields Is Nothing Then
                Dim values As New List(Of ADOField)
                For Each field As ADOField In Me
                    If field.IsKeyField() Then
                        values.Add(field)
                        ' Remember if the key set contains at least a NOT NULL field or COLUMN_NULLABLE = False,
                        ' so that we can correctly handle the support for Find methods.
                        If Not field.IsNullable() Then ContainsNonNullableKey = True
                    End If
                Next field
                m_KeyFields = values.ToArray()
            End If
            Return m_KeyFields
        End Get
    End Property

    ''' <summary>
    ''' Only key fields are searched, and the first autoincrement one wins. The flag caches a
    ''' Nothing result as well, so the search is not repeated.
    ''' </summary>
    Friend ReadOnly Property AutoIncrementField As ADOField
        Get
            If Not AutoIncrementFieldIsValid Then
                For Each field As ADOField In KeyFields
                    If field.IsAutoincrement() Then
                        m_AutoIncrementField = field
                        Exit For
                    End If
                Next
                AutoIncrementFieldIsValid = True
            End If
            Return m_AutoIncrementField
        End Get
    End Property

#End Region

#Region "Private fields of Friend properties"

    Private m_KeyFields() As ADOField
    Friend ContainsNonNullableKey As Boolean
    Private m_AutoIncrementField As ADOField
    Private AutoIncrementFieldIsValid As Boolean

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Needs a closed recordset and a Nothing fieldValue. Binary types and adVarNumeric also
    ''' need a definedSize greater than zero.
    ''' </summary>
    Public Sub Append(ByVal name As String, ByVal type As ADODataTypeEnum, Optional ByVal definedSize As Integer = 0,
                      Optional ByVal attrib As ADOFieldAttributeEnum = ADOFieldAttributeEnum.adFldUnspecified,
                      Optional ByVal fieldValue As Object = Nothing)
        ' Ensure that we deal with native types and not with something else.
        fieldValue = ADOHelpers.GetRealValue(fieldValue)

        ADOTrace.TraceMethod(Me, name, type, definedSize, attrib, fieldValue)

        ' Ensure the Fields collection is read/write.
        CheckRecordsetIsClosed()

        ' FieldValue is not supported.
        If fieldValue IsNot Nothing Then ADOException.WrongArgument()

        If attrib = ADOFieldAttributeEnum.adFldUnspecified Then
            ' Use Field Attribute Enum value 0, even if the appropriate flag is not documented in any ADO Enum,
            ' and not even in MSDN documentation, so that the created field can be tested for MayBeEmpty = False.
            attrib = CType(0, ADOFieldAttributeEnum)
        End If

        ' Some data types don't need the DefinedSize parameter, while some others do.
        If type = ADODataTypeEnum.adLongVarBinary OrElse type = ADODataTypeEnum.adBinary OrElse
            type = ADODataTypeEnum.adVarBinary OrElse type = ADODataTypeEnum.adVarNumeric Then
            If definedSize <= 0 Then
                ADOException.WrongArgument()
            End If
        End If

        ' Create the new Field and set all Properties.
        Dim field As New ADOField(Recordset, name, Count)
        field.Type = type
        field.DefinedSize = definedSize
        field.Attributes = attrib

        ' A negative DefinedSize is stored as zero.
        If definedSize < 0 Then
            field.DefinedSize = 0
        End If

        ' For both date/time data types and for adNumeric, the ADO provider returns Precision and NumericScale set to zero, 
        ' even if the Field Object returns non-zero values.
        field.NumericScale = 0
        field.Precision = 0
        If fieldValue IsNot Nothing Then
            field.Value = fieldValue
        End If

        ' The field is keyed by its own Name.
        Add(field, field.Name)
    End Sub

    Public Sub Delete(ByVal index As Object)
        ' Ensure the Fields collection is read/write.
        CheckRecordsetIsClosed()

        index = ADOHelpers.GetRealValue(index)
        ADOTrace.TraceMethod(Me, index)
        Remove(index)
    End Sub

    Public Sub Refresh()
        ADOTrace.TraceMethod(Me)
        ' Recreate all values.
        If Recordset.IsOpen() Then Recordset.m_Fields = Nothing
    End Sub

#End Region

#Region "Public methods only available in a Record"

    <Obsolete("The Update, CancelUpdate, and Resync methods of the Fields collection aren't supported because they are only valid with Record " &
              "objects. Invoking these methods throws an exception.")>
    Public Sub Update()
        ' Always throws through RaiseUnsupportedMember.
        ADOHelpers.RaiseUnsupportedMember(Me,
         "The Update, CancelUpdate, and Resync methods of the Fields collection aren't supported because they are only valid with Record " &
         "objects. Invoking these methods throws an exception.")
    End Sub

    <Obsolete("The Update, CancelUpdate, and Resync methods of the Fields collection aren't supported because they are only valid with Record " &
              "objects. Invoking these methods throws an exception.")>
    Public Sub CancelUpdate()
        ADOHelpers.RaiseUnsupportedMember(Me,
         "The Update, CancelUpdate, and Resync methods of the Fields collection aren't supported because they are only valid with Record " &
         "objects. Invoking these methods throws an exception.")
    End Sub

    <Obsolete("The Update, CancelUpdate, and Resync methods of the Fields collection aren't supported because they are only valid with Record " &
              "objects. Invoking these methods throws an exception.")>
    Public Sub Resync(Optional ByVal resyncValues As ADOResyncEnum = ADOResyncEnum.adResyncAllValues)
        ADOHelpers.RaiseUnsupportedMember(Me,
         "The Update, CancelUpdate, and Resync methods of the Fields collection aren't supported because they are only valid with Record " &
         "objects. Invoking these methods throws an exception.")
    End Sub

#End Region

    Public Shared Widening Operator CType(ByVal var As VB6Variant) As ADOFields
        Return VB6Variant.ConvertToType(Of ADOFields)(var)
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOFields) As VB6Variant
        Return VB6Variant.ConvertFromType(Of ADOFields)(obj)
    End Operator

End Class
