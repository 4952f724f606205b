Option Strict On
Option Explicit On
Option Compare Binary

Imports System.Data.Common

Imports Microsoft.VisualBasic.CompilerServices
Imports System.ComponentModel
Imports DorteTia.VB6Library
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' Contains the methods and properties for setting up a connection.
''' </summary>
''' <remarks>
''' In ADO we can use a Connection object to explicitly create a connection to a data source and then use 
''' it for one or more Recordsets and Commands. A persistent Connection to a data source provides the most 
''' effic. However, if an existing connection is used, a Recordset can be opened and have its Source 
''' property set more quickly without the overhead of opening a connection. When a Connection object is 
''' opened, ADO translates any connection string errors into text to facilitate debugging. These errors 
''' provide the descriptions of ADO errors not specific enough to indicate the source.
''' 
''' A Command or Recordset will generate a run-time error unless they uniquely specify another connection.
''' </remarks>
''' <include file="..\Include.xml" path="Documentation/ADOConnection"/>
<DefaultProperty("ConnectionString")>
<VB6ObjectAttribute("ADODB.Connection")>
<ProgId("ADOLibrary.Connection")>
Public Class ADOConnection
   Inherits ADOElementBase

   Public Shared Property DefaultVersion As String = "2.8"

   Public Property IgnoreDataSchema As Boolean = ADOConfig.IgnoreDataSchema

   Private m_Connection As DbConnection

   ''' <summary>
   ''' Represents the current connection object.
   ''' </summary>
   Public ReadOnly Property Connection As DbConnection
      Get
         Return m_Connection
      End Get
   End Property

   ''' <summary>
   ''' Represents the current connection object as OleDbConnection.
   ''' </summary>
   Public ReadOnly Property OleDbConnection As OleDb.OleDbConnection
      Get
         Return TryCast(Connection, OleDb.OleDbConnection)
      End Get
   End Property

   ''' <summary>
   ''' Represents the current connection object as SqlConnection.
   ''' </summary>
   Public ReadOnly Property SqlConnection As SqlClient.SqlConnection
      Get
         Return TryCast(Connection, SqlClient.SqlConnection)
      End Get
   End Property

   ''' <summary>
   ''' Represents the current connection object as OdbcConnection.
   ''' </summary>
   Public ReadOnly Property OdbcConnection As Odbc.OdbcConnection
      Get
         Return TryCast(Connection, Odbc.OdbcConnection)
      End Get
   End Property

   ''' <summary>
   ''' Represents the current connection object as OracleConnection.
   ''' </summary>
   Public ReadOnly Property OracleConnection As OracleClient.OracleConnection
      Get
         Return TryCast(Connection, OracleClient.OracleConnection)
      End Get
   End Property

   Private ServiceConnectionString As String
   Private DontUseServiceConnection As Boolean
   Private m_ServiceConnection As ADOConnection = Nothing

   ''' <summary>
   ''' Returns a service connection to the database currently open in this connection object.
   ''' </summary>
   ''' <remarks>We use this connection for recordsets looking to add or remove entries in the schema tables.</remarks>
   Friend ReadOnly Property ServiceConnection As ADOConnection
      Get
         ' When this flag is set, schema work runs on this connection itself. Otherwise a
         ' second connection is opened once, using ServiceConnectionString, and is kept until
         ' Close.
         If DontUseServiceConnection Then Return Me
         If m_ServiceConnection Is Nothing AndAlso Connection IsNot Nothing Then
            m_ServiceConnection = New ADOConnection(LibraryKind)
            m_ServiceConnection.ConnectionString = ServiceConnectionString
            m_ServiceConnection.Open()
         End If
         Dim dbName As String = Connection.Database
         ' The main connection may have switched databases through DefaultDatabase, so the
         ' service connection is moved to the same database before each use.
         If Not String.IsNullOrEmpty(dbName) AndAlso m_ServiceConnection.Connection.Database <> dbName Then
            m_ServiceConnection.Connection.ChangeDatabase(dbName)
         End If
         Return m_ServiceConnection
      End Get
   End Property

   ''' <summary>
   ''' Returns the currently active transaction on this connection.
   ''' </summary>
   ''' <returns></returns>
   Public ReadOnly Property CurrentTransaction As DbTransaction
      Get
         ' Transactions is a stack, so Peek returns the innermost transaction; with none open,
         ' the result is Nothing.
         If Transactions.Count > 0 Then Return Transactions.Peek
         Return Nothing
      End Get
   End Property


   ''' <summary>
   ''' Creates a Connection object.
   ''' </summary>
   Public Sub New()
      MyClass.New(ADOConfig.LibraryKind)
      ADOTrace.TraceMethod(Me)
   End Sub

   ''' <summary>
   ''' Creates a Connection object using the given connection string.
   ''' </summary>
   ''' <param name="connectionString">Specifies the connection.</param>
   Public Sub New(connectionString As String)
      MyClass.New(ADOConfig.LibraryKind, connectionString)
   End Sub

   ''' <summary>
   ''' Creates a Connection object using the given library kind and connection string.
   ''' </summary>
   ''' <param name="libraryKind">The requested library kind.</param>
   ''' <param name="connectionString">Optionally specifies the connection.</param>
   Public Sub New(libraryKind As ADOLibraryKind, Optional connectionString As String = Nothing)
      ' The library kind is set first, then CreateNetObject makes the provider object, and only
      ' then is ConnectionString assigned. The setter calls RaiseErrorIfOpen, which reads
      ' Connection.State, so it needs m_Connection to exist already.
      SetLibraryKind(libraryKind, connectionString)
      CreateNetObject(libraryKind)
      Me.ConnectionString = connectionString
   End Sub

   ''' <summary>
   ''' Creates a specific library connection element.
   ''' </summary>
   ''' <param name="libraryKind"></param>
   Protected Overrides Sub CreateNetObject(libraryKind As ADOLibraryKind)
      ' Any other library kind goes to UnsupportedLibraryKind.
      Select Case libraryKind
         Case ADOLibraryKind.OleDb
            m_Connection = New OleDb.OleDbConnection()
         Case ADOLibraryKind.SqlClient
            m_Connection = New SqlClient.SqlConnection()
         Case ADOLibraryKind.Odbc
            m_Connection = New Odbc.OdbcConnection()
         Case ADOLibraryKind.OracleClient
            m_Connection = New OracleClient.OracleConnection()
         Case Else
            ADOException.UnsupportedLibraryKind()
      End Select
      ' The base call runs after m_Connection is assigned, so anything it does with Connection
      ' sees the provider object.
      MyBase.CreateNetObject(libraryKind)
   End Sub

   ''' <summary>
   ''' Sets or removes all event handlers for this element's underlying object.
   ''' </summary>
   ''' <param name="register">If true, method registers the event handlers. If false, method unregisters the event handlers.</param>
   ''' <remarks>
   ''' The base class method is used to set or remove System events. The ADOError classes
   ''' are using Select-Case constructs to find out which event handlers to add to or remove 
   ''' from the specific underlying element object. Therefore, this method must be overwritten
   ''' in the derived classes. The name of the method must be SetEventHandlers.
   ''' </remarks>
   Protected Overrides Sub SetEventHandlers(register As Boolean)
      ' The connection has one concrete type, so at most one InfoMessage branch matches. The
      ' remove branch mirrors the add branch so that the same handler is detached.
      If register Then
         AddHandler Connection.StateChange, AddressOf Connection_StateChange
         If OleDbConnection IsNot Nothing Then
            AddHandler OleDbConnection.InfoMessage, AddressOf OLEDBConnection_InfoMessage
         ElseIf SqlConnection IsNot Nothing Then
            AddHandler SqlConnection.InfoMessage, AddressOf SQLConnection_InfoMessage
         ElseIf OdbcConnection IsNot Nothing Then
            AddHandler OdbcConnection.InfoMessage, AddressOf ODBCConnection_InfoMessage
         ElseIf OracleConnection IsNot Nothing Then
            AddHandler OracleConnection.InfoMessage, AddressOf OracleConnection_InfoMessage
         End If
      Else
         RemoveHandler Connection.StateChange, AddressOf Connection_StateChange
         If OleDbConnection IsNot Nothing Then
            RemoveHandler OleDbConnection.InfoMessage, AddressOf OLEDBConnection_InfoMessage
         ElseIf SqlConnection IsNot Nothing Then
            RemoveHandler SqlConnection.InfoMessage, AddressOf SQLConnection_InfoMessage
         ElseIf OdbcConnection IsNot Nothing Then
            RemoveHandler OdbcConnection.InfoMessage, AddressOf ODBCConnection_InfoMessage
         ElseIf OracleConnection IsNot Nothing Then
            RemoveHandler OracleConnection.InfoMessage, AddressOf OracleConnection_InfoMessage
         End If
      End If
   End Sub


#Region "Shared Helper Methods"

   ''' <summary>
   ''' Returns whether the connection is open or closed.
   ''' </summary>
   ''' <returns></returns>
   Friend Function IsOpen() As Boolean
      ' ConnectionState is a flag set, so Open combined with Executing or Fetching still counts
      ' as open.
      Return (Connection.State And ConnectionState.Open) <> 0
   End Function

   ''' <summary>
   ''' Corresponds to an assertion that the connection is closed; it raises an error if the connection is open.
   ''' </summary>
   Friend Sub RaiseErrorIfOpen()
      ' An asynchronous open still in progress is reported before the state is checked, because
      ' the state is not final yet.
      If OpenThread IsNot Nothing Then ADOException.ConnectingAsynchronously() Else If IsOpen() Then ADOException.ObjectIsOpen()
   End Sub

   ''' <summary>
   ''' Corresponds to an assertion that the connection is open; it raises an error if the connection is closed.
   ''' </summary>
   Friend Sub RaiseErrorIfClosed()
      If OpenThread IsNot Nothing Then ADOException.ConnectingAsynchronously() Else If Not IsOpen() Then ADOException.ObjectIsClosed()
   End Sub

   ''' <summary>
   ''' Returns the specified attribute from the connection string or the default value.
   ''' </summary>
   ''' <param name="name">The name of the attribute to be retrieved.</param>
   ''' <param name="alternateName">An optional alternate name for the attribute to be retrieved.</param>
   ''' <returns></returns>
   Friend Function GetConnectionAttribute(name As String, Optional alternateName As String = Nothing, Optional defaultValue As String = "", Optional connString As String = Nothing) As String
      ' An empty or missing connString falls back to ConnectionString. A missing attribute
      ' yields defaultValue, which is "" unless the caller passes another value.
      If String.IsNullOrEmpty(connString) Then connString = ConnectionString
      Dim attValue As String = ADOHelpers.GetAttribute(connString, name, alternateName)
      If attValue Is Nothing Then attValue = defaultValue
      Return attValue
   End Function

   ''' <summary>
   ''' Whether the connection is a connection to a SQL Server.
   ''' </summary>
   ''' <returns></returns>
   Private m_IsSqlServerConnection As Object
   ''' <summary>
   ''' The value is cached as Object, so Nothing means not yet computed; the caches are reset on
   ''' Open, on Close and when ConnectionString is set. The pattern accepts "SQLOLEDB" and
   ''' "SQLOLEDB.1" in any case, but not other SQL Server provider names.
   ''' </summary>
   Friend Function IsSqlServerConnection() As Boolean
      If m_IsSqlServerConnection Is Nothing Then
         m_IsSqlServerConnection = (LibraryKind = ADOLibraryKind.SqlClient OrElse Regex.IsMatch(GetConnectionAttribute("Provider"), "^sqloledb(\..+)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline))
      End If
      Return CBool(m_IsSqlServerConnection)
   End Function

   ''' <summary>
   ''' Whether the connection is an OleDbConnection to an ODBC Provider and not a true ODBCConnection.
   ''' </summary>
   ''' <returns></returns>
   Private m_IsOdbcConnection As Object
   Friend Function IsOdbcConnection() As Boolean
      If m_IsOdbcConnection Is Nothing Then
         Dim provider As String = GetConnectionAttribute("Provider")
         m_IsOdbcConnection = provider Is Nothing OrElse ADOHelpers.IsAnyOf(provider, "msdasql")
      End If
      Return CBool(m_IsOdbcConnection)
   End Function

   ''' <summary>
   ''' Whether the connection is a connection to a Microsoft JET or ACE Access database.
   ''' </summary>
   ''' <param name="connString">An optional connection string.</param>
   ''' <returns></returns>
   Private m_IsAccessConnection As Object
   ''' <summary>
   ''' The first call decides the cached result, and later calls ignore connString until the
   ''' caches are reset. In Open, the check made on the event-adjusted string is the one that
   ''' counts for the service connection as well.
   ''' </summary>
   Friend Function IsAccessConnection(Optional connString As String = Nothing) As Boolean
      If m_IsAccessConnection Is Nothing Then
         Dim provider = GetConnectionAttribute("Provider", connString:=connString)
         ' Matches names such as "Microsoft.Jet.OLEDB.4.0" and "Microsoft.ACE.OLEDB.12.0" in
         ' any case. The \b requires a word break right after OLEDB.
         m_IsAccessConnection = provider IsNot Nothing AndAlso Regex.IsMatch(provider, "^Microsoft\.(Jet|ACE)\.OLEDB\b", RegexOptions.IgnoreCase)
      End If
      Return CBool(m_IsAccessConnection)
   End Function

   ''' <summary>
   ''' Whether a connection to an Oracle server.
   ''' </summary>
   Private m_IsOracleConnection As Object
   Friend Function IsOracleConnection() As Boolean
      If m_IsOracleConnection Is Nothing Then
         ' The pattern accepts "OraOLEDB" and "OraOLEDB.Oracle" in any case, and so does the
         ' OracleClient library kind.
         m_IsOracleConnection = (LibraryKind = ADOLibraryKind.OracleClient OrElse Regex.IsMatch(GetConnectionAttribute("Provider"), "^oraoledb(\..+)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline))
      End If
      Return CBool(m_IsOracleConnection)
   End Function


   ''' <summary>
   ''' Creates the correct command object and prepopulates it with the required settings to enroll the new recordset.
   ''' </summary>
   ''' <param name="cmdText">The sql statement or the procedure name to be enrolled through this instance.</param>
   ''' <param name="cmdType">The type of command object.</param>
   ''' <returns></returns>
   Friend Function CreateEnrollCommand(cmdText As String, Optional cmdType As CommandType = CommandType.Text) As DbCommand
      ' The command joins the innermost open transaction. SqlClient refuses to run a command on
      ' a connection with a pending local transaction unless the command carries that
      ' transaction.
      Dim cmd As DbCommand = Connection.CreateCommand()
      If Transactions.Count > 0 Then cmd.Transaction = Transactions.Peek()
      cmd.CommandText = cmdText
      cmd.CommandType = cmdType
      Return cmd
   End Function


   ''' <summary>
   ''' Used internally to support shutting down child recordsets when the connection closes.
   ''' </summary>
   ''' <param name="rs"></param>
   Friend Sub AddChildRecordset(rs As ADORecordset)
      ' Only recordsets whose cursor location is not adUseClient are tracked, so Close shuts
      ' only those, and a recordset already tracked is not added twice. Weak references keep
      ' the list from holding recordsets alive.
      If rs.CursorLocation <> ADOCursorLocationEnum.adUseClient Then
         Dim ix As Integer = FindChildRecordset(rs)
         If ix < 0 Then
            ' Remember the recordset in questions.
            ChildRecordsetsWR.Add(New WeakReference(rs))
         End If
      End If
   End Sub

   ''' <summary>
   ''' Used internally to support shutting down child recordsets when the connection closes.
   ''' </summary>
   ''' <param name="rs"></param>
   Friend Sub RemoveChildRecordset(rs As ADORecordset)
      Dim ix As Integer = FindChildRecordset(rs)
      If ix >= 0 Then
         ' Remove weakreference from list.
         ChildRecordsetsWR.RemoveAt(ix)
      End If
   End Sub

   Friend Function FindChildRecordset(rs As ADORecordset) As Integer
      For ix As Integer = 0 To ChildRecordsetsWR.Count - 1
         ' A collected recordset yields Nothing, so its entry never matches. Such entries stay
         ' in the list until Close clears it.
         Dim child As ADORecordset = TryCast(ChildRecordsetsWR(ix).Target, ADORecordset)
         If child Is rs Then Return ix
      Next
      Return -1
   End Function


#End Region

#Region "Shared Variables"

   Private ChildRecordsetsWR As New List(Of WeakReference)

   ''' <summary>
   ''' A collection of ADOError objects that represent the connection's run-time errors.
   ''' </summary>
   Private m_Errors As ADOErrors
   Private CONNECTIONTIMEOUT_DEFAULT As Integer = 15

   Public ReadOnly Property Errors As ADOErrors
      Get
         If m_Errors Is Nothing Then m_Errors = New ADOErrors(Me)
         Return m_Errors
      End Get
   End Property

#End Region

#Region "Properties"

   ''' <summary>
   ''' Indicates how long, in seconds, to wait while establishing a connection before terminating the attempt and generating an error.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks>Default value is 15 seconds.</remarks>
   Public Property ConnectionTimeout As Integer
      Get
         ADOTrace.TraceMethod(Me)
         If IsOpen() Then Return Connection.ConnectionTimeout
         Return m_ConnectionTimeout
      End Get
      Set(value As Integer)
         ADOTrace.TraceMethod(Me, value)
         ' Only ODBC accepts a new timeout while open; other libraries raise when open.
         ' Negative values are rejected on every path.
         If IsOpen() AndAlso OdbcConnection IsNot Nothing Then
            ADOHelpers.CheckNonNegative(value)
            OdbcConnection.ConnectionTimeout = value
         Else
            RaiseErrorIfOpen()
            ADOHelpers.CheckNonNegative(value)
         End If
         m_ConnectionTimeout = value
      End Set
   End Property
   ''' <summary>
   ''' Instance field initializers run in declaration order. CONNECTIONTIMEOUT_DEFAULT is
   ''' declared further up, so it already holds 15 here; if it were declared below this line, the
   ''' timeout would start at 0.
   ''' </summary>
   Private m_ConnectionTimeout As Integer = CONNECTIONTIMEOUT_DEFAULT

   ''' <summary>
   ''' Indicates how long, in seconds, to wait before terminating a command and generating an error.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks>Default value is 30 seconds.</remarks>
   ''' <remarks>This property is ignored for OLE DB Connections.</remarks>
   Public Property CommandTimeout As Integer
      Get
         ADOTrace.TraceMethodReturn(Me, m_CommandTimeout)
         Return m_CommandTimeout
      End Get
      Set(value As Integer)
         ADOTrace.TraceMethod(Me, value)
         ADOHelpers.CheckNonNegative(value)
         m_CommandTimeout = value
      End Set
   End Property
   Private m_CommandTimeout As Integer = 30

   ''' <summary>
   ''' Indicates the location of the cursor service.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks>Default value is adUseServer.</remarks>
   Public Property CursorLocation As ADOCursorLocationEnum
      Get
         ADOTrace.TraceMethodReturn(Me, m_CursorLocation)
         Return m_CursorLocation
      End Get
      Set(value As ADOCursorLocationEnum)
         ADOTrace.TraceMethod(Me, value)
         ADOHelpers.CheckEnumValue(value)
         m_CursorLocation = value
      End Set
   End Property
   Private m_CursorLocation As ADOCursorLocationEnum = ADOCursorLocationEnum.adUseServer

   ''' <summary>
   ''' Indicates how transactions the connection are isolated from other concurrent transactions on both the server and client.
   ''' </summary>
   Public Property IsolationLevel As ADOIsolationLevelEnum
      Get
         ADOTrace.TraceMethodReturn(Me, m_IsolationLevel)
         Return m_IsolationLevel
      End Get
      Set(value As ADOIsolationLevelEnum)
         ADOTrace.TraceMethod(Me, value)
         ADOHelpers.CheckEnumValue(value)
         m_IsolationLevel = value
      End Set
   End Property
   Private m_IsolationLevel As ADOIsolationLevelEnum = ADOIsolationLevelEnum.adXactCursorStability

   ''' <summary>
   ''' Indicates the details necessary to establish a connection to a data source.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks>
   ''' ADO uses the ConnectionString foremost to connect to a provider. We can use this 
   ''' String to pass additional information, along with the Provider and any other settings 
   ''' we make with ODBC connections, about the connection to this provider.
   ''' 
   ''' Setting the ConnectionString property will generate three "information" events: 
   ''' WillConnect, InfoMessage, and ConnectComplete, each with the adStatus parameter 
   ''' set to adStatusCantDeny.
   ''' </remarks>
   <DispId(0)>
   Public Property ConnectionString As String
      Get
         ADOTrace.TraceMethod(Me)
         ' While open, this returns the provider's own string, which can differ from the stored
         ' one.
         If IsOpen() Then Return Connection.ConnectionString
         Return m_ConnectionString
      End Get
      Set(value As String)
         ADOTrace.TraceMethod(Me, value)
         RaiseErrorIfOpen()
         m_ConnectionString = ADOHelpers.FixNullString(value)
         SaveConnectionString = m_ConnectionString

         ' When we get the connectionstring, we'll have to determine all values for the kind of connection
         ' that we're dealing with.
         m_IsSqlServerConnection = Nothing
         m_IsOdbcConnection = Nothing
         m_IsAccessConnection = Nothing
         m_IsOracleConnection = Nothing
         ExtractConnectionStringAttributes(value)
         ' Mode goes back to unknown, so the next Open of an Access connection takes the mode
         ' from the connection string again.
         m_Mode = ADOConnectModeEnum.adModeUnknown
      End Set
   End Property
   Private m_ConnectionString As String = ""
   Private SaveConnectionString As String = ""


   Private Sub ExtractConnectionStringAttributes(connectionString As String)
      ' For SqlClient, Odbc and OracleClient, Provider is set to a fixed OLE DB-style name,
      ' whatever the string says.
      If LibraryKind = ADOLibraryKind.SqlClient Then
         m_Provider = "SQLOLEDB"
      ElseIf LibraryKind = ADOLibraryKind.Odbc Then
         m_Provider = "MSDASQL"
      ElseIf LibraryKind = ADOLibraryKind.OracleClient Then
         m_Provider = "ORAOLEDB"
      Else
         ADOHelpers.TryGetAttribute(m_Provider, connectionString, "Provider", Nothing)
      End If
      If IsSqlServerConnection() Then
         ' master is the fallback when the string has neither Database nor Initial Catalog.
         m_DefaultDatabase = "master"
         ADOHelpers.TryGetAttribute(m_DefaultDatabase, connectionString, "Database", "Initial Catalog")
      ElseIf IsOracleConnection() Then
      End If
   End Sub

   ''' <summary>
   ''' Indicates the name of the default database for a connection.
   ''' </summary>
   Public Property DefaultDatabase As String
      Get
         ADOTrace.TraceMethod(Me)
         RaiseErrorIfClosed()
         If IsOpen() Then Return Connection.Database
         Return m_DefaultDatabase
      End Get
      Set(value As String)
         ADOTrace.TraceMethod(Me, value)
         RaiseErrorIfClosed()
         value = ADOHelpers.FixNullString(value)
         If IsSqlServerConnection() Then
            Try
               ' ChangeDatabase runs first, so m_DefaultDatabase changes only when the switch
               ' succeeds. A failure surfaces as InvalidValue with the provider exception
               ' attached.
               Connection.ChangeDatabase(value)
               m_DefaultDatabase = value
            Catch ex As Exception
               ADOException.InvalidValue(ex)
            End Try
         Else
            ADOException.ReadOnlyValueNotSet()
         End If
      End Set
   End Property
   Private m_DefaultDatabase As String

   ''' <summary>
   ''' Integer value, indicating the state of the current connection.
   ''' </summary>
   Public ReadOnly Property State As Integer
      Get
         ADOTrace.TraceMethodReturn(Me, Connection.State)
         Return Connection.State
      End Get
   End Property


   ''' <summary>
   ''' Indicates the name of the provider, in a String format, for the connection.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Property Provider As String
      Get
         ADOTrace.TraceMethodReturn(Me, m_Provider)
         Return m_Provider
      End Get
      Set(value As String)
         ADOTrace.TraceMethod(Me, value)
         RaiseErrorIfOpen()
         ' A null or empty provider name is rejected.
         If String.IsNullOrEmpty(value) Then ADOException.WrongArgument()
         m_Provider = value
      End Set
   End Property
   ''' <summary>
   ''' This default is added to the string in Open when it has no Provider and the library kind
   ''' allows one.
   ''' </summary>
   Private m_Provider As String = "MSDASQL"


   ''' <summary>
   ''' Indicates the permissions for modifying data in a Connection.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks>
   ''' To set the Mode property, the connection must be closed. The Mode property, initialized from information stored in the source of the data, is usually preferable to direct assignment. Setting the Mode property may not be reflected in the current mode setting for the Record. To be sure of the current setting, use the Mode property of the Record.
   '''
   ''' An error will occur if you try to set this property when the connection is open.
   ''' </remarks>
   Public Property Mode As ADOConnectModeEnum
      Get
         ADOTrace.TraceMethodReturn(Me, m_Mode)
         Return m_Mode
      End Get
      Set(value As ADOConnectModeEnum)
         ADOTrace.TraceMethod(Me, value)
         RaiseErrorIfOpen()
         ADOHelpers.CheckEnumValue(value)
         m_Mode = value
      End Set
   End Property
   Private m_Mode As ADOConnectModeEnum = ADOConnectModeEnum.adModeUnknown

   ''' <summary>
   ''' Returns the ADO version number.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public ReadOnly Property Version As String
      Get
         ADOTrace.TraceMethodReturn(Me, DefaultVersion)
         Return DefaultVersion
      End Get
   End Property

   ''' <summary>
   ''' Used to set a bitmask value indicating special attributes of the connection binding.
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Property Attributes As Integer
      Get
         ADOTrace.TraceMethodReturn(Me, m_Attributes)
         Return m_Attributes
      End Get
      Set(value As Integer)
         ADOTrace.TraceMethod(Me, value)
         m_Attributes = value
      End Set
   End Property
   Private m_Attributes As Integer = 0

   Private OpenThread As Threading.Thread

   Protected Friend Transactions As New Stack(Of DbTransaction)

   ''' <summary>
   ''' Returns the executing command.
   ''' </summary>
   Private ExecutingCommand As ADOCommand
   Friend ExecuteThread As Threading.Thread

#End Region

   Protected Friend Overrides Sub RefreshProperties(properties As ADOProperties)
      properties.Add("User ID", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("User ID"))
      properties.Add("Password", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Password"))
      properties.Add("Data Source", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Data Source"))
      properties.Add("Extended Properties", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Extended Properties"))
      properties.Add("Window Handle", ADODataTypeEnum.adInteger, 1537, 0)
      properties.Add("Prompt", ADODataTypeEnum.adSmallInt, 1537, 4)
      properties.Add("Persist Security Info", ADODataTypeEnum.adBoolean, 1537, GetConnectionAttribute("Persist Security Info"))
      ' The locale is a fixed value, read neither from the connection string nor from the
      ' thread culture.
      Dim localeID As Integer = 1033
      properties.Add("Locale Identifier", ADODataTypeEnum.adInteger, 1537, localeID)

      If IsAccessConnection(Nothing) Then
         properties.Add("Cache Authentication", ADODataTypeEnum.adBoolean, 513, True)
         properties.Add("Encrypt Password", ADODataTypeEnum.adBoolean, 513, False)
         properties.Add("Mask Password", ADODataTypeEnum.adBoolean, 513, False)
         properties.Add("Mode", ADODataTypeEnum.adInteger, 1537, CInt(Mode))
         properties.Add("OLE DB Services", ADODataTypeEnum.adInteger, 1537, -6)
         properties.Add("Jet OLEDB:System database", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Jet OLEDB:System database"))
         properties.Add("Jet OLEDB:Registry Path", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Jet OLEDB:Registry Path"))
         properties.Add("Jet OLEDB:Database Password", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Jet OLEDB:Database Password"))
         properties.Add("Jet OLEDB:Engine Type", ADODataTypeEnum.adInteger, 1537, 0)
         properties.Add("Jet OLEDB:Database Locking Mode", ADODataTypeEnum.adInteger, 1537, 1)
         properties.Add("Jet OLEDB:Global Partial Bulk Ops", ADODataTypeEnum.adInteger, 1537, 2)
         properties.Add("Jet OLEDB:Global Bulk Transactions", ADODataTypeEnum.adBSTR, 1537, 1)
         properties.Add("Jet OLEDB:New Database Password", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Jet OLEDB:New Database Password"))
         properties.Add("Jet OLEDB:Create System Database", ADODataTypeEnum.adBoolean, 1537, False)
         properties.Add("Jet OLEDB:Encrypt Database", ADODataTypeEnum.adBoolean, 1537, False)
         properties.Add("Jet OLEDB:Don't Copy Locale on Compact", ADODataTypeEnum.adBoolean, 1537, False)
         properties.Add("Jet OLEDB:SFP", ADODataTypeEnum.adBoolean, 1537, False)
         properties.Add("Jet OLEDB:Compact Reclaimed Space Amount", ADODataTypeEnum.adInteger, 1537, 0)

      ElseIf IsSqlServerConnection() Then
         properties.Add("Integrated Security", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Integrated Security"))
         properties.Add("Initial Catalog", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Initial Catalog", "Database"))
         properties.Add("Connect Timeout", ADODataTypeEnum.adInteger, 1537, ConnectionTimeout)
         properties.Add("General Timeout", ADODataTypeEnum.adInteger, 1537, 0)
         properties.Add("OLE DB Services", ADODataTypeEnum.adInteger, 1537, -5)
         properties.Add("Current Language", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Current Language"))
         properties.Add("Network Address", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Network Address"))
         properties.Add("Network Library", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Network Library"))
         properties.Add("Use Procedure for Prepare", ADODataTypeEnum.adInteger, 1537, GetConnectionAttribute("Use Procedure for Prepare", defaultValue:="1"))
         properties.Add("Auto Translate", ADODataTypeEnum.adBoolean, 1537, True)
         properties.Add("Packet Size", ADODataTypeEnum.adInteger, 1537, GetConnectionAttribute("Packet Size", defaultValue:="4096"))
         properties.Add("Workstation ID", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Workstation ID", defaultValue:=Environment.MachineName))
         properties.Add("Initial File Name", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Initial File Name"))
         properties.Add("Use Encryption for Data", ADODataTypeEnum.adBoolean, 1537, False)
         properties.Add("Replication server name connect option", ADODataTypeEnum.adBSTR, 1537, GetConnectionAttribute("Replication server name connect option"))
         properties.Add("Tag with column collation when possible", ADODataTypeEnum.adBoolean, 1537, False)

      ElseIf IsOracleConnection() Then

      End If
   End Sub


#Region "Methods"

   ''' <summary>
   ''' States what driver and provider to use for the connection.
   ''' </summary>
   ''' <param name="connectionString"></param>
   ''' <param name="userID"></param>
   ''' <param name="password"></param>
   ''' <param name="options"></param>
   Public Sub Open(Optional connectionString As String = Nothing, Optional userID As String = Nothing, Optional password As String = Nothing, Optional options As Integer = -1)
      ' A missing or empty password is traced as it is; any other password appears as "****".
      ADOTrace.TraceMethod(Me, connectionString, userID, If(password = Nothing, password, "****"), options)
      RaiseErrorIfOpen()

      ' The caches are cleared because the string passed to Open can differ from the
      ' ConnectionString property.
      m_IsSqlServerConnection = Nothing
      m_IsOdbcConnection = Nothing
      m_IsAccessConnection = Nothing
      m_IsOracleConnection = Nothing

      If connectionString Is Nothing Then connectionString = Me.ConnectionString
      ' A string that reEqualOrSemicolon does not match is taken as a bare name. For ODBC it
      ' becomes a DSN, and for OLE DB a data source. Other library kinds pass it on unchanged.
      If Not String.IsNullOrEmpty(connectionString) AndAlso Not ADOHelpers.reEqualOrSemicolon.IsMatch(connectionString) Then
         If LibraryKind = ADOLibraryKind.Odbc Then
            connectionString = "DSN=" & connectionString
         ElseIf LibraryKind = ADOLibraryKind.OleDb Then
            connectionString = "Data Source=" & connectionString
         End If
      End If

      ' The Mode attribute is read before WillConnect runs. Comparing it with the value read
      ' afterwards shows whether a handler changed the mode in the string.
      Dim oldMode As String = ADOHelpers.FixNullString(ADOHelpers.GetAttribute(connectionString, "Mode", Nothing))

      Dim adStatus As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK
      OnWillConnect(connectionString, userID, password, options, adStatus, Me)

      Dim newMode As String = ADOHelpers.FixNullString(ADOHelpers.GetAttribute(connectionString, "Mode", Nothing))
      If Not IsAccessConnection(connectionString) Then
         ' that's fine.
      Else
         ' The string wins when the Mode property was never set or a WillConnect handler
         ' changed the string's Mode; in that case m_Mode is derived from it. Otherwise the
         ' Mode property is written into the string. Values are compared in lower case, and a
         ' combined value is written as "Share Deny Read|Share Deny Write".
         If Me.Mode = ADOConnectModeEnum.adModeUnknown OrElse newMode <> oldMode Then
            ' Given the Mode value has been changed, we set the value of the property Mode depending on the Mode
            ' that's given in the connection string.
            Select Case newMode.ToLower
               Case "read" : m_Mode = ADOConnectModeEnum.adModeRead
               Case "readwrite" : m_Mode = ADOConnectModeEnum.adModeReadWrite
               Case "share deny write" : m_Mode = ADOConnectModeEnum.adModeShareDenyWrite
               Case "share deny read|share deny write" : m_Mode = ADOConnectModeEnum.adModeShareExclusive
               Case Else : m_Mode = ADOConnectModeEnum.adModeShareDenyNone
            End Select
         Else
            ' Given the Mode property is being used, we adjust the actual mode value in the connection string.
            Dim newAttr As String = ""
            Select Case Me.Mode
               Case ADOConnectModeEnum.adModeRead : newAttr = "Read"
               Case ADOConnectModeEnum.adModeWrite : newAttr = "Share Deny None"
               Case ADOConnectModeEnum.adModeReadWrite : newAttr = "ReadWrite"
               Case ADOConnectModeEnum.adModeShareDenyRead : newAttr = "Share Deny None"
               Case ADOConnectModeEnum.adModeShareDenyWrite : newAttr = "Share Deny Write"
               Case ADOConnectModeEnum.adModeShareExclusive : newAttr = "Share Deny Read|Share Deny Write"
               Case ADOConnectModeEnum.adModeShareDenyNone : newAttr = "Share Deny None"
            End Select
            ' Enum values not listed above leave newAttr empty, and the string keeps its own
            ' Mode.
            If newAttr.Length > 0 Then
               ADOHelpers.SetAttribute(connectionString, "Mode", newAttr)
            End If

         End If
      End If

      ' This snapshot is taken after the Mode adjustment but before the user ID, password,
      ' timeout and provider are added. It becomes the stored ConnectionString further down
      ' with its Password emptied, so credentials passed to Open never stay in
      ' ConnectionString.
      Dim cs As String = connectionString
      ' As in ADO, an empty user ID or password leaves the one in the string (the Adodc passes its
      ' empty UserName and Password).
      If Not String.IsNullOrEmpty(userID) Then ADOHelpers.SetAttribute(connectionString, "User ID", userID)
      If Not String.IsNullOrEmpty(password) Then ADOHelpers.SetAttribute(connectionString, "Password", password)
      ' -1 means options were not given and is treated as 0, the synchronous path.
      If options = -1 Then options = 0
      ' Only SqlClient receives the timeout through the connection string, and only when it
      ' differs from 15. A default timeout leaves the string untouched.
      If SqlConnection IsNot Nothing AndAlso ConnectionTimeout <> CONNECTIONTIMEOUT_DEFAULT Then
         ADOHelpers.SetAttribute(connectionString, "Connection Timeout", ConnectionTimeout)
      End If

      ' The SqlClient and OracleClient connection strings get no Provider keyword added. Any
      ' Provider already present is cleared before the string is handed to the provider object,
      ' after the service string has been copied.
      Dim ignoreProvider As Boolean = SqlConnection IsNot Nothing OrElse OracleConnection IsNot Nothing
      If ADOHelpers.GetAttribute(connectionString, "Provider", Nothing) Is Nothing AndAlso Not ignoreProvider Then
         ADOHelpers.SetAttribute(connectionString, "Provider", Provider)
      End If

      ' The service connection string is copied while it may still contain Provider. The
      ' service connection runs its own Open, which strips Provider again for the same library
      ' kind.
      ServiceConnectionString = connectionString
      If IsAccessConnection(connectionString) Then
         Dim svcConnMode As String = ADOHelpers.GetAttribute(ServiceConnectionString, "Mode", Nothing)
         If Not String.IsNullOrEmpty(svcConnMode) AndAlso svcConnMode.Contains("Share Deny Read") Then
            ' Since the connection that we are opening gets the schema information exclusively, we can't possible use 
            ' the same connection string for the service connection. Consequently, we'll be working with the actual 
            ' connection instead.
            DontUseServiceConnection = True
         Else
            ' if we have been asked to open the connection using shared deny read mode, the kind of connection to the 
            ' schema information would be useless, since that would prevent any subsequent openings. Consequently 
            ' we'll use a mode of shared deny none for the schema inforamtion service connection.
            ADOHelpers.SetAttribute(ServiceConnectionString, "Mode", "Read")
         End If
      End If

      If ignoreProvider Then ADOHelpers.ClearAttribute(connectionString, "Provider")
      Try
         ' A connection string the provider rejects goes through ProcessOpenExceptions, the
         ' same as a failure in Connection.Open.
         Connection.ConnectionString = connectionString
      Catch ex As Exception
         ProcessOpenExceptions(ex)
      End Try

      ' Only m_ConnectionString is replaced here, not SaveConnectionString. Close can therefore
      ' restore the string exactly as the caller set it.
      m_ConnectionString = ADOHelpers.SetAttribute(cs, "Password", "")

      ' Bit 16 of options selects the background thread. OpenThread stays set until
      ' OnConnectComplete clears it. Until then, RaiseErrorIfOpen and RaiseErrorIfClosed report
      ' ConnectingAsynchronously instead of checking the state.
      Dim isCnAsync As Boolean = (options And 16) <> 0
      If Not isCnAsync Then
         OpenCore(adStatus)
      Else
         OpenThread = New Threading.Thread(AddressOf OpenCore)
         OpenThread.Start(adStatus)
      End If
   End Sub

   Private Sub OpenCore(args As Object)
      Dim adStatus As ADOEventStatusEnum = CType(args, ADOEventStatusEnum)
      Try
         Connection.Open()

         ' Setting the language of the connection to english to circumvent the error message "[Microsoft]
         ' [ODBC SQL Server Driver]Invalid date format '18:30:31' for conversion to type datetime." due to
         ' the language-related date conventions.
         If IsSqlServerConnection() Then
            ' The command is built through CreateEnrollCommand, so it joins the innermost
            ' transaction if one exists. The informational message produced by SET LANGUAGE is
            ' kept out of Errors and InfoMessage, and the Finally block clears the flag even if
            ' the statement fails.
            Dim cmd As DbCommand = CreateEnrollCommand("SET LANGUAGE 'English'")
            Try
               IgnoreInfoMessageEvents = True
               cmd.ExecuteNonQuery()
            Finally
               IgnoreInfoMessageEvents = False
            End Try
         End If
         ' The attributes are read again from the string the provider reports after opening,
         ' which updates Provider and DefaultDatabase.
         ExtractConnectionStringAttributes(Connection.ConnectionString)

         OnConnectComplete(Nothing, adStatus, Me)
      Catch tae As Threading.ThreadAbortException
         OnConnectComplete(Nothing, adStatus, Me)
      Catch ex As Exception
         Dim adoError As New ADOError(ex)
         ' OnConnectComplete clears OpenThread, so the kind of open is read first: an
         ' asynchronous open reports its error through ConnectComplete alone.
         Dim isCnAsync As Boolean = Threading.Thread.CurrentThread Is OpenThread
         OnConnectComplete(adoError, ADOEventStatusEnum.adStatusErrorsOccurred, Me)
         If Not isCnAsync Then
            ProcessOpenExceptions(ex)
         End If
      End Try
   End Sub


   Private Sub ProcessOpenExceptions(ex As Exception)
      If TypeOf ex Is OleDb.OleDbException AndAlso ex.Message.StartsWith("[DBNETLIB]") Then
         ' Here certain error messages have to be converted into VB-6-style messages
         ADOException.Raise(-2147467259, ex.Message, ex)
      ElseIf TypeOf ex Is InvalidOperationException AndAlso ex.Message.Contains(" provider is not registered on the local machine") Then
         ADOException.Raise(3706, Nothing, ex)
      ElseIf TypeOf ex Is SqlClient.SqlException Then
         ' The server's errors go to Errors and the first is raised, as Execute does.
         Errors.Clear()
         Errors.FillFromDBException(ex)
         ADOException.Raise(Errors(0).Number, Errors(0).Description, ex)
      Else
         Throw ex
      End If
   End Sub


   ''' <summary>
   ''' Begins a new transaction. 
   ''' </summary>
   ''' <returns></returns>
   Public Function BeginTrans() As Integer
      ADOTrace.TraceMethod(Me)
      RaiseErrorIfClosed()
      ' A SqlServer connection may hold only one transaction. A second BeginTrans reports level
      ' 1 with an error to BeginTransComplete, then raises.
      If IsSqlServerConnection() AndAlso Transactions.Count > 0 Then
         ' Specialcases for SQLClient: we cannot have concurrent transactions anyway. see ms kb article https://support.microsoft.com/kb/308411/en
         Dim adoError As New ADOError(-2147168237, "", "")
         OnBeginTransComplete(1, adoError, ADOEventStatusEnum.adStatusErrorsOccurred, Me)
         ADOException.Raise(-2147168237, Nothing, Nothing)
      End If
      ' The enum value is cast numerically, so every ADOIsolationLevelEnum value must equal the
      ' matching System.Data.IsolationLevel value.
      Dim ilvl As System.Data.IsolationLevel = CType(Me.IsolationLevel, System.Data.IsolationLevel)
      Try
         Dim tx As DbTransaction = Connection.BeginTransaction(ilvl)
         ' The transaction is pushed only after BeginTransaction succeeds, and the reported
         ' level is the stack depth; for example, the first transaction is level 1. On failure,
         ' Count + 1 reports the level that was attempted.
         Transactions.Push(tx)
         OnBeginTransComplete(Transactions.Count, Nothing, ADOEventStatusEnum.adStatusOK, Me)
         Return Transactions.Count
      Catch ex As Exception
         Dim adoError As ADOError = New ADOError(ex)
         OnBeginTransComplete(Transactions.Count + 1, adoError, ADOEventStatusEnum.adStatusErrorsOccurred, Me)
         Throw
      End Try
   End Function

   ''' <summary>
   ''' CommitTrans fails if the connection is closed or if there is no transaction to commit.
   ''' </summary>
   ''' <remarks>This method throws the error ADODB.Error.3903</remarks>
   Public Sub CommitTrans()
      ADOTrace.TraceMethod(Me)
      RaiseErrorIfClosed()
      If Transactions.Count = 0 Then
         Dim adoError As New ADOError(-2147168242, "", "")
         OnCommitTransComplete(adoError, ADOEventStatusEnum.adStatusErrorsOccurred, Me)
         ADOException.Raise(-2147168242, Nothing, Nothing)
      End If
      ' The transaction is popped before Commit, so a commit that throws still removes it from
      ' the stack. The error is reported through CommitTransComplete and then rethrown.
      Try
         Dim tx As DbTransaction = Transactions.Pop()
         tx.Commit()
         OnCommitTransComplete(Nothing, ADOEventStatusEnum.adStatusOK, Me)
      Catch ex As Exception
         Dim adoError As New ADOError(ex)
         OnCommitTransComplete(adoError, ADOEventStatusEnum.adStatusErrorsOccurred, Me)
         Throw
      End Try
      ' When bit 131072 is set in Attributes, a new transaction begins right after a successful
      ' commit. A failed commit rethrows first and does not reach this.
      If (Me.Attributes And 131072) <> 0 Then
         BeginTrans()
      End If
   End Sub

   ''' <summary>
   ''' The RollbackTrans method cancels any changes made during the current transaction and ends the transaction.
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub RollbackTrans()
      ADOTrace.TraceMethod(Me)
      RaiseErrorIfClosed()
      If Transactions.Count = 0 Then
         Dim adoError As New ADOError(-2147168242, "", "")
         OnRollbackTransComplete(adoError, ADOEventStatusEnum.adStatusErrorsOccurred, Me)
         ADOException.Raise(-2147168242, Nothing, Nothing)
      End If
      Try
         Dim tx As DbTransaction = Transactions.Pop()
         tx.Rollback()
         OnRollbackTransComplete(Nothing, ADOEventStatusEnum.adStatusOK, Me)
      Catch ex As Exception
         Dim adoError As New ADOError(ex)
         OnRollbackTransComplete(adoError, ADOEventStatusEnum.adStatusErrorsOccurred, Me)
         Throw
      End Try
      ' When bit 262144 is set in Attributes, a new transaction begins right after a successful
      ' rollback. A failed rollback rethrows first and does not reach this.
      If (Me.Attributes And 262144) <> 0 Then
         BeginTrans()
      End If
   End Sub

   ''' <summary>
   ''' Used to close an open connection object.
   ''' </summary>
   ''' <remarks>
   ''' Closing a Connection object releases any associated Event64 procedures, but it does not remove the 
   ''' object from memory. By setting the value of the object variable to Nothing (Nil in Visual Basic) 
   ''' it will release all associated system resources, including the Connection object itself.
   ''' 
   ''' Closing a Connection automatically invokes the Close method on any Recordset object currently 
   ''' associated with the Connection. Cursors, locks, and pending results generated with these 
   ''' Recordset objects are lost. To reopen the Connection, we must call the Open method again. 
   ''' Rollback is then called for any in-progress (incomplete) transaction at the time of disconnection. 
   ''' Rollback is not invoked if the Connection was opened using MSDAORA.
   '''
   ''' An error will occur if you attempt to close an Connection that is already closed.
   ''' 
   ''' You can call the Open method on a closed Connection with all of its properties set. When we 
   ''' call Close on an existing Connection, all error objects currently in the Errors collection are cleared.
   ''' </remarks>
   Public Sub Close()
      ADOTrace.TraceMethod(Me)
      RaiseErrorIfClosed()
      ' KB Article 308411
      If Transactions.Count > 0 Then
         ' This is special case for SQL Client, since it is not allowed to close a connection while it has active transactions.
         ADOException.ConnectionCantBeClosedWhileInTransaction()
      End If
      If AppDomain.CurrentDomain.IsFinalizingForUnload() Then
         ' This condition is required to ignore closing connection during the process tear down phase, since otherwise
         ' all of a sudden an exception results for no reason at all since it would be spawned from the finalizer thread.
         ' This used to cause an unhandled exception even after other catch constructs in sloppy programming have
         ' digested the exception.
         Exit Sub
      End If

      ' Mark all child recordsets as closed, so a subsequent close or dispose does not raise an error..
      Dim rs As ADORecordset
      ' A copy of the list is iterated, so removals made while a recordset closes cannot break
      ' the loop. Child recordsets are closed before the connection itself.
      For Each rsWR As WeakReference In ChildRecordsetsWR.ToArray
         rs = TryCast(rsWR.Target, ADORecordset)
         If rs IsNot Nothing AndAlso rs.IsOpen() Then rs.Close()
      Next
      ChildRecordsetsWR.Clear()

      Connection.Close()
      If m_ServiceConnection IsNot Nothing Then
         m_ServiceConnection.Close()
         m_ServiceConnection = Nothing
      End If
      m_IsSqlServerConnection = Nothing
      m_IsOdbcConnection = Nothing
      m_IsAccessConnection = Nothing
      m_IsOracleConnection = Nothing
      ' The setter raises when the connection is open, so this must come after
      ' Connection.Close. It restores the caller's string and also resets Provider,
      ' DefaultDatabase and Mode from it.
      Me.ConnectionString = SaveConnectionString
   End Sub

   ''' <summary>
   ''' Cancels a pending connection or command.
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub Cancel()
      ADOTrace.TraceMethod(Me)
      ADOHelpers.AbortThread(OpenThread)
      If ExecutingCommand IsNot Nothing Then
         ADOHelpers.AbortThread(ExecutingCommand.ExecuteThread)
      End If
   End Sub


   ''' <summary>
   ''' Executes a query, SQL statement, stored procedure, or provider-specific text.
   ''' </summary>
   ''' <param name="commandText"></param>
   ''' <param name="recordsAffected"></param>
   ''' <param name="options"></param>
   ''' <returns></returns>
   Public Function Execute(commandText As String, Optional ByRef recordsAffected As Object = Nothing, Optional options As Integer = -1) As ADORecordset
      ADOTrace.TraceMethod(Me, commandText, recordsAffected, options)
      RaiseErrorIfClosed()
      Dim cmd As New ADOCommand(LibraryKind)
      ' Only asynchronous commands are remembered, so Cancel can reach their thread.
      If ADOHelpers.IsAsyncCommand(options) Then ExecutingCommand = cmd
      Dim rs As ADORecordset = Nothing
      Try
         cmd.ActiveConnection = Me
         cmd.SynchronizingObject = SynchronizingObject
         cmd.CommandTimeout = CommandTimeout
         cmd.CommandText = commandText
         cmd.IgnoreDataSchema = IgnoreDataSchema
         rs = cmd.Execute(recordsAffected, Nothing, options)
         Return rs
      Catch ex As Exception
         ' Cancel runs before the exception is rethrown, so no pending open or execute thread
         ' outlives the failure.
         Cancel() : Throw
      Finally
         ' A command still running on its own thread, or kept by the recordset as its
         ' ActiveCommand (MoveFirst and Requery run it again), is not disposed here.
         If cmd.ExecuteThread Is Nothing AndAlso (rs Is Nothing OrElse rs.ActiveCommand IsNot cmd) Then cmd.Dispose()
      End Try
   End Function


   Private Sub ExecuteCore(args As Object)
      Dim arguments As Object() = CType(args, Object())
      Dim cmd As ADOCommand = CType(arguments(0), ADOCommand)
      Dim recordsAffected As Object = arguments(1)
      Dim options As Integer = CInt(arguments(2))
      Dim rs As ADORecordset = TryCast(arguments(3), ADORecordset)
      Dim adStatus As ADOEventStatusEnum = CType(arguments(4), ADOEventStatusEnum)
      Dim ra As Integer = -1
      Try
         rs = cmd.Execute(recordsAffected, Nothing, options)
         If recordsAffected IsNot Nothing Then Integer.TryParse(recordsAffected.ToString(), ra)
         OnExecuteComplete(ra, Nothing, adStatus, cmd, rs, Me)
      Catch tae As Threading.ThreadAbortException
         OnExecuteComplete(ra, Nothing, adStatus, cmd, rs, Me)
      Catch ex As Exception
         Dim adoError As New ADOError(ex)
         OnExecuteComplete(ra, adoError, ADOEventStatusEnum.adStatusErrorsOccurred, cmd, rs, Me)
         If ExecuteThread Is Nothing Then ProcessExecuteExceptions(ex)
      End Try
      arguments(1) = ra
      arguments(3) = rs
   End Sub

   Private Sub ProcessExecuteExceptions(ex As Exception)
      Throw ex
   End Sub

   ''' <summary>
   ''' Provides the ability to obtain schema information about the data source of the open connection.
   ''' </summary>
   ''' <param name="schema"></param>
   ''' <param name="restrictions"></param>
   ''' <param name="schemaID">Integer value for this provider-specific schema.</param>
   ''' <returns></returns>
   ''' <remarks>
   ''' This is a rather static list of schema lists that deserve a closer look.
   ''' </remarks>
   Public Function OpenSchema(schema As ADOSchemaEnum, Optional restrictions As Object = Nothing, Optional schemaID As Object = Nothing) As ADORecordset
      ADOTrace.TraceMethod(Me, schema, restrictions, schemaID)
      Dim dbSchema As String = Nothing
      ' Schema values not listed leave dbSchema as Nothing, and the string overload then
      ' rejects it through WrongArgument.
      Select Case schema
         ' The names are DbConnection.GetSchema collection names, so which ones exist depends
         ' on the provider.
         Case ADOSchemaEnum.adSchemaCatalogs : dbSchema = "Catalogs"
         Case ADOSchemaEnum.adSchemaTables : dbSchema = "Tables"
         Case ADOSchemaEnum.adSchemaColumns : dbSchema = "Columns"
         Case ADOSchemaEnum.adSchemaProcedures : dbSchema = "Procedures"
         Case ADOSchemaEnum.adSchemaProcedureParameters : dbSchema = "ProcedureParameters"
         Case ADOSchemaEnum.adSchemaIndexes : dbSchema = "Indexes"
         Case ADOSchemaEnum.adSchemaViews : dbSchema = "Views"
         Case ADOSchemaEnum.adSchemaViewColumnUsage : dbSchema = "ViewColumns"
         Case ADOSchemaEnum.adSchemaForeignKeys : dbSchema = "ForeignKeys"
         Case ADOSchemaEnum.adSchemaKeyColumnUsage : dbSchema = "IndexColumns"
      End Select
      Return OpenSchema(dbSchema, restrictions, schemaID)
   End Function

   ''' <summary>
   ''' Provides the ability to obtain schema information about the data source of the open connection.
   ''' </summary>
   ''' <param name="schema"></param>
   ''' <param name="restrictions"></param>
   ''' <param name="schemaID"></param>
   ''' <returns></returns>
   Public Function OpenSchema(schema As Integer, Optional restrictions As Object = Nothing, Optional schemaID As Object = Nothing) As ADORecordset
      Return OpenSchema(CType(schema, ADOSchemaEnum), restrictions, schemaID)
   End Function

   ''' <summary>
   ''' Provides the ability to obtain schema information about the data source of the open connection.
   ''' </summary>
   ''' <param name="colName"></param>
   ''' <param name="restrictions"></param>
   ''' <param name="schemaID"></param>
   ''' <returns></returns>
   ''' <remarks>
   ''' This is the original method that VB6 ADODB.Connection implemented.
   ''' </remarks>
   Public Function OpenSchema(colName As String, Optional restrictions As Object = Nothing, Optional schemaID As Object = Nothing) As ADORecordset

      If String.IsNullOrEmpty(colName) Then
         ADOException.WrongArgument()
      End If
      ' Provider-specific schema IDs are not supported, so any value is rejected.
      If schemaID IsNot Nothing Then
         ADOException.WrongArgument()
      End If

      Dim restr As String() = Nothing
      ' Restrictions must unwrap to an array. Nothing elements stay Nothing, which GetSchema
      ' treats as no filter for that position.
      If restrictions IsNot Nothing AndAlso Not DorteTia.VB6Library.VB6VariantMethods.IsMissing6(restrictions) Then
         restrictions = DorteTia.VB6Library.VB6VariantMethods.GetVB6VariantValue(restrictions)
         Dim ar As Array = TryCast(restrictions, Array)
         If ar Is Nothing Then ADOException.WrongArgument()
         ReDim restr(ar.Length - 1)
         For ix As Integer = 0 To ar.Length - 1
            If ar.GetValue(ix) IsNot Nothing Then
               restr(ix) = ar.GetValue(ix).ToString
            End If
         Next
      End If

      ' The result is a static, read-only client recordset over a DataTable, so reading it
      ' needs no open cursor on the connection.
      Dim rs = New ADORecordset() With {
         .CursorLocation = ADOCursorLocationEnum.adUseClient,
         .LockType = ADOLockTypeEnum.adLockReadOnly,
         .CursorType = ADOCursorTypeEnum.adOpenStatic
      }

      Try
         If restr IsNot Nothing Then
            rs.DataTable = Connection.GetSchema(colName, restr)
         Else
            rs.DataTable = Connection.GetSchema(colName)
         End If
      Catch ex As ArgumentException When ex.Message.StartsWith("The requested collection")
         ADOException.ProviderUnableToPerformOperation()
      End Try
      ' No reader stands behind the table, so its fields take their metadata from the table.
      rs.SchemaTable = rs.DataTable.CreateDataReader().GetSchemaTable()

      Return rs
   End Function

#End Region


   ''' <summary>
   ''' The WillConnect event is called after the Open method of the Connection object has been executed but before 
   ''' the connection to the data source has been established.
   ''' </summary>
   Public Event WillConnect As ADOWillConnectEventHandler

   Protected Overridable Sub OnWillConnect(ByRef connectionString As String, ByRef userId As String, ByRef password As String, ByRef options As Integer, ByRef adStatus As ADOEventStatusEnum, ByRef pConnection As ADOConnection)
      ' An unwanted-event status skips the event entirely. A cancel set by a handler becomes an
      ' error status, is reported through ConnectComplete, and then raised.
      If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
      RaiseEvent WillConnect(connectionString, userId, password, options, adStatus, pConnection)
      If adStatus = ADOEventStatusEnum.adStatusCancel Then
         adStatus = ADOEventStatusEnum.adStatusErrorsOccurred
         OnConnectComplete(ADOException.CreateCanceledError(), adStatus, pConnection)
         ADOException.CanceledByUser()
      End If
   End Sub


   ''' <summary>
   ''' The ConnectComplete event is called after a connection starts to see if the connection was successfully established.
   ''' </summary>
   Public Event ConnectComplete As ADOConnectionEventHandler

   ''' <summary>
   ''' Resets the Open thread to Nothing, since OnConnectComplete by definition only happens when the thread is over, and
   ''' then marshalls the call over to the synchronizing object as given.
   ''' </summary>
   Protected Overridable Sub OnConnectComplete(pError As ADOError, ByRef adStatus As ADOEventStatusEnum, pConnection As ADOConnection)
      ' OpenThread is cleared before anything else, even for unwanted events, so state checks
      ' stop reporting an asynchronous connect. With a synchronizing object, this method is
      ' entered again through Invoke with the same arguments.
      OpenThread = Nothing
      If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
      If UseSynchronizingObject() Then
         Dim args As Object() = {pError, adStatus, pConnection}
         SynchronizingObject.Invoke(New ADOConnectionEventHandler(AddressOf OnConnectComplete), args)
      Else
         RaiseEvent ConnectComplete(pError, adStatus, pConnection)
      End If
   End Sub


   ''' <summary>
   ''' The Disconnect event is called after the connection is terminated.
   ''' </summary>
   ''' <remarks></remarks>
   Public Event Disconnect As ADODisconnectEventHandler

   Protected Overridable Sub OnDisconnect(ByRef adStatus As ADOEventStatusEnum, pConnection As ADOConnection)
      If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
      ' Handlers always receive adStatusOK, whatever status was passed in.
      RaiseEvent Disconnect(ADOEventStatusEnum.adStatusOK, pConnection)
   End Sub

   ''' <summary>
   ''' The BeginTransComplete event is called after the BeginTrans operation on a connection is completed.
   ''' </summary>
   Public Event BeginTransComplete As ADOBeginTransCompleteEventHandler

   Protected Friend Sub OnBeginTransComplete(transactionLevel As Integer, pError As ADOError, ByRef adStatus As ADOEventStatusEnum, pConnection As ADOConnection)
      If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
      RaiseEvent BeginTransComplete(transactionLevel, pError, adStatus, pConnection)
   End Sub

   ''' <summary>
   ''' The CommitTransComplete event is called after a transaction has been committed.
   ''' </summary>
   Public Event CommitTransComplete As ADOConnectionEventHandler

   Protected Friend Sub OnCommitTransComplete(pError As ADOError, ByRef adStatus As ADOEventStatusEnum, pConnection As ADOConnection)
      If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
      RaiseEvent CommitTransComplete(pError, adStatus, pConnection)
   End Sub

   ''' <summary>
   ''' The RollbackTransComplete event is called after a transaction is rolled back.
   ''' </summary>
   Public Event RollbackTransComplete As ADOConnectionEventHandler

   Protected Friend Sub OnRollbackTransComplete(pError As ADOError, ByRef adStatus As ADOEventStatusEnum, pConnection As ADOConnection)
      If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
      RaiseEvent RollbackTransComplete(pError, adStatus, pConnection)
   End Sub

   ''' <summary>
   ''' The WillExecute event is called before a pending command execution on a connection.
   ''' </summary>
   Public Event WillExecute As ADOWillExecuteEventHandler

   Protected Friend Sub OnWillExecute(ByRef source As String, ByRef cursorType As ADOCursorTypeEnum, ByRef locktype As ADOLockTypeEnum, ByRef options As Integer, ByRef adStatus As ADOEventStatusEnum, pCommand As ADOCommand, pRecordset As ADORecordset, pConnection As ADOConnection)
      If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
      RaiseEvent WillExecute(source, cursorType, locktype, options, adStatus, pCommand, pRecordset, pConnection)
      If adStatus = ADOEventStatusEnum.adStatusCancel Then
         adStatus = ADOEventStatusEnum.adStatusErrorsOccurred
         OnExecuteComplete(-1, ADOException.CreateCanceledError(), adStatus, pCommand, pRecordset, pConnection)
         ADOException.CanceledByUser()
      End If
   End Sub

   ''' <summary>
   ''' The ExecuteComplete event is called when a command execution completes.  
   ''' </summary>
   Public Event ExecuteComplete As ADOExecuteCompleteEventHandler

   Protected Friend Sub OnExecuteComplete(recordsAffected As Integer, pError As ADOError, ByRef adStatus As ADOEventStatusEnum, pCommand As ADOCommand, pRecordset As ADORecordset, pConnection As ADOConnection)
      ' ExecuteThread, the connection's and the command's, is cleared before the unwanted-event
      ' check, so it is reset on every completion.
      ExecuteThread = Nothing
      If pCommand IsNot Nothing Then pCommand.ExecuteThread = Nothing
      If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
      If UseSynchronizingObject() Then
         Dim args As Object() = {recordsAffected, pError, adStatus, pCommand, pRecordset, pConnection}
         SynchronizingObject.Invoke(New ADOExecuteCompleteEventHandler(AddressOf OnExecuteComplete), args)
      Else
         RaiseEvent ExecuteComplete(recordsAffected, pError, adStatus, pCommand, pRecordset, pConnection)
      End If
   End Sub

   ''' <summary>
   ''' The InfoMessage event is called whenever a warning is posted.
   ''' </summary>
   Public Event InfoMessage As ADOConnectionEventHandler

   Protected Friend Overridable Sub OnInfoMessage(pError As ADOError, ByRef adStatus As ADOEventStatusEnum, pConnection As ADOConnection)
      If adStatus = ADOEventStatusEnum.adStatusUnwantedEvent Then Exit Sub
      RaiseEvent InfoMessage(pError, adStatus, pConnection)
   End Sub

   Protected Friend Overridable Sub OnInfoMessage()
      Dim adStatus As ADOEventStatusEnum = ADOEventStatusEnum.adStatusOK
      Dim pError As ADOError = Nothing
      ' Only the first collected message is passed on, and any message sets the status to
      ' errors-occurred.
      If Errors.Count > 0 Then
         pError = Errors(0)
         adStatus = ADOEventStatusEnum.adStatusErrorsOccurred
      End If
      OnInfoMessage(pError, adStatus, Me)
   End Sub

   Private Sub Connection_StateChange(sender As Object, e As StateChangeEventArgs)
      ' Disconnect fires only on a change into Closed from another state.
      If e.OriginalState <> ConnectionState.Closed AndAlso e.CurrentState = ConnectionState.Closed Then
         OnDisconnect(ADOEventStatusEnum.adStatusOK, Me)
      End If
   End Sub

   Private IgnoreInfoMessageEvents As Boolean

   Private Sub OLEDBConnection_InfoMessage(sender As System.Object, e As System.Data.OleDb.OleDbInfoMessageEventArgs)
      If IgnoreInfoMessageEvents Then Exit Sub
      ' Errors is replaced for each message batch rather than accumulated.
      Errors.Clear()
      For Each dbError As OleDb.OleDbError In e.Errors
         Errors.Add(dbError.NativeError, dbError.Message, dbError.Source)
      Next
      OnInfoMessage()
   End Sub

   Private Sub SQLConnection_InfoMessage(sender As System.Object, e As System.Data.SqlClient.SqlInfoMessageEventArgs)
      If IgnoreInfoMessageEvents Then Exit Sub
      Errors.Clear()
      For Each dbError As SqlClient.SqlError In e.Errors
         Errors.Add(dbError.Number, dbError.Message, dbError.Source)
      Next
      OnInfoMessage()
   End Sub

   Private Sub ODBCConnection_InfoMessage(sender As System.Object, e As System.Data.Odbc.OdbcInfoMessageEventArgs)
      If IgnoreInfoMessageEvents Then Exit Sub
      Errors.Clear()
      For Each dbError As Odbc.OdbcError In e.Errors
         Errors.Add(dbError.NativeError, dbError.Message, dbError.Source)
      Next
      OnInfoMessage()
   End Sub

   Private Sub OracleConnection_InfoMessage(sender As Object, e As System.Data.OracleClient.OracleInfoMessageEventArgs)
      If IgnoreInfoMessageEvents Then Exit Sub
      Errors.Clear()
      ' Oracle messages are not copied into Errors, so InfoMessage fires with no error for
      ' them.
      OnInfoMessage()
   End Sub


   Protected Overrides Sub Dispose(disposing As Boolean)
      ' Both the provider connection and any service connection are disposed here.
      Connection.Dispose()
      If m_ServiceConnection IsNot Nothing Then m_ServiceConnection.Dispose()
   End Sub

   ''' <summary>
   ''' These conversions let the connection pass to and from VB6Variant values.
   ''' </summary>
   Public Shared Widening Operator CType(var As VB6Variant) As ADOConnection
      Return VB6Variant.ConvertToType(Of ADOConnection)(var)
   End Operator

   Public Shared Widening Operator CType(obj As ADOConnection) As VB6Variant
      Return VB6Variant.ConvertFromType(obj)
   End Operator

End Class
