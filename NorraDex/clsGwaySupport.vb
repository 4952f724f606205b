' Forwards country-lookup and error-message calls, exposed to COM, to a class of the same name in
' another assembly, using late binding through reflection. The shared constructor runs
' InitializeFendaVelReference once, before the first instance is built. Each instance then creates
' its own target object and caches that object's type. Every method finds its counterpart by name,
' passes its arguments in order and converts the result.
Imports NorraDex.Support


<Microsoft.VisualBasic.ComClass("0BB547A6-BEC4-4DCE-87B3-5E304CC69266", "F7A895EF-BA33-4C26-BFE7-A3F69D7D2CDD")> _
Public Class clsGwaySupport

	Private varClsGwaySupport As Object								'Declare varClsGwaySupport as Object
	Private varClsGwaySupportType As Type							'Declare varClsGwaySupportType as System.Type

	'Initialize the static reference to the Fendavel assembly
	Shared Sub New()
		InitializeFendaVelReference()
	End Sub

	Public Function mtdGWayFoutBoodschap(ByVal parMethodNaam As String) As String
		Try
			Dim LocMethodInfo As System.Reflection.MethodInfo
			' The method is found by name alone on each call, so the target should have only one
			' method with this name.
			LocMethodInfo = varClsGwaySupportType.GetMethod("mtdGWayFoutBoodschap")
			Dim LocParams(0) As Object
			LocParams(0) = parMethodNaam
			mtdGWayFoutBoodschap = CStr(LocMethodInfo.Invoke(varClsGwaySupport, LocParams))
		Catch ex As Exception
			' Invoke wraps any exception thrown inside the target in a TargetInvocationException,
			' so the inner one is rethrown to give callers the target's own error.
			Throw ex.InnerException
		End Try
	End Function

	Public Function mtdGWayLandIDRead(ByVal parLandCode As String, ByVal parLandnaam As String) As Integer
		Try
			Dim LocMethodInfo As System.Reflection.MethodInfo
			LocMethodInfo = varClsGwaySupportType.GetMethod("mtdGWayLandIDRead")
			Dim LocParams(1) As Object
			LocParams(0) = parLandCode
			' The array order must match the target's parameter order: code first, then name.
			LocParams(1) = parLandnaam
			' The boxed return value is converted with CInt.
			mtdGWayLandIDRead = CInt(LocMethodInfo.Invoke(varClsGwaySupport, LocParams))
		Catch ex As Exception
			Throw ex.InnerException
		End Try
	End Function

	Public Function mtdGWayLandNaamRead(ByVal parLandID As Integer) As String
		Try
			Dim LocMethodInfo As System.Reflection.MethodInfo
			LocMethodInfo = varClsGwaySupportType.GetMethod("mtdGWayLandNaamRead")
			Dim LocParams(0) As Object
			LocParams(0) = parLandID
			mtdGWayLandNaamRead = CStr(LocMethodInfo.Invoke(varClsGwaySupport, LocParams))
		Catch ex As Exception
			Throw ex.InnerException
		End Try
	End Function

	Public Function mtdGWayLandCodeISORead(ByVal parLandID As Integer) As String
		Try
			Dim LocMethodInfo As System.Reflection.MethodInfo
			LocMethodInfo = varClsGwaySupportType.GetMethod("mtdGWayLandCodeISORead")
			Dim LocParams(0) As Object
			LocParams(0) = parLandID
			mtdGWayLandCodeISORead = CStr(LocMethodInfo.Invoke(varClsGwaySupport, LocParams))
		Catch ex As Exception
			Throw ex.InnerException
		End Try
	End Function

	Public Function mtdGWayLandCodeRead(ByVal parLandID As Integer) As String
		Try
			Dim LocMethodInfo As System.Reflection.MethodInfo
			LocMethodInfo = varClsGwaySupportType.GetMethod("mtdGWayLandCodeRead")
			Dim LocParams(0) As Object
			LocParams(0) = parLandID
			mtdGWayLandCodeRead = CStr(LocMethodInfo.Invoke(varClsGwaySupport, LocParams))
		Catch ex As Exception
			Throw ex.InnerException
		End Try
	End Function

	Public Sub New()
		'Init variables
		varClsGwaySupport = AppDomain.CurrentDomain.CreateInstanceAndUnwrap(_AssemblyName, "FendaVelGatewayInterface.clsGwaySupport")
		' This cached type is what every method uses to find its counterpart.
		varClsGwaySupportType = varClsGwaySupport.GetType					'Declare type (new clsGwaySupport)
	End Sub
End Class
