Imports DorteTia.ADOLibrary
Imports DorteTia.ADOLibrary.Events
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.Events
Imports Xunit

' The data controls of 001 (VB6Adodc, VB6DataCombo, VB6DataList, VB6BindingCollection,
' VB6DataEnvironment, the event dispatchers) on a form shown in Xvfb, over in-memory recordsets.
' Handlers that could let a message box open set fCancelDisplay/cancel, so no run waits on one.
Public Class ControlsTests
    Implements IDisposable

    Private ReadOnly varForm As New Form() With {.Width = 420, .Height = 320}

    Public Sub New()
        ADOConfig.LibraryKind = ADOLibraryKind.SqlClient
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        varForm.Dispose()
        If varDatabase IsNot Nothing Then mtdExecute(SaConnectionString, "DROP DATABASE " & varDatabase)
    End Sub

    Private varDatabase As String

    Private Shared Sub mtdExecute(ByVal parConnect As String, ParamArray parSql() As String)
        Dim cn As New ADOConnection()
        cn.Open(parConnect)
        For Each strSql As String In parSql
            cn.Execute(strSql)
        Next
        cn.Close()
    End Sub

    ' A database of this test with the table Klanten (Anna, Bert, Bas); gives its connection string.
    Private Function mtdDatabase() As String
        varDatabase = "ctl" & Guid.NewGuid().ToString("N").Substring(0, 8)
        mtdExecute(SaConnectionString, "CREATE DATABASE " & varDatabase)
        Dim strConnect As String = SaConnectionString & ";Database=" & varDatabase
        mtdExecute(strConnect, "CREATE TABLE Klanten (ID int PRIMARY KEY, Naam nvarchar(50))",
                   "INSERT INTO Klanten VALUES (1, 'Anna')", "INSERT INTO Klanten VALUES (2, 'Bert')", "INSERT INTO Klanten VALUES (3, 'Bas')")
        Return strConnect
    End Function

    Private Shared Function mtdNaam(ByVal parConnect As String, ByVal parID As Integer) As Object
        Dim rs As New ADORecordset()
        rs.CursorLocation = ADOCursorLocationEnum.adUseClient
        rs.Open("SELECT Naam FROM Klanten WHERE ID = " & parID, parConnect, ADOCursorTypeEnum.adOpenStatic, ADOLockTypeEnum.adLockReadOnly, -1)
        mtdNaam = rs.Fields("Naam").Value
        rs.Close()
    End Function

    ' A table of customers in memory: ID 1..3 with the names given.
    Private Shared Function mtdKlanten(ParamArray parNamen() As String) As ADORecordset
        Dim rs As New ADORecordset()
        rs.Fields.Append("ID", ADODataTypeEnum.adInteger)
        rs.Fields.Append("Naam", ADODataTypeEnum.adVarWChar, 50)
        rs.Open()
        For i As Integer = 0 To parNamen.Length - 1
            rs.AddNew()
            rs.Fields("ID").Value = i + 1
            rs.Fields("Naam").Value = parNamen(i)
            rs.Update()
        Next
        rs.MoveFirst()
        Return rs
    End Function

    ' Orders that point at a customer (KlantID), one a row.
    Private Shared Function mtdOrders(ParamArray parKlanten() As Integer) As ADORecordset
        Dim rs As New ADORecordset()
        rs.Fields.Append("KlantID", ADODataTypeEnum.adInteger)
        rs.Open()
        For Each k As Integer In parKlanten
            rs.AddNew()
            rs.Fields("KlantID").Value = k
            rs.Update()
        Next
        rs.MoveFirst()
        Return rs
    End Function

    Private Sub mtdShow(ParamArray parControls() As Control)
        varForm.Controls.AddRange(parControls)
        varForm.Show()
        Application.DoEvents()
    End Sub

    ' Moves the focus as a user's click or Tab does, so Leave runs.
    Private Shared Sub mtdFocus(ByVal parControl As Control)
        parControl.Focus()
        Application.DoEvents()
    End Sub

    Private Shared Function mtdButton(ByVal parAdodc As VB6Adodc, ByVal parText As String) As Button
        Return parAdodc.Controls.OfType(Of Button)().Single(Function(b) b.Text = parText)
    End Function

    ' Job 1: the four buttons move through the records, BOFAction keeps Previous on the first,
    ' EOFAction adDoAddNew adds a record past the last, and the Adodc raises the recordset's events.
    <Fact>
    Public Sub AdodcButtonsMoveThroughTheRecords()
        Dim rs As ADORecordset = mtdKlanten("Anna", "Bert", "Bas")
        Dim dc As New VB6Adodc() With {.Name = "Adodc1", .EOFAction = MSAdodcLib.EOFActionEnum.adDoAddNew}
        Dim lstEvents As New List(Of String)
        AddHandler dc.WillMove, Sub(r, ByRef s, p) lstEvents.Add("WillMove " & r.ToString())
        AddHandler dc.MoveComplete, Sub(r, e, ByRef s, p) lstEvents.Add("MoveComplete " & r.ToString())
        AddHandler dc.EndOfRecordset, Sub(ByRef m, ByRef s, p) lstEvents.Add("EndOfRecordset")
        AddHandler dc.WillChangeRecord, Sub(r, c, ByRef s, p) lstEvents.Add("WillChangeRecord " & r.ToString())
        mtdShow(dc)
        dc.Recordset = rs
        Assert.True(mtdButton(dc, ">").Enabled)

        mtdButton(dc, ">").PerformClick()
        Assert.Equal("Bert", rs.Fields("Naam").Value)
        mtdButton(dc, ">|").PerformClick()
        Assert.Equal("Bas", rs.Fields("Naam").Value)
        mtdButton(dc, "|<").PerformClick()
        mtdButton(dc, "<").PerformClick()
        Assert.Equal("Anna", rs.Fields("Naam").Value)
        Assert.False(rs.BOF)
        Assert.Contains("WillMove adRsnMoveNext", lstEvents)
        Assert.Contains("MoveComplete adRsnMoveLast", lstEvents)
        Assert.Contains("EndOfRecordset", lstEvents)

        mtdButton(dc, ">|").PerformClick()
        mtdButton(dc, ">").PerformClick()
        Assert.Equal(4, rs.RecordCount)
        Assert.Equal(ADOEditModeEnum.adEditAdd, rs.EditMode)
        Assert.Contains("WillChangeRecord adRsnAddNew", lstEvents)
    End Sub

    ' Job 1: a move that a WillMove handler cancels raises Error; fCancelDisplay keeps the message
    ' box away and the record stays where it was.
    <Fact>
    Public Sub AdodcErrorEventCanCancelTheMessage()
        Dim rs As ADORecordset = mtdKlanten("Anna", "Bert")
        Dim dc As New VB6Adodc()
        Dim strError As String = Nothing
        AddHandler dc.WillMove, Sub(r, ByRef s, p) s = ADOEventStatusEnum.adStatusCancel
        AddHandler dc.Error, Sub(n, ByRef d, sc, src, hf, hc, ByRef c)
                                 strError = d
                                 c = True
                             End Sub
        mtdShow(dc)
        dc.Recordset = rs
        mtdButton(dc, ">").PerformClick()
        Assert.NotNull(strError)
        Assert.Equal("Anna", rs.Fields("Naam").Value)
    End Sub

    ' A TextBox of a migrated form bound through DataSource and DataField: loaded from its data
    ' source, marked changed on every edit, written back when the focus leaves it.
    Private Class BoundTextBox
        Inherits TextBox
        Implements IVB6BoundControl

        Private varDataSource As Object
        Private varRealDataSource As IVB6DataSource
        Private varDataField As String = ""

        Public Property DataChanged As Boolean Implements IVB6BoundControl.DataChanged
        Public Property DataFormat As New VB6StdDataFormat() Implements IVB6BoundControl.DataFormat
        Public Property DataMember As String = "" Implements IVB6BoundControl.DataMember
        Public Property DataFormatValues As String = "" Implements IVB6BoundControl.DataFormatValues

        Public Property DataField As String Implements IVB6BoundControl.DataField
            Get
                Return varDataField
            End Get
            Set(ByVal value As String)
                varDataField = value
                VB6Utils.SetDataField(Me)
            End Set
        End Property

        Public Property DataSource As Object Implements IVB6BoundControl.DataSource
            Get
                Return varDataSource
            End Get
            Set(ByVal value As Object)
                varDataSource = value
                VB6Utils.SetRealDataSource(Me, varRealDataSource, value, DataMember)
            End Set
        End Property

        Public Property RealDataSource As IVB6DataSource Implements IVB6BoundControl.RealDataSource
            Get
                Return varRealDataSource
            End Get
            Set(ByVal value As IVB6DataSource)
                varRealDataSource = value
            End Set
        End Property

        Public Property BoundValue As Object Implements IVB6BoundControl.BoundValue
            Get
                Return Text
            End Get
            Set(ByVal value As Object)
                Text = If(value Is Nothing OrElse TypeOf value Is DBNull, "", value.ToString())
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            DataChanged = True
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            MyBase.OnLeave(e)
            If varRealDataSource IsNot Nothing Then varRealDataSource.UpdateDataSource(Me)
        End Sub
    End Class

    ' Job 2: TextBoxes bound to the Adodc show the current record on every move; an edit is
    ' written back when the user leaves the box for a navigation button, before the move.
    <Fact>
    Public Sub BoundTextBoxesFollowTheAdodc()
        Dim rs As ADORecordset = mtdKlanten("Anna", "Bert", "Bas")
        Dim dc As New VB6Adodc()
        Dim txtNaam As New BoundTextBox() With {.Top = 40}
        Dim txtID As New BoundTextBox() With {.Top = 70}
        mtdShow(dc, txtNaam, txtID)
        txtNaam.DataSource = dc : txtNaam.DataField = "Naam"
        txtID.DataSource = dc : txtID.DataField = "ID"
        dc.Recordset = rs
        Assert.Equal("Anna|1", txtNaam.Text & "|" & txtID.Text)
        Assert.False(txtNaam.DataChanged)

        mtdButton(dc, ">").PerformClick()
        Assert.Equal("Bert|2", txtNaam.Text & "|" & txtID.Text)

        mtdFocus(txtNaam)
        txtNaam.Text = "Berta"
        Assert.True(txtNaam.DataChanged)
        mtdFocus(mtdButton(dc, ">"))
        mtdButton(dc, ">").PerformClick()
        Assert.Equal("Bas", txtNaam.Text)
        Assert.False(txtNaam.DataChanged)
        rs.MovePrevious()
        Assert.Equal("Berta", rs.Fields("Naam").Value)
        Assert.Equal("Berta", txtNaam.Text)
    End Sub

    ' A DataCombo that the test types into, key by key, as the user would.
    Private Class TypedDataCombo
        Inherits VB6DataCombo

        Public Sub mtdType(ByVal parText As String)
            For Each c As Char In parText
                OnKeyPress(New KeyPressEventArgs(c))
                OnKeyUp(New KeyEventArgs(Keys.A))
            Next
        End Sub
    End Class

    ' Job 3: RowSource/ListField/BoundColumn fill the list, the bound field selects its item on
    ' every move, a choice is written back on Leave, MatchEntry finds as you type, Locked allows no
    ' typing, and Refresh refills once (on Mono, Items.Clear itself calls Refresh).
    <Fact>
    Public Sub DataComboLooksUpAndBindsTheChosenValue()
        Dim rsKlanten As ADORecordset = mtdKlanten("Anna", "Bert", "Bas")
        Dim rsOrders As ADORecordset = mtdOrders(2, 1)
        Dim dc As New VB6Adodc()
        Dim cbo As New TypedDataCombo()
        Dim txtAnder As New TextBox() With {.Top = 120}
        mtdShow(dc, cbo, txtAnder)
        cbo.Move(150, 600, 2400)
        cbo.RowSource = rsKlanten : cbo.ListField = "Naam" : cbo.BoundColumn = "ID"
        Assert.Equal(3, cbo.Items.Count)
        cbo.DataSource = dc : cbo.DataField = "KlantID"
        dc.Recordset = rsOrders
        Assert.Equal("Bert|2", cbo.Text & "|" & cbo.BoundText)
        rsOrders.MoveNext()
        Assert.Equal("Anna|1", cbo.Text & "|" & cbo.BoundText)

        mtdFocus(cbo)
        cbo.SelectedIndex = 2
        Assert.True(cbo.DataChanged)
        mtdFocus(txtAnder)
        Assert.Equal(3, rsOrders.Fields("KlantID").Value)
        Assert.False(cbo.DataChanged)

        cbo.MatchEntry = MSDataListLib.MatchEntryConstants.VbDlcExtendedMatching
        cbo.mtdType("b")
        Assert.Equal("Bert", cbo.Text)
        cbo.mtdType("a")
        Assert.Equal("Bas", cbo.Text)

        cbo.Locked = True
        Assert.Equal(ComboBoxStyle.DropDownList, cbo.DropDownStyle)
        cbo.Locked = False
        cbo.Style = MSDataListLib.StyleConstants.VbDlcSimpleCombo
        Assert.Equal(ComboBoxStyle.Simple, cbo.DropDownStyle)

        rsKlanten.AddNew() : rsKlanten.Fields("ID").Value = 4 : rsKlanten.Fields("Naam").Value = "Carl" : rsKlanten.Update()
        cbo.Refresh()
        Assert.Equal(4, cbo.Items.Count)
    End Sub

    ' Job 3: a click on the text of a DataCombo inside a panel, on a form away from the screen's
    ' corner, is in the text area (1).
    <Fact>
    Public Sub DataComboClickTellsTheAreaUnderThePointer()
        Dim cbo As New VB6DataCombo()
        Dim pnl As New Panel() With {.Left = 20, .Top = 40}
        pnl.Controls.Add(cbo)
        varForm.StartPosition = FormStartPosition.Manual : varForm.Location = New Point(300, 200)
        mtdShow(pnl)
        Dim shtArea As Short = -1
        AddHandler cbo.Click, Sub(ByRef a As Short) shtArea = a
        Cursor.Position = cbo.PointToScreen(New Point(5, 5))
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(cbo, {EventArgs.Empty})
        Assert.Equal(1S, shtArea)
    End Sub

    ' Job 4: the DataList fills the same way; with nothing selected BoundText is ""; the bound
    ' field selects on every move and a new selection is written back on Leave.
    <Fact>
    Public Sub DataListSelectsAndBindsTheChosenValue()
        Dim rsKlanten As ADORecordset = mtdKlanten("Anna", "Bert", "Bas")
        Dim rsOrders As ADORecordset = mtdOrders(2, 1)
        Dim dc As New VB6Adodc()
        Dim lst As New VB6DataList()
        Dim txtAnder As New TextBox() With {.Top = 200}
        mtdShow(dc, lst, txtAnder)
        lst.Move(150, 600, 2400, 1200)
        lst.RowSource = rsKlanten : lst.ListField = "Naam" : lst.BoundColumn = "ID"
        Assert.Equal(3, lst.Items.Count)
        Assert.Equal(-1, lst.SelectedIndex)
        Assert.Equal("", lst.BoundText)

        lst.DataSource = dc : lst.DataField = "KlantID"
        dc.Recordset = rsOrders
        Assert.Equal("Bert|2", lst.Text & "|" & lst.BoundText)
        mtdButton(dc, ">").PerformClick()
        Assert.Equal("Anna|1", lst.Text & "|" & lst.BoundText)

        mtdFocus(lst)
        lst.BoundText = "3"
        Assert.Equal("Bas", lst.Text)
        mtdFocus(txtAnder)
        Assert.Equal(3, rsOrders.Fields("KlantID").Value)
    End Sub

    ' An object whose properties a BindingCollection binds.
    Public Class Klant
        Public Property Naam As String
        Public Property Nummer As Integer
    End Class

    ' Job 5: a BindingCollection binds a TextBox's Text and an object's properties to fields:
    ' loaded on Add and on every move, written back before a move, found by key, removed; a field
    ' that is not there raises Error.
    <Fact>
    Public Sub BindingCollectionLoadsOnMoveAndWritesBack()
        Dim rs As ADORecordset = mtdKlanten("Anna", "Bert")
        Dim txtNaam As New TextBox()
        Dim objKlant As New Klant()
        mtdShow(txtNaam)
        Dim bc As New VB6BindingCollection()
        bc.DataSource = rs
        bc.Add(txtNaam, "Text", "Naam", Nothing, "naam")
        bc.Add(objKlant, "Nummer", "ID", Nothing, "nummer")
        Assert.Equal("Anna|1", txtNaam.Text & "|" & objKlant.Nummer)
        Assert.Same(objKlant, bc("nummer").Object)

        txtNaam.Text = "Anneke"
        rs.MoveNext()
        Assert.Equal("Bert|2", txtNaam.Text & "|" & objKlant.Nummer)
        rs.MovePrevious()
        Assert.Equal("Anneke", txtNaam.Text)

        bc.Remove("naam")
        Assert.Equal(1, bc.Count)
        rs.MoveNext()
        Assert.Equal("Anneke", txtNaam.Text)

        Dim intError As Integer = 0
        AddHandler bc.Error, Sub(n, d, b, ByRef c)
                                 intError = n
                                 c = True
                             End Sub
        bc.Add(objKlant, "Naam", "Bestaatniet")
        Assert.NotEqual(0, intError)
    End Sub

    ' Job 5: a BindingCollection whose DataSource is set to Nothing leaves the recordset alone.
    <Fact>
    Public Sub BindingCollectionLetsGoOfItsOldRecordset()
        Dim rs As ADORecordset = mtdKlanten("Anna", "Bert")
        Dim objKlant As New Klant()
        Dim bc As New VB6BindingCollection()
        bc.DataSource = rs
        bc.Add(objKlant, "Naam", "Naam")
        bc.DataSource = Nothing
        rs.MoveNext()
        Assert.Equal("Anna", objKlant.Naam)
    End Sub

    ' Job 7: an Adodc of a control array (Adodc1_2) whose events a form handles by index: each
    ' dispatcher's EventHandler, hooked to the event, calls the array handler with the index, and
    ' what the handler sets ByRef comes back (a cancelled move, a hidden error message). With
    ' index -1 the plain handler is called.
    <Fact>
    Public Sub DispatchersCallTheArrayHandlerWithTheIndex()
        Dim rs As ADORecordset = mtdKlanten("Anna", "Bert")
        Dim dc As New VB6Adodc() With {.Name = "Adodc1_2"}
        Dim lstSeen As New List(Of String)
        Dim blnCancel As Boolean = False
        Dim dWillMove As New VB6WillChangeRecordsetEventDispatcher()
        dWillMove.Interceptor = New VB6EventInterceptor(dWillMove, New VB6WillChangeRecordsetEventDispatcher.ArrayEventHandler(
            Sub(ByRef i As Short, r As ADOEventReasonEnum, ByRef s As ADOEventStatusEnum, p As ADORecordset)
                lstSeen.Add(i & " WillMove")
                If blnCancel Then s = ADOEventStatusEnum.adStatusCancel
            End Sub), VB6Utils.GetControlIndex(dc))
        AddHandler dc.WillMove, AddressOf dWillMove.EventHandler
        Dim dMove As New VB6RecordsetChangeCompleteEventDispatcher()
        dMove.Interceptor = New VB6EventInterceptor(dMove, New VB6RecordsetChangeCompleteEventDispatcher.ArrayEventHandler(
            Sub(ByRef i As Short, r As ADOEventReasonEnum, e As ADOError, ByRef s As ADOEventStatusEnum, p As ADORecordset) lstSeen.Add(i & " MoveComplete")), VB6Utils.GetControlIndex(dc))
        AddHandler dc.MoveComplete, AddressOf dMove.EventHandler
        Dim dEnd As New VB6EndOfRecordsetEventDispatcher()
        dEnd.Interceptor = New VB6EventInterceptor(dEnd, New VB6EndOfRecordsetEventDispatcher.ArrayEventHandler(
            Sub(ByRef i As Short, ByRef m As Boolean, ByRef s As ADOEventStatusEnum, p As ADORecordset) lstSeen.Add(i & " EndOfRecordset")), VB6Utils.GetControlIndex(dc))
        AddHandler dc.EndOfRecordset, AddressOf dEnd.EventHandler
        Dim dError As New VB6AdoDataErrorEventDispatcher()
        dError.Interceptor = New VB6EventInterceptor(dError, New VB6AdoDataErrorEventDispatcher.ArrayEventHandler(
            Sub(ByRef i As Short, n As Integer, ByRef d As String, sc As Integer, src As String, hf As String, hc As Integer, ByRef c As Boolean)
                lstSeen.Add(i & " Error")
                c = True
            End Sub), VB6Utils.GetControlIndex(dc))
        AddHandler dc.Error, AddressOf dError.EventHandler
        mtdShow(dc)
        dc.Recordset = rs
        mtdButton(dc, ">").PerformClick()
        mtdButton(dc, ">").PerformClick()
        Assert.Equal("Bert", rs.Fields("Naam").Value)
        Assert.Contains("2 WillMove", lstSeen)
        Assert.Contains("2 MoveComplete", lstSeen)
        Assert.Contains("2 EndOfRecordset", lstSeen)
        blnCancel = True
        mtdButton(dc, "|<").PerformClick()
        Assert.Equal("Bert", rs.Fields("Naam").Value)
        Assert.Contains("2 Error", lstSeen)

        ' The ByRef values that the form's handler sets come back to the one who raised the event.
        Dim strDescription As String = "fout", blnCancelDisplay As Boolean = False
        dError.Interceptor = New VB6EventInterceptor(dError, New VB6AdoDataErrorEventHandler(
            Sub(n As Integer, ByRef d As String, sc As Integer, src As String, hf As String, hc As Integer, ByRef c As Boolean)
                d = "anders"
                c = True
            End Sub), -1)
        dError.EventHandler(1, strDescription, 1, "", "", 0, blnCancelDisplay)
        Assert.Equal("anders|True", strDescription & "|" & blnCancelDisplay)
        Dim objFields As Object = Nothing, enmStatus As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK
        Dim dWillField As New VB6WillChangeFieldEventDispatcher()
        dWillField.Interceptor = New VB6EventInterceptor(dWillField, New VB6WillChangeFieldEventDispatcher.ArrayEventHandler(
            Sub(ByRef i As Short, c As Integer, ByRef f As Object, ByRef s As ADOEventStatusEnum, p As ADORecordset)
                f = i
                s = ADOEventStatusEnum.adStatusCancel
            End Sub), 3)
        dWillField.EventHandler(1, objFields, enmStatus, rs)
        Assert.Equal("3|adStatusCancel", objFields & "|" & enmStatus.ToString())
        objFields = Nothing
        Dim dFieldDone As New VB6FieldChangeCompleteEventDispatcher()
        dFieldDone.Interceptor = New VB6EventInterceptor(dFieldDone, New VB6FieldChangeCompleteEventHandler(
            Sub(c As Integer, ByRef f As Object, e As ADOError, ByRef s As ADOEventStatusEnum, p As ADORecordset)
                f = "velden"
                s = ADOEventStatusEnum.adStatusUnwantedEvent
            End Sub), -1)
        dFieldDone.EventHandler(1, objFields, Nothing, enmStatus, rs)
        Assert.Equal("velden|adStatusUnwantedEvent", objFields & "|" & enmStatus.ToString())
        Dim dRecord As New VB6WillChangeRecordEventDispatcher()
        dRecord.Interceptor = New VB6EventInterceptor(dRecord, New VB6WillChangeRecordEventDispatcher.ArrayEventHandler(
            Sub(ByRef i As Short, r As ADOEventReasonEnum, c As Integer, ByRef s As ADOEventStatusEnum, p As ADORecordset) s = CType(i, ADOEventStatusEnum)), 4)
        dRecord.EventHandler(ADOEventReasonEnum.adRsnUpdate, 1, enmStatus, rs)
        Assert.Equal(ADOEventStatusEnum.adStatusCancel, enmStatus)
        Dim dRecordDone As New VB6RecordChangeCompleteEventDispatcher()
        dRecordDone.Interceptor = New VB6EventInterceptor(dRecordDone, New VB6RecordChangeCompleteEventDispatcher.ArrayEventHandler(
            Sub(ByRef i As Short, r As ADOEventReasonEnum, c As Integer, e As ADOError, ByRef s As ADOEventStatusEnum, p As ADORecordset) s = CType(i, ADOEventStatusEnum)), 1)
        dRecordDone.EventHandler(ADOEventReasonEnum.adRsnUpdate, 1, Nothing, enmStatus, rs)
        Assert.Equal(ADOEventStatusEnum.adStatusOK, enmStatus)
    End Sub

    ' Jobs 1 and 2 on a database: the Adodc opens its RecordSource with its settings when the form
    ' loads, a bound TextBox shows each record, an edit reaches the table, and after a new
    ' RecordSource, Refresh opens that one.
    <Fact>
    Public Sub AdodcOpensItsRecordSourceAndWritesEditsToTheTable()
        Dim strConnect As String = mtdDatabase()
        Dim dc As New VB6Adodc() With {.ConnectionString = strConnect, .RecordSource = "SELECT * FROM Bestaatniet",
            .CommandType = ADOCommandTypeEnum.adCmdText, .CursorLocation = ADOCursorLocationEnum.adUseClient, .LockType = ADOLockTypeEnum.adLockOptimistic}
        Dim strError As String = Nothing
        AddHandler dc.Error, Sub(n, ByRef d, sc, src, hf, hc, ByRef c)
                                 strError = d
                                 c = True
                             End Sub
        ' A RecordSource replaced before the form loads is never opened.
        dc.RecordSource = "SELECT ID, Naam FROM Klanten ORDER BY ID"
        Dim txtNaam As New BoundTextBox() With {.Top = 40}
        txtNaam.DataSource = dc : txtNaam.DataField = "Naam"
        mtdShow(dc, txtNaam)
        Assert.Equal("Anna", txtNaam.Text)
        mtdButton(dc, ">").PerformClick()
        Assert.Equal("Bert", txtNaam.Text)

        mtdFocus(txtNaam)
        txtNaam.Text = "Berend"
        mtdFocus(mtdButton(dc, ">"))
        mtdButton(dc, ">").PerformClick()
        Assert.Equal("Bas", txtNaam.Text)
        Assert.Equal("Berend", mtdNaam(strConnect, 2))

        dc.RecordSource = "SELECT ID, Naam FROM Klanten WHERE ID = 2"
        dc.Refresh()
        Assert.Equal(1, dc.Recordset.RecordCount)
        Assert.Equal("Berend", txtNaam.Text)
        Assert.Null(strError)
    End Sub

    ' Job 1 on a database: CommandType adCmdTable opens a table whose name holds a space.
    <Fact>
    Public Sub AdodcOpensItsRecordSourceAsItsCommandType()
        Dim strConnect As String = mtdDatabase()
        mtdExecute(strConnect, "CREATE TABLE [Oude klanten] (ID int, Naam nvarchar(50))", "INSERT INTO [Oude klanten] VALUES (1, 'Cor')")
        Dim dc As New VB6Adodc() With {.ConnectionString = strConnect, .RecordSource = "Oude klanten", .CommandType = ADOCommandTypeEnum.adCmdTable}
        AddHandler dc.Error, Sub(n, ByRef d, sc, src, hf, hc, ByRef c) c = True
        mtdShow(dc)
        Assert.Equal("Cor", dc.Recordset.Fields("Naam").Value)
    End Sub

    ' A data environment as the designer makes one: a connection, commands with parameters and
    ' the recordset of one of them.
    Private Class KlantenOmgeving
        Inherits VB6DataEnvironment

        Public Sub New(ByVal parConnect As String)
            CreateConnection("Verbinding", parConnect)
            Dim cmdVanaf As ADOCommand = CreateCommand("KlantenVanaf", "SELECT ID, Naam FROM Klanten WHERE ID >= ? ORDER BY ID", ADOCommandTypeEnum.adCmdText)
            CreateParameter(cmdVanaf, "vanaf", ADODataTypeEnum.adInteger, ADOParameterDirectionEnum.adParamInput)
            CreateRecordset("KlantenVanaf", cmdVanaf, ADOCursorLocationEnum.adUseClient, ADOLockTypeEnum.adLockOptimistic)
            Dim cmdHernoem As ADOCommand = CreateCommand("Hernoem", "UPDATE Klanten SET Naam = ? WHERE ID = ?", ADOCommandTypeEnum.adCmdText)
            CreateParameter(cmdHernoem, "naam", ADODataTypeEnum.adVarWChar, ADOParameterDirectionEnum.adParamInput, 50)
            CreateParameter(cmdHernoem, "id", ADODataTypeEnum.adInteger, ADOParameterDirectionEnum.adParamInput)
        End Sub

        Public Sub KlantenVanaf(ByVal parVanaf As Integer)
            Commands("KlantenVanaf").Parameters(0).Value = parVanaf
            ExecuteCommand(Commands("KlantenVanaf"), Connections("Verbinding"), Recordsets("KlantenVanaf"))
        End Sub

        Public Sub Hernoem(ByVal parNaam As String, ByVal parID As Integer)
            Commands("Hernoem").Parameters(0).Value = parNaam
            Commands("Hernoem").Parameters(1).Value = parID
            ExecuteCommand(Commands("Hernoem"), Connections("Verbinding"))
        End Sub
    End Class

    ' Job 6: the data environment runs its commands with their parameters, serves its recordset as
    ' DataSource + DataMember (and RowSource + RowMember) to the controls, and closes all on Dispose.
    <Fact>
    Public Sub DataEnvironmentRunsCommandsAndServesItsRecordsets()
        Dim strConnect As String = mtdDatabase()
        Dim de As New KlantenOmgeving(strConnect)
        de.Hernoem("Berend", 2)
        de.KlantenVanaf(2)
        Dim rs As ADORecordset = de.Recordsets("KlantenVanaf")
        Assert.Equal(2, rs.RecordCount)

        Dim lst As New VB6DataList()
        Dim txtNaam As New BoundTextBox() With {.Top = 120}
        mtdShow(lst, txtNaam)
        lst.RowMember = "KlantenVanaf" : lst.RowSource = de : lst.ListField = "Naam"
        txtNaam.DataMember = "KlantenVanaf" : txtNaam.DataSource = de : txtNaam.DataField = "Naam"
        Assert.Equal("Berend|Bas", String.Join("|", lst.Items.Cast(Of Object)()))
        Assert.Equal("Berend", txtNaam.Text)
        rs.MoveNext()
        Assert.Equal("Bas", txtNaam.Text)

        Dim cn As ADOConnection = de.Connections("Verbinding")
        de.Dispose()
        Assert.Equal(ADOObjectStateEnum.adStateClosed, rs.State)
        Assert.Equal(ADOObjectStateEnum.adStateClosed, cn.State)
        Assert.Equal(0, de.Recordsets.Count)
    End Sub

    ' Job 6: a command run again with a new input value gives the rows for that value; closing the
    ' old recordset copies back only what the command returns.
    <Fact>
    Public Sub DataEnvironmentCommandRunAgainTakesItsNewParameterValue()
        Dim de As New KlantenOmgeving(mtdDatabase())
        de.KlantenVanaf(2)
        de.KlantenVanaf(1)
        Assert.Equal(3, de.Recordsets("KlantenVanaf").RecordCount)
        de.Dispose()
    End Sub

    ' Raises a drag event on a control as the windowing system does.
    Private Shared Sub mtdDrag(ByVal parControl As Control, ByVal parStep As String, ByVal e As DragEventArgs)
        GetType(Control).GetMethod(parStep, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(parControl, {e})
    End Sub

    ' Text dragged onto an Adodc with OLEDropMode manual: OLEDragOver is handed the effects that the
    ' source allows, so the usual handler accepts a copy.
    <Fact>
    Public Sub AdodcOLEDragOverIsHandedTheAllowedEffects()
        Dim dc As New VB6Adodc() With {.OLEDropMode = VBRUN.OLEDropConstants.vbOLEDropManual}
        mtdShow(dc)
        AddHandler dc.OLEDragOver, Sub(ByRef Data, ByRef Effect, ByRef Button, ByRef Shift, ByRef X, ByRef Y, ByRef State) Effect = vbDropEffects.vbDropEffectCopy And Effect
        Dim e As New DragEventArgs(New DataObject("Anna"), 0, 0, 0, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None)
        mtdDrag(dc, "OnDragEnter", e)
        Assert.Equal(DragDropEffects.Copy, e.Effect)
    End Sub

    ' A classic drag (the source control itself) onto a DataList whose drops are on raises its
    ' DragOver and DragDrop with that control and the place in twips, not the OLE events.
    <Fact>
    Public Sub DataListRaisesDragOverAndDragDropForAClassicDrag()
        Dim lst As New VB6DataList() With {.OLEDropMode = VBRUN.OLEDropConstants.vbOLEDropManual}
        Dim txt As New TextBox() With {.Top = 120}
        mtdShow(lst, txt)
        Dim lstSeen As New List(Of String)
        AddHandler lst.DragOver, Sub(Source, X, Y, State) lstSeen.Add(String.Format("over {0} {1} {2} {3}", Source Is txt, X, Y, State))
        AddHandler lst.DragDrop, Sub(Source, X, Y) lstSeen.Add(String.Format("drop {0} {1} {2}", Source Is txt, X, Y))
        AddHandler lst.OLEDragDrop, Sub(ByRef Data, ByRef Effect, ByRef Button, ByRef Shift, ByRef X, ByRef Y) lstSeen.Add("OLEDragDrop")
        Dim p As Point = lst.PointToScreen(New Point(10, 20))
        Dim e As New DragEventArgs(New DataObject(txt), 0, p.X, p.Y, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None)
        mtdDrag(lst, "OnDragOver", e)
        Assert.NotEqual(DragDropEffects.None, e.Effect)
        mtdDrag(lst, "OnDragDrop", e)
        Assert.Equal({"over True 150 300 2", "drop True 150 300"}, lstSeen)
    End Sub

End Class
