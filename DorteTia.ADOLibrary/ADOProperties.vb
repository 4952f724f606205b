' Keeps a parent element's ADOProperty objects in a Microsoft.VisualBasic.Collection keyed by
' property name. Refresh empties the collection and calls Parent.RefreshProperties(Me) to refill
' it; the constructor runs Refresh unless dontRefresh is set, in which case the caller fills it
' through Add. Item accepts either a key or a position, with Collection's numeric positions
' starting at 1.
Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports DorteTia.VB6Library

<VB6ObjectAttribute("ADODB.Properties"), ProgId("ADOLibrary.Properties"), DefaultProperty("Item")>
Public Class ADOProperties
    Implements System.Collections.IEnumerable

    Friend ReadOnly Parent As ADOElementBase
    Private Collection As New Collection

    Friend Sub New(ByVal parent As ADOElementBase, Optional ByVal dontRefresh As Boolean = False)
        ' If DontRefresh is true, the collection is populated by successive calls to Add.
        Me.Parent = parent
        If Not dontRefresh Then Refresh()
    End Sub

    ''' <summary>
    ''' The value is stored in VB6 variant form. Collection.Add throws on a duplicate name.
    ''' </summary>
    Friend Sub Add(ByVal name As String, ByVal type As ADODataTypeEnum, ByVal attributes As Integer, Optional ByVal value As Object = Nothing)
        Dim prop As New ADOProperty(Me, name, type, attributes, ADOHelpers.ToVB6VariantType(value))
        Collection.Add(prop, name)
    End Sub

    Friend Sub Clear()
        Collection.Clear()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Collection.Count
        End Get
    End Property

    <DispId(0)>
    Default Public ReadOnly Property Item(ByVal index As Object) As ADOProperty
        Get
            ' A name is looked up as a key and a number as a one-based position, so Item(1) is the
            ' first property.
            Return DirectCast(Collection(index), ADOProperty)
        End Get
    End Property

    Public Sub Refresh()
        ADOTrace.TraceMethod(Me)
        Collection.Clear()
        Parent.RefreshProperties(Me)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Collection.GetEnumerator()
    End Function

    Public Shared Widening Operator CType(ByVal var As VB6Variant) As ADOProperties
        Return VB6Variant.ConvertToType(Of ADOProperties)(var)
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOProperties) As VB6Variant
        Return VB6Variant.ConvertFromType(Of ADOProperties)(obj)
    End Operator

End Class
