' Forwards invoice calls by reflection to a gateway object created in the current AppDomain from
' _AssemblyName, after the shared constructor has run Support.InitializeFendaVelReference.
#Region "Option"
Option Explicit On
Option Strict On
#End Region

Imports System.Reflection

<Microsoft.VisualBasic.ComClass("1DC7F20F-D9EA-401E-96F0-A529FF1C0504", "7749D7E7-3799-4364-A766-085C61EF3DA9")>
Public Class clsGWayFacturen
	Public Function mtdGWayFactuurRead(ByVal parVanRelatieCode As Integer, ByVal parTotRelatieCode As Integer, ByVal parEindDatum As Date) As Boolean
		Try
			Return CBool(varClsGWayFacturenType.GetMethod("mtdGWayFactuurRead").Invoke(varClsGWayFacturen, New Object() {parVanRelatieCode, parTotRelatieCode, parEindDatum}))
		Catch ex As Exception
			' Reflection wraps the callee's exception in a TargetInvocationException, so the inner
			' one is rethrown to give callers the gateway's own error.
			Throw ex.InnerException
		End Try
	End Function

	Public Sub mtdGWayFactuurClear()
		Try
			varClsGWayFacturenType.GetMethod("mtdGWayFactuurClear").Invoke(varClsGWayFacturen, New Object() {})
		Catch ex As Exception
			Throw ex.InnerException
		End Try
	End Sub

#Region "Variables"
	Private varClsGWayFacturen As Object
	Private varClsGWayFacturenType As Type
#End Region
#Region "Constructor"
	Shared Sub New()
		Support.InitializeFendaVelReference()
	End Sub

	Public Sub New()
		Me.varClsGWayFacturen = AppDomain.CurrentDomain.CreateInstanceAndUnwrap(_AssemblyName, "FendaVelGatewayInterface.clsGWayFacturen")
		Me.varClsGWayFacturenType = Me.varClsGWayFacturen.GetType
	End Sub
#End Region


End Class
