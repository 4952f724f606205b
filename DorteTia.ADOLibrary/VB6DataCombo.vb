' Emulates a classic data-bound combo box on a Windows Forms ComboBox. The list is filled from a
' row source recordset, and each item pairs a display value with a bound value and, where
' supported, a bookmark. Setting RowSource, RowMember, ListField or BoundColumn goes through
' EnsureRefill, which rebuilds the list with Refill only when a setting differs from the snapshot
' taken at the last refill; the row source's DataSourceOpen event forces a rebuild. BoundText,
' SelectedItem, MatchedWithList and BoundValue look up the current Text in the list by exact,
' case-insensitive match rather than reading SelectedIndex. Base events are raised again under
' their classic names, and on Leave the bound data source is updated from the control.
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.MSDataListLib
Imports VBRUN = DorteTia.VB6Library.VBRUN
Imports System.Windows.Forms
Imports System.ComponentModel
Imports DorteTia.VB6Library.Events

''' <summary>
''' Maps the class to the classic DataCombo with Text as its default member, skips Bindings, and
''' exposes the classic Locked property under the name Locked6.
''' </summary>
<VB6ObjectAttribute("MSDataListLib.DataCombo", DefaultMember:="Text", IgnoreMembers:="Bindings", TranslateProperties:="Locked=Locked6")> _
<DefaultEvent("Click")> _
Public Class VB6DataCombo
    Inherits ComboBox
    Implements IVB6Control, IVB6BoundControl, IVB6DragDropSource, IClassicDragDrop

    'Public Simulated API                                           *
    '***************************************************************
    Public Shadows Property Name() As String Implements IVB6Control.Name
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
        End Set
    End Property

    Public ReadOnly Property Index() As Short Implements IVB6Control.Index
        Get
            Return VB6Utils.GetControlIndex(Me)
        End Get
    End Property

    Public Shadows Property Container() As Object Implements IVB6Control.Container
        Get
            Return VB6Utils.GetControlContainer(Me)
        End Get
        Set(ByVal value As Object)
            VB6Utils.ChangeContainer(Me, value)
        End Set
    End Property

    Public Shadows ReadOnly Property Parent() As Object Implements IVB6Control.Parent
        Get
            Return VB6Utils.GetControlParent(Me)
        End Get
    End Property

    ''' <summary>
    ''' Returns the control itself typed as the base ComboBox, so callers can reach members that
    ''' this class shadows.
    ''' </summary>
    Public Shadows ReadOnly Property NetObject() As ComboBox
        Get
            Return Me
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows Property Appearance() As AppearanceConstants
        Get
            ' Any FlatStyle other than Flat, including Popup and System, reads back as ThreeD.
            Return CType(IIf(Me.FlatStyle = Windows.Forms.FlatStyle.Flat, _
                   AppearanceConstants.Flat, AppearanceConstants.ThreeD), AppearanceConstants)
        End Get
        Set(ByVal value As AppearanceConstants)
            ' Only the two classic values are mapped; ThreeD becomes Standard. Every other value
            ' is handed to VB6Errors.InvalidPropertyValue.
            Select Case value
                Case AppearanceConstants.Flat
                    Me.FlatStyle = Windows.Forms.FlatStyle.Flat
                Case AppearanceConstants.ThreeD
                    Me.FlatStyle = Windows.Forms.FlatStyle.Standard
                Case Else
                    VB6Errors.InvalidPropertyValue()
            End Select
        End Set
    End Property

    <DefaultValue(""), Category("Data")> _
    Public Property BoundColumn() As String
        Get
            Return m_BoundColumn
        End Get
        Set(ByVal value As String)
            ' EnsureRefill compares the stored value with the snapshot from the last refill, so
            ' assigning the same column again does not rebuild the list.
            m_BoundColumn = ADOHelpers.FixNullString(value)
            EnsureRefill()
        End Set
    End Property
    Private m_BoundColumn As String = ""

    <DefaultValue(""), Category("Data")> _
    Public Property ListField() As String
        Get
            Return m_ListField
        End Get
        Set(ByVal value As String)
            ' While ListField is empty, Refill returns before clearing, so the existing items stay
            ' in place.
            m_ListField = ADOHelpers.FixNullString(value)
            EnsureRefill()
        End Set
    End Property
    Private m_ListField As String = ""

    <DefaultValue(""), Category("Data")> _
    Public Property RowMember() As String
        Get
            Return m_RowMember
        End Get
        Set(ByVal value As String)
            value = ADOHelpers.FixNullString(value)
            ' Only a real change re-resolves the source from the current RowSource and the new
            ' member. Reassigning the WithEvents field moves the DataSourceOpen handler to the
            ' newly resolved object.
            If m_RowMember <> value Then
                m_RowMember = value
                RealRowSource = VB6Utils.GetRealDataSource(RowSource, RowMember)
                EnsureRefill()
            End If
        End Set
    End Property
    Private m_RowMember As String = ""

    ''' <summary>
    ''' Holds the resolved source that Refill reads, while m_RowSource keeps exactly what the caller
    ''' assigned. Because the field is WithEvents, each assignment detaches DataSourceOpen from the
    ''' old object and attaches it to the new one.
    ''' </summary>
    Private WithEvents RealRowSource As IVB6DataSource = Nothing
    <DefaultValue(GetType(Object), Nothing), Category("Data"), Editor(GetType(DataSourceEditor), GetType(System.Drawing.Design.UITypeEditor)), TypeConverter(GetType(DataSourceConverter))> _
    Public Property RowSource() As Object
        Get
            Return m_RowSource
        End Get
        Set(ByVal value As Object)
            ' Stored even when the resolved source is unchanged. EnsureRefill is skipped in that
            ' case, but a later EnsureRefill from any other setter still sees RowSource differing
            ' from SaveRowSource and refills.
            m_RowSource = value
            Dim newRealSource = VB6Utils.GetRealDataSource(value, RowMember)
            If Not Object.Equals(RealRowSource, newRealSource) Then
                RealRowSource = newRealSource
                EnsureRefill()
            End If
        End Set
    End Property
    Private m_RowSource As Object = Nothing

    ''' <summary>
    ''' The refill is forced because the settings snapshot may already match. The bound data source
    ''' is called afterwards, so any value written through BoundValue can find its item in the
    ''' freshly filled list.
    ''' </summary>
    Private Sub RealRowSource_DataSourceOpen(ByVal sender As Object, ByVal e As EventArgs) Handles RealRowSource.DataSourceOpen
        EnsureRefill(True)
        If RealDataSource IsNot Nothing Then
            RealDataSource.UpdateBoundControl(Me)
        End If
    End Sub

    <DefaultValue(0), Category("Behavior")> _
    Public Property MatchEntry() As MatchEntryConstants
        Get
            Return m_MatchEntry
        End Get
        Set(ByVal value As MatchEntryConstants)
            m_MatchEntry = value
            ' Changing the mode drops any prefix typed so far.
            SearchText = ""
        End Set
    End Property
    Private m_MatchEntry As MatchEntryConstants = MatchEntryConstants.VbDlcNone
    ''' <summary>
    ''' Incremental-search state. SearchText accumulates typed characters, LastKeyPress times them,
    ''' and KeyHasBeenProcessed tells KeyUp whether the key just released was consumed by the
    ''' search.
    ''' </summary>
    Private SearchText As String = ""
    Private KeyHasBeenProcessed As Boolean = False
    Private LastKeyPress As Date
    Private Sub Control_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' With matching off, keystrokes reach the base combo untouched.
        If MatchEntry = MatchEntryConstants.VbDlcNone Then Exit Sub

        ' Control characters such as Backspace or Enter reset the prefix and are left to the base
        ' control.
        If Char.IsControl(e.KeyChar) Then
            SearchText = ""
            Exit Sub
        End If

        ' Printable keys are marked handled so the base combo does not also insert the character.
        e.Handled = True
        If SearchText.Length > 0 Then
            ' A pause of more than four seconds starts a fresh prefix. Typing "a", waiting five
            ' seconds, then typing "b" searches for "b", not "ab".
            If Now.Subtract(LastKeyPress).TotalSeconds > 4 Then SearchText = ""
        End If
        SearchText &= e.KeyChar
        KeyHasBeenProcessed = True
        LastKeyPress = Now

        ' Prefix search; when nothing matches, the current selection is left as it is.
        Dim idx As Integer = FindMatchingItem(SearchText, False)
        If idx >= 0 Then Me.SelectedIndex = idx
    End Sub
    Private Sub Control_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Keys that produce no KeyPress, such as arrows, arrive here with the flag still False and
        ' clear the prefix. The flag is then reset for the next key.
        If Not KeyHasBeenProcessed Then SearchText = ""
        KeyHasBeenProcessed = False
    End Sub
    Private Sub Control_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' A mouse press ends any typed search.
        SearchText = ""
    End Sub
    ''' <summary>
    ''' Linear scan over Items comparing the lower-cased DisplayValue: exact mode needs equality,
    ''' otherwise StartsWith is used. It returns the first hit's index, or -1 when there is none.
    ''' For items "Apple" and "apricot" and the search "AP", the prefix search returns 0.
    ''' </summary>
    Private Function FindMatchingItem(ByVal search As String, ByVal exactSearch As Boolean) As Integer
        search = search.ToLower
        For i As Integer = 0 To Me.Items.Count - 1
            Dim s As String = GetDataListItem(i).DisplayValue.ToLower
            If exactSearch Then
                If s = search Then Return i
            ElseIf s.StartsWith(search) Then
                Return i
            End If
        Next
        Return -1
    End Function
    Private Function GetDataListItem(ByVal index As Integer) As DataListItem
        ' The cast expects every item to be a DataListItem, which is what Refill adds. A negative
        ' index gives Nothing.
        If index >= 0 Then Return CType(Me.Items(index), DataListItem)
        Return Nothing
    End Function

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property BoundText() As String
        Get
            ' When Text exactly matches an item, the item's bound value is returned as text.
            ' Otherwise the typed text itself is returned, so free text in the drop-down style
            ' still reads back.
            If FindMatchingItem(Me.Text, True) >= 0 Then
                Return ADOHelpers.FixNullString(Convert.ToString(BoundValue))
            Else
                Return Me.Text
            End If
        End Get
        Set(ByVal value As String)
            ' Writing goes through BoundValue, which selects the first item whose bound value
            ' matches or else clears the selection.
            BoundValue = value
        End Set
    End Property
    Private m_BoundText As String = ""

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property MatchedWithList() As Boolean
        Get
            Return (FindMatchingItem(Text, True) >= 0)
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property SelectedItem() As Object
        Get
            ' Returns the matched item's bookmark. It stays Nothing when the row source did not
            ' support bookmarks during Refill.
            Dim idx As Integer = FindMatchingItem(Me.Text, True)
            If idx >= 0 Then
                Return GetDataListItem(idx).Bookmark
            End If
            Return Nothing
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property VisibleCount() As Short
        Get
            Dim visibleRows As Integer
            ' Non-simple styles report MaxDropDownItems. The simple style estimates rows from the
            ' pixel height less 25, divided by the first item's height: a height of 125 and an
            ' item height of 20 give (125 - 25) \ 20 = 5. An empty simple list stays at 0, and the
            ' result is capped at Items.Count.
            If Me.Style <> StyleConstants.VbDlcSimpleCombo Then
                visibleRows = Me.MaxDropDownItems
            ElseIf Me.Items.Count > 0 Then
                visibleRows = (MyBase.Height - 25) \ Me.GetItemHeight(0)
            End If
            Return CShort(Math.Min(visibleRows, Me.Items.Count))
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Default Public ReadOnly Property VisibleItems(ByVal index As Integer) As Object
        Get
            ' The index counts from the first visible row reported by GetTopIndex. Values outside
            ' the visible range are handed to VB6Errors.InvalidPropertyValue.
            If index < 0 OrElse index >= Me.VisibleCount OrElse GetTopIndex() + index >= Items.Count Then
                VB6Errors.InvalidPropertyValue()
            End If
            Return GetDataListItem(GetTopIndex() + index).Bookmark
        End Get
    End Property

    Private Function GetTopIndex() As Integer
        ' Sends CB_GETTOPINDEX straight to the default window procedure and reads the index of the
        ' first visible list row from the message result.
        Dim m As New Message
        m.HWnd = Handle
        m.Msg = &H15B ' CB_GETTOPINDEX
        Me.DefWndProc(m)
        Return CShort(m.Result)
    End Function

    ''' <summary>
    ''' Snapshot of the data settings used at the last refill; EnsureRefill compares against it to
    ''' skip rebuilds that would change nothing.
    ''' </summary>
    Private SaveListField As String
    Private SaveBoundColumn As String
    Private SaveRowMember As String
    Private SaveRowSource As Object
    ''' <summary>
    ''' Stays True when Refill could not run because there was no recordset or no ListField. The
    ''' next EnsureRefill then retries even though the settings are unchanged.
    ''' </summary>
    Private RefillPending As Boolean
    Private Sub EnsureRefill(Optional ByVal forceRefill As Boolean = False)
        ' A refill is requested when it is forced or when any of the four data settings differs
        ' from the snapshot. A request left over from an earlier failed Refill is kept.
        If forceRefill OrElse _
           BoundColumn <> SaveBoundColumn OrElse _
           ListField <> SaveListField OrElse _
           RowMember <> SaveRowMember OrElse _
           Not Object.Equals(RowSource, SaveRowSource) Then
            RefillPending = True
        End If

        If RefillPending Then
            ' The snapshot is taken before Refill even if Refill then exits early. RefillPending
            ' stays True in that case, which is what makes later calls retry.
            SaveBoundColumn = BoundColumn
            SaveListField = ListField
            SaveRowMember = RowMember
            SaveRowSource = RowSource
            Refill()
        End If
    End Sub

    Public Sub Refill()
        ' Without a recordset behind the row source, or without a ListField, the current items are
        ' kept.
        Dim rs As ADORecordset = VB6Utils.GetAdoRecordset(RealRowSource)
        If rs Is Nothing Then Exit Sub

        If String.IsNullOrEmpty(ListField) Then Exit Sub

        ' Bound values come from BoundColumn and fall back to ListField. With only ListField set,
        ' each item's display and bound values come from the same field.
        Dim boundValueField As String = CStr(IIf(String.IsNullOrEmpty(BoundColumn), ListField, BoundColumn))
        If String.IsNullOrEmpty(boundValueField) Then Exit Sub

        ' Clearing stops Refresh from calling Refill again while Items.Clear runs.
        RefillPending = False
        Clearing = True
        Me.Items.Clear()
        Clearing = False
        Dim wasClosed As Boolean
        ' When wasClosed comes back True, rs is closed again after the loop, so a recordset that
        ' was found closed is left closed.
        If VB6DataList.RecordsetMoveFirst(rs, wasClosed) Then
            ' Rows are read from a read-only clone, and the loop moves only cloneRs's cursor, never
            ' rs.
            Dim cloneRs As ADORecordset = rs.Clone(ADOLockTypeEnum.adLockReadOnly)
            While Not cloneRs.EOF
                ' Each row becomes one item: the ListField value is shown and the boundValueField
                ' value is what BoundValue and BoundText compare and return.
                Dim item As DataListItem = New DataListItem(cloneRs(ListField).Value, cloneRs(boundValueField).Value, Nothing)
                ' Bookmarks are stored only when the clone supports them. SelectedItem and
                ' VisibleItems return these bookmarks.
                If cloneRs.Supports(ADOCursorOptionEnum.adBookmark) Then
                    item.Bookmark = cloneRs.Bookmark
                End If
                Me.Items.Add(item)
                cloneRs.MoveNext()
            End While
            ' Only the clone is closed here; rs is handled by the wasClosed check below.
            cloneRs.Close()
        End If
        If wasClosed Then rs.Close()
    End Sub

    ''' <summary>
    ''' Refresh both repaints and rebuilds the list from the row source, so callers can use it to
    ''' reload rows.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()
        ' On Mono, Items.Clear calls Refresh: the list that Refill is clearing is not refilled.
        If Not Clearing Then Refill()
    End Sub
    Private Clearing As Boolean


    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Locked() As Boolean
        Get
            Return m_Locked
        End Get
        Set(ByVal Value As Boolean)
            ' Locking forces DropDownList whatever the Style, so the text portion cannot be
            ' edited. Unlocking applies Style again.
            m_Locked = Value
            SetDropDownStyle()
        End Set
    End Property
    Private m_Locked As Boolean = False

    ''' <summary>
    ''' Designer-facing alias of Locked; this is the name the class attribute translates Locked to.
    ''' </summary>
    <Localizable(True), DefaultValue(False), RefreshProperties(RefreshProperties.All), Category("Behavior")> _
    Public Property Locked6() As Boolean
        Get
            Return Locked
        End Get
        Set(ByVal value As Boolean)
            Locked = value
        End Set
    End Property

    <RefreshProperties(RefreshProperties.All), Category("Appearance"), DefaultValue(GetType(StyleConstants), "0")> _
    Public Property Style() As StyleConstants
        Get
            Return m_Style
        End Get
        Set(ByVal Value As StyleConstants)
            m_Style = Value
            ' The new Style takes effect at once unless the control is Locked. In that case it
            ' applies when Locked is cleared.
            SetDropDownStyle()
        End Set
    End Property
    Private m_Style As StyleConstants = StyleConstants.VbDlcDropDown

    ''' <summary>
    ''' Locked takes priority over Style. Each of the three classic styles maps to one
    ''' ComboBoxStyle, and any other value is handed to VB6Errors.InvalidPropertyValue.
    ''' </summary>
    Private Sub SetDropDownStyle()
        If Locked Then
            DropDownStyle = ComboBoxStyle.DropDownList
        Else
            Select Case Style
                Case StyleConstants.VbDlcDropDown
                    DropDownStyle = ComboBoxStyle.DropDown

                Case StyleConstants.VbDlcSimpleCombo
                    DropDownStyle = ComboBoxStyle.Simple

                Case StyleConstants.VbDlcDropDownList
                    DropDownStyle = ComboBoxStyle.DropDownList

                Case Else
                    VB6Errors.InvalidPropertyValue()
            End Select
        End If
    End Sub

    Public Event Click As VB6ByrefShortEventHandler
    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        ' Click carries the area code from GetMouseArea. Selection changes raise Click separately,
        ' with 0, in OnSelectedIndexChanged.
        Dim mouseArea As Short = GetMouseArea()
        VB6ByrefShortEventDispatcher.Raise(Me, "Click", mouseArea)
    End Sub
    Public Event DblClick As VB6ByrefShortEventHandler
    Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
        MyBase.OnDoubleClick(e)
        Dim mouseArea As Short = GetMouseArea()
        VB6ByrefShortEventDispatcher.Raise(Me, "DblClick", mouseArea)
    End Sub
    ''' <summary>
    ''' The pointer below the control's bottom gives 2. Otherwise, a pointer within one
    ''' scrollbar width of the right edge gives 0, and anywhere else gives 1. For example, with
    ''' a width of 200 and a scrollbar width of 17, any X above 183 gives 0.
    ''' </summary>
    Private Function GetMouseArea() As Short
        ' Control.MousePosition is in screen coordinates; PointToClient makes it relative to this
        ' control.
        Dim pos As Point = PointToClient(Control.MousePosition)
        Dim mouseArea As Integer = 1
        If pos.Y > Height Then
            mouseArea = 2
        ElseIf pos.X > Width - SystemInformation.VerticalScrollBarWidth Then
            mouseArea = 0
        End If
        Return CShort(mouseArea)
    End Function

    Public Event MouseDown As VB6MouseEventHandler Implements IVB6Control.MouseDown
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' The base event runs first, then the classic MouseDown is dispatched with the same
        ' arguments.
        VB6Utils.DispatchMouseEvent(Me, e, "MouseDown")
    End Sub
    Public Event MouseUp As VB6MouseEventHandler Implements IVB6Control.MouseUp
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        VB6Utils.DispatchMouseEvent(Me, e, "MouseUp")
    End Sub
    Public Event MouseMove As VB6MouseEventHandler Implements IVB6Control.MouseMove
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
        VB6Utils.DispatchMouseEvent(Me, e, "MouseMove")
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property SelLength() As Integer
        Get
            Return MyBase.SelectionLength
        End Get
        Set(ByVal value As Integer)
            MyBase.SelectionLength = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property SelStart() As Integer
        Get
            Return MyBase.SelectionStart
        End Get
        Set(ByVal value As Integer)
            MyBase.SelectionStart = value
            ' Setting SelStart collapses the selection to a caret, so SelLength must be set after
            ' SelStart.
            MyBase.SelectionLength = 0
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property SelText() As String
        Get
            Return MyBase.SelectedText
        End Get
        Set(ByVal value As String)
            ' Replaces the selected text; with nothing selected, it inserts at the caret.
            MyBase.SelectedText = ADOHelpers.FixNullString(value)
        End Set
    End Property

    Public Event Change As VB6EventHandler
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)
        ' Every text change, including one made by a selection or in code, marks the control as
        ' changed for the bound data source before Change is raised.
        DataChanged = True
        VB6EventDispatcher.Raise(Me, "Change")
    End Sub

    <Obsolete("The DataBindings property isn't supported and always returns Nothing.")> _
    <Browsable(False), VB6Annotation(WarningID:=CType(5176, VB6WarningID))> _
    Public Shadows ReadOnly Property DataBindings() As VB6DataBindings
        Get
            Return Nothing
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property hWnd() As Integer Implements IVB6Control.hWnd
        Get
            Return VB6Utils.GetControlHandle(Me)
        End Get
    End Property

    Public Event Validate As VB6CancelEventHandler Implements IVB6Control.Validate
    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnValidating(e)
        VB6Utils.DispatchValidate(Me, e)
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public Shadows Property Left() As Single Implements IVB6Control.Left
        Get
            ' Positions and sizes are exposed in the container's scale units and converted to and
            ' from base pixels through VB6Utils.
            Return VB6Utils.FromPixelX(Me, MyBase.Left, False)
        End Get
        Set(ByVal Value As Single)
            MyBase.Left = VB6Utils.ToPixelX(Me, Value, False)
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows Property Top() As Single Implements IVB6Control.Top
        Get
            Return VB6Utils.FromPixelY(Me, MyBase.Top, False, False)
        End Get
        Set(ByVal Value As Single)
            MyBase.Top = VB6Utils.ToPixelY(Me, Value, False, False)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public Shadows Property Width() As Single Implements IVB6Control.Width
        Get
            Return VB6Utils.FromPixelX(Me, MyBase.Width, True)
        End Get
        Set(ByVal Value As Single)
            MyBase.Width = VB6Utils.ToPixelX(Me, Value, True)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public Shadows Property Height() As Single Implements IVB6Control.Height
        Get
            Return VB6Utils.FromPixelY(Me, MyBase.Height, True, False)
        End Get
        Set(ByVal Value As Single)
            MyBase.Height = VB6Utils.ToPixelY(Me, Value, True, False)
        End Set
    End Property

    Public Overloads Sub Move(ByVal left As Single, Optional ByVal top As Single = Single.MinValue, Optional ByVal width As Single = Single.MinValue, Optional ByVal height As Single = Single.MinValue) Implements IVB6Control.Move
        ' Single.MinValue marks an omitted argument, and the current value is kept. Move(120)
        ' therefore changes only Left. The current values are read in scale units and converted
        ' back, and all four bounds are applied in one SetBounds call.
        If top = Single.MinValue Then top = Me.Top
        If width = Single.MinValue Then width = Me.Width
        If height = Single.MinValue Then height = Me.Height
        MyBase.SetBounds( _
            VB6Utils.ToPixelX(Me, left, False), _
            VB6Utils.ToPixelY(Me, top, False, False), _
            VB6Utils.ToPixelX(Me, width, True), _
            VB6Utils.ToPixelY(Me, height, True, False))
    End Sub

    Public Overloads Sub ZOrder(Optional ByVal position As Integer = 0) Implements IVB6Control.ZOrder
        VB6Utils.ZOrder(Me, position)
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows Property ToolTipText() As String
        Get
            Return VB6Utils.GetTooltip(Me)
        End Get
        Set(ByVal Value As String)
            VB6Utils.SetTooltip(Me, Value)
        End Set
    End Property

    Public Event KeyDown As VB6KeyEventHandler Implements IVB6Control.KeyDown
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' The key code is passed on as an integer after the base handler has run.
        VB6Utils.DispatchKeyEvent(Me, "KeyDown", CInt(e.KeyCode))
    End Sub
    Public Event KeyUp As VB6KeyEventHandler Implements IVB6Control.KeyUp
    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        MyBase.OnKeyUp(e)
        VB6Utils.DispatchKeyEvent(Me, "KeyUp", CInt(e.KeyCode))
    End Sub

    Public Event KeyPress As VB6KeyPressEventHandler Implements IVB6Control.KeyPress
    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        VB6Utils.DispatchKeyPressEvent(Me, e)
    End Sub

    Public Overloads Sub SetFocus() Implements IVB6Control.SetFocus
        ' Maps the classic SetFocus onto Focus.
        MyBase.Focus()
    End Sub

    Public Event GotFocus As VB6EventHandler Implements IVB6Control.GotFocus
    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.OnGotFocus(e)
        VB6EventDispatcher.Raise(Me, "GotFocus")
    End Sub

    Public Event LostFocus As VB6EventHandler Implements IVB6Control.LostFocus
    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        MyBase.OnLostFocus(e)
        VB6EventDispatcher.Raise(Me, "LostFocus")
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Category("Appearance"), DefaultValue(False)> _
    Public Shadows Property RightToLeft() As Boolean
        Get
            Return VB6Utils.GetRightToLeft(Me)
        End Get
        Set(ByVal value As Boolean)
            ' Maps the Boolean onto the base RightToLeft enumeration; True gives Yes, False gives
            ' No.
            MyBase.RightToLeft = CType(IIf(value, _
                Windows.Forms.RightToLeft.Yes, Windows.Forms.RightToLeft.No), _
                Windows.Forms.RightToLeft)
        End Set
    End Property

    <Obsolete("The Object property isn't supported. This replacement property returns a reference to the control itself.")> _
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), VB6Annotation(WarningID:=CType(5268, VB6WarningID))> _
    Public ReadOnly Property [Object]() As Object
        Get
            Return Me
        End Get
    End Property


    '***************************************************************
    'VB6Library.IVB6BoundControl Methods                            *
    '***************************************************************
    Public Property DataChanged() As Boolean Implements IVB6BoundControl.DataChanged
        Get
            Return m_DataChanged
        End Get
        Set(ByVal Value As Boolean)
            ' Set to True by text and selection changes; nothing in this class resets it to False.
            m_DataChanged = Value
        End Set
    End Property
    Private m_DataChanged As Boolean = False


    Public Property DataField() As String Implements IVB6BoundControl.DataField
        Get
            Return m_DataField
        End Get
        Set(ByVal Value As String)
            m_DataField = VB6Support.FixNullString0(Value)
            ' After the name is stored, VB6Utils.SetDataField is called with the control, so the
            ' binding sees the new field name.
            VB6Utils.SetDataField(Me)
        End Set
    End Property
    Private m_DataField As String = ""


    Public Property DataFormat() As VB6StdDataFormat Implements IVB6BoundControl.DataFormat
        Get
            ' The getter never returns Nothing: a missing format, including one set to Nothing, is
            ' replaced on read by a new default VB6StdDataFormat.
            If m_DataFormat Is Nothing Then
                m_DataFormat = New VB6StdDataFormat
            End If
            Return m_DataFormat
        End Get
        Set(ByVal Value As VB6StdDataFormat)
            m_DataFormat = Value
        End Set
    End Property
    Private m_DataFormat As VB6StdDataFormat


    Public Property DataMember() As String Implements IVB6BoundControl.DataMember
        Get
            Return m_DataMember
        End Get
        Set(ByVal Value As String)
            m_DataMember = VB6Support.FixNullString0(Value)
            ' Both DataMember and DataSource re-resolve m_RealDataSource from the current pair, so
            ' each setter uses the other's latest value.
            VB6Utils.SetRealDataSource(Me, m_RealDataSource, DataSource, DataMember)
        End Set
    End Property
    Private m_DataMember As String = ""


    Public Property DataSource() As Object Implements IVB6BoundControl.DataSource
        Get
            Return m_DataSource
        End Get
        Set(ByVal Value As Object)
            m_DataSource = Value
            VB6Utils.SetRealDataSource(Me, m_RealDataSource, DataSource, DataMember)
        End Set
    End Property
    Private m_DataSource As Object = Nothing

    <Browsable(False), DefaultValue("")> _
    Public Property DataFormatValues() As String Implements IVB6BoundControl.DataFormatValues
        Get
            Return m_DataFormatValues
        End Get
        Set(ByVal value As String)
            ' The stored string is whatever VB6Utils.SetDataFormatValues returns for the value
            ' given, not necessarily the value itself.
            m_DataFormatValues = VB6Utils.SetDataFormatValues(Me, value)
        End Set
    End Property
    Private m_DataFormatValues As String = ""

    Private m_RealDataSource As IVB6DataSource = Nothing
    Private Property RealDataSource() As IVB6DataSource Implements IVB6BoundControl.RealDataSource
        Get
            Return m_RealDataSource
        End Get
        Set(ByVal value As IVB6DataSource)
            m_RealDataSource = value
        End Set
    End Property

    Private Property BoundValue() As Object Implements IVB6BoundControl.BoundValue
        Get
            ' The bound value comes from the item whose display value exactly matches Text,
            ' ignoring case. Free text gives Nothing.
            Dim index As Integer = FindMatchingItem(Text, True)
            If index >= 0 Then Return GetDataListItem(index).BoundValue
            Return Nothing
        End Get
        Set(ByVal value As Object)
            ' Compares lower-cased strings, so a numeric bound value 7 matches the input "7". With
            ' no match, SelectedIndex becomes -1, and OnSelectedIndexChanged then empties Text.
            Dim s As String = ADOHelpers.FixNullString(Convert.ToString(value)).ToLower
            For i As Integer = 0 To Me.Items.Count - 1
                If GetDataListItem(i).BoundValue.ToString.ToLower = s Then
                    SelectedIndex = i
                    Exit Property
                End If
            Next
            SelectedIndex = -1
        End Set
    End Property

    Private BoundValueActive As Boolean
    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        ' At design time the selected item is not copied into Text.
        If VB6Utils.IsDesignMode Then Exit Sub
        ' Rewriting Text runs OnTextChanged, so Change is raised and DataChanged is set before the
        ' lines below run.
        If Me.SelectedIndex >= 0 Then
            Me.Text = GetDataListItem(Me.SelectedIndex).DisplayValue
        Else
            Me.Text = ""
        End If

        DataChanged = True
        ' Click is raised with area 0 for every selection change, including keyboard and
        ' programmatic ones.
        VB6ByrefShortEventDispatcher.Raise(Me, "Click", CShort(0))
        ' Only the DropDownList style also dispatches Change from here.
        If Me.DropDownStyle = ComboBoxStyle.DropDownList Then
            VB6Utils.DispatchEvent(Me, "Change")
        End If
    End Sub

    ''' <summary>
    ''' Runs on Leave: when focus leaves the control, the bound data source is asked to write the
    ''' control's value back.
    ''' </summary>
    Private Sub BoundPropertyChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Leave
        If RealDataSource IsNot Nothing Then
            RealDataSource.UpdateDataSource(Me)
        End If
    End Sub

    <Browsable(False), DefaultValue(GetType(MousePointerConstants), "0")> _
    Public Property MousePointer() As MousePointerConstants
        Get
            Return m_MousePointer
        End Get
        Set(ByVal Value As MousePointerConstants)
            ' The cursor is computed from the new pointer together with the current icon before
            ' the pointer is stored.
            VB6Utils.SetMouseCursor(Value, m_MouseIcon, MyBase.Cursor)
            m_MousePointer = Value
        End Set
    End Property
    Private m_MousePointer As MousePointerConstants = MousePointerConstants.VbDefault


    <VB6BinaryPropertyAttribute(VB6BinaryFormat.StdPicture), DefaultValueAttribute(GetType(System.Drawing.Icon), Nothing), Browsable(False)> _
    Public Property MouseIcon() As System.Drawing.Icon
        Get
            Return m_MouseIcon
        End Get
        Set(ByVal Value As System.Drawing.Icon)
            ' The cursor is computed from the current pointer together with the new icon before
            ' the icon is stored.
            VB6Utils.SetMouseCursor(m_MousePointer, Value, MyBase.Cursor)
            m_MouseIcon = Value
        End Set
    End Property
    Private m_MouseIcon As System.Drawing.Icon

    <Category("Help"), Localizable(True), DefaultValue(0)> _
    Public Property HelpContextID() As Integer
        Get
            Return m_HelpContextID
        End Get
        Set(ByVal Value As Integer)
            m_HelpContextID = Value
        End Set
    End Property
    Private m_HelpContextID As Integer

    <Localizable(True), DefaultValue(0), Category("Help")> _
    Public Property WhatsThisHelpID() As Integer
        Get
            Return m_WhatsThisHelpID
        End Get
        Set(ByVal Value As Integer)
            m_WhatsThisHelpID = Value
        End Set
    End Property
    Private m_WhatsThisHelpID As Integer

    Public Sub ShowWhatsThis()
        VB6Utils.ShowWhatsThisHelp(Me, App6.HelpFile, Me.Handle, HelpContextID, WhatsThisHelpID)
    End Sub

    Protected Overrides Sub OnHelpRequested(ByVal e As System.Windows.Forms.HelpEventArgs)
        ' Base help handling runs only when VB6Utils.ShowHelp returns False.
        If Not VB6Utils.ShowHelp(Me, App6.HelpFile, Me.Handle, HelpContextID, WhatsThisHelpID) Then
            MyBase.OnHelpRequested(e)
        End If
    End Sub

    '***************************************************************
    'VB6Library.IVB6DragDropSource Methods                          *
    '***************************************************************
    <DefaultValueAttribute(GetType(VBRUN.OLEDragConstants), "0"), Category("Behavior"), Localizable(True)> _
    Public Property OLEDragMode() As VBRUN.OLEDragConstants
        Get
            Return m_OLEDragMode
        End Get
        Set(ByVal Value As VBRUN.OLEDragConstants)
            m_OLEDragMode = Value
        End Set
    End Property
    Private m_OLEDragMode As VBRUN.OLEDragConstants = VBRUN.OLEDragConstants.VbOLEDragManual

    Public Event OLEStartDrag As VB6OLEStartDragEventHandler
    Public Event OLECompleteDrag As VB6OLECompleteDragEventHandler
    Public Event OLEDragOver As VB6OLEDragOverEventHandler
    Public Event OLEGiveFeedback As VB6OLEGiveFeedbackEventHandler
    Public Event OLEDragDrop As VB6OLEDragDropEventHandler
    Public Event OLESetData As VB6OLESetDataEventHandler

    Public Sub OLEDrag()
        ' Starts an OLE drag at once; the data is supplied through OLEStart.
        VB6Utils.StartOLEDragDrop(Me, Nothing)
    End Sub

    <DefaultValueAttribute(GetType(VBRUN.OLEDropConstants), "0"), Localizable(True), Category("Behavior")> _
    Public Property OLEDropMode() As VBRUN.OLEDropConstants Implements IVB6Control.OLEDropMode
        Get
            Return m_OLEDropMode
        End Get
        Set(ByVal Value As VBRUN.OLEDropConstants)
            m_OLEDropMode = Value
            ' AllowDrop follows the mode: any value other than VbOLEDropNone enables dropping.
            Me.AllowDrop = Value <> VBRUN.OLEDropConstants.VbOLEDropNone
        End Set
    End Property
    Private m_OLEDropMode As VBRUN.OLEDropConstants = VBRUN.OLEDropConstants.VbOLEDropNone

    Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
        MyBase.OnDragEnter(e)
        ProcessDragOver(e, VBRUN.DragOverConstants.VbEnter)
    End Sub
    Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
        MyBase.OnDragOver(e)
        ProcessDragOver(e, VBRUN.DragOverConstants.VbOver)
    End Sub
    Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)
        MyBase.OnDragLeave(e)
        ' DragLeave carries no drag data, so an empty DragEventArgs is built in order to reuse the
        ' drag-over path with the VbLeave state.
        Dim e2 As DragEventArgs = New DragEventArgs(Nothing, 0, 0, 0, DragDropEffects.All, DragDropEffects.All)
        ProcessDragOver(e2, VBRUN.DragOverConstants.VbLeave)
    End Sub
    Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
        MyBase.OnDragDrop(e)
        ProcessDragDrop(e)
    End Sub

    Private Sub ProcessDragOver(ByVal e As DragEventArgs, ByVal state As VBRUN.DragOverConstants)
        VB6Utils.DispatchOLEDragOverEvent(Me, e, state)
    End Sub
    Private Sub ProcessDragDrop(ByVal e As DragEventArgs)
        VB6Utils.DispatchOLEDragDropEvent(Me, e)
    End Sub

    Private Sub Control_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' Runs on every mouse move so VB6Utils can start an OLE drag when the drag mode is
        ' automatic.
        VB6Utils.CheckAutomaticOLEDrag(Me, Me.OLEDragMode, e)
    End Sub

    Private Sub IVB6DragDropSource_OLEGiveFeedback(ByRef effects As Integer, ByRef defaultCursors As Boolean) Implements IVB6DragDropSource.OLEGiveFeedback
        ' The source always reports copy and move as its feedback effects.
        effects = vbDropEffects.vbDropEffectCopy Or vbDropEffects.vbDropEffectMove
    End Sub
    Private Sub IVB6DragDropSource_OLECompleteDrag(ByRef effects As Integer) Implements IVB6DragDropSource.OLECompleteDrag
    End Sub
    Private Sub IVB6DragDropSource_OLEStart(ByRef data As VB6Library.VB6DataObject, ByRef effects As Integer) Implements IVB6DragDropSource.OLEStart
        ' Only a selected item can be dragged; its display text goes onto the data object as text.
        ' With no selection, data and effects are left unchanged.
        If Me.SelectedIndex >= 0 Then
            Dim item As DataListItem = CType(Items(Me.SelectedIndex), DataListItem)
            data.SetData(item.DisplayValue, VBRUN.ClipBoardConstants.vbCFText)
            effects = vbDropEffects.vbDropEffectCopy Or vbDropEffects.vbDropEffectMove
        End If
    End Sub

    '***************************************************************
    'DorteTia.VB6Library.IClassicDragDrop Methods             *
    '***************************************************************
    Private m_DragIcon As System.Drawing.Bitmap = Nothing
    Property DragIcon() As System.Drawing.Bitmap Implements VB6Library.IClassicDragDrop.DragIcon
        Get
            Return m_DragIcon
        End Get
        Set(ByVal value As System.Drawing.Bitmap)
            m_DragIcon = value
        End Set
    End Property

    Private m_DragMode As VBRUN.DragModeConstants = VBRUN.DragModeConstants.vbManual
    Property DragMode() As DorteTia.VB6Library.VBRUN.DragModeConstants Implements VB6Library.IClassicDragDrop.DragMode
        Get
            Return m_DragMode
        End Get
        Set(ByVal value As DorteTia.VB6Library.VBRUN.DragModeConstants)
            ' VB6Utils.SetDragMode gets the current mode, the new value and Control_MouseMoveDD,
            ' the handler that runs the automatic-drag check.
            VB6Utils.SetDragMode(Me, value, m_DragMode, AddressOf Control_MouseMoveDD)
        End Set
    End Property

    Sub Drag(Optional ByVal action As VBRUN.DragConstants = VBRUN.DragConstants.vbBeginDrag) Implements VB6Library.IClassicDragDrop.Drag
        ' Begins, ends or cancels a classic drag depending on action, which defaults to beginning
        ' one.
        VB6Utils.StartDragDrop(Me, action)
    End Sub

    Event DragDrop As VB6DragDropEventHandler Implements VB6Library.IClassicDragDrop.DragDrop
    Event DragOver As VB6DragOverEventHandler Implements VB6Library.IClassicDragDrop.DragOver

    Private Sub Control_MouseMoveDD(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Mouse-move handler given to SetDragMode; it lets VB6Utils start a classic drag
        ' automatically.
        VB6Utils.CheckAutomaticDrag(Me, e, Nothing)
    End Sub
End Class
