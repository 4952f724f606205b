' Stand-in for Microsoft SQL Server: one client connection, speaking TDS 7.4 as Mono's
' System.Data.SqlClient does (pre-login, login, SQL batch, RPC, transaction manager, attention).
Imports System.Net.Sockets

Partial Friend Class TdsSession

    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private PacketSize As Integer = 4096
    Private Tokens As New MemoryStream
    Private W As New BinaryWriter(Tokens, Encoding.Unicode)
    ''' <summary>Where the status of the last DONE token sits, so the final one loses its MORE bit.</summary>
    Private LastDoneAt As Long = -1
    Private Shared NextSpid As Integer = 51
    ''' <summary>SQLSERVER_TRACE=1 prints each batch and procedure call.</summary>
    Private Shared ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("SQLSERVER_TRACE") = "1"
    Private ReadOnly Spid As Integer

    Friend Const DoneMore As Short = &H1, DoneError As Short = &H2, DoneCount As Short = &H10, DoneAttention As Short = &H20
    Friend Const TokenDone As Byte = &HFD, TokenDoneProc As Byte = &HFE, TokenDoneInProc As Byte = &HFF

    Sub New(client As TcpClient)
        Me.Client = client
        Net = client.GetStream()
        Spid = Threading.Interlocked.Increment(NextSpid)
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim payload As Byte() = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                ' RESETCONNECTION / RESETCONNECTIONSKIPTRAN: a pooled connection is used again.
                If (status And &H18) <> 0 Then ResetSession()
                Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : If Not Login(r) Then Send() : Exit Do
                    Case &H1 : SqlBatch(r)
                    Case &H3 : Rpc(r)
                    Case &HE : TransactionManager(r)
                    Case &H6 : Done(TokenDone, DoneAttention, 0, -1)
                    Case Else
                        ErrorMessage(16, "The stand-in does not take TDS packets of type " & type & ".", 1)
                        Done(TokenDone, DoneError, 0, -1)
                End Select
                Send()
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            CloseSession()
            Client.Close()
        End Try
    End Sub

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = Net.Read(buffer, done, count - done)
            If n <= 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream
        Dim first As Boolean = True
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim length As Integer = (CInt(header(2)) << 8) Or header(3)
            Dim body As Byte() = ReadExactly(length - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Exit Do
        Loop
        Return message.ToArray()
    End Function

    ''' <summary>Sends the collected tokens as tabular-result packets.</summary>
    Private Sub Send()
        If LastDoneAt >= 0 Then
            Dim buffer As Byte() = Tokens.GetBuffer()
            buffer(CInt(LastDoneAt)) = CByte(buffer(CInt(LastDoneAt)) And Not DoneMore)
        End If
        Dim data As Byte() = Tokens.ToArray()
        Dim offset As Integer = 0, packetId As Integer = 1
        Do
            Dim chunk As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + chunk >= data.Length
            Dim packet(chunk + 7) As Byte
            packet(0) = 4 : packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((chunk + 8) >> 8) : packet(3) = CByte((chunk + 8) And &HFF)
            packet(4) = CByte(Spid >> 8) : packet(5) = CByte(Spid And &HFF)
            packet(6) = CByte(packetId And &HFF)
            Buffer.BlockCopy(data, offset, packet, 8, chunk)
            Net.Write(packet, 0, packet.Length)
            offset += chunk : packetId += 1
            If last Then Exit Do
        Loop
        Tokens = New MemoryStream
        W = New BinaryWriter(Tokens, Encoding.Unicode)
        LastDoneAt = -1
    End Sub

    Private Sub PreLogin()
        ' VERSION 11.0, ENCRYPTION NOT_SUP, INSTOPT, THREADID, MARS off.
        Dim data As Byte() = {11, 0, 0, 0, 0, 0, 2, 0, 0}
        ' Answering ENCRYPTION with NOT_SUP (2) means the login packet arrives in plain form. A
        ' real SQL Server answers from its own settings, and when it answers OFF it still wraps
        ' the login exchange in TLS.
        Dim options As Byte()() = {New Byte() {0, 0, 6}, New Byte() {1, 6, 1}, New Byte() {2, 7, 1}, New Byte() {4, 8, 1}}
        Dim headerLength As Integer = options.Length * 5 + 1
        For Each o In options
            W.Write(o(0)) : W.Write(CByte(0)) : W.Write(CByte(headerLength + o(1))) : W.Write(CByte(0)) : W.Write(o(2))
        Next
        W.Write(CByte(&HFF))
        W.Write(data)
    End Sub

    Private Function Login(r As BinaryReader) As Boolean
        r.BaseStream.Position = 8
        PacketSize = Math.Max(512, Math.Min(32767, r.ReadInt32()))
        Dim fields As New List(Of String)
        For i As Integer = 0 To 8
            r.BaseStream.Position = 36 + i * 4
            Dim offset As Integer = r.ReadUInt16(), length As Integer = r.ReadUInt16()
            r.BaseStream.Position = offset
            Dim raw As Byte() = r.ReadBytes(length * 2)
            If i = 2 Then
                ' The password's bytes have their nibbles swapped and are Xor'ed with A5.
                For j As Integer = 0 To raw.Length - 1
                    Dim b As Integer = raw(j) Xor &HA5
                    raw(j) = CByte(((b And &HF) << 4) Or (b >> 4))
                Next
            End If
            fields.Add(Encoding.Unicode.GetString(raw))
        Next
        Dim user As String = fields(1), password As String = fields(2), database As String = fields(8)
        If user = "" OrElse Not Catalog.CheckLogin(user, password) Then
            ErrorMessage(14, String.Format("Login failed for user '{0}'.", user), 18456)
            Done(TokenDone, DoneError, 0, -1)
            Return False
        End If
        If database = "" Then
            database = CStr(Catalog.Query("SELECT default_database FROM sys_logins WHERE name = @n",
                                          New Dictionary(Of String, Object) From {{"@n", user}})(0)(0))
        End If
        If Not Catalog.Exists(database) Then
            ErrorMessage(11, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", database), 4060)
            ErrorMessage(14, String.Format("Login failed for user '{0}'.", user), 18456)
            Done(TokenDone, DoneError, 0, -1)
            Return False
        End If
        LoginName = user
        LoginDatabase = database
        ChangeDatabase(database)

        ' LOGINACK: SQL_TSQL, TDS 7.4 (sent high byte first), program name, version 11.0.2100.
        Dim prog As String = "Microsoft SQL Server"
        W.Write(CByte(&HAD)) : W.Write(CUShort(1 + 4 + 1 + prog.Length * 2 + 4))
        W.Write(CByte(1)) : W.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(prog)
        W.Write(New Byte() {11, 0, 8, 52})
        EnvChange(2, Language, "")
        ' collation: SQL_Latin1_General_CP1_CI_AS
        W.Write(CByte(&HE3)) : W.Write(CUShort(8)) : W.Write(CByte(7)) : W.Write(CByte(5))
        W.Write(New Byte() {&H9, &H4, &HD0, &H0, &H34}) : W.Write(CByte(0))
        EnvChange(4, PacketSize.ToString(), PacketSize.ToString())
        Done(TokenDone, 0, 0, -1)
        Return True
    End Function

    Private Sub SqlBatch(r As BinaryReader)
        SkipAllHeaders(r)
        Dim text As String = Encoding.Unicode.GetString(r.ReadBytes(CInt(r.BaseStream.Length - r.BaseStream.Position)))
        If Trace Then Console.WriteLine("{0} batch: {1}", Spid, text)
        RunBatch(text, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), TokenDone)
    End Sub

    Private Sub SkipAllHeaders(r As BinaryReader)
        Dim total As Integer = r.ReadInt32()
        r.BaseStream.Position += total - 4
    End Sub

    Private Sub Rpc(r As BinaryReader)
        SkipAllHeaders(r)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim nameLength As Integer = r.ReadUInt16()
            Dim name As String
            If nameLength = &HFFFF Then
                name = ProcName(r.ReadUInt16())
            Else
                name = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
            End If
            r.ReadUInt16()
            Dim params As New List(Of RpcParameter)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim b As Byte = r.ReadByte()
                If b = &HFF OrElse b = &H80 Then Exit While
                r.BaseStream.Position -= 1
                Dim p As New RpcParameter
                p.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                p.Output = (r.ReadByte() And 1) <> 0
                p.Type = TdsColumn.ReadTypeInfo(r)
                p.Value = p.Type.ReadValue(r)
                params.Add(p)
            End While
            If Trace Then Console.WriteLine("{0} rpc: {1} {2}", Spid, name, String.Join(", ", params.Select(Function(p) p.Name & "=" & Convert.ToString(p.Value))))
            CallProcedure(name, params)
        End While
    End Sub

    Private Shared Function ProcName(id As Integer) As String
        Select Case id
            Case 1 : Return "sp_cursor"
            Case 2 : Return "sp_cursoropen"
            Case 7 : Return "sp_cursorfetch"
            Case 9 : Return "sp_cursorclose"
            ' Only these five RPC procedure ids get a name here; any other id becomes "procedure
            ' N". SQL Server gives a name to every id from 1 to 15, such as sp_cursorprepare,
            ' sp_prepare, sp_execute and sp_unprepare.
            Case 10 : Return "sp_executesql"
            Case Else : Return "procedure " & id
        End Select
    End Function

    ''' <summary>Transaction manager requests: begin, commit and rollback.</summary>
    Private Sub TransactionManager(r As BinaryReader)
        SkipAllHeaders(r)
        Dim request As Integer = r.ReadUInt16()
        Try
            Select Case request
                Case 5 : BeginTransaction()
                Case 7
                    CommitTransaction()
                    r.ReadBytes(r.ReadByte() * 2)
                    If r.BaseStream.Position < r.BaseStream.Length AndAlso (r.ReadByte() And 1) <> 0 Then BeginTransaction()
                Case 8
                    RollbackTransaction()
                    r.ReadBytes(r.ReadByte() * 2)
                    If r.BaseStream.Position < r.BaseStream.Length AndAlso (r.ReadByte() And 1) <> 0 Then BeginTransaction()
                Case Else
                    ' Only begin (5), commit (7) and rollback (8) are served. SQL Server also
                    ' takes other transaction manager requests, such as save transaction (9),
                    ' which gets this error here.
                    Throw New SqlServerException(16, 8509, "The transaction request " & request & " is not supported.")
            End Select
            Done(TokenDone, 0, 0, -1)
        Catch ex As SqlServerException
            ErrorMessage(ex.Severity, ex.Message, ex.Number)
            Done(TokenDone, DoneError, 0, -1)
        End Try
    End Sub

#Region "Tokens"

    Friend Sub BVarChar(s As String)
        W.Write(CByte(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Friend Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        W.Write(CByte(&HE3)) : W.Write(CUShort(3 + (newValue.Length + oldValue.Length) * 2))
        W.Write(type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    ''' <summary>Begin (8), commit (9) or rollback (10) of a transaction, with its descriptor.</summary>
    Friend Sub EnvChangeTransaction(type As Byte, descriptor As Long)
        W.Write(CByte(&HE3)) : W.Write(CUShort(1 + 1 + 8 + 1))
        W.Write(type)
        If type = 8 Then
            W.Write(CByte(8)) : W.Write(descriptor) : W.Write(CByte(0))
        Else
            W.Write(CByte(0)) : W.Write(CByte(8)) : W.Write(descriptor)
        End If
    End Sub

    Friend Sub ErrorMessage(severity As Integer, text As String, number As Integer, Optional state As Byte = 1)
        Message(&HAA, number, state, severity, text)
    End Sub

    Friend Sub InfoMessage(text As String, number As Integer)
        Message(&HAB, number, 1, 0, text)
    End Sub

    Private Sub Message(token As Byte, number As Integer, state As Byte, severity As Integer, text As String)
        ' Every ERROR and INFO token names the server with this fixed text. A real SQL Server puts
        ' its own instance name there.
        Dim server As String = "SQLSTANDIN", proc As String = If(CurrentProcedure, "")
        W.Write(token)
        W.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + proc.Length * 2 + 4))
        W.Write(number) : W.Write(state) : W.Write(CByte(severity))
        W.Write(CUShort(text.Length)) : W.Write(Encoding.Unicode.GetBytes(text))
        BVarChar(server) : BVarChar(proc)
        ' The line number is always written as 1. SQL Server reports the line of the batch or
        ' procedure where the message was raised.
        W.Write(1)
    End Sub

    Friend Sub Done(token As Byte, status As Short, curCmd As Short, rowCount As Long)
        If rowCount >= 0 Then status = status Or DoneCount
        W.Write(token)
        LastDoneAt = Tokens.Position
        W.Write(CShort(status Or DoneMore)) : W.Write(curCmd) : W.Write(Math.Max(rowCount, 0L))
    End Sub

    Friend Sub ResultSet(columns As List(Of TdsColumn), rows As List(Of Object()), browse As Boolean)
        W.Write(CByte(&H81)) : W.Write(CUShort(columns.Count))
        For Each c In columns
            W.Write(0)
            Dim flags As Integer = If(c.Nullable, 1, 0) Or If(c.Expression OrElse c.Identity, 0, 8) Or If(c.Identity, &H10, 0) Or
                                   If(c.Hidden, &H2000, 0) Or If(c.IsKey, &H4000, 0)
            W.Write(CUShort(flags))
            c.WriteTypeInfo(W)
            BVarChar(c.Name)
        Next
        If browse Then BrowseInfo(columns)
        For Each row In rows
            W.Write(CByte(&HD1))
            For i As Integer = 0 To columns.Count - 1
                columns(i).WriteValue(W, row(i))
            Next
        Next
    End Sub

    ''' <summary>TABNAME and COLINFO: base table, base column, key and hidden columns (browse mode).</summary>
    Private Sub BrowseInfo(columns As List(Of TdsColumn))
        Dim tables As New List(Of String)
        For Each c In columns
            If c.BaseTable <> "" AndAlso Not tables.Contains(c.BaseTable) Then tables.Add(c.BaseTable)
        Next
        Dim body As New MemoryStream, bw As New BinaryWriter(body, Encoding.Unicode)
        For Each t In tables
            bw.Write(CByte(1)) : bw.Write(CUShort(t.Length)) : bw.Write(Encoding.Unicode.GetBytes(t))
        Next
        W.Write(CByte(&HA4)) : W.Write(CUShort(body.Length)) : W.Write(body.ToArray())
        body = New MemoryStream : bw = New BinaryWriter(body, Encoding.Unicode)
        For i As Integer = 0 To columns.Count - 1
            Dim c As TdsColumn = columns(i)
            Dim table As Integer = tables.IndexOf(c.BaseTable) + 1
            Dim differentName As Boolean = table > 0 AndAlso c.BaseColumn <> "" AndAlso c.BaseColumn <> c.Name
            bw.Write(CByte(i + 1)) : bw.Write(CByte(table))
            bw.Write(CByte(If(table = 0, 4, 0) Or If(c.IsKey, 8, 0) Or If(c.Hidden, &H10, 0) Or If(differentName, &H20, 0)))
            If differentName Then bw.Write(CByte(c.BaseColumn.Length)) : bw.Write(Encoding.Unicode.GetBytes(c.BaseColumn))
        Next
        W.Write(CByte(&HA5)) : W.Write(CUShort(body.Length)) : W.Write(body.ToArray())
    End Sub

    Friend Sub ReturnStatus(value As Integer)
        W.Write(CByte(&H79)) : W.Write(value)
    End Sub

    Friend Sub ReturnValue(ordinal As Integer, p As RpcParameter)
        Dim c As TdsColumn = p.Type.Canonical()
        Dim value As Object = p.Value
        Try
            value = c.Coerce(value)
        Catch ex As Exception
            value = DBNull.Value
        End Try
        If c.Type = TdsColumn.NVARCHAR AndAlso c.Size >= 0 AndAlso value IsNot DBNull.Value Then c.Size = Math.Max(c.Size, CStr(value).Length * 2)
        W.Write(CByte(&HAC)) : W.Write(CUShort(ordinal))
        BVarChar(p.Name)
        W.Write(CByte(1)) : W.Write(0) : W.Write(CUShort(1))
        c.WriteTypeInfo(W)
        c.WriteValue(W, value)
    End Sub

#End Region

End Class

Friend Class RpcParameter
    Public Name As String
    Public Output As Boolean
    Public Type As TdsColumn
    Public Value As Object
    ''' <summary>For EXEC in a batch: the variable an output parameter goes back into.</summary>
    Public Tag As String
End Class

''' <summary>An error as SQL Server reports it: number, severity and text.</summary>
Friend Class SqlServerException
    Inherits Exception
    Public ReadOnly Number As Integer, Severity As Integer
    Sub New(severity As Integer, number As Integer, text As String)
        MyBase.New(text)
        Me.Number = number : Me.Severity = severity
    End Sub
End Class
