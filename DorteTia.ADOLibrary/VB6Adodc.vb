Imports DorteTia.VB6Library
Imports System.ComponentModel
Imports DorteTia.ADOLibrary.ADOHelpers


Partial Public Class VB6Adodc

    ' declare properties & internal fields
    Private m_ConnectionString As String = ""
    ''' <summary>
    ''' Each field's starting value must match its property's DefaultValue attribute. Otherwise the
    ''' designer treats the starting value as a change and serializes it.
    ''' </summary>
    Private m_ConnectionTimeout As Int32 = 15
    Private m_CursorLocation As ADOCursorLocationEnum = ADOCursorLocationEnum.adUseClient
    Private m_Mode As ADOConnectModeEnum = ADOConnectModeEnum.adModeUnknown
    Private m_Password As String = ""
    Private m_UserName As String = ""

    ' ADODB.Recordset properties
    Private m_BOFAction As MSAdodcLib.BOFActionEnum = MSAdodcLib.BOFActionEnum.adDoMoveFirst
    Private m_CacheSize As Int32 = 50
    Private m_CommandTimeout As Int32 = 30
    Private m_CommandType As ADOCommandTypeEnum = ADOCommandTypeEnum.adCmdUnknown
    Private m_CursorType As ADOCursorTypeEnum = ADOCursorTypeEnum.adOpenStatic
    Private m_EOFAction As MSAdodcLib.EOFActionEnum = MSAdodcLib.EOFActionEnum.adDoMoveLast
    Private m_LockType As ADOLockTypeEnum = ADOLockTypeEnum.adLockOptimistic
    Private m_MaxRecords As Int32 = 0
    Private m_RecordSource As String = ""


    '---------------------
    ' Connection-related properties
    '---------------------

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Connect() As String
        Get
            ' Connect is an alias for ConnectionString, so assigning it also closes any open
            ' Recordset when the value changes.
            Return ConnectionString
        End Get
        Set(ByVal Value As String)
            ConnectionString = Value
        End Set
    End Property

    <Category("Data"), DefaultValue("")>
    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal Value As String)

            ' remember to properly set the (empty) string
            Value = FixNullString(Value)

            ' don't destroy the Recordset unless the property really changed
            If m_ConnectionString <> Value Then
                ' The field is cleared before closing because CloseTheRecordset reads the
                ' Recordset property. That getter calls CreateTheRecordset when no Recordset
                ' exists, and CreateTheRecordset exits on an empty ConnectionString. Without this
                ' line, a close could first open a connection with the old string.
                m_ConnectionString = ""
                CloseTheRecordset()
            End If

            ' store property value
            m_ConnectionString = Value
        End Set
    End Property

    <Category("Data"), Localizable(True), DefaultValue(15)>
    Public Property ConnectionTimeout() As Int32
        Get
            Return m_ConnectionTimeout
        End Get
        Set(ByVal Value As Int32)
            m_ConnectionTimeout = Value
        End Set
    End Property

    ' hide the properties that should not be exposed

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shadows Property ConnectMode() As ADOConnectModeEnum
        Get
            ' ConnectMode is an alias for Mode and shares its field.
            Return Mode
        End Get
        Set(ByVal Value As ADOConnectModeEnum)
            Mode = Value
        End Set
    End Property

    ''' <summary>
    ''' The default string must parse to the same enum member the field starts with, or designer
    ''' serialization drifts.
    ''' </summary>
    <Category("Data"), DefaultValue(GetType(ADOCursorLocationEnum), "3")>
    Public Shadows Property CursorLocation() As ADOCursorLocationEnum
        Get
            Return m_CursorLocation
        End Get
        Set(ByVal Value As ADOCursorLocationEnum)
            m_CursorLocation = Value
        End Set
    End Property

    <Category("Data"), DefaultValue(GetType(ADOConnectModeEnum), "0")>
    Public Property Mode() As ADOConnectModeEnum
        Get
            Return m_Mode
        End Get
        Set(ByVal Value As ADOConnectModeEnum)
            m_Mode = Value
        End Set
    End Property

    <Category("Data"), Localizable(True), DefaultValue("")>
    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = FixNullString(Value)
        End Set
    End Property

    <Category("Data"), Localizable(True), DefaultValue("")>
    Public Property UserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal Value As String)
            m_UserName = FixNullString(Value)
        End Set
    End Property


    '---------------------
    ' ADODB.Recordset properties
    '---------------------

    <Category("Data"), DefaultValue(GetType(MSAdodcLib.BOFActionEnum), "0")>
    Public Property BOFAction() As MSAdodcLib.BOFActionEnum
        Get
            Return m_BOFAction
        End Get
        Set(ByVal Value As MSAdodcLib.BOFActionEnum)
            m_BOFAction = Value
        End Set
    End Property

    <Category("Data"), DefaultValue(50)>
    Public Property CacheSize() As Int32
        Get
            Return m_CacheSize
        End Get
        Set(ByVal Value As Int32)
            m_CacheSize = Value
        End Set
    End Property

    <Category("Data"), DefaultValue(30)>
    Public Property CommandTimeout() As Int32
        Get
            Return m_CommandTimeout
        End Get
        Set(ByVal Value As Int32)
            m_CommandTimeout = Value
        End Set
    End Property

    <Category("Data"), DefaultValue(GetType(ADOCommandTypeEnum), "8")>
    Public Property CommandType() As ADOCommandTypeEnum
        Get
            Return m_CommandType
        End Get
        Set(ByVal Value As ADOCommandTypeEnum)
            m_CommandType = Value
        End Set
    End Property

    <Category("Data"), DefaultValue(GetType(ADOCursorTypeEnum), "3")>
    Public Property CursorType() As ADOCursorTypeEnum
        Get
            Return m_CursorType
        End Get
        Set(ByVal Value As ADOCursorTypeEnum)
            m_CursorType = Value
        End Set
    End Property

    <Category("Data"), DefaultValue(GetType(MSAdodcLib.EOFActionEnum), "0")>
    Public Property EOFAction() As MSAdodcLib.EOFActionEnum
        Get
            Return m_EOFAction
        End Get
        Set(ByVal Value As MSAdodcLib.EOFActionEnum)
            m_EOFAction = Value
        End Set
    End Property

    <Category("Data"), DefaultValue(GetType(ADOLockTypeEnum), "3")>
    Public Property LockType() As ADOLockTypeEnum
        Get
            Return m_LockType
        End Get
        Set(ByVal Value As ADOLockTypeEnum)
            m_LockType = Value
        End Set
    End Property

    <Category("Data"), DefaultValue(0)>
    Public Property MaxRecords() As Int32
        Get
            Return m_MaxRecords
        End Get
        Set(ByVal Value As Int32)
            m_MaxRecords = Value
        End Set
    End Property

    <Category("Data"), DefaultValue(""), Localizable(True)>
    Public Property RecordSource() As String
        Get
            Return m_RecordSource
        End Get
        Set(ByVal Value As String)

            ' remember to properly set the (empty) string
            Value = FixNullString(Value)

            ' don't destroy the Recordset unless the property really changed
            If m_RecordSource <> Value Then
                ' Closing here means the next read of Recordset builds a new one from the updated
                ' RecordSource. Cleared first, as in ConnectionString, so the close opens nothing
                ' with the old one.
                m_RecordSource = ""
                CloseTheRecordset()
            End If

            ' store property value
            m_RecordSource = Value
        End Set
    End Property


    ' the ADO Recordset object
    Private WithEvents m_Recordset As ADORecordset

    ' state flags
    Private IgnoreRecordsetEvents As Boolean
    Private InsideButtonClickHandler As Boolean
    Private LastErrNumber As Integer
    Private LastErrDescription As String

    ' declare the Recordset as a public property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shadows Property Recordset() As ADORecordset
        Get
            ' Reading this property can open a database connection. Any caller, CloseTheRecordset
            ' and Button_Click included, may create the Recordset as a side effect.
            If m_Recordset Is Nothing Then
                CreateTheRecordset()
            End If
            Return m_Recordset
        End Get
        Set(ByVal Value As ADORecordset)
            ' Assigning moves the WithEvents handlers to the new object. The previous Recordset is
            ' not closed here.
            m_Recordset = Value
            ' An open Recordset from outside gets the bound controls, buttons and DataSourceOpen
            ' that CreateTheRecordset gives its own.
            If IgnoreRecordsetEvents OrElse Value Is Nothing OrElse Value.State = ADOObjectStateEnum.adStateClosed Then Exit Property
            For Each ctrl As IVB6BoundControl In BoundControls
                Value.AddBoundControl(ctrl)
            Next
            Recordset_MoveComplete(ADOEventReasonEnum.adRsnMove, Nothing, ADOEventStatusEnum.adStatusOK, Value)
            OnDataSourceOpen()
        End Set
    End Property


    ' overridden members

    Protected Overrides Sub CreateTheRecordset()

        ' exit immediately if we are in the designer
        If DesignMode Then Exit Sub

        ' do not handle re-entrant invocation because of the recursive property setter
        If ObjectIsInitializing Then Exit Sub

        ' exit if the control window has been destroyed
        If HandleHasBeenDestroyed Then Exit Sub

        ' exit if required properties are empty
        If ConnectionString.Length = 0 OrElse RecordSource.Length = 0 Then Exit Sub

        ' Any failure from opening the Connection through MoveFirst jumps to refreshWithError and
        ' is shown, not thrown.
        On Error GoTo refreshWithError

        ' don't raise events again when VB app responds to them by updating the data control
        RefreshPending = False

        ' Bound controls lose their pending-change flag before reopening, so stale edits are not
        ' written into the new data.
        Dim ctrl As IVB6BoundControl

        ' clear all linked controls
        For Each ctrl In BoundControls
            ctrl.DataChanged = False
        Next


        ' create a new ADODB.Connection object
        Dim cnn As ADOConnection = New ADOConnection()
        ' The Connection gets the same CursorLocation as the Recordset below.
        cnn.CursorLocation = CursorLocation
        cnn.CommandTimeout = CommandTimeout
        cnn.ConnectionTimeout = ConnectionTimeout

        ' use read-write or Microsoft-specific Mode value
        cnn.Mode = Mode
        ' adModeUnknown is never passed to ADO; it opens read-write instead.
        If cnn.Mode = ADOConnectModeEnum.adModeUnknown Then
            cnn.Mode = ADOConnectModeEnum.adModeReadWrite
        End If

        ' open the Connection object
        cnn.Open(ConnectionString, UserName, Password, -1)

        '--- create the ADODB.Recordset object
        IgnoreRecordsetEvents = True
        ' Events stay muted from here until Open finishes. This keeps the handlers from updating
        ' bound controls or raising events against a half-built Recordset.
        Recordset = New ADORecordset()
        Recordset.CacheSize = CacheSize
        Recordset.CursorLocation = CursorLocation
        Recordset.CursorType = CursorType
        Recordset.LockType = LockType
        ' These settings take effect because the Open call below passes unspecified cursor and
        ' lock types, which leaves the object's own values in force.
        Recordset.MaxRecords = MaxRecords

        ' open the Recordset object
        Recordset.Open(RecordSource, cnn, ADOCursorTypeEnum.adOpenUnspecified, ADOLockTypeEnum.adLockUnspecified, CommandType)
        ' The error path also resets this flag, so a failed open never leaves events muted.
        IgnoreRecordsetEvents = False

        ' update all the bound controls
        For Each ctrl In BoundControls
            ' Controls are attached only after Open succeeds. A failure leaves them unattached.
            Recordset.AddBoundControl(ctrl)
        Next

        ' move to the first record, if not already there
        If Recordset.BOF AndAlso Not Recordset.EOF Then
            ' An empty Recordset has both BOF and EOF set, and MoveFirst would raise an error on
            ' it, so this runs only when records exist.
            Recordset.MoveFirst()
        Else
            ' Open raised MoveComplete while events were muted: the buttons get their state here.
            Recordset_MoveComplete(ADOEventReasonEnum.adRsnMove, Nothing, ADOEventStatusEnum.adStatusOK, Recordset)
        End If

        ' notify to all CodeConsumer components that this object is now usable
        OnDataSourceOpen()
        ' Keeps the success path from falling into the error handler.
        Exit Sub

