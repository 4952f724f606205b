Imports System.ComponentModel
Imports DorteTia.VB6Library

''' <summary>
''' An entry of a DataCombo or DataList: the text shown (never Nothing; Null shows as ""), the
''' value bound, and the bookmark of its row.
''' </summary>
Public Class DataListItem

    Public Sub New(ByVal displayValue As Object, ByVal boundValue As Object, ByVal bookmark As Object)
        If displayValue Is Nothing OrElse TypeOf displayValue Is DBNull Then
            Me.DisplayValue = ""
        Else
            Me.DisplayValue = displayValue.ToString()
        End If
        Me.BoundValue = boundValue
        Me.Bookmark = bookmark
    End Sub

    Public ReadOnly Property DisplayValue As String
    Public ReadOnly Property BoundValue As Object
    Public Property Bookmark As Object

    Public Overrides Function ToString() As String
        Return DisplayValue
    End Function

End Class

''' <summary>The designer's editor of a RowSource: it picks one of the form's data sources.</summary>
Public Class DataSourceEditor
    Inherits System.Drawing.Design.UITypeEditor
End Class

''' <summary>The designer's converter of a RowSource: the data sources on the form, by name.</summary>
Public Class DataSourceConverter
    Inherits ReferenceConverter

    Public Sub New()
        MyBase.New(GetType(IVB6DataSourceSimple))
    End Sub

End Class

''' <summary>A data environment: its named connections, commands and recordsets.</summary>
Public Interface IVB6DataEnvironment
    ReadOnly Property Name As String
    ReadOnly Property Connections As VB6Connections
    ReadOnly Property Commands As VB6Commands
    ReadOnly Property Recordsets As VB6Recordsets
    Function GetDataMember(ByVal dataMember As String) As Object
End Interface
