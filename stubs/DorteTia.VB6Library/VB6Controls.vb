' Stand-in for the maker's VB6 support library (DorteTia.VB6Library): the VB6 control interfaces
' (IVB6Component, IVB6Control, IVB6DragDropSource, IClassicDragDrop), VB6DataObject and VB6Utils,
' the helpers with which migrated controls raise VB6 events, convert twips, bind to data sources
' and drag and drop, all over Windows Forms.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports DorteTia.VB6Library.Events

Namespace DorteTia.VB6Library

    ''' <summary>An object that raises VB6 events through VB6Utils.DispatchEvent.</summary>
    Public Interface IVB6Component
    End Interface

    ''' <summary>The extender members that every migrated VB6 control has.</summary>
    Public Interface IVB6Control
        Inherits IVB6Component
        Property Name As String
        ReadOnly Property Index As Short
        Property Container As Object
        ReadOnly Property Parent As Object
        ReadOnly Property hWnd As Integer
        Property Left As Single
        Property Top As Single
        Property Width As Single
        Property Height As Single
        Property OLEDropMode As VBRUN.OLEDropConstants
        Sub Move(ByVal left As Single, Optional ByVal top As Single = Single.MinValue, Optional ByVal width As Single = Single.MinValue, Optional ByVal height As Single = Single.MinValue)
        Sub ZOrder(Optional ByVal position As Integer = 0)
        Sub SetFocus()
        Event Validate As VB6CancelEventHandler
        Event MouseDown As VB6MouseEventHandler
        Event MouseUp As VB6MouseEventHandler
        Event MouseMove As VB6MouseEventHandler
        Event KeyDown As VB6KeyEventHandler
        Event KeyUp As VB6KeyEventHandler
        Event KeyPress As VB6KeyPressEventHandler
        Event GotFocus As VB6EventHandler
        Event LostFocus As VB6EventHandler
    End Interface

    ''' <summary>A control that can be the source of an automatic OLE drag.</summary>
    Public Interface IVB6DragDropSource
        Sub OLEStart(ByRef data As VB6DataObject, ByRef effects As Integer)
        Sub OLEGiveFeedback(ByRef effects As Integer, ByRef defaultCursors As Boolean)
        Sub OLECompleteDrag(ByRef effects As Integer)
    End Interface

    ''' <summary>VB6's classic (non-OLE) drag and drop.</summary>
    Public Interface IClassicDragDrop
        Property DragIcon As System.Drawing.Bitmap
        Property DragMode As VBRUN.DragModeConstants
        Sub Drag(Optional ByVal action As VBRUN.DragConstants = VBRUN.DragConstants.vbBeginDrag)
        Event DragDrop As VB6DragDropEventHandler
        Event DragOver As VB6DragOverEventHandler
    End Interface

    Public Enum vbDropEffects
        vbDropEffectNone = 0
        vbDropEffectCopy = 1
        vbDropEffectMove = 2
        vbDropEffectScroll = &H80000000
    End Enum

    ''' <summary>VB6's DataObject over a Windows Forms data object.</summary>
    Public Class VB6DataObject

        Public Sub New()
            Me.New(New DataObject())
        End Sub

        Public Sub New(ByVal data As IDataObject)
            NetDataObject = If(data, New DataObject())
        End Sub

        Public ReadOnly Property NetDataObject As IDataObject

        Public Sub SetData(ByVal value As Object, Optional ByVal format As Object = Nothing)
            NetDataObject.SetData(FormatName(format), value)
        End Sub

        Public Function GetData(Optional ByVal format As Object = Nothing) As Object
            Return NetDataObject.GetData(FormatName(format))
        End Function

        Public Function GetFormat(ByVal format As Object) As Boolean
            Return NetDataObject.GetDataPresent(FormatName(format))
        End Function

        ''' <summary>The Windows Forms format of a VB6 clipboard constant (vbCFText = 1, vbCFBitmap = 2, vbCFFiles = 15).</summary>
        Private Shared Function FormatName(ByVal format As Object) As String
            If format Is Nothing Then Return DataFormats.Text
            If TypeOf format Is String Then Return CStr(format)
            Select Case CInt(format)
                Case 2 : Return DataFormats.Bitmap
                Case 15 : Return DataFormats.FileDrop
                Case Else : Return DataFormats.Text
            End Select
        End Function

    End Class

    Public NotInheritable Class VB6Utils

        ' Made on first use, so code that only binds data needs no display.
        Private Shared varToolTip As ToolTip
        Private Shared ReadOnly varRecordsetSources As New ConditionalWeakTable(Of Object, VB6RecordsetDataSource)