refreshWithError:
        IgnoreRecordsetEvents = False
        ' No restore prompt here, because no record is being edited while opening.
        ShowError(False)
        ' A Connection that no open Recordset holds is closed, or nothing would reach it again.
        If cnn IsNot Nothing AndAlso (m_Recordset Is Nothing OrElse m_Recordset.State = ADOObjectStateEnum.adStateClosed) AndAlso cnn.State <> ADOObjectStateEnum.adStateClosed Then cnn.Close()

    End Sub

    Protected Overrides Sub CloseTheRecordset()

        ' The getter creates the Recordset on demand, so Nothing here means creation was skipped
        ' or failed.
        If Recordset Is Nothing Then Exit Sub
        ' The Connection is read before the Recordset is released, because it can't be reached
        ' afterwards.
        Dim con As ADOConnection = TryCast(Recordset.ActiveConnection, ADOConnection)

        ' close the Recordset
        If (Recordset.State And ADOObjectStateEnum.adStateOpen) <> 0 Then
            ' cancel current action to restore buffered record
            If Not Recordset.BOF AndAlso Not Recordset.EOF _
                AndAlso Recordset.EditMode <> ADOEditModeEnum.adEditNone Then
                ' ADO raises an error when Close is called during a pending edit, so the edit is
                ' cancelled first. When positioned on BOF or EOF there is no current record to
                ' cancel.
                Recordset.CancelUpdate()
            End If
            Recordset.Close()
        End If

        If System.Runtime.InteropServices.Marshal.IsComObject(Recordset) Then
            ' Releases the COM object now, not at garbage collection, so the connection and cursor
            ' close promptly.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(Recordset)
        End If
        ' The field is cleared directly. Going through the property would involve the lazy getter.
        m_Recordset = Nothing

        If con IsNot Nothing Then

            ' close the Connection object
            If (con.State And ADOObjectStateEnum.adStateOpen) <> 0 Then
                con.Close()
            End If

            If System.Runtime.InteropServices.Marshal.IsComObject(con) Then
                ' The Connection was created by CreateTheRecordset and is owned by this control,
                ' so it is released with the Recordset.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(con)
            End If
        End If

        ' notify to all CodeConsumer components that this object is no more usable
        OnDataSourceClose()

    End Sub

    Protected Overrides Property UnderlyingRecordset() As Object
        Get
            Return Recordset
        End Get
        Set(ByVal value As Object)
            ' A value that is not an ADORecordset becomes Nothing.
            Recordset = TryCast(value, ADORecordset)
        End Set
    End Property

    ' ======================
    ' Data Error handler support
    ' ======================

    ' Error can be declared as a Shadows member because we access it through its local name,
    ' therefore we can redefine the Error event
    Public Shadows Event [Error] As DorteTia.ADOLibrary.Events.VB6AdoDataErrorEventHandler

    ''' <summary>
    ''' Reads Err, so it must be called from an error handler while Err still holds the failure.
    ''' </summary>
    Private Sub ShowError(Optional ByVal showRestoreOption As Boolean = False)

        ' raise the Error event
        Dim cancelDisplay As Boolean = False
        ' The description is captured before the event because handler code may reset Err. The
        ' event gets Err.Number masked to its low 16 bits plus the full number; for example,
        ' &H80040E14 yields &HE14 (3604).
        Dim description As String = Err.Description

        ' raise the Error event and quit if requested by the user code
        ' NOTE: pass the lowest word of the ErrNumber property.
        DorteTia.ADOLibrary.Events.VB6AdoDataErrorEventDispatcher.Raise(Me, "Error", Err.Number And 65535, _
                       description, Err.Number, Me.Name, _
                       Err.HelpFile, Err.HelpContext, _
                       cancelDisplay)
        ' A handler that sets cancelDisplay suppresses every message box, including the restore
        ' prompt.
        If cancelDisplay Then Exit Sub

        ' show the error message
        If Not showRestoreOption Then
            ' just show a private message box with the error description
            VB6Library.VB6Methods.MsgBox6(description, MsgBoxStyle.Critical, "ADODC ERROR")
        Else
            ' NOTE: An undocumented behavior of the original VB6 control is that it restores the original
            '       field values when it displays an error message during the WillChangeField event. To get
            '       this emulated, I added this extra option. 
            description &= vbCrLf & vbCrLf & "Do you want to restore original field values?"
            ' Yes discards the pending changes of the current record only, then reloads every
            ' bound control from the Recordset.
            If VB6Library.VB6Methods.MsgBox6(description, MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, "ADODC ERROR") = MsgBoxResult.Yes Then
                ' cancel pending changes
                Recordset.CancelBatch(ADOAffectEnum.adAffectCurrent)
                UpdateBoundControls(ADOEventStatusEnum.adStatusOK, ADOEventReasonEnum.adRsnRequery)
            End If
        End If
    End Sub

    ' ======================
    ' Recordset Events
    ' ======================

    ' forward events from the ADODB.Recordset object to the ADODC object

    Public Shadows Event EndOfRecordset As DorteTia.ADOLibrary.Events.VB6EndOfRecordsetEventHandler

    Private Sub Recordset_EndOfRecordset(ByRef fMoreData As Boolean, ByRef adStatus As ADOEventStatusEnum, _
      ByVal pRecordset As ADORecordset) Handles m_Recordset.EndOfRecordset

        ' Every forwarding handler drops events while the Recordset is being opened.
        If IgnoreRecordsetEvents Then Exit Sub

        ' at run time, raise the event again, this time for this object
        DorteTia.ADOLibrary.Events.VB6EndOfRecordsetEventDispatcher.Raise(Me, "EndOfRecordset", fMoreData, adStatus, pRecordset)

    End Sub

    Public Shadows Event FieldChangeComplete As DorteTia.ADOLibrary.Events.VB6FieldChangeCompleteEventHandler

    Private Sub Recordset_FieldChangeComplete(ByVal cFields As Integer, ByVal Fields As Object, ByVal pError As ADOError, _
        ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset) Handles m_Recordset.FieldChangeComplete

        If IgnoreRecordsetEvents Then Exit Sub

        DorteTia.ADOLibrary.Events.VB6FieldChangeCompleteEventDispatcher.Raise(Me, "FieldChangeComplete", cFields, Fields, pError, adStatus, pRecordset)

    End Sub

    Public Shadows Event MoveComplete As DorteTia.ADOLibrary.Events.VB6RecordsetChangeCompleteEventHandler

    Private Sub Recordset_MoveComplete(ByVal adReason As ADOEventReasonEnum, ByVal pError As ADOError, _
        ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset) Handles m_Recordset.MoveComplete

        If IgnoreRecordsetEvents Then Exit Sub

        ' update all the linked controls
        UpdateBoundControls(adStatus, adReason)

        ' enable navigation buttons
        Dim enabled As Boolean = Not Recordset.BOF OrElse Not Recordset.EOF OrElse EOFAction = MSAdodcLib.EOFActionEnum.adDoAddNew
        ' The buttons are disabled only for an empty Recordset, and stay enabled when EOFAction is
        ' adDoAddNew so Next can add the first record.
        btnMovePrevious.Enabled = enabled
        btnMoveNext.Enabled = enabled
        btnMoveFirst.Enabled = enabled
        btnMoveLast.Enabled = enabled

        DorteTia.ADOLibrary.Events.VB6RecordsetChangeCompleteEventDispatcher.Raise(Me, "MoveComplete", adReason, pError, adStatus, pRecordset)

    End Sub

    Public Shadows Event RecordChangeComplete As DorteTia.ADOLibrary.Events.VB6RecordChangeCompleteEventHandler

    Private Sub Recordset_RecordChangeComplete(ByVal adReason As ADOEventReasonEnum, ByVal cRecords As Integer, ByVal pError As ADOError, _
        ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset) Handles m_Recordset.RecordChangeComplete

        If IgnoreRecordsetEvents Then Exit Sub

        DorteTia.ADOLibrary.Events.VB6RecordChangeCompleteEventDispatcher.Raise(Me, "RecordChangeComplete", adReason, cRecords, pError, adStatus, pRecordset)

    End Sub

    Public Shadows Event RecordsetChangeComplete As DorteTia.ADOLibrary.Events.VB6RecordsetChangeCompleteEventHandler

    Private Sub Recordset_RecordsetChangeComplete(ByVal adReason As ADOEventReasonEnum, ByVal pError As ADOError, _
        ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset) Handles m_Recordset.RecordsetChangeComplete

        If IgnoreRecordsetEvents Then Exit Sub

        DorteTia.ADOLibrary.Events.VB6RecordsetChangeCompleteEventDispatcher.Raise(Me, "RecordsetChangeComplete", adReason, pError, adStatus, pRecordset)

    End Sub

    Public Shadows Event WillChangeField As DorteTia.ADOLibrary.Events.VB6WillChangeFieldEventHandler

    Private Sub Recordset_WillChangeField(ByVal cFields As Integer, ByVal Fields As Object, ByRef adStatus As ADOEventStatusEnum, _
        ByVal pRecordset As ADORecordset) Handles m_Recordset.WillChangeField

        If IgnoreRecordsetEvents Then Exit Sub

        DorteTia.ADOLibrary.Events.VB6WillChangeFieldEventDispatcher.Raise(Me, "WillChangeField", cFields, Fields, adStatus, pRecordset)

    End Sub

    Public Shadows Event WillChangeRecord As DorteTia.ADOLibrary.Events.VB6WillChangeRecordEventHandler

    Private Sub Recordset_WillChangeRecord(ByVal adReason As ADOEventReasonEnum, ByVal cRecords As Integer, _
      ByRef adStatus As ADOEventStatusEnum, ByVal pRecordset As ADORecordset) Handles m_Recordset.WillChangeRecord

        If IgnoreRecordsetEvents Then Exit Sub

        ' refresh the Recordset fields when the current record changes
        DorteTia.ADOLibrary.Events.VB6WillChangeRecordEventDispatcher.Raise(Me, "WillChangeRecord", adReason, cRecords, adStatus, pRecordset)
        ' No update runs for adRsnFirstChange, and the event is raised before the update, not
        ' after as in WillChangeRecordset.
        If adReason <> ADOEventReasonEnum.adRsnFirstChange Then
            UpdateRecordsetFields(adStatus, adReason)
        End If

    End Sub

    Public Shadows Event WillChangeRecordset As DorteTia.ADOLibrary.Events.VB6WillChangeRecordsetEventHandler

    Private Sub Recordset_WillChangeRecordset(ByVal adReason As ADOEventReasonEnum, ByRef adStatus As ADOEventStatusEnum, _
        ByVal pRecordset As ADORecordset) Handles m_Recordset.WillChangeRecordset

        If IgnoreRecordsetEvents Then Exit Sub

        ' refresh the values of all the controls
        UpdateRecordsetFields(adStatus, adReason)
        DorteTia.ADOLibrary.Events.VB6WillChangeRecordsetEventDispatcher.Raise(Me, "WillChangeRecordset", adReason, adStatus, pRecordset)

    End Sub

    Public Shadows Event WillMove As DorteTia.ADOLibrary.Events.VB6WillChangeRecordsetEventHandler

    Private Sub Recordset_WillMove(ByVal adReason As ADOEventReasonEnum, ByRef adStatus As ADOEventStatusEnum, _
        ByVal pRecordset As ADORecordset) Handles m_Recordset.WillMove

        If IgnoreRecordsetEvents Then Exit Sub

        ' save the current controls' values into the current record
        UpdateRecordsetFields(adStatus, adReason)
        DorteTia.ADOLibrary.Events.VB6WillChangeRecordsetEventDispatcher.Raise(Me, "WillMove", adReason, adStatus, pRecordset)

    End Sub

    ' ======================
    ' Button Events
    ' ======================

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles btnMoveFirst.Click, btnMoveLast.Click, btnMoveNext.Click, btnMovePrevious.Click

        ' do nothing if Recordset isn't open
        If Recordset Is Nothing OrElse Recordset.State = ADOObjectStateEnum.adStateClosed Then Exit Sub

        '-----------------
        ' Navigation buttons
        '-----------------

        On Error GoTo raiseError

        ' do nothing if the Recordset is empty
        If Recordset.BOF AndAlso Recordset.EOF Then
            ' On an empty Recordset only Next with EOFAction = adDoAddNew proceeds; it adds a
            ' record.
            If sender IsNot btnMoveNext OrElse Me.EOFAction <> MSAdodcLib.EOFActionEnum.adDoAddNew Then
                Exit Sub
            End If
        End If

        ' execute the button command
        ' NOTE: if a click-related procedure raised an error, re-raise
        '       it also when out of the click-event handler, as VB6 does
        InsideButtonClickHandler = True
        ' Reset so an error saved by an earlier click is not raised again.
        LastErrNumber = 0 : LastErrDescription = ""

        ' move to the appropriate record
        If sender Is btnMoveFirst Then
            Recordset.MoveFirst()
        ElseIf sender Is btnMovePrevious Then
            Recordset.MovePrevious()
            ' if we are at BOF and BOFAction = adDoMoveFirst then move to first record
            If Recordset.BOF AndAlso Me.BOFAction = MSAdodcLib.BOFActionEnum.adDoMoveFirst Then
                ' MovePrevious from the first record lands on BOF, and adDoMoveFirst moves back
                ' onto it.
                Recordset.MoveFirst()
            End If
        ElseIf sender Is btnMoveNext Then
            ' move to next record, unless the Recordset is empty
            If Not Recordset.BOF OrElse Not Recordset.EOF Then
                ' MoveNext raises an error on an empty Recordset. That case is reached only
                ' through adDoAddNew and goes straight to AddNew.
                Recordset.MoveNext()
            End If
            If Recordset.EOF Then
                If Me.EOFAction = MSAdodcLib.EOFActionEnum.adDoMoveLast Then
                    ' moveLast if EOFAction = adDoMoveLast
                    Recordset.MoveLast()
                ElseIf Me.EOFAction = MSAdodcLib.EOFActionEnum.adDoAddNew Then
                    ' add a new record if EOFAction = adDoAddNew
                    Recordset.AddNew(Nothing, Nothing)
                End If
            End If
        ElseIf sender Is btnMoveLast Then
            Recordset.MoveLast()
        End If

        ' Only Previous and Next are toggled here; First and Last keep their state.
        btnMovePrevious.Enabled = Not Recordset.BOF
        btnMoveNext.Enabled = Not Recordset.EOF

        ' reset the InsideButtonClickHandler flag
        InsideButtonClickHandler = False
        ' raise the error saved in the LastErrNumber variable
        If LastErrNumber <> 0 Then
            ' With On Error active, this jumps to raiseError, so the saved error is displayed
            ' through ShowError(True), not propagated to the caller.
            Err.Raise(LastErrNumber, , LastErrDescription)
        End If

        Exit Sub

raiseError:
        ' Cleared on the error path too, so the flag never stays set after a failed move.
        InsideButtonClickHandler = False
        ' The restore option is offered because a failed move may leave the current record with
        ' pending edits.
        ShowError(True)

    End Sub

End Class
