Imports DorteTia.VB6Library

Partial Public Class ADORecordset

#Region "Event raising"

    ' Each Will event can be cancelled by a handler (adStatusCancel) unless it was raised with
    ' adStatusCantDeny. A cancel is reported through the matching Complete event with
    ' adStatusErrorsOccurred and then raised as "Operation was canceled", so the operation
    ' does not take place.

    Protected Overridable Sub OnWillMove(ByVal adReason As ADOEventReasonEnum, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
        If IgnoreMoveEvents OrElse adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
        Dim canDeny As Boolean = (adStatus <> ADOEventStatusEnum.adStatusCantDeny)
        RaiseEvent WillMove(adReason, adStatus, pRecordset)
        If canDeny AndAlso adStatus = ADOEventStatusEnum.adStatusCancel Then
            adStatus = ADOEventStatusEnum.adStatusErrorsOccurred
            OnMoveComplete(adReason, ADOException.CreateOperationWasCanceledError(), adStatus, pRecordset)
            ADOException.OperationWasCanceled()
        End If
    End Sub

    Protected Overridable Sub OnMoveComplete(ByVal adReason As ADOEventReasonEnum, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
        If IgnoreMoveEvents OrElse adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
        RaiseEvent MoveComplete(adReason, pError, adStatus, pRecordset)
    End Sub

    Protected Overridable Sub OnWillChangeRecordset(ByVal adReason As ADOEventReasonEnum, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
        If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
        Dim canDeny As Boolean = (adStatus <> ADOEventStatusEnum.adStatusCantDeny)
        RaiseEvent WillChangeRecordset(adReason, adStatus, pRecordset)
        If canDeny AndAlso adStatus = ADOEventStatusEnum.adStatusCancel Then
            adStatus = ADOEventStatusEnum.adStatusErrorsOccurred
            OnRecordsetChangeComplete(adReason, ADOException.CreateOperationWasCanceledError(), adStatus, pRecordset)
            ADOException.OperationWasCanceled()
        End If
    End Sub

    Protected Overridable Sub OnRecordsetChangeComplete(ByVal adReason As ADOEventReasonEnum, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
        If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
        RaiseEvent RecordsetChangeComplete(adReason, pError, adStatus, pRecordset)
    End Sub

    Protected Overridable Sub OnWillChangeRecord(ByVal adReason As ADOEventReasonEnum, ByVal cRecords As Integer, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
        If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
        Dim canDeny As Boolean = (adStatus <> ADOEventStatusEnum.adStatusCantDeny)
        RaiseEvent WillChangeRecord(adReason, cRecords, adStatus, pRecordset)
        If canDeny AndAlso adStatus = ADOEventStatusEnum.adStatusCancel Then
            adStatus = ADOEventStatusEnum.adStatusErrorsOccurred
            OnRecordChangeComplete(adReason, cRecords, ADOException.CreateOperationWasCanceledError(), adStatus, pRecordset)
            ADOException.OperationWasCanceled()
        End If
    End Sub

    Protected Overridable Sub OnRecordChangeComplete(ByVal adReason As ADOEventReasonEnum, ByVal cRecords As Integer, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
        If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
        RaiseEvent RecordChangeComplete(adReason, cRecords, pError, adStatus, pRecordset)
    End Sub

    Protected Overridable Sub OnWillChangeField(ByVal cFields As Integer, ByVal fields As Object, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
        If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
        Dim canDeny As Boolean = (adStatus <> ADOEventStatusEnum.adStatusCantDeny)
        RaiseEvent WillChangeField(cFields, fields, adStatus, pRecordset)
        If canDeny AndAlso adStatus = ADOEventStatusEnum.adStatusCancel Then
            adStatus = ADOEventStatusEnum.adStatusErrorsOccurred
            OnFieldChangeComplete(cFields, fields, ADOException.CreateOperationWasCanceledError(), adStatus, pRecordset)
            ADOException.OperationWasCanceled()
        End If
    End Sub

    Protected Overridable Sub OnFieldChangeComplete(ByVal cFields As Integer, ByVal fields As Object, ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
        If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
        RaiseEvent FieldChangeComplete(cFields, fields, pError, adStatus, pRecordset)
    End Sub

    Protected Overridable Sub OnFetchComplete(ByVal pError As ADOError, ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset)
        If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
        RaiseEvent FetchComplete(pError, adStatus, pRecordset)
    End Sub

    ''' <summary>
    ''' Raises EndOfRecordset when a move has reached BOF or EOF. A handler that appends rows
    ''' sets fMoreData, and then (except for a server cursor, whose next fetch tells) BOF and EOF
    ''' are worked out again from the current position.
    ''' </summary>
    Private Sub CheckEndOfRecordset(ByVal atEnd As Boolean, Optional ByVal adStatus As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK,
                                    Optional ByVal reason As ADOEventReasonEnum = 0, Optional ByVal serverCursorMove As Boolean = False)
        If Not atEnd OrElse adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
        Dim fMoreData As Boolean = False
        RaiseEvent EndOfRecordset(fMoreData, adStatus, Me)
        If fMoreData AndAlso Not serverCursorMove AndAlso DataTable IsNot Nothing Then
            m_BOF = (m_RowIndex < 0 OrElse RecordCount = 0)
            m_EOF = (m_RowIndex >= RecordCount OrElse RecordCount = 0)
            m_CurrentDataViewRow = Nothing
        End If
    End Sub

#End Region

#Region "Bound controls"

    ''' <summary>The controls that show the fields of the current record.</summary>
    Friend ReadOnly Property BoundControls As List(Of IVB6BoundControl)
        Get
            Return m_BoundControls
        End Get
    End Property

    ''' <summary>The binding manager of Windows Forms controls bound to this recordset's rows.</summary>
    Public Property BindingManager As System.Windows.Forms.BindingManagerBase
        Get
            Return m_BindingManager
        End Get
        Set(ByVal value As System.Windows.Forms.BindingManagerBase)
            m_BindingManager = value
        End Set
    End Property

    ''' <summary>Binds a control to this recordset and loads it with the current record.</summary>
    Public Sub AddBoundControl(ByVal ctrl As IVB6BoundControl)
        If ctrl Is Nothing OrElse m_BoundControls.Contains(ctrl) Then Exit Sub
        m_BoundControls.Add(ctrl)
        If IsOpen() Then VB6Utils.UpdateBoundControl(Me, ctrl)
    End Sub

    Public Sub RemoveBoundControl(ByVal ctrl As IVB6BoundControl)
        m_BoundControls.Remove(ctrl)
    End Sub

    ''' <summary>
    ''' After a move: the binding manager goes to the row at that position of the view, and the
    ''' bound controls load the new current record.
    ''' </summary>
    Private Sub UpdateBindingContextPosition(ByVal position As Integer)
        If m_BindingManager IsNot Nothing AndAlso position >= 0 AndAlso position < m_BindingManager.Count Then
            m_BindingManager.Position = position
        End If
        For Each ctrl As IVB6BoundControl In m_BoundControls.ToArray()
            VB6Utils.UpdateBoundControl(Me, ctrl)
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Called by Close (and by Dispose): the reader is closed and the data, view, cursor handle,
    ''' fields, schema, record count and position are cleared, so the recordset is closed; the
    ''' connection forgets it and bound data consumers are told.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ADOTrace.TraceMethod(Me, disposing)
        Dim wasOpen As Boolean = IsOpen()
        If m_DataReader IsNot Nothing Then
            If Not m_DataReader.IsClosed Then m_DataReader.Close()
            m_DataReader = Nothing
        End If
        m_DataTable = Nothing
        m_DataView = Nothing
        m_CursorHandle = 0
        m_CurrentDataViewRow = Nothing
        m_CurrentResyncTableRow = Nothing
        m_Fields = Nothing
        SchemaTable = Nothing
        m_RecordCount = -1
        m_RowIndex = 0
        m_BOF = False
        m_EOF = False
        BufferPositions = Nothing
        EditInProgress = False
        If m_ActiveConnection IsNot Nothing Then m_ActiveConnection.RemoveChildRecordset(Me)
        MyBase.Dispose(disposing)
        If wasOpen Then RaiseEvent DataSourceClose(Me, EventArgs.Empty)
    End Sub

End Class