#Region "Events"

        ''' <summary>
        ''' Raises the event of that name on the sender: every handler of its backing field is
        ''' invoked with the arguments, and values that a handler sets through ByRef parameters are
        ''' left in args. The handler of a control in a control array is its event dispatcher's
        ''' EventHandler, whose interceptor adds the index.
        ''' </summary>
        Public Shared Sub DispatchEvent(ByVal sender As Object, ByVal eventName As String, ByVal ParamArray args As Object())
            If sender Is Nothing Then Return
            Dim handler As [Delegate] = GetEventDelegate(sender, eventName)
            If handler Is Nothing Then Return
            For Each d As [Delegate] In handler.GetInvocationList()
                d.DynamicInvoke(args)
            Next
        End Sub

        Private Shared Function GetEventDelegate(ByVal sender As Object, ByVal eventName As String) As [Delegate]
            Dim t As Type = sender.GetType()
            Do While t IsNot Nothing
                Dim f As FieldInfo = t.GetField(eventName & "Event", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
                If f IsNot Nothing AndAlso GetType([Delegate]).IsAssignableFrom(f.FieldType) Then Return CType(f.GetValue(sender), [Delegate])
                t = t.BaseType
            Loop
            Return Nothing
        End Function

        Public Shared Sub DispatchMouseEvent(ByVal ctrl As Control, ByVal e As MouseEventArgs, ByVal eventName As String)
            DispatchEvent(ctrl, eventName, MouseButton(e.Button), ShiftState(), FromPixelX(ctrl, e.X, False), FromPixelY(ctrl, e.Y, False, False))
        End Sub

        Public Shared Sub DispatchValidate(ByVal ctrl As Control, ByVal e As System.ComponentModel.CancelEventArgs)
            Dim args As Object() = {e.Cancel}
            DispatchEvent(ctrl, "Validate", args)
            e.Cancel = CBool(args(0))
        End Sub

        Public Shared Sub DispatchKeyEvent(ByVal ctrl As Control, ByVal eventName As String, ByVal keyCode As Integer)
            Dim args As Object() = {CShort(keyCode And &HFFFF), ShiftState()}
            DispatchEvent(ctrl, eventName, args)
        End Sub

        Public Shared Sub DispatchKeyPressEvent(ByVal ctrl As Control, ByVal e As KeyPressEventArgs)
            Dim args As Object() = {CShort(AscW(e.KeyChar))}
            DispatchEvent(ctrl, "KeyPress", args)
            Dim keyAscii As Short = CShort(args(0))
            If keyAscii = 0 Then
                e.Handled = True
            Else
                e.KeyChar = ChrW(keyAscii)
            End If
        End Sub

        ''' <summary>VB6's Button argument: 1 left, 2 right, 4 middle.</summary>
        Private Shared Function MouseButton(ByVal buttons As MouseButtons) As Short
            Dim result As Short = 0
            If (buttons And MouseButtons.Left) <> 0 Then result = result Or 1S
            If (buttons And MouseButtons.Right) <> 0 Then result = result Or 2S
            If (buttons And MouseButtons.Middle) <> 0 Then result = result Or 4S
            Return result
        End Function

        ''' <summary>VB6's Shift argument: 1 Shift, 2 Ctrl, 4 Alt.</summary>
        Private Shared Function ShiftState() As Short
            Dim keys As Keys = Control.ModifierKeys
            Dim result As Short = 0
            If (keys And Keys.Shift) <> 0 Then result = result Or 1S
            If (keys And Keys.Control) <> 0 Then result = result Or 2S
            If (keys And Keys.Alt) <> 0 Then result = result Or 4S
            Return result
        End Function

#End Region

#Region "Extender properties"

        ''' <summary>The index of a control in a VB6 control array ("name_index"), or -1 for a single control.</summary>
        Public Shared Function GetControlIndex(ByVal ctrl As Control) As Short
            Dim name As String = ctrl.Name
            Dim i As Integer = If(name, "").LastIndexOf("_"c)
            Dim index As Short
            If i > 0 AndAlso Short.TryParse(name.Substring(i + 1), index) Then Return index
            Return -1
        End Function

        Public Shared Function GetControlContainer(ByVal ctrl As Control) As Object
            Return ctrl.Parent
        End Function

        Public Shared Sub ChangeContainer(ByVal ctrl As Control, ByVal container As Object)
            ctrl.Parent = CType(container, Control)
        End Sub

        Public Shared Function GetControlParent(ByVal ctrl As Control) As Object
            Return ctrl.FindForm()
        End Function

        Public Shared Function GetControlHandle(ByVal ctrl As Control) As Integer
            Return ctrl.Handle.ToInt32()
        End Function

        Public Shared Function GetRightToLeft(ByVal ctrl As Control) As Boolean
            Return ctrl.RightToLeft = RightToLeft.Yes
        End Function

        Public Shared Function GetTooltip(ByVal ctrl As Control) As String
            If varToolTip Is Nothing Then Return ""
            Return If(varToolTip.GetToolTip(ctrl), "")
        End Function

        Public Shared Sub SetTooltip(ByVal ctrl As Control, ByVal text As String)
            If varToolTip Is Nothing Then varToolTip = New ToolTip()
            varToolTip.SetToolTip(ctrl, text)
        End Sub

        ''' <summary>Position 0 brings the control to the front, anything else sends it to the back.</summary>
        Public Shared Sub ZOrder(ByVal ctrl As Control, Optional ByVal position As Integer = 0)
            If position = 0 Then ctrl.BringToFront() Else ctrl.SendToBack()
        End Sub

        ''' <summary>Pixels to twips (1440 a logical inch) across.</summary>
        Public Shared Function FromPixelX(ByVal ctrl As Control, ByVal value As Integer, ByVal isSize As Boolean) As Single
            Return CSng(value * 1440.0 / DpiX(ctrl))
        End Function

        Public Shared Function ToPixelX(ByVal ctrl As Control, ByVal value As Single, ByVal isSize As Boolean) As Integer
            Return CInt(Math.Round(value * DpiX(ctrl) / 1440.0))
        End Function

        ''' <summary>Pixels to twips down; isFormCaption is for a form's Top, where the caption is left out.</summary>
        Public Shared Function FromPixelY(ByVal ctrl As Control, ByVal value As Integer, ByVal isSize As Boolean, ByVal isFormCaption As Boolean) As Single
            Return CSng(value * 1440.0 / DpiY(ctrl))
        End Function

        Public Shared Function ToPixelY(ByVal ctrl As Control, ByVal value As Single, ByVal isSize As Boolean, ByVal isFormCaption As Boolean) As Integer
            Return CInt(Math.Round(value * DpiY(ctrl) / 1440.0))
        End Function

        Private Shared Function DpiX(ByVal ctrl As Control) As Double
            Using g As Drawing.Graphics = ctrl.CreateGraphics()
                Return If(g.DpiX > 0, g.DpiX, 96)
            End Using
        End Function

        Private Shared Function DpiY(ByVal ctrl As Control) As Double
            Using g As Drawing.Graphics = ctrl.CreateGraphics()
                Return If(g.DpiY > 0, g.DpiY, 96)
            End Using
        End Function

        ''' <summary>VB6's MousePointer (0 default ... 15 size all, 99 custom with the icon).</summary>
        Public Shared Sub SetMouseCursor(ByVal pointer As Integer, ByVal icon As Drawing.Icon, ByRef cursor As Cursor)
            Select Case pointer
                Case 1 : cursor = Cursors.Arrow
                Case 2 : cursor = Cursors.Cross
                Case 3 : cursor = Cursors.IBeam
                Case 5, 15 : cursor = Cursors.SizeAll
                Case 6 : cursor = Cursors.SizeNESW
                Case 7 : cursor = Cursors.SizeNS
                Case 8 : cursor = Cursors.SizeNWSE
                Case 9 : cursor = Cursors.SizeWE
                Case 10 : cursor = Cursors.UpArrow
                Case 11 : cursor = Cursors.WaitCursor
                Case 12 : cursor = Cursors.No
                Case 13 : cursor = Cursors.AppStarting
                Case 14 : cursor = Cursors.Help
                Case 99
                    cursor = If(icon Is Nothing, Cursors.Default, New Cursor(icon.Handle))
                Case Else : cursor = Cursors.Default
            End Select
        End Sub

        Public Shared Sub ShowWhatsThisHelp(ByVal ctrl As Control, ByVal helpFile As String, ByVal handle As IntPtr, ByVal helpContextID As Integer, ByVal whatsThisHelpID As Integer)
            ShowHelp(ctrl, helpFile, handle, whatsThisHelpID, helpContextID)
        End Sub

        ''' <summary>Shows the topic of the help file; False when there is no file or no topic.</summary>
        Public Shared Function ShowHelp(ByVal ctrl As Control, ByVal helpFile As String, ByVal handle As IntPtr, ByVal helpContextID As Integer, ByVal whatsThisHelpID As Integer) As Boolean
            Dim topic As Integer = If(helpContextID <> 0, helpContextID, whatsThisHelpID)
            If String.IsNullOrEmpty(helpFile) OrElse topic = 0 Then Return False
            Help.ShowHelp(ctrl, helpFile, HelpNavigator.TopicId, topic.ToString())
            Return True
        End Function

        Public Shared Function IsDesignMode() As Boolean
            Return System.ComponentModel.LicenseManager.UsageMode = System.ComponentModel.LicenseUsageMode.Designtime
        End Function

#End Region

#Region "Data binding"

        ''' <summary>
        ''' The data source that a DataSource/DataMember pair stands for: a data control itself, a
        ''' recordset (wrapped once), or the member of a data environment (GetDataMember).
        ''' </summary>
        Public Shared Function GetRealDataSource(ByVal dataSource As Object, ByVal dataMember As String) As IVB6DataSource
            If dataSource Is Nothing Then Return Nothing
            If TypeOf dataSource Is IVB6DataSource Then Return CType(dataSource, IVB6DataSource)
            If TypeOf dataSource Is IVB6DataSourceSimple Then Return varRecordsetSources.GetValue(dataSource, Function(rs) New VB6RecordsetDataSource(CType(rs, IVB6DataSourceSimple)))
            Dim m As MethodInfo = dataSource.GetType().GetMethod("GetDataMember", New Type() {GetType(String)})
            If m IsNot Nothing Then Return GetRealDataSource(m.Invoke(dataSource, New Object() {If(dataMember, "")}), "")
            Return Nothing
        End Function

        Public Shared Function GetAdoRecordset(ByVal dataSource As IVB6DataSource) As Object
            If dataSource Is Nothing Then Return Nothing
            Return dataSource.UnderlyingRecordset
        End Function

        ''' <summary>Moves the control to the data source of its DataSource/DataMember pair and loads its value.</summary>
        Public Shared Sub SetRealDataSource(ByVal ctrl As IVB6BoundControl, ByRef realDataSource As IVB6DataSource, ByVal dataSource As Object, ByVal dataMember As String)
            Dim newSource As IVB6DataSource = GetRealDataSource(dataSource, dataMember)
            If Object.Equals(newSource, realDataSource) Then Return
            If realDataSource IsNot Nothing Then Detach(realDataSource, ctrl)
            realDataSource = newSource
            If newSource Is Nothing OrElse IsDesignMode() Then Return
            If TypeOf newSource Is VB6DataControlBase Then
                Dim list = CType(newSource, VB6DataControlBase).BoundControls
                If Not list.Contains(ctrl) Then list.Add(ctrl)
            Else
                CallRecordset(newSource.UnderlyingRecordset, "AddBoundControl", ctrl)
            End If
            newSource.UpdateBoundControl(ctrl)
        End Sub

        Private Shared Sub Detach(ByVal source As IVB6DataSource, ByVal ctrl As IVB6BoundControl)
            If TypeOf source Is VB6DataControlBase Then
                CType(source, VB6DataControlBase).BoundControls.Remove(ctrl)
            Else
                CallRecordset(source.UnderlyingRecordset, "RemoveBoundControl", ctrl)
            End If
        End Sub

        Private Shared Sub CallRecordset(ByVal recordset As Object, ByVal method As String, ByVal ctrl As IVB6BoundControl)
            If recordset Is Nothing Then Return
            Dim m As MethodInfo = recordset.GetType().GetMethod(method)
            If m IsNot Nothing Then m.Invoke(recordset, New Object() {ctrl})
        End Sub

        ''' <summary>A new DataField: the control loads the value of that field.</summary>
        Public Shared Sub SetDataField(ByVal ctrl As IVB6BoundControl)
            If ctrl.RealDataSource IsNot Nothing AndAlso Not IsDesignMode() Then ctrl.RealDataSource.UpdateBoundControl(ctrl)
        End Sub

        ''' <summary>DataFormatValues holds the Format expression of the control's DataFormat.</summary>
        Public Shared Function SetDataFormatValues(ByVal ctrl As IVB6BoundControl, ByVal value As String) As String
            value = VB6Support.FixNullString0(value)
            If ctrl.DataFormat IsNot Nothing Then ctrl.DataFormat.Format = value
            Return value
        End Function

        ''' <summary>Loads the control with its field of the current record (Nothing where there is none), then marks it unchanged.</summary>
        Public Shared Sub UpdateBoundControl(ByVal recordset As Object, ByVal ctrl As IVB6BoundControl)
            If recordset Is Nothing OrElse String.IsNullOrEmpty(ctrl.DataField) Then Return
            Dim value As Object = Nothing
            If recordset.State <> 0 AndAlso Not recordset.BOF AndAlso Not recordset.EOF Then
                value = recordset.Fields(ctrl.DataField).Value
                If ctrl.DataFormat IsNot Nothing Then value = ctrl.DataFormat.FormatValue(ctrl, value)
            End If
            ctrl.BoundValue = value
            ctrl.DataChanged = False
        End Sub

        ''' <summary>
        ''' Writes a changed control's value into its field of the current record, then reloads the
        ''' other controls bound to the same field.
        ''' </summary>
        Public Shared Sub UpdateDataSource(ByVal recordset As Object, ByVal ctrl As IVB6BoundControl, ByVal otherBoundControls As IEnumerable(Of IVB6BoundControl))
            If recordset Is Nothing OrElse String.IsNullOrEmpty(ctrl.DataField) OrElse Not ctrl.DataChanged Then Return
            If recordset.State = 0 OrElse recordset.BOF OrElse recordset.EOF Then Return
            Dim field As Object = recordset.Fields(ctrl.DataField)
            Dim value As Object = ctrl.BoundValue
            If ctrl.DataFormat IsNot Nothing Then value = ctrl.DataFormat.UnformatValue(ctrl, value)
            field.Value = VB6StdDataFormat.ConvertToFieldType(value, CInt(field.Type))
            ctrl.DataChanged = False
            If otherBoundControls Is Nothing Then Return
            For Each other As IVB6BoundControl In otherBoundControls
                If other IsNot ctrl AndAlso String.Equals(other.DataField, ctrl.DataField, StringComparison.OrdinalIgnoreCase) Then UpdateBoundControl(recordset, other)
            Next
        End Sub

        ''' <summary>A recordset seen as a data source of bound controls.</summary>
        Private NotInheritable Class VB6RecordsetDataSource
            Implements IVB6DataSource

            Private ReadOnly varRecordset As IVB6DataSourceSimple

            Public Event DataSourceOpen As EventHandler Implements IVB6DataSourceSimple.DataSourceOpen
            Public Event DataSourceClose As EventHandler Implements IVB6DataSourceSimple.DataSourceClose

            Public Sub New(ByVal recordset As IVB6DataSourceSimple)
                varRecordset = recordset
                AddHandler recordset.DataSourceOpen, Sub(s, e) RaiseEvent DataSourceOpen(Me, e)
                AddHandler recordset.DataSourceClose, Sub(s, e) RaiseEvent DataSourceClose(Me, e)
            End Sub

            Public ReadOnly Property UnderlyingRecordset As Object Implements IVB6DataSource.UnderlyingRecordset
                Get
                    Return varRecordset
                End Get
            End Property

            Public Sub UpdateBoundControl(ByVal ctrl As IVB6BoundControl) Implements IVB6DataSource.UpdateBoundControl
                VB6Utils.UpdateBoundControl(varRecordset, ctrl)
            End Sub

            Public Sub UpdateDataSource(ByVal ctrl As IVB6BoundControl) Implements IVB6DataSource.UpdateDataSource
                VB6Utils.UpdateDataSource(varRecordset, ctrl, Nothing)
            End Sub

        End Class

#End Region

#Region "Drag and drop"

        ''' <summary>Starts an OLE drag: the source fills the data (OLEStart, then its OLEStartDrag event) and is told how it ended.</summary>
        Public Shared Sub StartOLEDragDrop(ByVal ctrl As Control, ByVal data As VB6DataObject)
            If data Is Nothing Then data = New VB6DataObject()
            Dim effects As Integer = 0
            Dim source As IVB6DragDropSource = TryCast(ctrl, IVB6DragDropSource)
            If source IsNot Nothing Then source.OLEStart(data, effects)
            Dim args As Object() = {data, effects}
            DispatchEvent(ctrl, "OLEStartDrag", args)
            effects = CInt(args(1))
            If effects = 0 OrElse data.NetDataObject.GetFormats().Length = 0 Then Return
            Dim result As DragDropEffects = ctrl.DoDragDrop(data.NetDataObject, CType(effects, DragDropEffects))
            Dim resultEffects As Integer = CInt(result)
            If source IsNot Nothing Then source.OLECompleteDrag(resultEffects)
            DispatchEvent(ctrl, "OLECompleteDrag", resultEffects)
        End Sub

        ''' <summary>OLEDragOver is handed the effects that the source allows; a classic drag raises DragOver and may drop.</summary>
        Public Shared Sub DispatchOLEDragOverEvent(ByVal ctrl As Control, ByVal e As DragEventArgs, ByVal state As VBRUN.DragOverConstants)
            Dim p As Drawing.Point = If(e.Data Is Nothing, Drawing.Point.Empty, ctrl.PointToClient(New Drawing.Point(e.X, e.Y)))
            Dim source As Control = DraggedControl(e.Data)
            If source IsNot Nothing Then
                DispatchEvent(ctrl, "DragOver", source, FromPixelX(ctrl, p.X, False), FromPixelY(ctrl, p.Y, False, False), CShort(state))
                e.Effect = e.AllowedEffect
                Return
            End If
            Dim args As Object() = {New VB6DataObject(e.Data), CInt(e.AllowedEffect), MouseButton(Control.MouseButtons), ShiftState(), FromPixelX(ctrl, p.X, False), FromPixelY(ctrl, p.Y, False, False), CShort(state)}
            DispatchEvent(ctrl, "OLEDragOver", args)
            e.Effect = CType(CInt(args(1)), DragDropEffects)
        End Sub

        Public Shared Sub DispatchOLEDragDropEvent(ByVal ctrl As Control, ByVal e As DragEventArgs)
            Dim p As Drawing.Point = ctrl.PointToClient(New Drawing.Point(e.X, e.Y))
            Dim source As Control = DraggedControl(e.Data)
            If source IsNot Nothing Then
                DispatchEvent(ctrl, "DragDrop", source, FromPixelX(ctrl, p.X, False), FromPixelY(ctrl, p.Y, False, False))
                Return
            End If
            Dim args As Object() = {New VB6DataObject(e.Data), CInt(e.Effect), MouseButton(Control.MouseButtons), ShiftState(), FromPixelX(ctrl, p.X, False), FromPixelY(ctrl, p.Y, False, False)}
            DispatchEvent(ctrl, "OLEDragDrop", args)
            e.Effect = CType(CInt(args(1)), DragDropEffects)
        End Sub

        ''' <summary>The control that a classic drag (StartDragDrop) carries, or Nothing for OLE data.</summary>
        Private Shared Function DraggedControl(ByVal data As IDataObject) As Control
            If data Is Nothing Then Return Nothing
            Return data.GetFormats().Select(Function(f) TryCast(data.GetData(f), Control)).FirstOrDefault(Function(c) c IsNot Nothing)
        End Function

        ''' <summary>With OLEDragMode automatic (1), dragging with the left button starts an OLE drag.</summary>
        Public Shared Sub CheckAutomaticOLEDrag(ByVal ctrl As Control, ByVal mode As VBRUN.OLEDragConstants, ByVal e As MouseEventArgs)
            If mode = VBRUN.OLEDragConstants.vbOLEDragAutomatic AndAlso e.Button = MouseButtons.Left Then StartOLEDragDrop(ctrl, Nothing)
        End Sub

        ''' <summary>DragMode automatic hooks the handler that starts a drag on MouseMove; manual unhooks it.</summary>
        Public Shared Sub SetDragMode(ByVal ctrl As Control, ByVal mode As VBRUN.DragModeConstants, ByRef field As VBRUN.DragModeConstants, ByVal handler As MouseEventHandler)
            If mode = field Then Return
            If mode = VBRUN.DragModeConstants.vbAutomatic Then
                AddHandler ctrl.MouseMove, handler
            Else
                RemoveHandler ctrl.MouseMove, handler
            End If
            field = mode
        End Sub

        Public Shared Sub StartDragDrop(ByVal ctrl As Control, ByVal action As VBRUN.DragConstants)
            If action = VBRUN.DragConstants.vbBeginDrag Then ctrl.DoDragDrop(ctrl, DragDropEffects.Move Or DragDropEffects.Copy)
        End Sub

        Public Shared Sub CheckAutomaticDrag(ByVal ctrl As Control, ByVal e As MouseEventArgs, ByVal dragIcon As Object)
            If e.Button = MouseButtons.Left Then StartDragDrop(ctrl, VBRUN.DragConstants.vbBeginDrag)
        End Sub

#End Region

    End Class

End Namespace
