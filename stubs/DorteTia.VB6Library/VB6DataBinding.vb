' Stand-in for the maker's VB6 support library (DorteTia.VB6Library): VB6-style data binding
' (the data source and bound control interfaces, VB6StdDataFormat, the data control base class,
' the read-only keyed collection of the data environment).
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace DorteTia.VB6Library

    ''' <summary>A data source that tells when it opens and closes (a recordset).</summary>
    Public Interface IVB6DataSourceSimple
        Event DataSourceOpen As EventHandler
        Event DataSourceClose As EventHandler
    End Interface

    ''' <summary>A data source that bound controls read from and write to (a data control).</summary>
    Public Interface IVB6DataSource
        Inherits IVB6DataSourceSimple
        Sub UpdateBoundControl(ByVal ctrl As IVB6BoundControl)
        Sub UpdateDataSource(ByVal ctrl As IVB6BoundControl)
        ReadOnly Property UnderlyingRecordset As Object
    End Interface

    ''' <summary>A control whose value is bound to a field of a data source.</summary>
    Public Interface IVB6BoundControl
        Property DataChanged As Boolean
        Property DataField As String
        Property DataFormat As VB6StdDataFormat
        Property DataMember As String
        Property DataSource As Object
        Property DataFormatValues As String
        Property RealDataSource As IVB6DataSource
        Property BoundValue As Object
    End Interface

    Public Class BoundPropertyChangedEventArgs
        Inherits EventArgs

        Public Sub New(ByVal propertyName As String)
            Me.PropertyName = propertyName
        End Sub

        Public ReadOnly Property PropertyName As String

    End Class

    ''' <summary>A class whose properties can be bound and that tells when one of them changes.</summary>
    Public Interface IVB6SimpleBoundClass
        Event BoundPropertyChanged(ByVal sender As Object, ByVal e As BoundPropertyChangedEventArgs)
    End Interface

    ''' <summary>VB6's StdDataFormat: how a bound value is shown and read back.</summary>
    Public Class VB6StdDataFormat

        ''' <summary>A VB6 Format expression; empty shows values as they are.</summary>
        Public Property Format As String = ""

        Public Function FormatValue(ByVal target As Object, ByVal value As Object) As Object
            If Format.Length = 0 OrElse value Is Nothing OrElse TypeOf value Is DBNull Then Return value
            Return Strings.Format(value, Format)
        End Function

        Public Function UnformatValue(ByVal target As Object, ByVal value As Object) As Object
            Return value
        End Function

        ''' <summary>Converts a value to the .NET type of an ADO DataTypeEnum number; "" becomes Null for non-text fields.</summary>
        Public Shared Function ConvertToFieldType(ByVal value As Object, ByVal fieldType As Integer) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            Select Case fieldType
                Case 8, 129, 130, 200, 201, 202, 203
                    Return CStr(value)
            End Select
            If TypeOf value Is String AndAlso CStr(value).Length = 0 Then Return DBNull.Value
            Select Case fieldType
                Case 2 : Return CShort(value)
                Case 3 : Return CInt(value)
                Case 4 : Return CSng(value)
                Case 5 : Return CDbl(value)
                Case 6, 14, 131, 139 : Return CDec(value)
                Case 7, 133, 134, 135 : Return CDate(value)
                Case 11 : Return CBool(value)
                Case 16 : Return CSByte(value)
                Case 17 : Return CByte(value)
                Case 18 : Return CUShort(value)
                Case 19 : Return CUInt(value)
                Case 20 : Return CLng(value)
                Case 21 : Return CULng(value)
                Case 72 : Return If(TypeOf value Is Guid, value, New Guid(CStr(value)))
            End Select
            Return value
        End Function

    End Class

    ''' <summary>The DataBindings of a VB6 control (kept for migrated code that names the type).</summary>
    Public Class VB6DataBindings
        Inherits List(Of Object)
    End Class

    ''' <summary>A collection read by key (case-insensitive) or by 0-based position; only derived classes fill it.</summary>
    Public Class VB6CaseInsensitiveReadOnlyCollection(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly varItems As New List(Of T)
        Private ReadOnly varKeys As New Dictionary(Of String, T)(StringComparer.OrdinalIgnoreCase)

        Protected Sub Clear()
            varItems.Clear()
            varKeys.Clear()
        End Sub

        Protected Sub Add(ByVal key As String, ByVal item As T)
            varKeys.Add(key, item)
            varItems.Add(item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return varItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal key As String) As T
            Get
                Return varKeys(key)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return varItems(index)
            End Get
        End Property

        Public Function Contains(ByVal key As String) As Boolean
            Return varKeys.ContainsKey(key)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return varItems.GetEnumerator()
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' The base of a VB6 data control: it keeps the controls bound to it, opens its recordset when
    ''' it is loaded (or on Refresh) and tells bound controls when the data source opens or closes.
    ''' </summary>
    Public Class VB6DataControlBase
        Inherits UserControl
        Implements IVB6Component, IVB6DataSource

        Public Event DataSourceOpen As EventHandler Implements IVB6DataSourceSimple.DataSourceOpen
        Public Event DataSourceClose As EventHandler Implements IVB6DataSourceSimple.DataSourceClose

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property BoundControls As New List(Of IVB6BoundControl)

        ''' <summary>Set while the recordset should be (re)opened before it is next used.</summary>
        Protected RefreshPending As Boolean = True
        Protected ObjectIsInitializing As Boolean
        Protected HandleHasBeenDestroyed As Boolean

        Public Sub New()
        End Sub

        Protected Overridable Sub CreateTheRecordset()
        End Sub

        Protected Overridable Sub CloseTheRecordset()
        End Sub

        Protected Overridable Property UnderlyingRecordset As Object

        Private ReadOnly Property IVB6DataSource_UnderlyingRecordset As Object Implements IVB6DataSource.UnderlyingRecordset
            Get
                Return UnderlyingRecordset
            End Get
        End Property

        Protected Overridable Sub UpdateBoundControl(ByVal ctrl As IVB6BoundControl)
            VB6Utils.UpdateBoundControl(UnderlyingRecordset, ctrl)
        End Sub

        Protected Overridable Sub UpdateDataSource(ByVal ctrl As IVB6BoundControl)
            VB6Utils.UpdateDataSource(UnderlyingRecordset, ctrl, BoundControls)
        End Sub

        Private Sub IVB6DataSource_UpdateBoundControl(ByVal ctrl As IVB6BoundControl) Implements IVB6DataSource.UpdateBoundControl
            UpdateBoundControl(ctrl)
        End Sub

        Private Sub IVB6DataSource_UpdateDataSource(ByVal ctrl As IVB6BoundControl) Implements IVB6DataSource.UpdateDataSource
            UpdateDataSource(ctrl)
        End Sub

        Protected Overridable Sub OnDataSourceOpen()
            RaiseEvent DataSourceOpen(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnDataSourceClose()
            RaiseEvent DataSourceClose(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Closes the recordset and opens it again with the current settings.</summary>
        Public Overrides Sub Refresh()
            MyBase.Refresh()
            If DesignMode Then Return
            CloseTheRecordset()
            CreateTheRecordset()
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            If RefreshPending AndAlso Not DesignMode Then CreateTheRecordset()
        End Sub

        Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
            If Not RecreatingHandle Then HandleHasBeenDestroyed = True
            MyBase.OnHandleDestroyed(e)
        End Sub

    End Class

End Namespace
