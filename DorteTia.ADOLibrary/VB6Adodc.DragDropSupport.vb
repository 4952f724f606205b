' Gives the data control VB6-style OLE drag and drop. OLEDropMode turns the Windows Forms
' AllowDrop flag on for any mode other than vbOLEDropNone. Each overridden drag handler first lets
' the base class raise its own event. Enter, over and leave are then mapped to a VB6 drag-over
' state, and they go, like the drop, to VB6Utils dispatchers. OLEDrag starts a drag from this
' control through VB6Utils.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports DorteTia.VB6Library


Partial Public Class VB6Adodc

	''' <summary>
	''' None of these events is raised directly in this file.
	''' </summary>
	Public Event OLEStartDrag As DorteTia.VB6Library.Events.VB6OLEStartDragEventHandler
	Public Event OLECompleteDrag As DorteTia.VB6Library.Events.VB6OLECompleteDragEventHandler
	Public Event OLEDragOver As DorteTia.VB6Library.Events.VB6OLEDragOverEventHandler
	Public Event OLEGiveFeedback As DorteTia.VB6Library.Events.VB6OLEGiveFeedbackEventHandler
	Public Event OLEDragDrop As DorteTia.VB6Library.Events.VB6OLEDragDropEventHandler
	Public Event OLESetData As DorteTia.VB6Library.Events.VB6OLESetDataEventHandler

	'==========================================================================================='
	' From the VB6 documentation:
	'	The control must have a data source so as to allow automatic update when data is 
	'   dropped. In order to drop data, OLEDropMode must be set to Manual, and both DragDrop 
	'   and DragOver events must be handled.
	'==========================================================================================='

	'==========================================================================================='
	'									EXTENDER PROPERTIES AND METHODS
	'==========================================================================================='
	Public Sub OLEDrag()
		' Nothing is passed as the second argument, and the drag starts from this control.
		VB6Utils.StartOLEDragDrop(Me, Nothing)
	End Sub

	'==========================================================================================='
	'									PUBLIC PROPERTIES
	'==========================================================================================='

	Private m_OLEDropMode As VB6Library.VBRUN.OLEDropConstants = VBRUN.OLEDropConstants.vbOLEDropNone
	''' <summary>
	''' The designer treats "0" as the default, which matches the field's starting value of
	''' vbOLEDropNone, so only other modes are serialized.
	''' </summary>
	<DefaultValue(GetType(DorteTia.VB6Library.VBRUN.OLEDropConstants), "0"), Category("Behavior"), Localizable(True)> Public Property OLEDropMode() As DorteTia.VB6Library.VBRUN.OLEDropConstants
		Get
			Return m_OLEDropMode
		End Get
		Set(ByVal value As DorteTia.VB6Library.VBRUN.OLEDropConstants)
			m_OLEDropMode = value
			' When AllowDrop is off, Windows Forms raises none of the drag events overridden
			' below, so the VB6 drag events would never be dispatched.
			Me.AllowDrop = (value <> VBRUN.OLEDropConstants.vbOLEDropNone)
		End Set
	End Property

	'==========================================================================================='
	'									PROTECTED EVENT HANDLERS
	'==========================================================================================='
	Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
		' The base call comes first, so DragEnter handlers on this control run before the VB6
		' dispatch and see the same DragEventArgs object.
		MyBase.OnDragEnter(e)
		ProcessDragOver(e, VBRUN.DragOverConstants.vbEnter)
	End Sub

	Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
		MyBase.OnDragOver(e)
		ProcessDragOver(e, VBRUN.DragOverConstants.vbOver)
	End Sub

	Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)
		MyBase.OnDragLeave(e)
		' DragLeave carries no data or position. This placeholder has no data, zero key state,
		' zero coordinates and All for both effects, so the leave case can go through the same
		' dispatcher as enter and over.
		Dim e2 As DragEventArgs = New DragEventArgs(Nothing, 0, 0, 0, DragDropEffects.All, DragDropEffects.All)
		ProcessDragOver(e2, VBRUN.DragOverConstants.vbLeave)
	End Sub

	Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
		MyBase.OnDragDrop(e)
		ProcessDragDrop(e)
	End Sub

	'==========================================================================================='
	'								EVENT-PROCESSING PRIVATE PROCEDURES
	'==========================================================================================='
	Private Sub ProcessDragOver(ByVal e As DragEventArgs, ByVal state As VBRUN.DragOverConstants)

		' dispatch the event
		VB6Utils.DispatchOLEDragOverEvent(Me, e, state)
	End Sub

	''' <summary>
	''' The drop goes to its own dispatcher and takes no drag-over state, unlike the enter, over and
	''' leave cases.
	''' </summary>
	Private Sub ProcessDragDrop(ByVal e As DragEventArgs)

		' dispatch the event
		VB6Utils.DispatchOLEDragDropEvent(Me, e)
	End Sub

End Class
