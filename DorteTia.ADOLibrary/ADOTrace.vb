Imports VB6Lib = DorteTia.VB6Library
Imports System.Reflection

Imports DorteTia.VB6Library.VB6VariantMethods

''' <summary>
''' Tracing tool for debugging whether a custom code function is behaving
''' like the corresponding ADO function.
''' </summary>
Public Class ADOTrace

	''' <summary>Writes a trace message.</summary>
	Public Shared Sub TraceMessage(ByVal obj As Object, ByVal message As String, ByVal ParamArray args() As Object)
		If Not Enabled Then Exit Sub

		Dim text As String
		text = String.Format(message, args)
		EmitPendingNewline()
		EmitString(text)
	End Sub

	''' <summary>Writes the tracing information for the specified method.</summary>
	Public Shared Sub TraceMethod(ByVal obj As Object, ByVal ParamArray args() As Object)
		TraceCore(obj, Missing.Value, args)
	End Sub

	Public Shared Sub TraceReturn(ByVal obj As Object, ByVal returnValue As Object)
		Dim text As String
		text = String.Format("  ' => {0}", GetObjectName(returnValue))
		EmitString(text)
	End Sub

	''' <summary>Writes the tracing information for the specified method, including also the return value</summary>
	Public Shared Sub TraceMethodReturn(ByVal obj As Object, ByVal returnValue As Object, ByVal ParamArray args() As Object)
		TraceCore(obj, returnValue, args)
	End Sub

	' actually performs the output of some tracing information
	Private Shared Sub TraceCore(ByVal obj As Object, ByVal returnValue As Object, ByVal ParamArray args() As Object)
		If Not Enabled Then Exit Sub

		Dim buf As New System.Text.StringBuilder()
		Dim callingMethod As MethodBase, tracedMethod As MethodBase
		' Skipping this routine's own frame leaves frame 0 as the public Trace wrapper, frame
		' 1 as the traced member and frame 2 as the code that called that member.
		Dim stackTrace As New System.Diagnostics.StackTrace(1 + FrameOffset)
		Dim tracedFrame As System.Diagnostics.StackFrame = stackTrace.GetFrame(1)
		tracedMethod = tracedFrame.GetMethod()
		Dim callingFrame As System.Diagnostics.StackFrame = stackTrace.GetFrame(2)
		callingMethod = callingFrame.GetMethod()

		' A traced member called from inside this library is an inner call, so it is written
		' as a comment line or dropped altogether.
		If callingMethod.DeclaringType.FullName.Contains("ADOLibrary.") Then
			If Not IncludeInnerCalls Then Exit Sub
			buf.Insert(0, "  ' ")
		End If

		Dim objName As String, memberName As String, argValues As String
		Dim hasReturnValue As Boolean

		' Tracing is switched off while names and arguments are built, so any tracing they
		' trigger is ignored; it is switched back on before the line is written.
		Enabled = False

		' get the name of the object, the method name, and the arguments
		objName = GetObjectName(obj)
		memberName = tracedMethod.Name
		argValues = GetArgumentValues(memberName, args)

		hasReturnValue = False

		' emit the call
		If TypeOf tracedMethod Is ConstructorInfo Then
			' Constructors are written as a declaration, e.g. "Dim cn3 As New
			' ADOConnection()".
			buf.AppendFormat("Dim {0} As New {1}{2}", objName, obj.GetType.Name, argValues)
		ElseIf memberName.StartsWith("get_") Then
			' The getter line is left open, without a closing parenthesis or newline, so the
			' value can be added to it later.
			buf.AppendFormat("Debug.WriteLine({0}.{1}{2}", objName, memberName.Substring(4), argValues)
			hasReturnValue = True
		ElseIf memberName.StartsWith("set_") Then
			' The last argument of a setter is the assigned value; it is written after "="
			' rather than in the argument list.
			Dim newValue As Object = args(args.Length - 1)
			buf.AppendFormat("{0}.{1}{2} = {3}", objName, memberName.Substring(4), argValues, GetObjectName(newValue))
		Else
			buf.AppendFormat("{0}.{1}{2}", objName, memberName, argValues)
			' Methods leave the line open only when they return a value.
			hasReturnValue = (DirectCast(tracedMethod, MethodInfo).ReturnType.FullName <> "System.Void")
		End If

		' Missing.Value marks "no return value"; Nothing is a real value and is written as
		' "Nothing".
		If returnValue Is Nothing OrElse TypeOf returnValue IsNot System.Reflection.Missing Then
			buf.AppendFormat("  ' => {0}", GetObjectName(returnValue))
			hasReturnValue = False
		End If

		Enabled = True
		EmitPendingNewline()
		EmitString(buf.ToString, hasReturnValue)

		' The open call is remembered so the next traced call first ends its line.
		If hasReturnValue Then
			PendingObject = obj
			PendingMethod = tracedMethod
		Else
			PendingObject = Nothing
			PendingMethod = Nothing
		End If
	End Sub

	Private Shared Sub EmitString(ByVal text As String, Optional ByVal suppressNewLine As Boolean = False)
		If Not Enabled Then Exit Sub

		If Not suppressNewLine Then
			text &= vbCrLf
		End If
		Trace.Write(text)

	End Sub

	''' <summary>
	''' Ends a line left open by an earlier getter or function call.
	''' </summary>
	Private Shared Sub EmitPendingNewline()
		If PendingMethod IsNot Nothing Then
			EmitString("")
			PendingMethod = Nothing
			PendingObject = Nothing
		End If
	End Sub

	''' <summary>Returns a string with the VB "name" of the specified object.</summary>
	Private Shared Function GetObjectName(ByVal obj As Object) As String
		If obj Is Nothing Then Return "Nothing"

		Dim t As Type = obj.GetType()

		Dim name As String = t.Name
		Select Case name
			Case "ADOConnection"
				' Objects are named by prefix and ID, e.g. "cn3", "rs5".
				Return "cn" & GetObjectID(obj)
			Case "ADORecordset"
				Return "rs" & GetObjectID(obj)
			Case "ADOCommand"
				Return "cmd" & GetObjectID(obj)
			Case "ADOField"
				Dim field As ADOField = DirectCast(obj, ADOField)
				' The name is built from the owning recordset, e.g. rs5.Fields("Name").
				Return (String.Format("{0}.Fields(""{1}"")", GetObjectName(field.Recordset), field.Name))
			Case "ADOParameter"
				Dim param As ADOParameter = DirectCast(obj, ADOParameter)
				Return (String.Format("{0}.Parameters(""{1}"")", GetObjectName(param.Command), param.Name))
			Case "ADOProperty"
				Dim prop As ADOProperty = DirectCast(obj, ADOProperty)
				Return (String.Format("{0}.Properties(""{1}"")", GetObjectName(prop.Parent.Parent), prop.Name))
			Case "ADOFields"
				Dim fields As ADOFields = DirectCast(obj, ADOFields)
				Return GetObjectName(fields.Recordset) & ".Fields"
			Case "ADOParameters"
				Dim params As ADOParameters = DirectCast(obj, ADOParameters)
				Return GetObjectName(params.Command) & ".Parameters"
			Case "ADOProperties"
				Dim props As ADOProperties = DirectCast(obj, ADOProperties)
				Return GetObjectName(props.Parent) & ".Properties"
			Case "Int16", "Int32", "Single", "Double", "Decimal"
				Return obj.ToString()
			Case "String"
				' Embedded quotes are doubled, so He said "hi" becomes "He said ""hi""".
				Return String.Format("""{0}""", obj.ToString.Replace(Chr(34), Chr(34) & Chr(34)))
			Case "DateTime"
				Return String.Format("CDate(""{0}"")", FormatDateTime(CDate(obj), DateFormat.GeneralDate))
			Case "VB6Variant"
				Return GetObjectName(DirectCast(obj, VB6Lib.VB6Variant).Value)
			Case Else
				If t.IsEnum Then
					Return String.Format("{0}.{1}", t.Name, obj.ToString())
				End If
		End Select
		' Any other type, including Int64 and Boolean, gives an empty string.
		Return ""
	End Function

	' returns a string with the ID of the specified ADO object
	Private Shared Function GetObjectID(ByVal obj As Object) As String
		' The object must derive from ADOElementBase.
		Return DirectCast(obj, ADOElementBase).ID.ToString
	End Function

	' returns a string with the formatted arguments of a method/property call
	Private Shared Function GetArgumentValues(ByVal methodName As String, ByVal args() As Object) As String
		' Functions always get parentheses, even with no arguments; properties get them only
		' when they have index arguments.
		Dim isFunctionCall As Boolean = Not ADOHelpers.reGetSet.IsMatch(methodName)
		Dim argCount As Integer = args.Length
		If methodName.StartsWith("set_") Then
			argCount -= 1
		End If

		Dim buf As New System.Text.StringBuilder()

		If isFunctionCall Or argCount > 0 Then
			buf.Append("(")
		End If

		For i As Integer = 0 To argCount - 1
			If i > 0 Then
				buf.Append(", ")
			End If

			buf.Append(GetObjectName(args(i)))
		Next

		If isFunctionCall Or argCount > 0 Then
			buf.Append(")")
		End If

		Return buf.ToString()
	End Function

	' Frames between TraceCore's caller and the traced member, beyond the public Trace wrapper.
	Private Shared FrameOffset As Integer

	''' <summary>Traces for a member that calls through a helper of its own (one frame more).</summary>
	Friend Shared Sub TraceMember(ByVal obj As Object, ByVal returnValue As Object, ByVal args() As Object)
		FrameOffset = 1
		Try
			TraceCore(obj, returnValue, args)
		Finally
			FrameOffset = 0
		End Try
	End Sub

	'==== code for handling the delayed output of return values =================================

	' if initialized, this is the object being currently traced
	Private Shared PendingObject As Object
	' if initialized, this is the method/property being traced
	Private Shared PendingMethod As System.Reflection.MethodBase

	'=============================================================================================

	'****************************************************************************************************
	'****************************************************************************************************
	' PUBLIC FIELDS, CONFIGURATION
	'****************************************************************************************************
	'****************************************************************************************************
#Region "PUBLIC FIELDS, CONFIGURATION"

	' True to enable tracing
	Public Shared Enabled As Boolean = False

	' If True, also inner calls will be traced
	Public Shared IncludeInnerCalls As Boolean = True

#End Region

End Class
