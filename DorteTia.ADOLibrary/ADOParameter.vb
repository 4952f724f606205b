' Represents one parameter of an ADOCommand: it keeps ADO-style settings (name, direction, type,
' size, scale, precision, attributes, value) in private fields and translates them to and from
' provider DbParameter objects. One constructor copies settings from an existing provider
' parameter, mapping its direction and provider-specific type through ADOHelpers.
' CreateNetParameter goes the other way, building a provider parameter from the owning command.
' The getters of Attributes, NumericScale, Precision, Size and Type first call
' Command.EnsureParametersProperties when a command is attached, before returning the stored
' field. Value is held in VB6 variant form, and AppendChunk concatenates strings or byte arrays
' onto it.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports DorteTia.VB6Library
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.OracleClient

''' <summary>
''' A Parameter object represents a parameter or argument associated with a Command object based on a parameterized query or stored procedure.
''' </summary>
<VB6ObjectAttribute("ADODB.Parameter"), ProgId("ADOLibrary.Parameter"), DefaultProperty("Value")> _
Public Class ADOParameter

    Inherits ADOElementBase

#Region "Fields"

    ''' <summary>
    ''' Owning command. It is Nothing for a parameter made with the parameterless constructor until
    ''' ADOParameters.Append assigns it. The property getters skip EnsureParametersProperties while
    ''' it is Nothing, but CreateNetParameter and the provider-copying constructor dereference it,
    ''' so they require it to be set.
    ''' </summary>
    Friend Command As ADOCommand
    Private m_Attributes As Integer
    ''' <summary>
    ''' A parameter starts as input unless the provider-copying constructor or the Direction setter
    ''' changes it.
    ''' </summary>
    Private m_Direction As ADOParameterDirectionEnum = ADOParameterDirectionEnum.adParamInput
    Private m_Value As Object
    Private m_Name As String
    Private m_NumericScale As Byte
    Private m_Precision As Byte
    Private m_Size As Integer
    Private m_Type As ADODataTypeEnum

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates a detached parameter with default settings; it has no command until it is appended
    ''' to a Parameters collection.
    ''' </summary>
    Public Sub New()

    End Sub

    Friend Sub New(ByVal command As ADOCommand)
        Me.Command = command
    End Sub

    ''' <summary>
    ''' Every assignment here goes through the property setters, so their checks (CheckEnumValue,
    ''' CheckNonNegative) apply to the provider's values too. Only OleDb, Odbc, SqlClient and
    ''' OracleClient parameters get Type, NumericScale, Precision and Attributes copied; any other
    ''' DbParameter leaves them at their defaults.
    ''' </summary>
    Friend Sub New(ByVal command As ADOCommand, ByVal par As DbParameter, Optional ByVal keepPrefix As Boolean = False)
        Me.New(command)

        Name = par.ParameterName
        ' Replace strips every "@", not just a leading one: "@id" becomes "id" and "a@b" becomes
        ' "ab".
        If Not keepPrefix Then Name = Name.Replace("@", "")
        Direction = FromNetDirection(par.Direction)
        Size = par.Size

        If TypeOf par Is OleDbParameter Then
            Dim oleDbPar As OleDbParameter = CType(par, OleDbParameter)
            NumericScale = oleDbPar.Scale
            Precision = oleDbPar.Precision
            ' The provider type mapping needs the owning command's connection, so Me.Command must
            ' be non-null at this point.
            Type = ADOHelpers.FromProviderDataType(oleDbPar.DbType, ADOLibraryKind.OleDb, oleDbPar.Size, Me.Command.ADOConnection)
            If oleDbPar.IsNullable Then Attributes = ADOParameterAttributesEnum.adParamNullable

        ElseIf TypeOf par Is OdbcParameter Then
            Dim odbcPar As OdbcParameter = CType(par, OdbcParameter)
            NumericScale = odbcPar.Scale
            Precision = odbcPar.Precision
            If odbcPar.IsNullable Then Attributes = ADOParameterAttributesEnum.adParamNullable
            Type = ADOHelpers.FromProviderDataType(odbcPar.DbType, ADOLibraryKind.Odbc, odbcPar.Size, Me.Command.ADOConnection)

        ElseIf TypeOf par Is SqlParameter Then
            Dim sqlPar As SqlParameter = CType(par, SqlParameter)
            NumericScale = sqlPar.Scale
            Precision = sqlPar.Precision
            ' SqlClient is mapped from its own SqlDbType rather than the generic DbType, unlike
            ' OleDb and Odbc.
            Type = ADOHelpers.FromProviderDataType(sqlPar.SqlDbType, ADOLibraryKind.SqlClient, sqlPar.Size, Me.Command.ADOConnection)
            If sqlPar.IsNullable Then Attributes = ADOParameterAttributesEnum.adParamNullable

        ElseIf TypeOf par Is OracleParameter Then
            Dim oraclePar As OracleParameter = CType(par, OracleParameter)
            ' For Oracle, only Type and the nullable flag are copied; NumericScale and Precision
            ' stay at zero.
            Type = ADOHelpers.FromProviderDataType(oraclePar.OracleType, ADOLibraryKind.OracleClient, oraclePar.Size, Me.Command.ADOConnection)
            If oraclePar.IsNullable Then Attributes = ADOParameterAttributesEnum.adParamNullable

        End If
    End Sub

#End Region

#Region "Helper methods"

    ''' <summary>
    ''' Asks the underlying provider command to create the parameter, so the returned object is of
    ''' that provider's own DbParameter type. Type and Size are read through their getters, so
    ''' EnsureParametersProperties runs first. The stored Value is converted according to Type
    ''' before it is assigned.
    ''' </summary>
    Friend Function CreateNetParameter() As DbParameter
        Dim par As DbParameter = Command.Command.CreateParameter()
        par.ParameterName = Name
        par.Direction = ToNetDirection(Direction)
        par.DbType = ADOHelpers.FromAdoFieldType(Type)
        par.Size = Me.Size

        ' Convert the value and save it in the created parameter.
        par.Value = ADOHelpers.ConvertToDatabaseValue(Type, Value)

        ' SqlClient names get an "@" prefix if they lack one, so "id" is sent as "@id". This
        ' reverses the stripping done by the provider-copying constructor.
        If Command.SqlCommand IsNot Nothing AndAlso Not par.ParameterName.StartsWith("@") Then
            par.ParameterName = "@" & par.ParameterName
        End If
        Return par
    End Function

    ''' <summary>
    ''' The four ADO directions map one to one; any other enum value falls back to InputOutput.
    ''' </summary>
    Private Function ToNetDirection(ByVal direction As ADOParameterDirectionEnum) As ParameterDirection
        Select Case direction
            Case ADOParameterDirectionEnum.adParamInput
                Return ParameterDirection.Input
            Case ADOParameterDirectionEnum.adParamOutput
                Return ParameterDirection.Output
            Case ADOParameterDirectionEnum.adParamInputOutput
                Return ParameterDirection.InputOutput
            Case ADOParameterDirectionEnum.adParamReturnValue
                Return ParameterDirection.ReturnValue
            Case Else
                ' All other cases
                Return ParameterDirection.InputOutput
        End Select
    End Function

    ''' <summary>
    ''' Inverse of ToNetDirection. Unrecognized .NET directions become adParamInputOutput.
    ''' </summary>
    Private Function FromNetDirection(ByVal direction As ParameterDirection) As ADOParameterDirectionEnum
        Select Case direction
            Case ParameterDirection.Input
                Return ADOParameterDirectionEnum.adParamInput
            Case ParameterDirection.Output
                Return ADOParameterDirectionEnum.adParamOutput
            Case ParameterDirection.InputOutput
                Return ADOParameterDirectionEnum.adParamInputOutput
            Case ParameterDirection.ReturnValue
                Return ADOParameterDirectionEnum.adParamReturnValue
            Case Else
                ' All other cases
                Return ADOParameterDirectionEnum.adParamInputOutput
        End Select
    End Function

#End Region

#Region "Property procedures"

    ''' <summary>
    ''' Declared as Integer so that combined flag values can be stored. The setter does no
    ''' validation, unlike Direction and Type.
    ''' </summary>
    Public Property Attributes As Integer
        Get
            ADOTrace.TraceMethod(Me)
            If Command IsNot Nothing Then Command.EnsureParametersProperties()
            Return m_Attributes
        End Get
        Set(ByVal value As Integer)
            ADOTrace.TraceMethod(Me, value)
            m_Attributes = value
        End Set
    End Property

    Public Property Direction As ADOParameterDirectionEnum
        Get
            ADOTrace.TraceMethodReturn(Me, m_Direction)
            Return m_Direction
        End Get
        Set(ByVal value As ADOParameterDirectionEnum)
            ADOTrace.TraceMethod(Me, value)
            ' Rejects values outside ADOParameterDirectionEnum before storing them.
            ADOHelpers.CheckEnumValue(Of ADOParameterDirectionEnum)(value)
            m_Direction = value
        End Set
    End Property

    ''' <summary>
    ''' DispId 0 makes Value the default member for late-bound callers, in line with
    ''' DefaultProperty("Value") on the class.
    ''' </summary>
    <DispId(0)>
    Public Property Value As Object
        Get
            ADOTrace.TraceMethodReturn(Me, m_Value)
            Return m_Value
        End Get
        Set(ByVal value As Object)
            ADOTrace.TraceMethod(Me, value)
            ' Values are stored in VB6 variant form. ADOParameters.GetValues and AppendChunk
            ' convert them back with FromVB6VariantType before use.
            value = ADOHelpers.ToVB6VariantType(value)
            m_Value = value
        End Set
    End Property

    Public Property Name As String
        Get
            ADOTrace.TraceMethodReturn(Me, m_Name)
            Return m_Name
        End Get
        Set(ByVal value As String)
            ADOTrace.TraceMethod(Me, value)
            m_Name = ADOHelpers.FixNullString(value)
        End Set
    End Property

    Public Property NumericScale As Byte
        Get
            ADOTrace.TraceMethod(Me)
            If Command IsNot Nothing Then Command.EnsureParametersProperties()
            Return m_NumericScale
        End Get
        Set(ByVal value As Byte)
            ADOTrace.TraceMethod(Me, value)
            ADOHelpers.CheckNonNegative(value)
            m_NumericScale = value
        End Set
    End Property

    Public Property Precision As Byte
        Get
            ADOTrace.TraceMethod(Me)
            If Command IsNot Nothing Then Command.EnsureParametersProperties()
            Return m_Precision
        End Get
        Set(ByVal value As Byte)
            ADOTrace.TraceMethod(Me, value)
            ADOHelpers.CheckNonNegative(value)
            m_Precision = value
        End Set
    End Property

    Public Property Size As Integer
        Get
            ADOTrace.TraceMethod(Me)
            If Command IsNot Nothing Then Command.EnsureParametersProperties()
            Return m_Size
        End Get
        Set(ByVal value As Integer)
            ADOTrace.TraceMethod(Me, value)
            ADOHelpers.CheckNonNegative(value)
            m_Size = value
        End Set
    End Property

    Public Property Type As ADODataTypeEnum
        Get
            ADOTrace.TraceMethod(Me)
            If Command IsNot Nothing Then Command.EnsureParametersProperties()
            Return m_Type
        End Get
        Set(ByVal value As ADODataTypeEnum)
            ADOTrace.TraceMethod(Me, value)
            ADOHelpers.CheckEnumValue(Of ADODataTypeEnum)(value)
            m_Type = value
        End Set
    End Property

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Merges data into the current Value. Nothing leaves the value as it is. A Null or Empty
    ''' current value is replaced by data as-is. A different runtime type raises WrongArgument.
    ''' Equal types are concatenated for String and Byte(); any other equal type also raises
    ''' WrongArgument. In every path the result is written back through the Value setter.
    ''' </summary>
    Public Sub AppendChunk(ByVal data As Object)
        data = ADOHelpers.FromVB6VariantType(data)

        ADOTrace.TraceMethod(Me, data)

        Dim previous As Object = ADOHelpers.FromVB6VariantType(Value)

        ' Appending Null or Empty leaves the current value unchanged.
        If data IsNot Nothing Then
            ' IsNull6 and IsEmpty6 are applied to Value in its VB6 form, because previous has
            ' already been converted to a .NET value.
            If previous Is Nothing OrElse VB6VariantMethods.IsNull6(Value) OrElse VB6VariantMethods.IsEmpty6(Value) Then
                ' If the parameter has no Value yet, copy the given data as-is without any conversion.
                previous = data

            ElseIf previous.GetType IsNot data.GetType Then
                ' Wrong parameter type.
                ADOException.WrongArgument()

            Else
                ' Otherwise merge the two values.
                If TypeOf data Is String Then
                    previous = previous.ToString() & data.ToString()

                ElseIf TypeOf data Is Byte() Then
                    Dim dataAsArray As Byte() = DirectCast(data, Byte())
                    Dim previousAsArray As Byte() = DirectCast(previous, Byte())
                    Dim previousLength As Integer = previousAsArray.Length
                    ' This grows the array to previousLength + data length. With previous {1,2}
                    ' and data {3}, the upper bound becomes 2, giving {1,2,0}; the copy at offset
                    ' 2 then yields {1,2,3}.
                    ReDim Preserve previousAsArray(previousLength - 1 + dataAsArray.Length)
                    Array.Copy(dataAsArray, 0, previousAsArray, previousLength, dataAsArray.Length)
                    previous = previousAsArray
                Else
                    ADOException.WrongArgument()
                End If
            End If
        End If

        ' Finally save the new value.
        Value = ADOHelpers.ToVB6VariantType(previous)
    End Sub

#End Region

    ''' <summary>
    ''' These operators let a VB6Variant and an ADOParameter convert implicitly to each other.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal var As VB6Variant) As ADOParameter
        Return VB6Variant.ConvertToType(Of ADOParameter)(var)
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOParameter) As VB6Variant
        Return VB6Variant.ConvertFromType(Of ADOParameter)(obj)
    End Operator

End Class
