Imports System.Windows.Forms
Imports System.ComponentModel
Imports DorteTia.VB6Library
Imports DorteTia.VB6Library.Events

''' <summary>
''' Rewrite of MSDataList.DataList control, based on the <see cref="ListBox"></see> WinForms control
''' </summary>
<VB6Object("MSDataListLib.DataList", DefaultMember:="Text", IgnoreMembers:="Bindings", TranslateProperties:="Locked=Locked6")> _
<DefaultEvent("Click")> _
Public Class VB6DataList
    Inherits ListBox
    Implements IVB6Control, IVB6BoundControl, IVB6DragDropSource, IClassicDragDrop


    'the appearance can be only 3D or Flat
    Private m_Appearance As MSDataListLib.AppearanceConstants = MSDataListLib.AppearanceConstants.dbl3D
    'the name of the column (of the bound recordset) holding the BoundText (= value for code)
    Private m_BoundColumn As String = ""
    'the name of the field (of the bound recordset) holding displayed text (the shown list)
    Private m_ListField As String = ""
    'the possible name of the recordset member that provides data source 
    Private m_RowMember As String = ""
    'the object providing data source (maybe null, VB6 Data Control, a VB6 DataEnvironment, etc)
    Private m_RowSource As Object = Nothing
    'the real data source of the control (i.e. a CollectionBinder or an ADORecordset, or null)
    Private WithEvents RealRowSource As IVB6DataSource = Nothing
    'the search mode adopted by QuickSearch
    Private m_MatchEntry As MSDataListLib.MatchEntryConstants = MSDataListLib.MatchEntryConstants.dblBasicMatching
    'the QuickSearch value currently typed by the user
    Private SearchText As String = ""
    'if True, the SearchText property has been already assigned from inside KeyPress event
    Private KeyHasBeenProcessed As Boolean = False
    'the time when the last character was pressed
    Private LastKeyPress As Date
    'the bound value of the control (i.e. the value in BoundColumn of the rowsource for the selected item)
    Private m_BoundText As String = ""
    'the current value of the ListField when the list is not being filled
    Private SaveListField As String
    'the current value of the BoundColumn when the list is not being filled
    Private SaveBoundColumn As String
    'the current value of the RowMember when the list is not being filled
    Private SaveRowMember As String
    'the current value of the RowSource when the list is not being filled
    Private SaveRowSource As Object
    'when True, the control should be refilled
    Private RefillPending As Boolean

    'the name of the control
    Public Shadows Property Name() As String Implements IVB6Control.Name
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
        End Set
    End Property

    'the index of the control in its control array
    Public ReadOnly Property Index() As Short Implements IVB6Control.Index
        Get
            Return VB6Utils.GetControlIndex(Me)
        End Get
    End Property

    'the container of the control
    Public Shadows Property Container() As Object Implements IVB6Control.Container
        Get
            Return VB6Utils.GetControlContainer(Me)
        End Get
        Set(ByVal value As Object)
            VB6Utils.ChangeContainer(Me, value)
        End Set
    End Property

    'the parent of the control
    Public Shadows ReadOnly Property Parent() As Object Implements IVB6Control.Parent
        Get
            Return VB6Utils.GetControlParent(Me)
        End Get
    End Property

    'the underlying .NET control
    Public ReadOnly Property NetObject() As ListBox
        Get
            Return Me
        End Get
    End Property

    'the appearance of the control (3D or Flat)
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public Property Appearance() As MSDataListLib.AppearanceConstants
        Get
            ' Read back from BorderStyle, so a None border also reports Flat. Any value other than
            ' 3D sets a single border.
            If Me.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D Then
                Return MSDataListLib.AppearanceConstants.dbl3D
            End If
            Return MSDataListLib.AppearanceConstants.dblFlat
        End Get
        Set(ByVal value As MSDataListLib.AppearanceConstants)
            If value = MSDataListLib.AppearanceConstants.dbl3D Then
                Me.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            Else
                Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            End If
        End Set
    End Property

    'the name of the column (of the bound recordset) holding the BoundText
    <DefaultValue("")> _
    <Category("Data")> _
    Public Property BoundColumn() As String
        Get
            Return m_BoundColumn
        End Get
        Set(ByVal value As String)
            ' Each of these setters may refill at once. Setting ListField and then BoundColumn can
            ' fill the list twice. A BoundColumn set while ListField is empty does not fill.
            m_BoundColumn = ADOHelpers.FixNullString(value)
            Me.EnsureRefill()
        End Set
    End Property

    'the name of the field (of the bound recordset) holding displayed text
    <Category("Data")> _
    <DefaultValue("")> _
    Public Property ListField() As String
        Get
            Return m_ListField
        End Get
        Set(ByVal value As String)
            m_ListField = ADOHelpers.FixNullString(value)
            Me.EnsureRefill()
        End Set
    End Property

    'the Validate event
    Public Event Validate As VB6CancelEventHandler Implements IVB6Control.Validate
    Protected Overloads Overrides Sub OnValidating(ByVal e As CancelEventArgs)
        MyBase.OnValidating(e)
        VB6Utils.DispatchValidate(Me, e)
    End Sub

    'the Click event
    Public Shadows Event Click As VB6EventHandler
    'the DblClick event
    Public Shadows Event DblClick As VB6EventHandler
    Protected Overloads Overrides Sub OnMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The hit test turns the click height into a row. With TopIndex 5, ItemHeight 13 and e.Y
        ' 30, the row is 5 + 30 \ 13 = 7. DblClick is raised only if that row exists, so
        ' double-clicks on the empty area below the last item raise nothing.
        MyBase.OnMouseDoubleClick(e)
        'if control is empty, don't fire DblClick event
        If Me.Items.Count > 0 Then
            'check that click has occurred over a valid item
            If Me.TopIndex + e.Y \ Me.ItemHeight < Me.Items.Count Then
                'raise the VB6 DblClick event
                VB6EventDispatcher.Raise(Me, "DblClick")
            End If
        End If
    End Sub
    'the MouseDown event
    Public Shadows Event MouseDown As VB6MouseEventHandler Implements IVB6Control.MouseDown
    Protected Overloads Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        VB6Utils.DispatchMouseEvent(Me, e, "MouseDown")
    End Sub
    'the MouseUp event
    Public Shadows Event MouseUp As VB6MouseEventHandler Implements IVB6Control.MouseUp
    Protected Overloads Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        VB6Utils.DispatchMouseEvent(Me, e, "MouseUp")
    End Sub
    'the MouseMove event
    Public Shadows Event MouseMove As VB6MouseEventHandler Implements IVB6Control.MouseMove
    Protected Overloads Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
        VB6Utils.DispatchMouseEvent(Me, e, "MouseMove")
    End Sub
    'the KeyDown event
    Public Shadows Event KeyDown As VB6KeyEventHandler Implements IVB6Control.KeyDown
    Protected Overloads Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyDown(e)
        VB6Utils.DispatchKeyEvent(Me, "KeyDown", e.KeyCode)
    End Sub
    'the KeyUp event
    Public Shadows Event KeyUp As VB6KeyEventHandler Implements IVB6Control.KeyUp
    Protected Overloads Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyUp(e)
        VB6Utils.DispatchKeyEvent(Me, "KeyUp", e.KeyCode)
    End Sub
    'the KeyPress event
    Public Shadows Event KeyPress As VB6KeyPressEventHandler Implements IVB6Control.KeyPress
    Protected Overloads Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' The base call raises the KeyPress event handled by Control_KeyPress. The type-ahead
        ' selection has therefore already happened when the VB6 KeyPress event is dispatched.
        MyBase.OnKeyPress(e)
        VB6Utils.DispatchKeyPressEvent(Me, e)
    End Sub
    'the GotFocus event
    Public Shadows Event GotFocus As VB6EventHandler Implements IVB6Control.GotFocus
    Protected Overloads Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        VB6EventDispatcher.Raise(Me, "GotFocus")
    End Sub
    'the LostFocus event
    Public Shadows Event LostFocus As VB6EventHandler Implements IVB6Control.LostFocus
    Protected Overloads Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
        VB6EventDispatcher.Raise(Me, "LostFocus")
    End Sub

    'true if the data has been modified by the user
    Private m_DataChanged As Boolean = False
    'the field currently bound to (if the DataSource is a recordset or binder object)
    Private m_DataField As String = ""
    'contains format information for the control
    Private m_DataFormat As VB6StdDataFormat
    'is set to the DataMember property passed by the container (used by VB6DataEnvironment object)
    Private m_DataMember As String = ""
    'the original DataSource object set by the user (can be a VB6 Data Control, a VB6 DataEnvironment, a CollectionBinder, etc)
    Private m_DataSource As Object = Nothing
    'optional value containing formatting information for the control
    Private m_DataFormatValues As String = ""
    'the real bound data source (usually a Recordset or a CollectionBinder, or null)
    Private m_RealDataSource As IVB6DataSource = Nothing

    'true if the data has been modified by the user
    Public Property DataChanged() As Boolean Implements IVB6BoundControl.DataChanged
        Get
            Return m_DataChanged
        End Get
        Set(ByVal Value As Boolean)
            m_DataChanged = Value
        End Set
    End Property

    'the field currently bound to (if the DataSource is a recordset or binder object)
    <DefaultValue("")> _
    Public Property DataField() As String Implements IVB6BoundControl.DataField
        Get
            Return m_DataField
        End Get
        Set(ByVal Value As String)
            m_DataField = DorteTia.VB6Library.VB6Support.FixNullString0(Value)
            VB6Utils.SetDataField(Me)
        End Set
    End Property

    'contains format information for the control
    Public Property DataFormat() As VB6StdDataFormat Implements IVB6BoundControl.DataFormat
        Get
            ' The getter never returns Nothing. After Nothing is assigned, the next read creates a
            ' new default format.
            If m_DataFormat Is Nothing Then
                m_DataFormat = New VB6StdDataFormat()
            End If
            Return m_DataFormat
        End Get
        Set(ByVal Value As VB6StdDataFormat)
            m_DataFormat = Value
        End Set
    End Property

    'is set to the DataMember property passed by the container (used by VB6DataEnvironment object)
    <DefaultValue("")> _
    Public Property DataMember() As String Implements IVB6BoundControl.DataMember
        Get
            Return m_DataMember
        End Get
        Set(ByVal Value As String)
            m_DataMember = DorteTia.VB6Library.VB6Support.FixNullString0(Value)
            ' The real source is rebuilt from both DataSource and DataMember, so the two can be
            ' set in either order.
            VB6Utils.SetRealDataSource(Me, m_RealDataSource, Me.DataSource, Me.DataMember)
        End Set
    End Property

    'the original DataSource object set by the user (can be a VB6 Data Control, a VB6 DataEnvironment, a CollectionBinder, etc)
    <DefaultValue(GetType(Object), Nothing)> _
    Public Property DataSource() As Object Implements IVB6BoundControl.DataSource
        Get
            Return m_DataSource
        End Get
        Set(ByVal Value As Object)
            m_DataSource = Value
            VB6Utils.SetRealDataSource(Me, m_RealDataSource, Me.DataSource, Me.DataMember)
        End Set
    End Property

    'optional value containing formatting information for the control
    <Browsable(False)> _
    <DefaultValue("")> _
    Public Property DataFormatValues() As String Implements IVB6BoundControl.DataFormatValues
        Get
            Return m_DataFormatValues
        End Get
        Set(ByVal Value As String)
            m_DataFormatValues = VB6Utils.SetDataFormatValues(Me, Value)
        End Set
    End Property

    'the real bound data source (usually a Recordset or a CollectionBinder, or null)
    Private Property RealDataSource() As IVB6DataSource Implements IVB6BoundControl.RealDataSource
        Get
            Return Me.m_RealDataSource
        End Get
        Set(ByVal Value As IVB6DataSource)
            Me.m_RealDataSource = Value
        End Set
    End Property

    'the bound value of the control (i.e. the value in BoundColumn of the rowSource for the selected item)
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property BoundText() As String
        Get
            Return ADOHelpers.FixNullString(Convert.ToString(Me.BoundValue))
        End Get
        Set(ByVal Value As String)
            Me.BoundValue = Value
        End Set
    End Property

    'the bound value of the control (i.e. the value in BoundColumn of the rowSource for the selected item)
    Private Property BoundValue() As Object Implements IVB6BoundControl.BoundValue
        Get
            'get the currently selected item and return its BoundValue
            Dim itm As DataListItem = TryCast(MyBase.SelectedItem, DataListItem)
            If itm IsNot Nothing Then
                Return itm.BoundValue
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Object)
            'normalize the value for a case-insensitive comparison
            Dim newValue As String = ADOHelpers.FixNullString(Convert.ToString(value)).ToLower()
            'find the item with this boundvalue and select it
            For i As Integer = 0 To Me.Items.Count - 1
                ' Both sides are lowercased, so "ABC" selects an item whose bound value is "abc".
                ' The loop stops at the first match, so with duplicate bound values the lowest
                ' index wins. No match clears the selection. Either way, assigning SelectedIndex
                ' runs OnSelectedIndexChanged, which sets DataChanged and raises Click.
                If Me.GetDataListItem(i).BoundValue.ToString().ToLower() = newValue Then
                    'we've found it!
                    Me.SelectedIndex = i
                    Exit Property
                End If
            Next
            'no match found
            Me.SelectedIndex = -1
        End Set
    End Property

    'marks the data as changed and raises the Click event
    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As System.EventArgs)
        ' Every selection change raises Click and sets DataChanged, whether it comes from the
        ' user, from BoundText, or from type-ahead. The base call comes first, so .NET
        ' SelectedIndexChanged handlers run before the VB6 Click.
        MyBase.OnSelectedIndexChanged(e)
        Me.DataChanged = True
        VB6Utils.DispatchEvent(Me, "Click", New Object() {})
    End Sub

    'updates the data source when the control loses the focus
    Private Sub BoundPropertyChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Leave
        ' The data source is updated only when focus leaves the control, not on each selection
        ' change.
        If Me.RealDataSource IsNot Nothing Then
            Me.RealDataSource.UpdateDataSource(Me)
        End If
    End Sub

    'the possible name of the recordset member that provides data source
    <DefaultValue("")> _
    <Category("Data")> _
    Public Property RowMember() As String
        Get
            Return m_RowMember
        End Get
        Set(ByVal value As String)
            ' The value is normalized before the comparison, so the check sees the same form that
            ' is stored.
            value = ADOHelpers.FixNullString(value)
            'do nothing if the value is unchanged
            If m_RowMember = value Then
                Exit Property
            End If
            'change the RowMember value and update RealRowSource and other internal variables
            m_RowMember = value
            ' Assigning the WithEvents field moves the DataSourceOpen handler to the new real
            ' source.
            Me.RealRowSource = VB6Utils.GetRealDataSource(Me.RowSource, Me.RowMember)
            'refill the control
            Me.EnsureRefill()
        End Set
    End Property

    'the Fields or Object providing data source (maybe null, ADO Data Control, a resource object, etc)
    <System.ComponentModel.Editor(GetType(DataSourceEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    <DefaultValue(GetType(Object), Nothing)> _
    <Category("Data")> _
    <TypeConverter(GetType(DataSourceConverter))> _
    Public Property RowSource() As Object
        Get
            Return m_RowSource
        End Get
        Set(ByVal value As Object)
            ' The new object is stored before the equality check. When the real source is
            ' unchanged, no refill happens here, but SaveRowSource still holds the older object.
            ' The next EnsureRefill call from any setter will therefore see a difference and
            ' refill.
            m_RowSource = value
            'get the "real" data source
            Dim newRealSource As IVB6DataSource = VB6Utils.GetRealDataSource(value, Me.RowMember)
            'do nothing if it's unchanged
            If Object.Equals(Me.RealRowSource, newRealSource) Then
                Exit Property
            End If

            'change the real data source
            Me.RealRowSource = newRealSource

            Me.EnsureRefill()
        End Set
    End Property

    'this event handler is connected to the RowSource.DataSourceOpen event
    Private Sub RealRowSource_DataSourceOpen(ByVal sender As Object, ByVal e As System.EventArgs) Handles RealRowSource.DataSourceOpen
        ' The refill is forced because the rows may have changed while no property did.
        ' UpdateBoundControl runs after the refill, so it works against the newly loaded items
        ' rather than the old ones.
        Me.EnsureRefill(True)
        If Me.RealDataSource IsNot Nothing Then
            Me.RealDataSource.UpdateBoundControl(Me)
        End If
    End Sub

    'search mode adopted by QuickSearch
    <Category("Behavior")> _
    <DefaultValue(GetType(MSDataListLib.MatchEntryConstants), "0")> _
    <Localizable(True)> _
    Public Property MatchEntry() As MSDataListLib.MatchEntryConstants
        Get
            Return m_MatchEntry
        End Get
        Set(ByVal value As MSDataListLib.MatchEntryConstants)
            m_MatchEntry = value
            ' A change of mode discards any partly typed search.
            SearchText = ""
        End Set
    End Property


    'the DataList control has two properties: MatchEntry and SearchText which 
    'let you implement a simple form of auto-complete list box features - user presses A and it automatically jumps 
    'to the first item in the list box which starts with the letter A.
    Private Sub Control_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        'exits if MatchEntry is disabled
        If Me.MatchEntry = MSDataListLib.MatchEntryConstants.dblBasicMatching Then
            ' In basic matching the search buffer is never extended, and keys get only the
            ' standard ListBox handling.
            Exit Sub
        End If
        ' Backspace, Escape and other control characters reset the search and are left unhandled
        ' for the base list box.
        If Char.IsControl(e.KeyChar) Then
            Me.SearchText = ""
            Exit Sub
        End If
        ' Marking the character handled stops the standard ListBox first-letter jump from
        ' overriding the accumulated search.
        e.Handled = True
        If Me.SearchText.Length > 0 Then
            ' The gap is measured against the previous key, before LastKeyPress is updated below.
            ' Typing "a" then "b" within 4 seconds searches "ab". A 5-second pause before "b"
            ' searches "b".
            If Now.Subtract(Me.LastKeyPress).TotalSeconds > 4 Then
                'if more than 4 seconds have passed between key presses, reset the search string
                Me.SearchText = ""
            End If
        End If

        Me.SearchText &= e.KeyChar
        ' Tells the KeyUp handler that this key fed the search, so the buffer must not be cleared.
        Me.KeyHasBeenProcessed = True
        Me.LastKeyPress = Now()

        'get the first item in the list that starts with "SearchText" and select it
        Dim foundIndex As Integer = FindMatchingItem(Me.SearchText, False)
        ' With no match, the selection stays where it is but the longer search text is kept. Later
        ' characters keep extending it, e.g. "abx" still fails after "y" is added.
        If foundIndex >= 0 Then
            Me.SelectedIndex = foundIndex
        End If
    End Sub

    Private Sub Control_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Keys that produce no KeyPress, such as arrows, clear the search, so a new word typed
        ' after navigating starts from scratch. In basic matching the flag is never set, and every
        ' KeyUp clears the buffer.
        If Not KeyHasBeenProcessed Then
            Me.SearchText = ""
        End If
        Me.KeyHasBeenProcessed = False
    End Sub

    ''' <summary>
    ''' Clicking with the mouse restarts type-ahead from an empty search.
    ''' </summary>
    Private Sub Control_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Me.SearchText = ""
    End Sub

    ''' <summary>
    ''' The match ignores case. Prefix mode returns the first item whose display text starts with
    ''' the search, in list order. The result is -1 when nothing matches or the list is empty. An
    ''' empty search in prefix mode matches item 0.
    ''' </summary>
    Private Function FindMatchingItem(ByVal search As String, ByVal exactSearch As Boolean) As Integer
        search = search.ToLower()
        For i As Integer = 0 To Me.Items.Count - 1
            Dim s As String = Me.GetDataListItem(i).DisplayValue.ToLower()
            If exactSearch Then
                If s = search Then Return i
            Else
                If s.StartsWith(search) Then Return i
            End If
        Next
        Return -1
    End Function

    Private Function GetDataListItem(ByVal itemIndex As Integer) As DataListItem
        ' Negative indexes give Nothing. Indexes past the end throw from Items, and the cast
        ' assumes every item was added by Refill.
        If itemIndex >= 0 Then Return CType(Me.Items(itemIndex), DataListItem)
        Return Nothing
    End Function

    'is true if the Text property matches one of the items (not considering case)
    <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public ReadOnly Property MatchedWithList() As Boolean
        Get
            ' Exact, case-insensitive comparison of Text with each item's display text.
            Return (Me.FindMatchingItem(Me.Text, True) >= 0)
        End Get
    End Property

    'the selected item in the list (bookmark)
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property SelectedItem() As Object
        Get
            ' Returns the bookmark stored with the item, not the item itself. It is Nothing when
            ' nothing is selected or the cursor had no bookmark support.
            If MyBase.SelectedItem IsNot Nothing Then
                Return CType(MyBase.SelectedItem, DataListItem).Bookmark
            Else
                Return Nothing
            End If
        End Get
    End Property

    'the number of visible items in the list
    <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public ReadOnly Property VisibleCount() As Int16
        Get
            Dim visibleRows As Integer = 0
            If Me.Items.Count > 0 Then
                ' Integer division counts whole rows only. A client height of 100 with item height
                ' 13 gives 7 rows, capped by the item count, so 3 items give 3. An empty list
                ' gives 0.
                visibleRows = ClientRectangle.Height \ Me.GetItemHeight(0)
            End If
            Return CShort(Math.Min(visibleRows, Me.Items.Count))
        End Get
    End Property

    'the visible items in the list
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Default Public ReadOnly Property VisibleItems(ByVal index As Integer) As Object
        Get
            ' The index is relative to TopIndex. With TopIndex 10, index 2 returns the bookmark of
            ' item 12.
            If index < 0 OrElse index >= Me.VisibleCount OrElse Me.TopIndex + index >= Me.Items.Count Then
                VB6Errors.InvalidPropertyValue(Nothing)
            End If
            Return Me.GetDataListItem(Me.TopIndex + index).Bookmark
        End Get
    End Property

    'should be called whenever a property changes, ensures that the list box is correctly refilled
    Private Sub EnsureRefill(Optional ByVal forceRefill As Boolean = False)
        'should we refill the control?
        If forceRefill OrElse
           Me.BoundColumn <> Me.SaveBoundColumn OrElse
           Me.ListField <> Me.SaveListField OrElse
           Me.RowMember <> Me.SaveRowMember OrElse
           Not Object.Equals(Me.RowSource, Me.SaveRowSource) Then
            ' The snapshot below is saved even when Refill then exits early (no recordset, or an
            ' empty ListField). RefillPending stays True in that case, so a later call retries the
            ' fill even though no property has changed since.
            Me.RefillPending = True
        End If

        'refill the control if needed
        If Me.RefillPending Then
            'save the current values so we can avoid needless refills
            Me.SaveBoundColumn = Me.BoundColumn
            Me.SaveListField = Me.ListField
            Me.SaveRowMember = Me.RowMember
            Me.SaveRowSource = Me.RowSource
            'fill the listbox
            Me.Refill()
        End If
    End Sub

    'refill the listbox control
    Public Sub Refill()
        'get the recordset from the control's own RowSource
        Dim recordset As ADORecordset = CType(VB6Utils.GetAdoRecordset(Me.RealRowSource), ADORecordset)
        ' Early exits leave the current items in the list untouched.
        If recordset Is Nothing Then
            Exit Sub
        End If

        If String.IsNullOrEmpty(Me.ListField) Then
            Exit Sub
        End If

        'get the effective bound column (i.e. normally the same as the ListField property)
        Dim boundValueField As String = CStr(IIf(String.IsNullOrEmpty(Me.BoundColumn), Me.ListField, Me.BoundColumn))
        If String.IsNullOrEmpty(boundValueField) Then
            Exit Sub
        End If

        ' The pending flag is cleared only after both early-exit checks pass. A fill that could
        ' not start is therefore still pending.
        Me.RefillPending = False

        Items.Clear()

        'move to the first record, opening the recordset if it is closed
        Dim wasClosed As Boolean
        If RecordsetMoveFirst(recordset, wasClosed) Then
            'now loop on all records from the first
            Dim cloneRs As ADORecordset = recordset.Clone(ADOLockTypeEnum.adLockReadOnly)
            While cloneRs.EOF = False
                Dim item As New DataListItem(cloneRs(Me.ListField).Value, cloneRs(boundValueField).Value, Nothing)
                ' Without bookmark support, the item's bookmark stays Nothing, and SelectedItem
                ' and VisibleItems return Nothing for it.
                If cloneRs.Supports(ADOCursorOptionEnum.adBookmark) Then
                    item.Bookmark = cloneRs.Bookmark
                End If
                Items.Add(item)
                cloneRs.MoveNext()
            End While
            cloneRs.Close()
        End If

        ' Only a recordset opened by RecordsetMoveFirst is closed here; one that was already open
        ' stays open. wasClosed is checked even when the move failed, because the open may have
        ' succeeded before a later step threw.
        If wasClosed Then
            recordset.Close()
        End If
    End Sub

    '
    'internal utility function that checks if the recordset is at EOF; if so, it moves to the first
    'record, if the cursor support moving to the first record.
    'returns False if it is at EOF and the cursor model doesn't support moving to the first
    'record, or if the Recordset contains no records. In the latter case, you already know the
    'Recordset is emtpy and you don't need to access properties such as Recordset.Fields(ColumnNo)
    'returns True if the Recordset is not empty, and the Recordset is positioned to the first
    'record. You can access now properties such as Recordset.Fields(ColumnNo).
    '
    Friend Shared Function RecordsetMoveFirst(ByVal adoRecordset As Object, Optional ByRef wasClosed As Boolean = False) As Boolean
        ' The cast is outside the Try, so an argument that is not an ADORecordset throws instead
        ' of returning False.
        Dim recordset As ADORecordset = CType(adoRecordset, ADORecordset)

        Try
            'set it to False if recordset is closed but don't throw an error
            wasClosed = False
            If recordset Is Nothing Then
                Return False
            End If

            If recordset.State = ADOLibrary.ADOObjectStateEnum.adStateClosed Then
                'open the Recordset if it is closed; we'll remember to close it later
                recordset.Open(Nothing, Nothing, ADOCursorTypeEnum.adOpenUnspecified, ADOLockTypeEnum.adLockUnspecified, -1)
                wasClosed = True
            End If

            If recordset.BOF AndAlso recordset.EOF Then
                Return False
            End If

            If recordset.BOF Then
                'MoveNext == MoveFirst in this case
                recordset.MoveNext()
            ElseIf recordset.Supports(ADOCursorOptionEnum.adMovePrevious) Then
                'both MoveFirst and MoveNext are supported by the cursor model
                recordset.MoveFirst()
            Else
                'cursor model supports only MoveNext
                recordset.Requery(-1)
                ' After Requery the cursor may sit before the first record; one MoveNext puts it
                ' on the first.
                If recordset.BOF Then
                    recordset.MoveNext()
                End If
            End If

            Return True

        Catch ex As Exception
            ' Any failure while opening or moving reports False, so the caller treats it like an
            ' empty recordset. wasClosed may already be True at this point.
            Return False
        End Try

    End Function


    'refresh the control and refill the list
    Public Overrides Sub Refresh()
        ' Calls Refill directly, bypassing EnsureRefill, so the rows are reread even when no
        ' property changed.
        MyBase.Refresh()
        Me.Refill()
    End Sub

    '
    'to control locked state in debug mode
    '
    <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Property Locked() As Boolean
        Get
            ' Locked is mapped to Enabled, so a locked list is also disabled for focus and
            ' selection.
            Return Not Me.Enabled
        End Get
        Set(ByVal Value As Boolean)
            Me.Enabled = Not Value
        End Set
    End Property

    '
    'to control locked state at run time
    '
    <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Property Locked6() As Boolean
        Get
            Return Me.Locked
        End Get
        Set(ByVal Value As Boolean)
            Me.Locked = Value
        End Set
    End Property

    '
    'returns a VB6DataBindings object
    '
    <Browsable(False)> _
    <VB6Annotation(WarningID:=VB6WarningID.ObsoleteDataBindings)> _
    <Obsolete("The DataBindings property isn't supported and always returns Nothing.")> _
    Public Shadows ReadOnly Property DataBindings() As VB6DataBindings
        Get
            'always returns Nothing
            Return Nothing
        End Get
    End Property

    'returns the handle of the Control
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    ReadOnly Property hWnd() As Integer Implements IVB6Control.hWnd
        Get
            Return DorteTia.VB6Library.VB6Utils.GetControlHandle(Me)
        End Get
    End Property


    '
    'the Left property
    '
    <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Overloads Property Left() As Single Implements IVB6Control.Left
        Get
            Return VB6Utils.FromPixelX(Me, MyBase.Left, False)
        End Get
        Set(ByVal Value As Single)
            MyBase.Left = VB6Utils.ToPixelX(Me, Value, False)
        End Set
    End Property

    '
    'the Top property
    '
    <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Overloads Property Top() As Single Implements IVB6Control.Top
        Get
            Return VB6Utils.FromPixelY(Me, MyBase.Top, False, False)
        End Get
        Set(ByVal Value As Single)
            MyBase.Top = VB6Utils.ToPixelY(Me, Value, False, False)
        End Set
    End Property

    '
    'the Width property
    '
    <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Overloads Property Width() As Single Implements IVB6Control.Width
        Get
            Return VB6Utils.FromPixelX(Me, MyBase.Width, True)
        End Get
        Set(ByVal Value As Single)
            MyBase.Width = VB6Utils.ToPixelX(Me, Value, True)
        End Set
    End Property

    '
    'the Height property
    '
    <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Overloads Property Height() As Single Implements IVB6Control.Height
        Get
            Return VB6Utils.FromPixelY(Me, MyBase.Height, True, False)
        End Get
        Set(ByVal Value As Single)
            MyBase.Height = VB6Utils.ToPixelY(Me, Value, True, False)
        End Set
    End Property

    '
    'the Move method
    '
    Public Overloads Sub Move(ByVal left As Single, Optional ByVal top As Single = Single.MinValue, Optional ByVal width As Single = Single.MinValue, Optional ByVal height As Single = Single.MinValue) Implements IVB6Control.Move
        ' Single.MinValue marks an omitted argument, which keeps the current value. All four
        ' bounds are applied in one SetBounds call.
        If top = Single.MinValue Then
            top = Me.Top
        End If
        If width = Single.MinValue Then
            width = Me.Width
        End If
        If height = Single.MinValue Then
            height = Me.Height
        End If
        Me.SetBounds(VB6Utils.ToPixelX(Me, left, False), _
                     VB6Utils.ToPixelY(Me, top, False, False), _
                     VB6Utils.ToPixelX(Me, width, True), _
                     VB6Utils.ToPixelY(Me, height, True, False))
    End Sub

    '
    'the ZOrder method
    '
    Public Overloads Sub ZOrder(Optional ByVal position As Integer = 0) Implements IVB6Control.ZOrder
        VB6Utils.ZOrder(Me, position)
    End Sub


    '
    'the ToolTipText property
    '
    <Browsable(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Property ToolTipText() As String
        Get
            Return VB6Utils.GetTooltip(Me)
        End Get
        Set(ByVal Value As String)
            VB6Utils.SetTooltip(Me, Value)
        End Set
    End Property

    Public Sub SetFocus() Implements IVB6Control.SetFocus
        Me.Focus()
    End Sub

    '
    'the RightToLeft property
    '
    <Category("Appearance"), Browsable(False), DefaultValue(False)> _
      <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
      Public Overloads Property RightToLeft() As Boolean
        Get
            Return VB6Utils.GetRightToLeft(Me)
        End Get
        Set(ByVal Value As Boolean)
            MyBase.RightToLeft = CType(IIf(Value, System.Windows.Forms.RightToLeft.Yes, System.Windows.Forms.RightToLeft.No), System.Windows.Forms.RightToLeft)
        End Set
    End Property

    '
    'the object property returns a reference to itself
    '
    <VB6Annotation(WarningID:=VB6WarningID.ObjectProperty)> _
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Obsolete("The Object property isn't supported. This replacement property returns a reference to the control itself.")> _
    Public ReadOnly Property [Object]() As Object
        Get
            Return Me
        End Get
    End Property


    'the mouse pointer shape
    <Browsable(False), _
    DefaultValue(GetType(MSDataListLib.MousePointerConstants), "0")>
    Public Property MousePointer() As MSDataListLib.MousePointerConstants
        Get
            Return m_MousePointer
        End Get
        Set(ByVal Value As MSDataListLib.MousePointerConstants)
            'modify the cursor
            VB6Utils.SetMouseCursor(Value, m_MouseIcon, MyBase.Cursor)
            m_MousePointer = Value
        End Set
    End Property
    Private m_MousePointer As MSDataListLib.MousePointerConstants = MSDataListLib.MousePointerConstants.dblDefault

    'the mouse icon (if MousePointer = vbCustom)
    <Browsable(False), _
    DefaultValue(GetType(System.Drawing.Icon), Nothing), _
    VB6BinaryProperty(VB6BinaryFormat.Win16to32, -1, -1)> _
    Public Property MouseIcon() As System.Drawing.Icon
        Get
            Return m_MouseIcon
        End Get
        Set(ByVal Value As System.Drawing.Icon)
            'modify the cursor
            VB6Utils.SetMouseCursor(m_MousePointer, Value, MyBase.Cursor)
            m_MouseIcon = Value
        End Set
    End Property
    Private m_MouseIcon As System.Drawing.Icon

    'the HelpContextID property
    <DefaultValue(0), Category("Help"), Localizable(True)>
    Public Property HelpContextID() As Integer
        Get
            Return m_HelpContextID
        End Get
        Set(ByVal Value As Integer)
            m_HelpContextID = Value
        End Set
    End Property
    Private m_HelpContextID As Integer

    'the WhatsThisHelpID property
    <DefaultValue(0), Category("Help"), Localizable(True)>
    Public Property WhatsThisHelpID() As Integer
        Get
            Return m_WhatsThisHelpID
        End Get
        Set(ByVal Value As Integer)
            m_WhatsThisHelpID = Value
        End Set
    End Property
    Private m_WhatsThisHelpID As Integer

    'the ShowWhatsThis method
    Public Sub ShowWhatsThis()
        VB6Utils.ShowWhatsThisHelp(Me, VB6Methods.App6.HelpFile, Me.Handle, Me.HelpContextID, _
                                   Me.WhatsThisHelpID)
    End Sub

    'shows the help topic of the control when help is requested
    Protected Overloads Overrides Sub OnHelpRequested(ByVal e As System.Windows.Forms.HelpEventArgs)
        ' The base handler, and so the .NET HelpRequested event, runs only when ShowHelp reports
        ' that no topic was shown.
        If Not VB6Utils.ShowHelp(Me, VB6Methods.App6.HelpFile, Me.Handle, Me.HelpContextID, _
                                   Me.WhatsThisHelpID) Then
            MyBase.OnHelpRequested(e)
        End If
    End Sub

    'the OLEDragMode property
    <DefaultValue(GetType(VBRUN.OLEDragConstants), "0")> _
    <Localizable(True)> _
    <Category("Behavior")> _
    Property OLEDragMode() As VBRUN.OLEDragConstants
        Get
            Return m_OLEDragMode

        End Get
        Set(ByVal Value As VBRUN.OLEDragConstants)
            m_OLEDragMode = Value
        End Set
    End Property
    Private m_OLEDragMode As VBRUN.OLEDragConstants = VBRUN.OLEDragConstants.vbOLEDragManual

    'the OLEStartDrag event
    Public Event OLEStartDrag As VB6OLEStartDragEventHandler

    'the OLECompleteDrag event
    Public Event OLECompleteDrag As VB6OLECompleteDragEventHandler

    'the OLEDragOver event
    Public Event OLEDragOver As VB6OLEDragOverEventHandler

    'the OLEGiveFeedback event
    Public Event OLEGiveFeedback As VB6OLEGiveFeedbackEventHandler

    'the OLEDragDrop event
    Public Event OLEDragDrop As VB6OLEDragDropEventHandler

    'the OLESetData event
    Public Event OLESetData As VB6OLESetDataEventHandler

    'explicitly start a drag-and-drop operation
    Public Sub OLEDrag()
        VB6Utils.StartOLEDragDrop(Me, Nothing)
    End Sub

    'the OLEDropMode property
    <Category("Behavior")> _
    <DefaultValue(GetType(VBRUN.OLEDropConstants), "0")> _
    <Localizable(True)> _
    Public Property OLEDropMode() As VBRUN.OLEDropConstants Implements IVB6Control.OLEDropMode
        Get
            Return m_OLEDropMode
        End Get
        Set(ByVal Value As VBRUN.OLEDropConstants)
            ' Any drop mode other than none turns AllowDrop on.
            m_OLEDropMode = Value
            'set the AllowDrop property consequently
            Me.AllowDrop = (Value <> VBRUN.OLEDropConstants.vbOLEDropNone)
        End Set
    End Property
    Private m_OLEDropMode As VBRUN.OLEDropConstants = VBRUN.OLEDropConstants.vbOLEDropNone

    'raises the DragEnter event
    Protected Overrides Sub OnDragEnter(ByVal e As System.Windows.Forms.DragEventArgs)
        MyBase.OnDragEnter(e)
        ProcessDragOver(e, VBRUN.DragOverConstants.vbEnter)
    End Sub

    'raises the DragOver event
    Protected Overrides Sub OnDragOver(ByVal e As System.Windows.Forms.DragEventArgs)
        MyBase.OnDragOver(e)
        ProcessDragOver(e, VBRUN.DragOverConstants.vbOver)
    End Sub

    'raises the DragLeave event
    Protected Overrides Sub OnDragLeave(ByVal e As System.EventArgs)
        MyBase.OnDragLeave(e)
        ' DragLeave supplies only EventArgs, so DragEventArgs is built with no data, zero keys and
        ' coordinates, and all effects. The leave state can then go through the same OLEDragOver
        ' dispatch.
        Dim ev As New System.Windows.Forms.DragEventArgs(Nothing, 0, 0, 0, DragDropEffects.All, DragDropEffects.All)
        ProcessDragOver(ev, VBRUN.DragOverConstants.vbLeave)
    End Sub

    'raises the DragDrop event
    Protected Overrides Sub OnDragDrop(ByVal e As System.Windows.Forms.DragEventArgs)
        MyBase.OnDragDrop(e)
        ProcessDragDrop(e)

    End Sub

    'fires a OLEDragOver event
    Private Sub ProcessDragOver(ByVal e As System.Windows.Forms.DragEventArgs, ByVal state As VBRUN.DragOverConstants)
        VB6Utils.DispatchOLEDragOverEvent(Me, e, state)
    End Sub

    'fires a OLEDragDrop event
    Private Sub ProcessDragDrop(ByVal e As System.Windows.Forms.DragEventArgs)
        VB6Utils.DispatchOLEDragDropEvent(Me, e)
    End Sub

    'provides automatic OLE dragging if OLEDragMode = Automatic
    Private Sub Control_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
      Handles MyBase.MouseMove
        ' Runs on every mouse move. The current OLEDragMode decides whether an automatic OLE drag
        ' starts.
        VB6Utils.CheckAutomaticOLEDrag(Me, Me.OLEDragMode, e)
    End Sub

    'fired when an automatic OLE DragDrop operation starts
    Private Sub OLEStart(ByRef data As VB6DataObject, ByRef effects As Integer) Implements IVB6DragDropSource.OLEStart
        'only text format is supported
        Dim dragText As New System.Text.StringBuilder()


        'get all selected items
        If Me.SelectedIndices.Count > 0 Then
            For Each itemIndex As Int16 In Me.SelectedIndices
                'append all the items  in the autodrag text, separated by CrLf
                Dim di As DataListItem = CType(Me.Items(itemIndex), DataListItem)
                ' Each selected item's display text is followed by a line break, e.g. "Rome" and
                ' "Oslo" give "Rome\r\nOslo\r\n". The single-item branch adds no trailing break.
                dragText.AppendLine(di.DisplayValue)
            Next
        ElseIf Me.SelectedIndex >= 0 Then
            Dim di As DataListItem = CType(Me.Items(Me.SelectedIndex), DataListItem)
            dragText.Append(di.DisplayValue)
        End If

        'exit if the string is empty
        If dragText.Length = 0 Then Exit Sub

        ' Only text format is offered. With an empty selection the method returns earlier, leaving
        ' data and effects untouched.
        data.SetData(dragText.ToString, VBRUN.VbClipboardConstants.vbCFText)

        'allow move and copy effects by default
        effects = DragDropEffects.Move Or DragDropEffects.Copy
    End Sub

    'fired during an automatic OLE DragDrop operation (at least once)
    Private Sub DragDropSource_OLEGiveFeedback(ByRef effects As Integer, ByRef defaultCursors As Boolean) Implements IVB6DragDropSource.OLEGiveFeedback
        ' The source always reports move or copy as allowed, whatever the target requests.
        effects = DragDropEffects.Move Or DragDropEffects.Copy
    End Sub

    'fired at the end of an automatic OLE DragDrop operation 
    Private Sub DragDropSource_OLECompleteDrag(ByRef effects As Integer) Implements IVB6DragDropSource.OLECompleteDrag
        'nothing to do here
    End Sub

    '
    'the DragIcon property
    '
    <Browsable(False), _
    DefaultValue(GetType(System.Drawing.Bitmap), Nothing), _
    VB6BinaryProperty(VB6BinaryFormat.Win16to32, -1, -1)> _
      Public Property DragIcon() As System.Drawing.Bitmap Implements IClassicDragDrop.DragIcon
        Get
            Return m_DragIcon
        End Get
        Set(ByVal Value As System.Drawing.Bitmap)
            m_DragIcon = Value
        End Set
    End Property
    Private m_DragIcon As System.Drawing.Bitmap = Nothing

    '
    'the DragMode property
    '
    <Browsable(False), _
      DefaultValue(GetType(VBRUN.DragModeConstants), "0")> _
      Public Property DragMode() As VBRUN.DragModeConstants Implements IClassicDragDrop.DragMode
        Get
            Return m_DragMode
        End Get
        Set(ByVal Value As VBRUN.DragModeConstants)
            ' m_DragMode is not assigned here. It is passed to SetDragMode together with the
            ' handler used for automatic dragging.
            VB6Utils.SetDragMode(Me, Value, m_DragMode, New System.Windows.Forms.MouseEventHandler(AddressOf Control_MouseMoveDD))
        End Set
    End Property
    Private m_DragMode As VBRUN.DragModeConstants = VBRUN.DragModeConstants.vbManual

    '
    'the Drag method
    '
    Public Overloads Sub Drag(Optional ByVal action As VBRUN.DragConstants = VBRUN.DragConstants.vbBeginDrag) Implements IClassicDragDrop.Drag
        VB6Utils.StartDragDrop(Me, action)
    End Sub

    'the DragDrop event
    Public Shadows Event DragDrop As VB6DragDropEventHandler Implements IClassicDragDrop.DragDrop

    'the DragOver event
    Public Shadows Event DragOver As VB6DragOverEventHandler Implements IClassicDragDrop.DragOver

    Private Sub Control_MouseMoveDD(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        VB6Utils.CheckAutomaticDrag(Me, e, Nothing)
    End Sub


End Class
