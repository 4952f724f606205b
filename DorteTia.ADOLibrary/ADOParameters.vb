' Holds the ADOParameter objects of one ADOCommand. Count, the Item overloads, enumeration and
' Delete all call Command.EnsureParametersExist(False) before touching the base collection;
' Refresh passes True instead. Append links a parameter built by the caller to the command and
' sets the command's ParametersExist and ParametersValuesAreSynched flags. Name lookups are
' case-insensitive and scan from last to first. GetValues and SetValues move values by position
' between the parameters and plain object arrays.
Imports System
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.ComponentModel
Imports DorteTia.VB6Library

<VB6ObjectAttribute("ADODB.Parameters"), DefaultProperty("Item")>
Public Class ADOParameters

    Inherits ADOCollection(Of ADOParameter)

#Region "Fields"

    Protected Friend ReadOnly Command As ADOCommand
    ''' <summary>
    ''' Set to True by Append; no member here resets it.
    ''' </summary>
    Protected Friend BuiltManually As Boolean

#End Region

#Region "Constructors"

    Friend Sub New(ByVal command As ADOCommand)
        MyBase.New()
        Me.Command = command
    End Sub

#End Region

#Region "Helper methods"

    ''' <summary>
    ''' Element i holds the value of parameter i, converted out of VB6 variant form. With zero
    ''' parameters, New Object(-1) {} yields an empty array.
    ''' </summary>
    Friend Function GetValues() As Object()
        Dim values As Object() = New Object(Count - 1) {}
        For i As Integer = 0 To Count - 1
            values(i) = ADOHelpers.FromVB6VariantType(Me(i).Value)
        Next
        Return values
    End Function

    ''' <summary>
    ''' Assigns by position, so values.Length must not exceed Count. A shorter array leaves the
    ''' trailing parameters unchanged.
    ''' </summary>
    Friend Sub SetValues(ByVal values As Object())
        For i As Integer = 0 To values.Length - 1
            Me(i).Value = ADOHelpers.ToVB6VariantType(values(i))
        Next
    End Sub

#End Region

#Region "Method overrides"

    ''' <summary>
    ''' Scanning from the end means that with parameters named "ID" and then "id", a lookup of "Id"
    ''' returns the later one. Non-string keys and unmatched names fall through to the base
    ''' implementation.
    ''' </summary>
    Protected Overrides Function EvalItemIndex(ByVal nameOrIndex As Object, ByVal throwIfNotFound As Boolean) As Integer
        nameOrIndex = ADOHelpers.GetRealValue(nameOrIndex)
        Dim name As String = TryCast(nameOrIndex, String)
        If name IsNot Nothing Then
            ' Search the name case insensitively, from last to first.
            For i As Integer = Count - 1 To 0 Step -1
                If String.Compare(name, Item(i).Name, True) = 0 Then Return i
            Next
        End If
        Return MyBase.EvalItemIndex(nameOrIndex, throwIfNotFound)
    End Function

    ''' <summary>
    ''' Matches by reference, so it returns the parameter's current Name even if that name changed
    ''' after the parameter was added.
    ''' </summary>
    Protected Overrides Function EvalItemKey(ByVal item As ADOParameter, ByVal throwIfNotFound As Boolean) As String
        For i As Integer = 0 To Count - 1
            If item Is Me(i) Then Return Me(i).Name
        Next i
        Return MyBase.EvalItemKey(item, throwIfNotFound)
    End Function

#End Region

