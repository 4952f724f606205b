' Wraps a purchase order object from the gateway assembly and forwards each property and method,
' by name through reflection, to that inner object. The wrapper is either built around an existing
' inner object or creates a fresh one in the current AppDomain, after the shared constructor has
' run Support.InitializeFendaVelReference. Order lines cross the boundary as clsGWayOrderRegel
' wrappers, and their inner objects are handed back when a line is removed. Each Catch rethrows
' the InnerException so that callers see the gateway's exception rather than the reflection
' wrapper.
Option Explicit On
Option Strict On

Imports System.Reflection

''' <summary>
''' The first ComClass GUID is the class ID; changing it breaks clients registered against it.
''' </summary>
<Microsoft.VisualBasic.ComClass("8EF6379E-7973-4e90-A05F-0DEAF2CE1E35", "9E45C48D-3802-4152-A4EA-56BB104FED53")> _
Public Class clsGWayInkoopOrder

#Region "Variables"
	Private varClsGWayInkoopOrder As Object
	''' <summary>
	''' Cached Type used for every GetProperty and GetMethod lookup, so the name strings below must
	''' match the inner object's member names exactly.
	''' </summary>
	Private varClsGWayInkoopOrderType As Type
#End Region

#Region "Properties"

	Public ReadOnly Property prpMagGewijzigd() As Boolean
		Get
			Try
				Return CBool(varClsGWayInkoopOrderType.GetProperty("prpMagGewijzigd").GetValue(varClsGWayInkoopOrder, New Object() {}))
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Get
	End Property

	Public ReadOnly Property prpExtraDataCount() As Integer
		Get
			Try
				Return CInt(varClsGWayInkoopOrderType.GetProperty("prpExtraDataCount").GetValue(varClsGWayInkoopOrder, New Object() {}))
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Get
	End Property

	Public ReadOnly Property prpExtraDataGet(ByVal parIndex As Integer) As Object
		Get
			Try
				' parIndex goes in as the index argument of the inner indexed property, so its
				' valid range is whatever the inner object accepts.
				Return varClsGWayInkoopOrderType.GetProperty("prpExtraDataGet").GetValue(varClsGWayInkoopOrder, New Object() {parIndex})
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Get
	End Property

	''' <summary>
	''' Het versturen van extra data ingevuld mag alleen gedaan worden als de sjabloon actief is (ExtraDataActief = true)
	''' op basis van de sjabloon worden dan de indexen gevuld
	''' </summary>
	Public WriteOnly Property prpExtraDataSet(ByVal parIndex As Integer) As Object
		Set(ByVal parNewValue As Object)
			Try
				varClsGWayInkoopOrderType.GetProperty("prpExtraDataSet").SetValue(varClsGWayInkoopOrder, parNewValue, New Object() {parIndex})
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Set
	End Property

	''' <summary>
	''' Het versturen van extra data ingevuld mag alleen gedaan worden als de sjabloon actief is (ExtraDataActief = true)
	''' op basis van de sjabloon worden dan de indexen gevuld
	''' </summary>
	Public WriteOnly Property prpExtraDataSetVariantPtr(ByVal parIndex As Integer) As IntPtr
		Set(ByVal value As IntPtr)
			Try
				' A COM client can pass a VARIANT by pointer; Marshal.GetObjectForNativeVariant
				' turns it into a managed object, which then goes through the same inner
				' prpExtraDataSet as the Object overload.
				varClsGWayInkoopOrderType.GetProperty("prpExtraDataSet").SetValue(varClsGWayInkoopOrder, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(value), New Object() {parIndex})
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Set
	End Property

	Public ReadOnly Property prpSjabloonOmschrijvingGet() As String
		Get
			Try
				Return CStr(varClsGWayInkoopOrderType.GetProperty("prpSjabloonOmschrijvingGet").GetValue(varClsGWayInkoopOrder, New Object() {}))
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Get
	End Property

	Public ReadOnly Property prpSjabloonIdGet() As Integer
		Get
			Try
				Return CInt(varClsGWayInkoopOrderType.GetProperty("prpSjabloonIdGet").GetValue(varClsGWayInkoopOrder, New Object() {}))
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Get
	End Property

	Public ReadOnly Property prpOrderIDGet() As Integer
		Get
			Try
				Return CInt(varClsGWayInkoopOrderType.GetProperty("prpOrderIDGet").GetValue(varClsGWayInkoopOrder, New Object() {}))
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Get
	End Property

	Public ReadOnly Property prpMemoGet() As String
		Get
			Try
				Return CStr(varClsGWayInkoopOrderType.GetProperty("prpMemoGet").GetValue(varClsGWayInkoopOrder, New Object() {}))
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Get
	End Property

	Public WriteOnly Property prpMemoLet() As String
		Set(ByVal value As String)
			Try
				varClsGWayInkoopOrderType.GetProperty("prpMemoLet").SetValue(varClsGWayInkoopOrder, value, New Object() {})
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Set
	End Property

	Public ReadOnly Property prpOmschrijvingGet() As String
		Get
			Try
				Return CStr(varClsGWayInkoopOrderType.GetProperty("prpOmschrijvingGet").GetValue(varClsGWayInkoopOrder, New Object() {}))
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Get
	End Property

	Public WriteOnly Property prpOmschrijvingLet() As String
		Set(ByVal value As String)
			Try
				varClsGWayInkoopOrderType.GetProperty("prpOmschrijvingLet").SetValue(varClsGWayInkoopOrder, value, New Object() {})
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Set
	End Property

	Public ReadOnly Property prpDatumGet() As Date
		Get
			Try
				Return CDate(varClsGWayInkoopOrderType.GetProperty("prpDatumGet").GetValue(varClsGWayInkoopOrder, New Object() {}))
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Get
	End Property

	Public WriteOnly Property prpDatumLet() As Date
		Set(ByVal value As Date)
			Try
				varClsGWayInkoopOrderType.GetProperty("prpDatumLet").SetValue(varClsGWayInkoopOrder, value, New Object() {})
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Set
	End Property

	Public ReadOnly Property prpRelatieCodeGet() As Integer
		Get
			Try
				Return CInt(varClsGWayInkoopOrderType.GetProperty("prpRelatieCodeGet").GetValue(varClsGWayInkoopOrder, New Object() {}))
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Get
	End Property

	Public WriteOnly Property prpRelatieCodeLet() As Integer
		Set(ByVal value As Integer)
			Try
				varClsGWayInkoopOrderType.GetProperty("prpRelatieCodeLet").SetValue(varClsGWayInkoopOrder, value, New Object() {})
			Catch ex As Exception
				Throw ex.InnerException
			End Try
		End Set
	End Property

    Public ReadOnly Property prpOrderRegelCountGet() As Integer
        Get
            ' This getter has no Try block, so an exception from the inner getter reaches the
            ' caller still wrapped in a TargetInvocationException.
            Return CInt(varClsGWayInkoopOrderType.GetProperty("prpOrderRegelCountGet").GetValue(varClsGWayInkoopOrder, New Object() {}))
        End Get
    End Property

    Public ReadOnly Property prpOrderRegelGet(ByVal parIndex As Integer) As clsGWayOrderRegel
        Get
            Dim OrderRegel As Object
            Try
                ' OrderRegel is declared outside the Try so that it can be wrapped after the
                ' block; a failed call has already rethrown by then.
                OrderRegel = varClsGWayInkoopOrderType.GetProperty("prpOrderRegelGet").GetValue(varClsGWayInkoopOrder, New Object() {parIndex})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
            ' The inner line object is wrapped, so COM callers only ever receive the
            ' clsGWayOrderRegel type.
            Return New clsGWayOrderRegel(OrderRegel)
        End Get
    End Property

	Public Function mtdOrderRegelToevoegen() As clsGWayOrderRegel
		Dim OrderRegel As Object
		Try
			' The inner method creates the new line and returns it, and only the wrapper around it
			' is handed to the caller.
			OrderRegel = varClsGWayInkoopOrderType.GetMethod("mtdOrderRegelToevoegen").Invoke(varClsGWayInkoopOrder, New Object() {})
		Catch ex As Exception
			Throw ex.InnerException
		End Try
		Return New clsGWayOrderRegel(OrderRegel)
	End Function

    'deze waren privé van het object en konden alleen in prpOrderRegelGet worden aangemaakt
    'maak een nieuwe aan voor elk prpOrderRegelGet
    Public Sub mtdOrderRegelVerwijderen(ByVal parOrderRegel As clsGWayOrderRegel)
        Try
            ' The wrapper's OrderRegelInternal value is passed instead of the wrapper itself,
            ' because the inner object only knows its own line objects; a wrapper from any
            ' prpOrderRegelGet call for that line works.
            varClsGWayInkoopOrderType.GetMethod("mtdOrderRegelVerwijderen").Invoke(varClsGWayInkoopOrder, New Object() {parOrderRegel.OrderRegelInternal})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

	''' <summary>
	''' Lets other classes in this assembly pass the inner order object back into gateway calls that
	''' expect it.
	''' </summary>
	Friend ReadOnly Property InkoopOrderInternal() As Object
		Get
			Return varClsGWayInkoopOrder
		End Get
	End Property

#End Region

#Region "Constructors"

	Shared Sub New()
		Support.InitializeFendaVelReference()
	End Sub

	''' <summary>
	''' Wraps an inner order object that already exists; the Type is read from that object itself,
	''' so a Nothing argument fails here.
	''' </summary>
	Public Sub New(ByVal inkoopOrder As Object)
		Me.varClsGWayInkoopOrder = inkoopOrder
		Me.varClsGWayInkoopOrderType = inkoopOrder.GetType
	End Sub

	Public Sub New()
		' Creates a new inner order by its full type name in the current AppDomain;
		' CreateInstanceAndUnwrap returns the usable object or proxy.
		Me.varClsGWayInkoopOrder = AppDomain.CurrentDomain.CreateInstanceAndUnwrap(_AssemblyName, "FendaVelGatewayInterface.clsGWayInkoopOrder")
		Me.varClsGWayInkoopOrderType = Me.varClsGWayInkoopOrder.GetType
	End Sub

#End Region

End Class
