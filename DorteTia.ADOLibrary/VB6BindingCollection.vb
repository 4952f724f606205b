' Keeps a list of bindings, each linking one property of an object to one field of an ADO
' recordset, and copies values in both directions. Setting DataSource or DataMember resolves the
' real data source and its recordset, then pushes the current record into every bound object. The
' recordset's WillMove event writes edited values back before the cursor leaves a row.
' MoveComplete refreshes the objects afterwards. Format objects convert values each way, and
' failures go to the Error event, with a message box as fallback.
Imports DorteTia.VB6Library

#If USEADO Then
'''<summary>
''' Implements the Binding Collection
'''</summary>
<VB6ObjectAttribute("MSBind.BindingCollection", DefaultMember:="Item")> _
Public Class VB6BindingCollection : Implements IEnumerable

    Private bindings As New List(Of VB6Binding)

#Region "Interface"
    Private m_DataMember As String = ""
    Private m_DataSource As Object = Nothing
    ''' <summary>
    ''' Declared WithEvents so that its open and close events rerun the RealDataSource setter.
    ''' </summary>
    Private WithEvents m_RealDataSource As IVB6DataSource = Nothing
    ''' <summary>
    ''' Declared WithEvents: assigning a recordset here hooks its WillMove and MoveComplete handlers
    ''' below, and setting Nothing unhooks them.
    ''' </summary>
    Private WithEvents Recordset As ADORecordset
    Private m_UpdateMode As MSBind.UpdateMode

    Public Function Add(ByVal obj As Object, Optional ByVal propertyName As String = Nothing, Optional ByVal dataField As String = Nothing, Optional ByVal dataFormat As Object = Nothing, Optional Key As String = Nothing) As VB6Binding
        Dim b As New VB6Binding

        b.BindingCollection = Me
        b.Object = obj

        b.PropertyName = propertyName
        b.DataField = dataField
        b.DataFormat = dataFormat

        b.Key = Key

        bindings.Add(b)
        ' Pushes the current field value at once, so a binding added after the source is set shows
        ' data immediately.
        UpdateControl(b)
        Return b
    End Function

    Public Sub Clear()
        bindings.Clear()
    End Sub

    Public Sub Remove(ByVal index As Integer)
        ' Positions are 1-based, so Remove(1) removes list element 0.
        bindings.RemoveAt(index - 1)
    End Sub

    Public Sub Remove(ByVal key As String)
        ' Passes True so that an unknown key is reported through VB6Errors.InvalidProcedureCall.
        bindings.RemoveAt(GetItemIndex(key, True))
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return bindings.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Object) As VB6Binding
        Get
            ' Strings are looked up as keys and anything else is converted with CInt to a
            ' position, so Item(2.0) returns the second binding while Item("2") searches for the
            ' key "2".
            If TypeOf index Is String Then
                Return Item(CStr(index))
            Else
                Return Item(CInt(index))
            End If
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As VB6Binding
        Get
            Return bindings(index - 1)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal key As String) As VB6Binding
        Get
            Return bindings(GetItemIndex(key, True))
        End Get
    End Property

    ' Return the index of the binding with the specified Key
    Private Function GetItemIndex(ByVal key As String, ByVal throwIfNotFound As Boolean) As Integer
        For i As Integer = 0 To bindings.Count - 1
            ' The compare ignores case, and the first match wins when keys repeat. Because
            ' String.Compare treats two Nothing values as equal, a Nothing key matches the first
            ' binding that has no key.
            If String.Compare(bindings(i).Key, key, True) = 0 Then
                Return i
            End If
        Next
        If throwIfNotFound Then VB6Errors.InvalidProcedureCall(Nothing)
        Return -1
    End Function

    Public Property DataMember As String
        Get
            Return m_DataMember
        End Get
        Set(ByVal value As String)
            m_DataMember = VB6Support.FixNullString0(value)
            ' Both setters re-resolve from the current pair, so DataSource and DataMember can be
            ' set in either order.
            RealDataSource = VB6Utils.GetRealDataSource(DataSource, DataMember)
        End Set
    End Property

    Public Property DataSource As Object
        Get
            Return m_DataSource
        End Get
        Set(ByVal value As Object)
            m_DataSource = value
            RealDataSource = VB6Utils.GetRealDataSource(DataSource, DataMember)
        End Set
    End Property

    Private Sub RealDataSource_DataSourceOpen(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_RealDataSource.DataSourceClose, m_RealDataSource.DataSourceOpen
        ' Self-assignment reruns the setter, rereading UnderlyingRecordset after the source opens
        ' or closes.
        RealDataSource = RealDataSource
    End Sub

    Private Property RealDataSource As IVB6DataSource
        Get
            Return m_RealDataSource
        End Get
        Set(ByVal value As IVB6DataSource)
            m_RealDataSource = value
            ' In design mode the source is only stored, and no recordset is hooked or read.
            If Not VB6Utils.IsDesignMode() Then
                If value Is Nothing Then
                    Recordset = Nothing
                    Exit Property
                End If
                ' A source whose recordset is not an ADORecordset leaves Recordset as Nothing, and
                ' UpdateControls then does nothing.
                Recordset = TryCast(value.UnderlyingRecordset, ADORecordset)
                UpdateControls()
            End If
        End Set
    End Property

    Public Property UpdateMode() As MSBind.UpdateMode
        Get
            Return m_UpdateMode
        End Get
        Set(ByVal value As MSBind.UpdateMode)
            m_UpdateMode = value
        End Set
    End Property

#End Region

#Region "Copy data from the recordset to the bound objects through the binding collection"
    Public Sub UpdateControls()
        ' Returns early when there is no current record: no recordset, a closed one, or a cursor
        ' at BOF or EOF.
        If Recordset Is Nothing OrElse Recordset.State = ADOObjectStateEnum.adStateClosed OrElse Recordset.BOF OrElse Recordset.EOF Then Exit Sub
        For Each it In bindings
            UpdateControl(it)
        Next
    End Sub

    Public Sub UpdateControl(ByVal bind As VB6Binding)
        If Recordset Is Nothing OrElse bind.Object Is Nothing OrElse String.IsNullOrEmpty(bind.DataField) Then Exit Sub

        Try
            Dim v = Recordset.Fields(bind.DataField).Value
            Dim df = TryCast(bind.DataFormat, VB6StdDataFormat)
            If df IsNot Nothing Then
                ' Only a VB6StdDataFormat is applied; any other DataFormat value is ignored.
                v = df.FormatValue(bind.Object, v)
            End If

            ADOHelpers.SetProperty(bind.Object, bind.PropertyName, v)
            ' The object now matches the record, so any earlier edit flag is cleared.
            bind.DataChanged = False
        Catch ex As Exception
            OnErrorEvent(Err.Number, Err.Description, bind)
        End Try


    End Sub

#End Region

#Region "Copy data from the bound objects into the Recordset through the binding collection"
    Public Sub UpdateRecordset()
        If Recordset Is Nothing OrElse Recordset.State = ADOObjectStateEnum.adStateClosed OrElse Recordset.BOF OrElse Recordset.EOF Then Exit Sub
        ' Status is a bit mask, so rows deleted locally or in the database are skipped.
        If (Recordset.Status And ADORecordStatusEnum.adRecDBDeleted) <> 0 Then Exit Sub
        If (Recordset.Status And ADORecordStatusEnum.adRecDeleted) <> 0 Then Exit Sub
        For Each it In bindings
            UpdateRecordsetField(it)
        Next
    End Sub

    Public Sub UpdateRecordsetField(ByVal bind As VB6Binding)
        If bind.Object Is Nothing OrElse String.IsNullOrEmpty(bind.DataField) Then Exit Sub
        If (Recordset.Status And ADORecordStatusEnum.adRecDBDeleted) <> 0 Then Exit Sub
        If (Recordset.Status And ADORecordStatusEnum.adRecDeleted) <> 0 Then Exit Sub

        ' Objects implementing IVB6SimpleBoundClass are written back only when they flag a change.
        If TypeOf bind.Object Is IVB6SimpleBoundClass AndAlso Not bind.DataChanged Then
            Exit Sub
        End If

        Try

            Dim v = ADOHelpers.GetProperty(bind.Object, bind.PropertyName, Nothing)
            ' For unflagged objects, an empty property over an empty field is not written; for
            ' example, a blank value over a Null field leaves the record untouched. Otherwise the
            ' value is written even if it is unchanged.
            If Not bind.DataChanged Then
                If (VB6VariantMethods.IsNull6(v) OrElse Object.Equals(v, "")) Then
                    Dim cv = Recordset.Fields(bind.DataField).Value
                    If VB6VariantMethods.IsNull6(cv) OrElse Object.Equals(cv, "") Then Exit Sub
                End If
            End If
            bind.DataChanged = True

            Dim df = TryCast(bind.DataFormat, VB6StdDataFormat)
            If df IsNot Nothing Then
                v = df.UnformatValue(bind.Object, v)
            End If
            ' The value is converted to the field's ADO type before it is assigned.
            Dim fieldType = CInt(Recordset.Fields(bind.DataField).Type)
            v = VB6StdDataFormat.ConvertToFieldType(v, fieldType)
            Recordset.Fields(bind.DataField).Value = v
        Catch ex As Exception
            OnErrorEvent(Err.Number, Err.Description, bind)
        Finally
            ' Runs on success, on error and on the early exit above, so the flag never stays set
            ' after this call.
            bind.DataChanged = False
        End Try
    End Sub
#End Region

#Region "Error handling"
    Public Event [Error] As Events.VB6BindingCollectionErrorEventHandler

    Protected Sub OnErrorEvent(ByVal errNumber As Integer, ByVal description As String, _
                                         ByVal bind As VB6Binding)
        Dim displayError As Boolean = False
        ' Handlers get displayError as False; the message box appears unless it is True after the
        ' event.
        RaiseEvent [Error](errNumber, description, bind, displayError)
        If Not displayError Then
            VB6Methods.MsgBox6(Err.Description, MsgBoxStyle.Critical, "Binding Error")
        End If
    End Sub
#End Region


    ''' <summary>
    ''' After the cursor moves, the new record is loaded into every bound object.
    ''' </summary>
    Private Sub Recordset_MoveComplete(ByVal adReason As ADOEventReasonEnum, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset) Handles Recordset.MoveComplete
        UpdateControls()
    End Sub

    ''' <summary>
    ''' Before the cursor moves, edits are saved into the row being left.
    ''' </summary>
    Private Sub Recordset_WillMove(ByVal adReason As ADOEventReasonEnum, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset) Handles Recordset.WillMove
        UpdateRecordset()
    End Sub


#Region "Implement IEnumerable"
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return bindings.GetEnumerator()
    End Function
#End Region


#Region "Conversion to/from Variant"
    Public Shared Widening Operator CType(ByVal var As VB6Variant) As VB6BindingCollection
        Return VB6Variant.ConvertToType(Of VB6BindingCollection)(var)
    End Operator

    Public Shared Widening Operator CType(ByVal obj As VB6BindingCollection) As VB6Variant
        Return VB6Variant.ConvertFromType(Of VB6BindingCollection)(obj)
    End Operator

#End Region

End Class
#End If