#Region "Property procedures"

    Public Overrides ReadOnly Property Count As Integer
        Get
            Command.EnsureParametersExist(False)
            Return MyBase.Count
        End Get
    End Property

    ''' <summary>
    ''' String indexes use the name overload. Anything else goes through CInt, so 1.6 becomes index
    ''' 2.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal index As Object) As ADOParameter
        Get
            If TypeOf index Is String Then
                Return Item(CStr(index))
            Else
                Return Item(CInt(index))
            End If
        End Get
    End Property

    Default Friend Overrides ReadOnly Property Item(ByVal index As Integer) As ADOParameter
        Get
            Command.EnsureParametersExist(False)
            Return MyBase.Item(index)
        End Get
    End Property

    Default Friend Overrides ReadOnly Property Item(ByVal index As String) As ADOParameter
        Get
            Command.EnsureParametersExist(False)
            ' The name is resolved with throwIfNotFound set to True, then read through the integer
            ' overload, which calls EnsureParametersExist again.
            Return Item(EvalItemIndex(index, True))
        End Get
    End Property

#End Region

#Region "Iterator"

    Public Overrides Function GetEnumerator() As IEnumerator(Of ADOParameter)
        Command.EnsureParametersExist(False)
        Return MyBase.GetEnumerator()
    End Function

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Nothing raises InvalidObject, and a non-ADOParameter raises WrongArgument. The collection
    ''' key is the name at the time of the call, and Command is attached only after Add succeeds.
    ''' </summary>
    Public Sub Append(ByVal parameter As Object)
        parameter = ADOHelpers.GetRealValue(parameter)
        ADOTrace.TraceMethod(Me, parameter)
        If parameter Is Nothing Then ADOException.InvalidObject()
        Dim par As ADOParameter = TryCast(parameter, ADOParameter)
        If par Is Nothing Then ADOException.WrongArgument()
        Add(par, par.Name)
        par.Command = Command

        ' Save this information to avoid rebuilding the parameters.
        Command.ParametersExist = True
        ' Adding a parameter changes the parameter list, so values held by the command are marked
        ' as out of sync.
        Command.ParametersValuesAreSynched = False
        BuiltManually = True
    End Sub

    ''' <summary>
    ''' The collection is ensured before removal, so the index or name resolves against the built
    ''' list. Values are then marked unsynchronized.
    ''' </summary>
    Public Sub Delete(ByVal index As Object)
        index = ADOHelpers.GetRealValue(index)
        ADOTrace.TraceMethod(Me, index)
        Command.EnsureParametersExist(False)
        Remove(index)
        Command.ParametersValuesAreSynched = False
    End Sub

    ''' <summary>
    ''' Passes True to EnsureParametersExist, unlike every other caller here, which passes False.
    ''' </summary>
    Public Sub Refresh()
        ADOTrace.TraceMethod(Me)
        Command.EnsureParametersExist(True)
    End Sub

    ''' <summary>
    ''' Adds straight to the underlying provider command's parameter collection, not to this
    ''' ADOParameters collection, and returns the provider's DbParameter. SqlClient names get an "@"
    ''' prefix, matching CreateNetParameter.
    ''' </summary>
    Public Function AddWithValue(ByVal name As String, ByVal value As Object) As DbParameter
        ' Convert from VB6 variant types to plain .NET types before calling AddWithValue.
        value = ADOHelpers.FromVB6VariantType(value)

        ADOTrace.TraceMethod(Me, name, value)

        If Command.OleDbCommand IsNot Nothing Then
            Return Command.OleDbCommand.Parameters.AddWithValue(name, value)

        ElseIf Command.SqlCommand IsNot Nothing Then
            If Not name.StartsWith("@") Then name = "@" & name
            Return Command.SqlCommand.Parameters.AddWithValue(name, value)

        ElseIf Command.OdbcCommand IsNot Nothing Then
            Return Command.OdbcCommand.Parameters.AddWithValue(name, value)

        ElseIf Command.OracleCommand IsNot Nothing Then
            ' Add(name, value) does the same as AddWithValue, which Mono's OracleClient lacks:
            ' a call to it fails this whole method there, whatever the provider.
            Return Command.OracleCommand.Parameters.Add(name, value)

        Else
            ' No provider command is present, so nothing is added.
            Return Nothing
        End If
    End Function


#End Region

    Public Shared Widening Operator CType(ByVal var As VB6Variant) As ADOParameters
        Return VB6Variant.ConvertToType(Of ADOParameters)(var)
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOParameters) As VB6Variant
        Return VB6Variant.ConvertFromType(Of ADOParameters)(obj)
    End Operator

End Class
