' Links the data control to its bound controls and fixes the values of VB6 properties it doesn't
' support. Copies from the current record into a control go through UpdateBoundControl_Core, and
' writes from a control back to the record go through UpdateDataSource_Core. Both hand the work to
' VB6Utils along with the Recordset. They share the UpdatingBoundControls flag, so only one
' transfer can run at a time. The Recordset MoveComplete handler calls UpdateBoundControls to
' refresh every bound control after a move.
Imports System.ComponentModel
Imports MSAdodcLib
Imports DorteTia.VB6Library
Imports System.Collections.Generic


Partial Public Class VB6Adodc

	' the following flag is required to avoid a stack overflow in updating controls that were changed
	' while this operation was already running
	Dim UpdatingBoundControls As Boolean = False

	Private updatingRecordsetFields As Boolean

	Protected Overrides Sub UpdateBoundControl(ctrl As IVB6BoundControl)
		' Reading Recordset inside the core method builds one through CreateTheRecordset when none
		' exists, so refreshing a control can open the connection.
		UpdateBoundControl_Core(ctrl)
	End Sub

	Protected Overrides Sub UpdateDataSource(ctrl As IVB6BoundControl)
		UpdateDataSource_Core(ctrl, BoundControls)
	End Sub

	' begins of support for linked ActiveX controls

	Private Sub UpdateBoundControl_Core(ByVal ctrl As IVB6BoundControl)

		' prevent recursion problems
		If UpdatingBoundControls Then Exit Sub

		' The flag is set inside the Try so that Finally always clears it. If VB6Utils throws, the
		' exception still reaches the caller, but later updates are not locked out.
		Try

			UpdatingBoundControls = True
			VB6Utils.UpdateBoundControl(Recordset, ctrl)

		Finally
			UpdatingBoundControls = False
		End Try

	End Sub

	Private Sub UpdateDataSource_Core(ByVal ctrl As IVB6BoundControl, ByVal otherBoundControls As List(Of IVB6BoundControl))

		' prevent recursion problems
		If UpdatingBoundControls Then Exit Sub

		' This uses the same flag as UpdateBoundControl_Core, so a write-back that starts a
		' control refresh, or the reverse, returns at once instead of recursing.
		Try

			UpdatingBoundControls = True
			VB6Utils.UpdateDataSource(Recordset, ctrl, otherBoundControls)

		Finally
			UpdatingBoundControls = False
		End Try

	End Sub

	Private Sub UpdateBoundControls(ByRef adStatus As ADOEventStatusEnum, ByVal adReason As ADOEventReasonEnum)

		Dim ctrl As IVB6BoundControl
		For Each ctrl In BoundControls

			' A failing control sets adStatus to adStatusErrorsOccurred and the loop moves on, so
			' one bad control doesn't stop the rest from refreshing. Because adStatus is ByRef,
			' the caller sees the error status.
			Try
				UpdateBoundControl_Core(ctrl)
			Catch ex As Exception
				adStatus = ADOEventStatusEnum.adStatusErrorsOccurred
			End Try

		Next

	End Sub

	Private Sub UpdateRecordsetFields(ByRef adStatus As ADOEventStatusEnum, ByVal adReason As ADOEventReasonEnum)
		' this is a no-operation in ADODC
	End Sub


	'=========================================================================
	' Statements related to the Orientation property
	'=========================================================================

	<DefaultValue(0), Obsolete("The Orientation property isn't supported. This property always returns 0-Horizontal. Assigning a non-zero value throws an exception."), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), VB6Annotation(WarningID:=VB6WarningID.OrientationNotSupported)>
	Public Overloads Property Orientation() As Integer
		Get
			' Orientation always reads 0. Assigning 0 is accepted silently; any other value is
			' passed to VB6Errors.UnsupportedMember with the same text as the Obsolete message.
			Return 0
		End Get
		Set(value As Integer)
			If value <> 0 Then
				VB6Errors.UnsupportedMember(Me, "The Orientation property isn't supported. This property always returns 0-Horizontal. Assigning a non-zero value throws an exception.")
			End If
		End Set
	End Property

	<Obsolete("The Object property isn't supported. This replacement property returns a reference to the control itself."), VB6Annotation(WarningID:=VB6WarningID.ObjectPropertyNotSupported), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property [Object]() As Object
		Get
			' Returns the control itself, so code that reaches through .Object keeps working
			' against this instance.
			Return Me
		End Get
	End Property

	<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Obsolete("The Negotiate property isn't supported. This property always returns False. Assigning a True value throws an exception."), VB6Annotation(WarningID:=VB6WarningID.NegotiateNotSupported)>
	Public Overloads Property Negotiate() As Boolean
		Get
			Return False
		End Get
		Set(value As Boolean)
			' Only True is passed on to UnsupportedMember. Assigning False does nothing, because
			' the getter already reports False.
			If value Then
				VB6Errors.UnsupportedMember(Me, "The Negotiate property isn't supported. This property always returns False. Assigning a True value throws an exception.")
			End If
		End Set
	End Property


	'=========================================================================
	' The Appearance property isn't supported by this control, but the UserControl from
	' which it inherits assigns a non-default value. So we need to nail down the property.
	'=========================================================================

	<Browsable(False), VB6Annotation(WarningID:=VB6WarningID.AppearancePropertyNotSupported), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Obsolete("The Appearance property isn't supported. Assigning a zero value throws an exception.")>
	Public Shadows Property Appearance() As AppearanceEnum
		Get
			Return AppearanceEnum.ad3DBevel
		End Get
		Set(ByVal value As AppearanceEnum)
			' Assigning ad3DBevel does nothing, and any other value goes to UnsupportedMember.
			If value <> AppearanceEnum.ad3DBevel Then
				VB6Errors.UnsupportedMember(Me, "The Appearance property isn't supported. Assigning a zero value throws an exception.")
			End If
		End Set
	End Property

End Class
