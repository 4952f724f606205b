' Stand-in for Microsoft SQL Server: the TDS data types of result columns, parameters and
' return values (their TYPE_INFO and their values on the wire).
Imports System.Text.RegularExpressions

''' <summary>
''' Converts between declared SQL Server type names, SQLite values and TDS wire formats:
''' FromDeclaredType and FromValues pick a column type, Coerce and WriteValue send result values,
''' ReadTypeInfo and ReadValue read RPC parameters, and Canonical picks the type sent back for
''' output parameters. Unlike SQL Server, results use only a few wire types.
''' </summary>
Friend Class TdsColumn

    Friend Const INTN As Byte = &H26, BITN As Byte = &H68, FLTN As Byte = &H6D, MONEYN As Byte = &H6E
    Friend Const DATETIMN As Byte = &H6F, DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C, GUIDN As Byte = &H24
    Friend Const NVARCHAR As Byte = &HE7, NCHAR As Byte = &HEF, BIGVARCHAR As Byte = &HA7, BIGCHAR As Byte = &HAF
    Friend Const BIGVARBINARY As Byte = &HA5, BIGBINARY As Byte = &HAD, NTEXT As Byte = &H63, TEXT As Byte = &H23, IMAGE As Byte = &H22
    Friend Const DATEN As Byte = &H28, TIMEN As Byte = &H29, DATETIME2N As Byte = &H2A, DATETIMEOFFSETN As Byte = &H2B
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Day0 As New DateTime(1900, 1, 1)

    Public Name As String = ""
    Public Type As Byte = NVARCHAR
    ''' <summary>Length in bytes; -1 for the (max) types.</summary>
    Public Size As Integer = 8000
    Public Precision As Byte, Scale As Byte
    Public Nullable As Boolean = True
    Public Identity As Boolean, IsKey As Boolean, Hidden As Boolean, Expression As Boolean
    Public BaseTable As String = "", BaseColumn As String = ""
    ''' <summary>The SQL Server type name, as declared.</summary>
    Public TypeName As String = "nvarchar"

    ''' <summary>Maps a declared column type (SQL Server's names, as the table was created) to TDS.</summary>
    Shared Function FromDeclaredType(declared As String) As TdsColumn
        Dim c As New TdsColumn
        Dim m As Match = Regex.Match(If(declared, ""), "^\s*(\w+)\s*(?:\(\s*(-?\d+)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim name As String = m.Groups(1).Value.ToLowerInvariant()
        Dim n As Integer = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 0)
        c.TypeName = If(name = "", "nvarchar", name)
        Select Case name
            Case "int", "integer" : c.SetType(INTN, 4, "int")
            Case "bigint" : c.SetType(INTN, 8)
            Case "smallint" : c.SetType(INTN, 2)
            Case "tinyint" : c.SetType(INTN, 1)
            Case "bit", "boolean" : c.SetType(BITN, 1, "bit")
            Case "float", "double" : c.SetType(FLTN, 8, "float")
            Case "real" : c.SetType(FLTN, 4)
            ' smallmoney goes out with the 8-byte money length here, whereas SQL Server sends
            ' smallmoney columns as MONEYN of length 4.
            Case "money", "smallmoney" : c.SetType(MONEYN, 8, "money")
            Case "decimal", "numeric"
                ' Every decimal gets length 17 whatever its precision; SQL Server sizes decimal
                ' values at 5, 9, 13 or 17 bytes by precision.
                c.SetType(DECIMALN, 17)
                c.Precision = CByte(If(n > 0, Math.Min(n, 38), 18))
                c.Scale = CByte(If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0))
            ' smalldatetime, date, datetime2 and time all go out as 8-byte datetime, losing their
            ' own range and precision; SQL Server sends smalldatetime in the 4-byte DATETIMN form.
            Case "datetime", "smalldatetime", "date", "datetime2", "time" : c.SetType(DATETIMN, 8, "datetime")
            Case "uniqueidentifier", "guid" : c.SetType(GUIDN, 16, "uniqueidentifier")
            Case "binary", "varbinary", "image", "blob", "timestamp", "rowversion"
                ' timestamp and rowversion become varbinary(max) here, not binary(8) as SQL Server
                ' reports them, and binary(n) becomes varbinary(n).
                c.SetType(BIGVARBINARY, If(n > 0 AndAlso n <= 8000 AndAlso name <> "image", n, -1), "varbinary")
            Case "text", "ntext" : c.SetType(NVARCHAR, -1, "nvarchar")
            Case Else
                ' char and varchar columns go out as Unicode nvarchar with twice the byte length,
                ' e.g. varchar(50) as 100 bytes, where SQL Server sends them as single-byte
                ' BIGVARCHAR.
                c.SetType(NVARCHAR, If(n > 0 AndAlso n <= 4000, n * 2, If(n = 0 AndAlso name <> "", 8000, -1)), "nvarchar")
                If name.StartsWith("n") OrElse name.StartsWith("var") OrElse name.StartsWith("char") Then c.TypeName = name
        End Select
        Return c
    End Function

    ''' <summary>The type of an expression column, seen from its values.</summary>
    Shared Function FromValues(values As IEnumerable(Of Object)) As TdsColumn
        Dim kind As String = ""
        For Each v In values
            If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
            Dim k As String
            If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then
                k = If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, "int", "bigint")
            ElseIf TypeOf v Is Double OrElse TypeOf v Is Single Then
                k = "float"
            ElseIf TypeOf v Is Decimal Then
                ' Any decimal expression is typed decimal(38,10), where SQL Server derives
                ' precision and scale from the expression itself.
                k = "decimal(38,10)"
            ElseIf TypeOf v Is Boolean Then
                k = "bit"
            ElseIf TypeOf v Is DateTime Then
                k = "datetime"
            ElseIf TypeOf v Is Byte() Then
                k = "varbinary(max)"
            Else
                k = "nvarchar(max)"
            End If
            If kind = "" OrElse kind = k OrElse (kind = "int" AndAlso k = "bigint") Then
                kind = k
            ElseIf kind = "bigint" AndAlso k = "int" Then
            ElseIf (kind = "int" OrElse kind = "bigint") AndAlso k = "float" Then
                kind = "float"
            ElseIf kind = "float" AndAlso (k = "int" OrElse k = "bigint") Then
            Else
                kind = "nvarchar(max)"
            End If
        Next
        Dim c As TdsColumn = FromDeclaredType(If(kind = "", "int", kind.Replace("(max)", "(-1)")))
        c.Expression = True
        Return c
    End Function

    Private Sub SetType(t As Byte, s As Integer, Optional typeName As String = Nothing)
        Type = t : Size = s
        If typeName IsNot Nothing Then Me.TypeName = typeName
    End Sub

    Sub WriteTypeInfo(w As BinaryWriter)
        w.Write(Type)
        Select Case Type
            Case NVARCHAR
                w.Write(CUShort(If(Size < 0, &HFFFF, Size)))
                ' The same fixed collation goes with every nvarchar column, not each column's own
                ' collation as in SQL Server.
                w.Write(Collation)
            Case BIGVARBINARY
                w.Write(CUShort(If(Size < 0, &HFFFF, Size)))
            Case DECIMALN
                w.Write(CByte(17)) : w.Write(Precision) : w.Write(Scale)
            Case Else
                w.Write(CByte(Size))
        End Select
    End Sub

    ''' <summary>Converts a value from SQLite to the column's .NET type; throws when it does not fit.</summary>
    Function Coerce(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Select Case Type
            Case INTN
                Select Case Size
                    Case 1 : Return Convert.ToByte(v)
                    Case 2 : Return Convert.ToInt16(v)
                    Case 4 : Return Convert.ToInt32(v)
                    Case Else : Return Convert.ToInt64(v)
                End Select
            Case BITN : Return Convert.ToBoolean(v)
            Case FLTN : Return Convert.ToDouble(v)
            Case MONEYN, DECIMALN : Return Convert.ToDecimal(v)
            Case DATETIMN
                If TypeOf v Is String Then Return DateTime.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
                Return Convert.ToDateTime(v)
            Case GUIDN
                If TypeOf v Is Byte() Then Return New Guid(CType(v, Byte()))
                If TypeOf v Is Guid Then Return v
                Return New Guid(v.ToString())
            Case BIGVARBINARY
                If TypeOf v Is Byte() Then Return v
                If TypeOf v Is Guid Then Return CType(v, Guid).ToByteArray()
                Return Encoding.UTF8.GetBytes(v.ToString())
            Case Else
                If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
                If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff")
                If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
                Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    Sub WriteValue(w As BinaryWriter, v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case Type
            Case NVARCHAR, BIGVARBINARY
                Dim data As Byte() = Nothing
                If Not isNull Then data = If(Type = NVARCHAR, Encoding.Unicode.GetBytes(CStr(v)), CType(v, Byte()))
                If Size >= 0 Then
                    If isNull Then w.Write(CUShort(&HFFFF)) : Return
                    w.Write(CUShort(data.Length)) : w.Write(data)
                Else
                    If isNull Then w.Write(ULong.MaxValue) : Return
                    w.Write(CULng(data.Length))
                    If data.Length > 0 Then w.Write(data.Length) : w.Write(data)
                    w.Write(0)
                End If
                Return
        End Select
        ' A column that is not nullable goes in the fixed-length form (INT4 for int, and so on).
        Dim prefixed As Boolean = Nullable OrElse Type = DECIMALN OrElse Type = GUIDN
        If isNull AndAlso prefixed Then w.Write(CByte(0)) : Return
        If isNull Then v = If(Type = DATETIMN, CObj(Day0), If(Type = BITN, CObj(False), CObj(0)))
        Dim length = Sub(n As Integer)
                         If prefixed Then w.Write(CByte(n))
                     End Sub
        Select Case Type
            Case INTN
                length(Size)
                Select Case Size
                    Case 1 : w.Write(CByte(v))
                    Case 2 : w.Write(CShort(v))
                    Case 4 : w.Write(CInt(v))
                    Case Else : w.Write(CLng(v))
                End Select
            Case BITN : length(1) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case FLTN
                length(Size)
                If Size = 4 Then w.Write(CSng(v)) Else w.Write(CDbl(v))
            Case MONEYN
                Dim money As Long = CLng(Decimal.Round(CDec(v) * 10000D))
                length(8) : w.Write(CInt(money >> 32)) : w.Write(CInt(money And &HFFFFFFFFL))
            Case DATETIMN
                Dim d As DateTime = CDate(v)
                length(8)
                w.Write(CInt((d.Date - Day0).TotalDays))
                w.Write(CInt(Math.Round(d.TimeOfDay.Ticks / (TimeSpan.TicksPerSecond / 300.0))))
            Case DECIMALN
                Dim scaled As Decimal = Decimal.Round(Math.Abs(CDec(v)), Scale) * CDec(Math.Pow(10, Scale))
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(scaled))
                w.Write(CByte(17)) : w.Write(CByte(If(CDec(v) < 0, 0, 1)))
                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
            Case GUIDN
                w.Write(CByte(16)) : w.Write(CType(v, Guid).ToByteArray())
        End Select
    End Sub

    ''' <summary>Reads a TYPE_INFO that the client sends with an RPC parameter.</summary>
    Shared Function ReadTypeInfo(r As BinaryReader) As TdsColumn
        Dim c As New TdsColumn
        c.Type = r.ReadByte()
        Select Case c.Type
            Case &H30 : c.SetType(INTN, 1, "tinyint")
            Case &H34 : c.SetType(INTN, 2, "smallint")
            Case &H38 : c.SetType(INTN, 4, "int")
            Case &H7F : c.SetType(INTN, 8, "bigint")
            Case &H32 : c.SetType(BITN, 1, "bit")
            Case &H3B : c.SetType(FLTN, 4, "real")
            Case &H3E : c.SetType(FLTN, 8, "float")
            Case &H3C, &H7A : c.SetType(MONEYN, If(c.Type = &H3C, 8, 4), "money")
            Case &H3D, &H3A : c.SetType(DATETIMN, If(c.Type = &H3D, 8, 4), "datetime")
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDN
                c.Size = r.ReadByte()
                c.TypeName = TypeNameOf(c.Type, c.Size)
            Case DECIMALN, NUMERICN
                c.Size = r.ReadByte() : c.Precision = r.ReadByte() : c.Scale = r.ReadByte()
                c.TypeName = "decimal"
            Case DATEN : c.TypeName = "date"
            Case TIMEN, DATETIME2N, DATETIMEOFFSETN
                c.Scale = r.ReadByte() : c.TypeName = "datetime2"
            Case NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR
                Dim size As Integer = r.ReadUInt16()
                c.Size = If(size = &HFFFF, -1, size)
                r.ReadBytes(5)
                c.TypeName = If(c.Type = NVARCHAR, "nvarchar", If(c.Type = NCHAR, "nchar", If(c.Type = BIGVARCHAR, "varchar", "char")))
            Case BIGVARBINARY, BIGBINARY
                Dim size As Integer = r.ReadUInt16()
                c.Size = If(size = &HFFFF, -1, size)
                c.TypeName = "varbinary"
            Case NTEXT, TEXT, IMAGE
                c.Size = r.ReadInt32()
                If c.Type <> IMAGE Then r.ReadBytes(5)
                c.TypeName = If(c.Type = NTEXT, "ntext", If(c.Type = TEXT, "text", "image"))
            Case Else
                Throw New NotSupportedException("TDS type " & c.Type & " is not supported")
        End Select
        Return c
    End Function

    Private Shared Function TypeNameOf(type As Byte, size As Integer) As String
        Select Case type
            Case INTN : Return If(size = 1, "tinyint", If(size = 2, "smallint", If(size = 4, "int", "bigint")))
            Case BITN : Return "bit"
            Case FLTN : Return If(size = 4, "real", "float")
            Case MONEYN : Return "money"
            Case DATETIMN : Return "datetime"
            Case Else : Return "uniqueidentifier"
        End Select
    End Function

    ''' <summary>Reads a parameter value of this (client-sent) type.</summary>
    Function ReadValue(r As BinaryReader) As Object
        Select Case Type
            Case NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR, BIGVARBINARY, BIGBINARY
                Dim data As Byte()
                If Size >= 0 Then
                    Dim len As Integer = r.ReadUInt16()
                    If len = &HFFFF Then Return DBNull.Value
                    data = r.ReadBytes(len)
                Else
                    Dim total As ULong = r.ReadUInt64()
                    If total = ULong.MaxValue Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        ms.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    data = ms.ToArray()
                End If
                Return Decode(data)
            Case NTEXT, TEXT, IMAGE
                Dim len As Integer = r.ReadInt32()
                If len = -1 Then Return DBNull.Value
                Return Decode(r.ReadBytes(len))
        End Select
        Dim n As Integer
        Select Case Type
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDN, DECIMALN, NUMERICN, DATEN, TIMEN, DATETIME2N, DATETIMEOFFSETN
                n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
            Case Else
                n = Size
        End Select
        Select Case Type
            Case INTN
                Select Case n
                    Case 1 : Return CInt(r.ReadByte())
                    Case 2 : Return CInt(r.ReadInt16())
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case BITN : Return r.ReadByte() <> 0
            Case FLTN : Return If(n = 4, CDbl(r.ReadSingle()), r.ReadDouble())
            Case MONEYN
                If n = 4 Then Return r.ReadInt32() / 10000D
                Dim high As Long = r.ReadInt32(), low As Long = r.ReadUInt32()
                Return ((high << 32) Or low) / 10000D
            Case DATETIMN
                If n = 4 Then Return Day0.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                Dim days As Integer = r.ReadInt32(), ticks As Integer = r.ReadInt32()
                Return Day0.AddDays(days).AddTicks(CLng(Math.Round(ticks * (TimeSpan.TicksPerSecond / 300.0))))
            Case GUIDN : Return New Guid(r.ReadBytes(16))
            Case DECIMALN, NUMERICN
                Dim sign As Byte = r.ReadByte()
                Dim bytes As Byte() = r.ReadBytes(n - 1)
                Dim value As Decimal = 0
                For i As Integer = bytes.Length - 1 To 0 Step -1
                    value = value * 256D + bytes(i)
                Next
                value /= CDec(Math.Pow(10, Scale))
                Return If(sign = 0, -value, value)
            Case DATEN : Return ReadDate(r)
            Case TIMEN, DATETIME2N, DATETIMEOFFSETN
                Dim timeBytes As Byte() = r.ReadBytes(If(Scale <= 2, 3, If(Scale <= 4, 4, 5)))
                Dim units As Long = 0
                For i As Integer = timeBytes.Length - 1 To 0 Step -1
                    units = units * 256 + timeBytes(i)
                Next
                Dim time As New TimeSpan(CLng(units * Math.Pow(10, 7 - Scale)))
                If Type = TIMEN Then Return New DateTime(1900, 1, 1).Add(time)
                Dim result As DateTime = ReadDate(r).Add(time)
                ' A datetimeoffset parameter loses its offset: the offset minutes are added and a
                ' plain DateTime is returned, where SQL Server keeps the offset.
                If Type = DATETIMEOFFSETN Then result = result.AddMinutes(r.ReadInt16())
                Return result
        End Select
        Throw New NotSupportedException("TDS type " & Type & " is not supported")
    End Function

    Private Function Decode(data As Byte()) As Object
        Select Case Type
            Case NVARCHAR, NCHAR, NTEXT : Return Encoding.Unicode.GetString(data)
            ' Single-byte text parameters are always decoded with code page 1252, and the
            ' collation the client sent is skipped; SQL Server uses that collation's code page.
            Case BIGVARCHAR, BIGCHAR, TEXT : Return Encoding.GetEncoding(1252).GetString(data)
            Case Else : Return data
        End Select
    End Function

    Private Shared Function ReadDate(r As BinaryReader) As DateTime
        Dim b As Byte() = r.ReadBytes(3)
        Return New DateTime(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
    End Function

    ''' <summary>The type this stand-in writes back for a client type (for output parameters).</summary>
    Function Canonical() As TdsColumn
        Dim c As TdsColumn
        Select Case Type
            Case INTN, BITN, FLTN, MONEYN, GUIDN
                c = DirectCast(MemberwiseClone(), TdsColumn)
                If Type = MONEYN Then c.Size = 8
            Case DATETIMN, DATEN, TIMEN, DATETIME2N, DATETIMEOFFSETN
                ' Output parameters of any date or time type are written back as datetime, where
                ' SQL Server returns the type the client declared.
                c = FromDeclaredType("datetime")
            Case DECIMALN, NUMERICN
                c = FromDeclaredType("decimal(" & Math.Max(CInt(Precision), 1) & "," & Scale & ")")
            Case BIGVARBINARY, BIGBINARY, IMAGE
                c = FromDeclaredType("varbinary(-1)")
            Case Else
                c = FromDeclaredType("nvarchar(-1)")
        End Select
        c.Name = Name
        c.TypeName = TypeName
        Return c
    End Function

End Class
