' Finds the FendaVel install folder through the registry and loads FendaVel assemblies from it,
' both at once and on demand. InitializeFendaVelReference registers FindAssemblyHandler for
' AssemblyResolve, calls it directly to load the main assembly, then creates a gateway instance by
' type name. FindAssemblyHandler fills the shared _InstallDirFendaVel cache on first success and
' hands each name to LoadAssembly. mtdRegistryValueGetIntern reads the InstallDir value.
Imports System.Reflection
Imports System.Security
Imports System.Text.RegularExpressions
Imports Microsoft.Win32


Friend Module Support
	''' <summary>
	''' The string ends in a vertical tab and a form feed, so any comparison against it must include
	''' those characters.
	''' </summary>
	Public Const MissingValue6 As String = "(Missing Value)" & vbVerticalTab & vbFormFeed

	''' <summary>
	''' Set only after loading and instantiation finish, so an exception leaves it False and the
	''' next call repeats the whole sequence.
	''' </summary>
	Private _ReferenceInitialized As Boolean = False
	''' <summary>
	''' Once set, it always ends in "\" and names an existing folder. While it stays empty, every
	''' handler call searches the registry again.
	''' </summary>
	Private _InstallDirFendaVel As String = ""
	Public _AssemblyName As String = "FendaVel"

	Public Sub InitializeFendaVelReference()
		If Not _ReferenceInitialized Then
			Dim currentDomain As AppDomain = AppDomain.CurrentDomain
			' The handler is registered before the first load, so later requests for dependent
			' assemblies that fail normal probing are also served from the install folder. A call
			' repeated after a failure first removes the handler the failed call added.
			RemoveHandler currentDomain.AssemblyResolve, AddressOf FindAssemblyHandler
			AddHandler currentDomain.AssemblyResolve, AddressOf FindAssemblyHandler
			Dim resolveArgs As ResolveEventArgs = New ResolveEventArgs(_AssemblyName)
			' The return value is discarded; the call fills the folder cache and loads the main
			' assembly before the gateway type is created.
			FindAssemblyHandler(Nothing, resolveArgs)
			InstantiateGatewayType(currentDomain)
			_ReferenceInitialized = True
		End If
	End Sub

	Private Sub InstantiateGatewayType(domain As AppDomain)
		' The instance is created in the current domain and released at the end of the block, so
		' nothing keeps it.
		Using gatewayInstance As Object = domain.CreateInstanceAndUnwrap(_AssemblyName, "FendaVelGatewayInterface.clsGWayFendaVel")
		End Using
	End Sub

	Private Function LoadAssembly(parAssemblyName As String, installPath As String) As Assembly
		If IO.Directory.Exists(installPath) Then
			' The extension test uses the full requested name, the file name only its simple name.
			' Example: "fendavel" gives install folder + "fendavel.exe"; any other name gives
			' ".dll". The folder must end in "\".
			Dim assemblyPath As String = String.Format("{0}{1}{2}", installPath, New AssemblyName(parAssemblyName).Name, IIf(parAssemblyName.ToLower().Equals("fendavel"), ".exe", ".dll"))
			If IO.File.Exists(assemblyPath) Then
				Return Assembly.LoadFrom(assemblyPath)
			End If
			' A missing file or folder yields Nothing, so the runtime reports its normal load
			' failure.
			Return Nothing
		End If
		Return Nothing
	End Function

	Private Function FindAssemblyHandler(sender As Object, args As ResolveEventArgs) As Assembly
		If String.IsNullOrWhiteSpace(_InstallDirFendaVel) Then
			Dim highestVersion As Integer = 0
			Dim localMachine As RegistryKey = Registry.LocalMachine
			Dim fendaVelKey As RegistryKey = localMachine.OpenSubKey("SOFTWARE\FendaVel\")
			Try
				If fendaVelKey IsNot Nothing Then
					Dim versionPattern As Regex
					Dim subKeyNames As String() = fendaVelKey.GetSubKeyNames()
					' Only subkeys named "v" plus digits count as versions.
					versionPattern = New Regex("^(v\d+)$")
					For index As Integer = 0 To fendaVelKey.SubKeyCount - 1
						Dim previousVersion As Integer
						Dim versionKey As RegistryKey
						Dim installDir As String
						If versionPattern.IsMatch(subKeyNames(index)) Then
							previousVersion = highestVersion
							' Example: subkeys v3, v7, v5 open v3, then v7; v5 leaves the maximum
							' at 7, so nothing is opened. A higher version without a usable
							' InstallDir keeps the folder found earlier.
							highestVersion = Math.Max(highestVersion, Integer.Parse(subKeyNames(index).Substring(1)))
							If highestVersion <> previousVersion Then
								' The key is reopened by its parsed number, so "v007" becomes 7
								' and opens "v7", which may be absent; the default "" then
								' applies.
								versionKey = fendaVelKey.OpenSubKey(String.Format("v{0}", highestVersion))
								Try
									installDir = CStr(mtdRegistryValueGetIntern(versionKey, "InstallDir", ""))
									If Not String.IsNullOrWhiteSpace(installDir) Then
										If Not installDir.EndsWith("\") Then
											installDir &= "\"
										End If
										If IO.Directory.Exists(installDir) Then
											_InstallDirFendaVel = installDir
										End If
									End If
								Finally
									If versionKey IsNot Nothing Then
										versionKey.Close()
									End If
								End Try
							End If
						End If
					Next
				End If
			Finally
				If fendaVelKey IsNot Nothing Then
					fendaVelKey.Close()
				End If
			End Try
			If String.IsNullOrWhiteSpace(_InstallDirFendaVel) Then
				Return Nothing
			End If
		End If
		Return LoadAssembly(args.Name, _InstallDirFendaVel)
	End Function

	''' <summary>
	''' Returns the default for a null key, an absent value or an unhandled kind. For DWord values,
	''' the default's type selects the conversion; a Byte default converts with CByte, which throws
	''' on values above 255.
	''' </summary>
	Private Function mtdRegistryValueGetIntern(parSubKey As RegistryKey, parKey As String, parDefaultValue As Object) As Object
		If parSubKey IsNot Nothing Then
			Dim registryValue As Object = parSubKey.GetValue(parKey)
			If registryValue Is Nothing Then
				Return parDefaultValue
			End If
			Select Case parSubKey.GetValueKind(parKey)
				Case RegistryValueKind.Binary
					Return CType(registryValue, Byte())
				Case RegistryValueKind.DWord
					If TypeOf parDefaultValue Is Boolean Then
						Return CInt(registryValue)
					End If
					If TypeOf parDefaultValue Is Byte Then
						Return CByte(registryValue)
					End If
					If TypeOf parDefaultValue Is Short Then
						Return CShort(registryValue)
					End If
					Return CInt(registryValue)
				Case RegistryValueKind.String
					Return CStr(registryValue)
				Case Else
					Return parDefaultValue
			End Select
		End If
		Return parDefaultValue
	End Function
End Module
