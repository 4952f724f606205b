' Stand-in for Microsoft SQL Server, which 003 (clsMtdDatabase) and 001 (LibraryKind SqlClient)
' reach through System.Data.SqlClient. It listens on 127.0.0.1 and answers the TDS requests that
' Mono's SqlClient sends (pre-login without encryption, SQL Server authentication, SQL batches,
' RPC, transaction requests), and hands the SQL to SQLite: each database is a SQLite file in the
' data folder (master, tempdb, model and msdb to begin with), and master keeps the logins and
' their database users.
' Settings: SQLSERVER_PORT (or the first argument; default 14330), SQLSERVER_DATA (or the second
' argument; default "sqlserver-standin" in the temp folder) and SQLSERVER_SA_PASSWORD (the
' password of the login "sa"; default "StandIn#1").
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Function Main(args() As String) As Integer
        Dim port As Integer = CInt(Setting(args, 0, "SQLSERVER_PORT", "14330"))
        Catalog.DataFolder = Setting(args, 1, "SQLSERVER_DATA", Path.Combine(Path.GetTempPath(), "sqlserver-standin"))
        Catalog.Initialise(Setting(args, 2, "SQLSERVER_SA_PASSWORD", "StandIn#1"))

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}, data in {1}", port, Catalog.DataFolder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

    Private Function Setting(args() As String, index As Integer, name As String, defaultValue As String) As String
        If args.Length > index AndAlso args(index) <> "" Then Return args(index)
        Dim value As String = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(value), defaultValue, value)
    End Function

End Module

''' <summary>
''' The server's catalog: the database files and, in master, the logins and the database users
''' mapped to them (what sp_helplogins reports).
''' </summary>
Friend Module Catalog

    Friend DataFolder As String
    Friend ReadOnly Gate As New Object

    Sub Initialise(saPassword As String)
        Directory.CreateDirectory(DataFolder)
        For Each systemDatabase In {"tempdb", "model", "msdb"}
            Open(systemDatabase).Dispose()
        Next
        Using cn As SqliteConnection = Open("master")
            Execute(cn, "CREATE TABLE IF NOT EXISTS sys_logins (name TEXT PRIMARY KEY COLLATE NOCASE, password TEXT, " &
                        "default_database TEXT, sid BLOB)", Nothing)
            Execute(cn, "CREATE TABLE IF NOT EXISTS sys_users (database_name TEXT COLLATE NOCASE, user_name TEXT COLLATE NOCASE, " &
                        "login_name TEXT COLLATE NOCASE, PRIMARY KEY (database_name, user_name))", Nothing)
            Execute(cn, "INSERT OR REPLACE INTO sys_logins VALUES ('sa', @pw, 'master', X'01')", New Dictionary(Of String, Object) From {{"@pw", saPassword}})
        End Using
    End Sub

    Function FileOf(database As String) As String
        Return Path.Combine(DataFolder, database.ToLowerInvariant() & ".sqlite")
    End Function

    Function Exists(database As String) As Boolean
        Return database <> "" AndAlso database.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso File.Exists(FileOf(database))
    End Function

    Function Open(database As String) As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & FileOf(database) & ";Version=3;Journal Mode=Wal")
        cn.Open()
        Execute(cn, "PRAGMA journal_mode=WAL", Nothing)
        Execute(cn, "PRAGMA busy_timeout=10000", Nothing)
        Return cn
    End Function

    Sub Execute(cn As SqliteConnection, sql As String, params As Dictionary(Of String, Object))
        Using cmd As SqliteCommand = cn.CreateCommand()
            cmd.CommandText = sql
            AddParameters(cmd, params)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Binds the named values to the command's parameters.</summary>
    Sub AddParameters(cmd As SqliteCommand, params As Dictionary(Of String, Object))
        If params Is Nothing Then Exit Sub
        For Each p In params
            cmd.Parameters.AddWithValue(p.Key, p.Value)
        Next
    End Sub

    ''' <summary>Every row that the command reads.</summary>
    Function ReadRows(cmd As SqliteCommand) As List(Of Object())
        Dim rows As New List(Of Object())
        Using rdr As SqliteDataReader = cmd.ExecuteReader()
            While rdr.Read()
                Dim row(rdr.FieldCount - 1) As Object
                rdr.GetValues(row)
                rows.Add(row)
            End While
        End Using
        Return rows
    End Function

    Function Query(sql As String, params As Dictionary(Of String, Object)) As List(Of Object())
        SyncLock Gate
            Using cn As SqliteConnection = Open("master"), cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = sql
                AddParameters(cmd, params)
                Return ReadRows(cmd)
            End Using
        End SyncLock
    End Function

    Sub Change(sql As String, params As Dictionary(Of String, Object))
        SyncLock Gate
            Using cn As SqliteConnection = Open("master")
                Execute(cn, sql, params)
            End Using
        End SyncLock
    End Sub

    ''' <summary>The login's password is checked as SQL Server authentication does.</summary>
    Function CheckLogin(name As String, password As String) As Boolean
        Dim rows = Query("SELECT password FROM sys_logins WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}})
        Return rows.Count = 1 AndAlso CStr(rows(0)(0)) = password
    End Function

End Module
