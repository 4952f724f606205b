Imports System.Data.Common
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports DorteTia.VB6Library
Imports DorteTia.ADOLibrary.ADOHelpers

Partial Public Class ADORecordset
    Inherits ADOElementBase
    Implements IVB6DataSourceSimple

    ''' <summary>
    ''' Holds the state that a recordset save or load carries: its data table, schema table, filter
    ''' and sort. FromRecordset and ToRecordset move that state out of and into a recordset. The
    ''' Serialize and Deserialize methods move it to and from a stream or file.
    ''' </summary>
    Public Class RecordsetSaveHelper
        Friend Sub New()
        End Sub

        Public DataTable As DataTable
        Public SchemaTable As DataTable
        Public Filter As Object
        Public Sort As String

        ''' <summary>
        ''' Captures the recordset's state as stored values. An inactive filter is stored as 0 and a
        ''' missing sort as an empty string, so both fields always hold a concrete value that
        ''' serializes and restores the same way.
        ''' </summary>
        Public Sub FromRecordset(ByVal rs As ADORecordset, ByVal table As DataTable)
            DataTable = table
            SchemaTable = rs.GetSchemaTable(Nothing, Nothing)
            Filter = rs.Filter
            Sort = rs.Sort

            If Not rs.IsFilterActive Then
                Filter = 0
            End If

            If Sort Is Nothing Then
                Sort = ""
            End If
        End Sub

        ''' <summary>
        ''' The data and schema tables are assigned before field definitions are copied and before
        ''' Filter and Sort are applied, so both of those act on the restored table.
        ''' </summary>
        Public Sub ToRecordset(ByVal rs As ADORecordset)
            rs.DataTable = DataTable
            rs.SchemaTable = SchemaTable
            ' A schema saved from a stand-alone recordset (built by GetSchemaTableStandalone)
            ' holds ADO types and no provider's: the recordset is stand-alone again and its
            ' fields take their definitions from it.
            If SchemaTable.Columns.Contains("SchemaMapping Unsorted Index") Then
                rs.Standalone = True
                For Each fld As ADOField In rs.Fields
                    ' Each field is matched to the schema row at the same index, so the schema
                    ' rows must follow the field order.
                    fld.CopyDefinition(SchemaTable.Rows(fld.Index))
                Next
            End If
            ' The stored filter is converted back into a VB6 variant before it is assigned. A
            ' stored 0 therefore reaches the recordset as the value FromRecordset recorded for "no
            ' active filter".
            rs.Filter = ToVB6VariantType(Filter)
            rs.Sort = Sort
        End Sub

        Public Sub SerializeToXML(ByVal stream As Stream)
            ' The whole helper object is serialized under this XML namespace. DeserializeFromXML
            ' must use the same namespace, or the root element will not match.
            Dim ser As New XmlSerializer(Me.GetType(), "DorteTia.ADOLibrary.ADORecordset")
            ser.Serialize(stream, Me)
        End Sub

        ''' <summary>
        ''' Writes four objects back to back in a fixed order: data table, schema table, filter,
        ''' sort. DeserializeFromBinary reads them in exactly this order, so the two methods must
        ''' change together.
        ''' </summary>
        Public Sub SerializeToBinary(ByVal stream As Stream)
            Dim ser As New BinaryFormatter
            ser.Serialize(stream, DataTable)
            ser.Serialize(stream, SchemaTable)
            ser.Serialize(stream, Filter)
            ser.Serialize(stream, Sort)
        End Sub

        ''' <summary>
        ''' Opens the file and sniffs its first bytes to choose the XML or the binary reader. If XML
        ''' reading fails, it falls back to binary.
        ''' </summary>
        Public Sub DeserializeFromFile(ByVal filename As String)
            Using stream As New FileStream(filename, FileMode.Open)
                ' A file shorter than 10 bytes is rejected before any format check is made.
                If stream.Length < 10 Then
                    Throw New ArgumentException("File too short")
                End If

                Dim arr As Byte() = New Byte(10) {}
                stream.Read(arr, 0, 4)
                stream.Position = 0
                ' Only the first four bytes are compared, against a fixed byte signature. Any
                ' mismatch goes straight to the binary reader.
                Dim isXML As Boolean = (arr(0) = 60 AndAlso arr(1) = 63 AndAlso _
                    arr(2) = 120 AndAlso arr(3) = 109)

                If isXML Then
                    Try
                        DeserializeFromXML(stream)
                    Catch ex As Exception
                        ' The XML attempt may have consumed part of the stream, so the position is
                        ' reset to 0 before the binary reader starts.
                        stream.Position = 0
                        DeserializeFromBinary(stream)
                    End Try
                Else
                    DeserializeFromBinary(stream)
                End If
            End Using
        End Sub

        Public Sub DeserializeFromXML(ByVal stream As Stream)
            Dim sr As New XmlSerializer(Me.GetType(), "DorteTia.ADOLibrary.ADORecordset")
            ' The serializer builds a separate instance, and its four values are then copied into
            ' this one. Callers holding a reference to this helper therefore see the loaded state.
            Dim copy As RecordsetSaveHelper = DirectCast(sr.Deserialize(stream), RecordsetSaveHelper)
            DataTable = copy.DataTable
            SchemaTable = copy.SchemaTable
            Filter = copy.Filter
            Sort = copy.Sort
        End Sub

        Public Sub DeserializeFromBinary(ByVal stream As Stream)
            ' The binder limits which types the binary reader may create while reading the four
            ' objects.
            Dim ser As New BinaryFormatter With {.Binder = New SavedTypesBinder}
            DataTable = DirectCast(ser.Deserialize(stream), DataTable)
            SchemaTable = DirectCast(ser.Deserialize(stream), DataTable)
            Filter = DirectCast(ser.Deserialize(stream), Object)
            Sort = DirectCast(ser.Deserialize(stream), String)
        End Sub

        ' A binary file is read back only as what SerializeToBinary writes: the tables (with
        ' the version they carry) and a numeric filter. Any other type in it is refused.
        Friend Class SavedTypesBinder
            Inherits System.Runtime.Serialization.SerializationBinder

            ''' <summary>
            ''' Only the type name is checked; the assembly name plays no part in the decision.
            ''' </summary>
            Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As System.Type
                Select Case typeName
                    Case "System.Data.DataTable" : Return GetType(DataTable)
                    Case "System.Version" : Return GetType(Version)
                    Case "System.Int32" : Return GetType(Integer)
                End Select
                ' Any type name not listed above aborts the whole load with a
                ' SerializationException.
                Throw New System.Runtime.Serialization.SerializationException("Unexpected type in a saved recordset: " & typeName)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Splits a multi-table SELECT into one single-table SELECT per table in its FROM list, and
    ''' returns each table's name and auto-increment column through the ByRef arguments. Example:
    ''' "SELECT a.Id, b.Name AS N FROM Orders a, Customers AS b" yields "SELECT [Id] FROM [Orders]
    ''' AS a" and "SELECT [Name] AS N FROM [Customers] AS b". It returns Nothing whenever the
    ''' statement cannot be mapped column by column to its tables.
    ''' </summary>
    Public Function SplitMultiTableSelect(ByVal sql As String, ByVal checkCachedValue As Boolean, ByRef tableNames As String(), ByRef autoIncrFieldNames As String()) As String()
        ' A repeat call with the same text returns the results cached by the last successful
        ' split, without touching the database.
        If sql = SaveCommandText AndAlso SaveSplitMultiTableSelect IsNot Nothing Then
            tableNames = SaveTableNames
            autoIncrFieldNames = SaveAutoIncrFieldNames
            Return SaveSplitMultiTableSelect
        End If

        ' With checkCachedValue set, a cache miss returns Nothing instead of parsing the statement
        ' and querying schemas.
        If checkCachedValue Then
            Return Nothing
        End If

        Dim tokens As String() = GetSqlTokens(sql, False).ToArray
        Dim tokenCount As Integer = tokens.Length
        If Not IsAnyOf(tokens(0), "select") Then
            Return Nothing
        End If
        Dim pos As Integer = 1
        If IsAnyOf(tokens(pos), "distinct") Then
            pos += 1
        End If
        ' TOP is skipped together with the token that follows it, its row count.
        If IsAnyOf(tokens(pos), "top") Then
            pos += 2
        End If

        Dim selectDict As New StringDictionary(Of String) ' Aliases -> Real names
        Dim starDict As New StringDictionary(Of List(Of String)) ' Aliases (star-selected) -> Selected columns
        Dim expressionDict As New StringDictionary(Of String)
        ' Walks the select list up to FROM. Each column is normalized to either "name" or "name As
        ' alias", then sorted by whether it is qualified with a table alias.
        Do While pos < tokenCount AndAlso Not IsAnyOf(tokens(pos), "from")
            Dim s As String = DropSquareBrackets(tokens(pos))
            pos += 1
            If s = "," Then Continue Do
            ' A qualifier split across tokens, such as "a" followed by ".Id", is joined back into
            ' "a.Id".
            If pos < tokenCount AndAlso tokens(pos).StartsWith(".") Then
                s &= DropSquareBrackets(tokens(pos))
                pos += 1
            End If

            If s.StartsWith("'") AndAlso s.EndsWith("'") AndAlso pos + 1 < tokenCount AndAlso tokens(pos) = "=" Then
                ' Skip fake Access fields, used as constants
                pos = AdvanceSqlTokenIndex(tokens, pos, ",", "from")
                Continue Do
            End If
            Dim ds As String
            ' Three shapes are accepted: a bare column; a column followed by an alias without AS;
            ' and a column, AS, alias. Anything else, such as a function call or an expression, is
            ' skipped up to the next comma or FROM and does not appear in any split query.
            If pos < tokenCount AndAlso IsAnyOf(tokens(pos), ",", "from") Then
                ds = s
            ElseIf pos + 1 < tokenCount AndAlso IsAnyOf(tokens(pos + 1), ",", "from") Then
                ' The " As " spelling written here is exactly what IndexOf(" As ") searches for
                ' when the split queries are built.
                ds = String.Format("{0} As {1}", s, tokens(pos))
                pos += 1
            ElseIf pos + 2 < tokenCount AndAlso IsAnyOf(tokens(pos), "as") AndAlso IsAnyOf(tokens(pos + 2), ",", "from") Then
                ds = String.Format("{0} As {1}", s, tokens(pos + 1))
                pos += 2
            Else
                pos = AdvanceSqlTokenIndex(tokens, pos, ",", "from")
                Continue Do
            End If
            ' "Id" goes into expressionDict for now, and "a.Id" is filed under alias "a". A name
            ' with more dots matches neither branch and is not recorded.
            Dim sParts As String() = s.Split("."c)
            If sParts.Length = 1 Then
                expressionDict.Add(s, ds)
            ElseIf sParts.Length = 2 Then
                Dim columns As List(Of String) = Nothing
                If Not starDict.TryGetValue(sParts(0), columns) Then
                    columns = New List(Of String)
                    starDict.Add(sParts(0), columns)
                End If
                columns.Add(ds)
            End If
        Loop
        ' At least one token must follow FROM, otherwise there is no table list to split.
        If pos + 1 >= tokenCount Then
            Return Nothing
        End If
        pos += 1
        ' Reads the FROM list, mapping each alias to its table name, until WHERE, GROUP, ORDER BY
        ' or UNION.
        Do While pos < tokenCount AndAlso Not IsAnyOf(tokens(pos), "where", "group", "order by", "union")
            Dim e As String = DropSquareBrackets(tokens(pos))
            ' Rebuilds dotted table names that the tokenizer split, whether the dot ends one token
            ' or starts the next.
            Do
                If e.EndsWith(".") AndAlso pos + 1 < tokenCount Then
                    pos += 1
                    e &= DropSquareBrackets(tokens(pos))
                ElseIf pos + 1 < tokenCount AndAlso tokens(pos + 1).StartsWith(".") Then
                    pos += 1
                    e &= DropSquareBrackets(tokens(pos))
                Else
                    Exit Do
                End If
            Loop
            Dim tableAlias As String = e
            If pos + 2 < tokenCount AndAlso IsAnyOf(tokens(pos + 1), "as") Then
                pos += 2
                tableAlias = tokens(pos)
            ElseIf pos + 1 < tokenCount AndAlso Not IsAnyOf(tokens(pos + 1), "on", "where", "group", "order by", "union", "left", "right", "outer", "inner", "full", "cross", "join") Then
                pos += 1
                tableAlias = tokens(pos)
            ElseIf e.Contains(".") Then
                Dim aliasParts = e.Split("."c)
                tableAlias = aliasParts(aliasParts.Length - 1)
            End If
            selectDict.Add(tableAlias, e)
            pos += 1
            If pos < tokenCount AndAlso tokens(pos) = "," Then
                pos += 1
            Else
                ' A table not followed by a comma is treated as part of a join: tokens such as an
                ' ON condition are skipped up to the next clause keyword or JOIN. After JOIN, the
                ' loop reads the next table.
                pos = AdvanceSqlTokenIndex(tokens, pos, "where", "group", "order by", "union", "join")
                If pos < tokenCount Then
                    If IsAnyOf(tokens(pos), "join") Then
                        pos += 1
                    End If
                End If
            End If
        Loop
        If pos < tokenCount AndAlso IsAnyOf(tokens(pos), "union") Then
            Throw New SyntaxErrorException("UpdateBatch doesn't support queries containing the UNION keyword.")
        End If

        ' An unqualified "*" makes every table's full column list part of the split, in place of
        ' matching unqualified names.
        Dim starFlag As Boolean = expressionDict.ContainsKey("*")
        Dim autoIncrFieldNamesList As New List(Of String)()
        ' Tables are visited in FROM order. Each table queries its own schema; unqualified columns
        ' are given to the first table that has a column of that name, and are removed once
        ' assigned.
        For Each kvp As KeyValuePair(Of String, String) In selectDict
            Dim tableAlias As String = kvp.Key
            Dim tableName As String = kvp.Value
            ' Every table gets an entry here, even one with no selected columns, so each table
            ' gets a split query. An alias used only by a qualified column and missing from FROM
            ' leaves starDict with an extra entry, and the split fails at the count check below.
            If Not starDict.ContainsKey(tableAlias) Then
                starDict.Add(tableAlias, New List(Of String))
            End If

            Dim selectCmd As String = String.Format("SELECT * FROM [{0}] WHERE 1=0", tableName)
            Dim command As DbCommand = Me.ActiveADOConnection.ServiceConnection.CreateEnrollCommand(selectCmd, CommandType.Text)
            ' The WHERE 1=0 clause plus SchemaOnly and KeyInfo return column names and key
            ' metadata without reading any rows.
            Using reader As DbDataReader = command.ExecuteReader(System.Data.CommandBehavior.SchemaOnly Or System.Data.CommandBehavior.KeyInfo)
                For i As Integer = 0 To reader.FieldCount - 1
                    ' The loop stops as soon as every unqualified column has been placed and no
                    ' star needs expanding.
                    If expressionDict.Count = 0 AndAlso Not starFlag Then
                        Exit For
                    End If
                    Dim fieldName As String = reader.GetName(i)
                    If starFlag Then
                        ' With a star, each schema column is added once, skipping names already
                        ' listed through a qualified column.
                        If Not starDict(tableAlias).Contains(fieldName) Then
                            starDict(tableAlias).Add(fieldName)
                        End If
                    Else
                        If expressionDict.ContainsKey(fieldName) Then
                            Dim expr As String = expressionDict(fieldName)
                            starDict(tableAlias).Add(expr)
                            expressionDict.Remove(fieldName)
                        End If
                    End If
                Next

                ' Takes the first auto-increment column the schema reports. If there is none, or
                ' the schema cannot be read, Nothing is recorded, so there is still exactly one
                ' entry per table, in FROM order.
                Dim autoIncrFieldName As String = Nothing
                Try
                    For Each row As DataRow In reader.GetSchemaTable().Rows
                        If CBool(row("IsAutoIncrement")) Then
                            autoIncrFieldName = CStr(row("ColumnName"))
                            Exit Try
                        End If
                    Next
                Catch ex As Exception
                    ' Can happen if exception occurs when accessing IsAutoIncrement column
                End Try
                autoIncrFieldNamesList.Add(autoIncrFieldName)
            End Using
        Next

        ' An unqualified column that no table's schema contains makes the statement unsplittable.
        If expressionDict.Count > 0 AndAlso Not starFlag Then
            Return Nothing
        End If

        If selectDict.Count <> starDict.Count Then
            Return Nothing
        End If

        Dim splitSelectList As New List(Of String)()
        For Each kvp As KeyValuePair(Of String, List(Of String)) In starDict
            Dim tableAlias As String = kvp.Key
            Dim tableName As String = selectDict(tableAlias)
            Dim columns As List(Of String) = kvp.Value
            Dim splitSelect As New System.Text.StringBuilder()
            Dim select_ As String = "SELECT"
            ' Each column is emitted as its bracketed last name part, keeping the alias when the
            ' entry has one. "b.Name As N" becomes "[Name] AS N".
            For Each e As String In columns
                Dim asIndex As Integer = e.IndexOf(" As ")
                If asIndex < 0 Then
                    Dim parts = e.Split("."c)
                    splitSelect.AppendFormat("{0} [{1}]", select_, parts(parts.Length - 1))
                Else
                    Dim parts = e.Substring(0, asIndex).Split("."c)
                    splitSelect.AppendFormat("{0} [{1}] AS {2}", select_, parts(parts.Length - 1), e.Substring(asIndex + 4))
                End If
                select_ = ","
            Next
            splitSelect.AppendFormat(" FROM [{0}]", tableName)
            ' The alias is appended only when IsAnyOf does not consider it equal to the table
            ' name.
            If Not IsAnyOf(tableName, tableAlias) Then
                splitSelect.AppendFormat(" AS {0}", tableAlias)
            End If
            splitSelectList.Add(splitSelect.ToString())
        Next

        ' The output arrays and the cache are set together, and only on success, so a failed split
        ' leaves the previous cache in place.
        tableNames = selectDict.Values.ToArray()
        autoIncrFieldNames = autoIncrFieldNamesList.ToArray
        SaveCommandText = sql
        SaveSplitMultiTableSelect = splitSelectList.ToArray()
        SaveTableNames = tableNames
        SaveAutoIncrFieldNames = autoIncrFieldNames
        Return SaveSplitMultiTableSelect
    End Function

    ''' <summary>
    ''' Converts between the recordset and the VB6 variant wrapper through VB6Variant's generic
    ''' conversion helpers.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal var As VB6Variant) As ADORecordset
        Return VB6Variant.ConvertToType(Of ADORecordset)(var)
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADORecordset) As VB6Variant
        Return VB6Variant.ConvertFromType(obj)
    End Operator

End Class

''' <summary>
''' Implements a stream on an in-memory buffer. The object counts as open exactly while Stream is
''' not Nothing, and every data member except the Charset, LineSeparator, Mode and Type settings
''' requires it to be open.
''' </summary>
<VB6Object("ADODB.Stream")>
<ProgId("ADOLibrary.Stream")>
Public Class ADOStream

    ''' <summary>
    ''' Nothing means the stream is closed. State, and therefore CheckIsOpen and CheckIsClosed, are
    ''' derived only from this field.
    ''' </summary>
    Friend Stream As MemoryStream
    Dim Reader As StreamReader
    Dim Writer As StreamWriter
    Dim m_Charset As String = "Unicode"
    Dim m_LineSeparator As ADOLineSeparatorEnum = ADOLineSeparatorEnum.adCRLF
    Dim m_Mode As ADOConnectModeEnum = ADOConnectModeEnum.adModeUnknown
    Dim m_Type As ADOStreamTypeEnum = ADOStreamTypeEnum.adTypeText

    Private Sub CheckIsOpen()
        If (State And ADOObjectStateEnum.adStateOpen) = 0 Then ADOException.ObjectIsClosed()
    End Sub
    Private Sub CheckIsClosed()
        If State And ADOObjectStateEnum.adStateOpen Then ADOException.ObjectIsOpen()
    End Sub

    Public Property Charset() As String
        Get
            Return m_Charset
        End Get
        Set(ByVal value As String)
            value = FixNullString(value)
            ' Only "Unicode" or "Ascii" are accepted, in any letter case; any other value raises
            ' an error and leaves the current charset unchanged.
            If Not System.Text.RegularExpressions.Regex.IsMatch(value, "^(Unicode|Ascii)$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then ADOException.WrongArgument()
            m_Charset = value
        End Set
    End Property

    Public Property LineSeparator() As ADOLineSeparatorEnum
        Get
            Return m_LineSeparator
        End Get
        Set(ByVal value As ADOLineSeparatorEnum)
            m_LineSeparator = value
        End Set
    End Property

    Public Property Mode() As ADOConnectModeEnum
        Get
            Return m_Mode
        End Get
        Set(ByVal value As ADOConnectModeEnum)
            m_Mode = value
        End Set
    End Property

    Public Property Type() As ADOStreamTypeEnum
        Get
            Return m_Type
        End Get
        Set(ByVal value As ADOStreamTypeEnum)
            m_Type = value
        End Set
    End Property

    Public ReadOnly Property State() As ADOObjectStateEnum
        Get
            If Stream Is Nothing Then Return ADOObjectStateEnum.adStateClosed Else Return ADOObjectStateEnum.adStateOpen
        End Get
    End Property

    Public ReadOnly Property EOS() As Boolean
        Get
            CheckIsOpen()
            ' True once the position has reached or passed the buffer's length. That includes an
            ' empty stream, which is at its end as soon as it opens.
            Return Stream.Position >= Stream.Length
        End Get
    End Property

    Public Property Position() As Integer
        Get
            CheckIsOpen()
            ' The Long position is narrowed with CInt, which throws an overflow error past the
            ' Integer range.
            Return CInt(Stream.Position)
        End Get
        Set(ByVal value As Integer)
            CheckIsOpen()
            Stream.Position = value
        End Set
    End Property

    Public ReadOnly Property Size() As Integer
        Get
            CheckIsOpen()
            Return CInt(Stream.Length)
        End Get
    End Property

    Public Sub Cancel()
        VB6Errors.UnsupportedMember(Me, "The Stream.Cancel method isn't supported.")
    End Sub

    Public Sub Close()
        CheckIsOpen()
        Stream.Close()
        ' Clearing the field marks the object closed, so Open may be called again.
        Stream = Nothing
    End Sub

    Public Sub Flush()
        CheckIsOpen()
        Stream.Flush()
    End Sub

    ''' <summary>
    ''' Every open starts with a new, empty buffer; source, mode and options do not change its
    ''' contents. Credentials raise an error.
    ''' </summary>
    Public Sub Open(Optional ByVal source As Object = Nothing, Optional ByVal mode As ADOConnectModeEnum = ADOConnectModeEnum.adModeUnknown, Optional ByVal options As ADOStreamOpenOptionsEnum = ADOStreamOpenOptionsEnum.adOpenStreamUnspecified, Optional ByVal userName As String = Nothing, Optional ByVal password As String = Nothing)
        source = GetRealValue(source)
        CheckIsClosed()
        If userName IsNot Nothing OrElse password IsNot Nothing Then Throw New ArgumentException("Username and Password optional arguments aren't supported.")
        Stream = New MemoryStream()
    End Sub

    Public Sub LoadFromFile(ByVal fileName As String)
        CheckIsOpen()
        ' The buffer is replaced with the file's bytes, and the position starts at 0.
        Stream = New MemoryStream(File.ReadAllBytes(fileName))
    End Sub

    ''' <summary>
    ''' With adSaveCreateNotExist, an existing file is an error; any other option deletes and
    ''' rewrites it. The whole buffer is saved, whatever the current position.
    ''' </summary>
    Public Sub SaveToFile(ByVal fileName As String, Optional ByVal options As ADOSaveOptionsEnum = ADOSaveOptionsEnum.adSaveCreateNotExist)
        CheckIsOpen()
        If File.Exists(fileName) Then
            If options = ADOSaveOptionsEnum.adSaveCreateNotExist Then
                ADOException.WriteToFileFailed()
            Else
                File.Delete(fileName)
            End If
        End If
        File.WriteAllBytes(fileName, Stream.ToArray)
    End Sub

    ''' <summary>
    ''' -1 copies the whole source buffer, independent of its position. A positive count copies up
    ''' to that many bytes from the source's current position and advances it. 0 copies nothing.
    ''' Writes go to the destination's current position.
    ''' </summary>
    Public Sub CopyTo(ByVal destStream As ADOStream, Optional ByVal charNumber As Integer = -1)
        If destStream Is Nothing OrElse destStream.Stream Is Nothing OrElse charNumber < -1 Then ADOException.WrongArgument()
        If charNumber = -1 Then
            Stream.WriteTo(destStream.Stream)
        ElseIf charNumber > 0 Then
            Dim buffer As Byte() = New Byte(charNumber - 1) {}
            Dim count As Integer = Stream.Read(buffer, 0, charNumber)
            destStream.Stream.Write(buffer, 0, count)
        End If
    End Sub

    ''' <summary>
    ''' A negative count reads everything from the position on. A larger count is clamped to what
    ''' remains: at position 8 of 10, Read(5) returns 2 bytes. At the end, Read(-1) returns an empty
    ''' array, while a positive count returns Nothing.
    ''' </summary>
    Public Function Read(Optional ByVal numBytes As Integer = -1) As Object
        CheckIsOpen()
        If Stream Is Nothing Then Return Nothing
        Dim readBytes As Integer = CInt(Stream.Length - Me.Position)
        If numBytes < 0 Then
            numBytes = readBytes
        ElseIf numBytes > readBytes Then
            numBytes = readBytes
            If numBytes <= 0 Then Return Nothing
        End If
        Dim arr As Byte() = New Byte(numBytes - 1) {}
        Stream.Read(arr, 0, numBytes)
        Return arr
    End Function

    Public Sub Write(ByVal buffer As Object)
        CheckIsOpen()
        If Stream Is Nothing Then Return
        ' Only values that convert to a Byte array are written, at the current position,
        ' overwriting or extending the buffer. Other values write nothing and raise no error.
        Dim arr As Byte() = TryCast(FromVB6VariantType(buffer), Byte())
        If arr IsNot Nothing Then Stream.Write(arr, 0, arr.Length)
    End Sub

    Public Sub SetEOS()
        ' Truncates the buffer at the current position, discarding everything after it.
        Stream.SetLength(Stream.Position)
    End Sub

    ' numChars: -1 (adReadAll) reads to the end, -2 (adReadLine) up to the line separator,
    ' which is passed over but not returned, any other count that many characters. Only what
    ' is returned or passed over is consumed.
    Public Function ReadText(Optional ByVal numChars As Integer = -1) As String
        CheckIsOpen()
        Dim start As Long = Stream.Position
        ' Decodes every remaining byte, then moves the position back to start plus the byte length
        ' of the consumed text. In Unicode, "ab" + CRLF + "cd" read with -2 returns "ab" and
        ' leaves the position at 8: four characters of two bytes each.
        Dim b As Byte() = DirectCast(Read(-1), Byte())
        Dim res As String = CharsetEncoding.GetString(b)
        Dim used As String = res
        If numChars = -2 Then
            Dim i As Integer = res.IndexOf(LineSeparatorText)
            If i >= 0 Then used = res.Substring(0, i + LineSeparatorText.Length) : res = res.Substring(0, i)
        ElseIf numChars >= 0 AndAlso numChars < res.Length Then
            res = res.Substring(0, numChars) : used = res
        End If
        Stream.Position = start + CharsetEncoding.GetByteCount(used)
        Return res
    End Function
    Public Sub SkipLine()
        ReadText(-2)
    End Sub
    Public Sub WriteText(ByVal data As String, Optional ByVal options As ADOStreamWriteEnum = ADOStreamWriteEnum.adWriteChar)
        CheckIsOpen()
        ' adWriteLine ends the text with the line separator.
        If options = ADOStreamWriteEnum.adWriteLine Then data &= LineSeparatorText
        ' Text is encoded with the current Charset, and Write places it at the current position.
        Dim b As Byte() = CharsetEncoding.GetBytes(data)
        Write(b)
    End Sub

    ' Text is read and written in the encoding that Charset names: Unicode (UTF-16) or Ascii.
    Private ReadOnly Property CharsetEncoding As System.Text.Encoding
        Get
            ' Any charset that IsAnyOf does not match to "Ascii" falls back to UTF-16, the
            ' default.
            If IsAnyOf(m_Charset, "Ascii") Then Return System.Text.Encoding.ASCII
            Return System.Text.Encoding.Unicode
        End Get
    End Property

    Private ReadOnly Property LineSeparatorText As String
        Get
            ' adCRLF and any value not listed here give CRLF.
            Select Case m_LineSeparator
                Case ADOLineSeparatorEnum.adLF : Return vbLf
                Case ADOLineSeparatorEnum.adCR : Return vbCr
                Case Else : Return vbCrLf
            End Select
        End Get
    End Property

    Public Shared Widening Operator CType(ByVal var As VB6Variant) As ADOStream
        Return VB6Variant.ConvertToType(Of ADOStream)(var)
    End Operator
    Public Shared Widening Operator CType(ByVal obj As ADOStream) As VB6Variant
        Return VB6Variant.ConvertFromType(obj)
    End Operator
End Class

#Region "Binding classes"
''' <summary>
''' Records one binding between a data field and a property of a bound object. DataChanged becomes
''' True when that object raises BoundPropertyChanged for the bound property name.
''' </summary>
<VB6Object("MSBind.Binding")> _
Public Class VB6Binding

    Friend BindingCollection As VB6BindingCollection
    Dim m_DataChanged As Boolean
    Dim m_DataField As String
    Dim m_DataFormat As Object
    Dim m_Key As String
    Dim m_Object As Object
    ''' <summary>
    ''' Because the field is declared WithEvents, assigning it detaches the handler from the
    ''' previous object and attaches it to the new one.
    ''' </summary>
    Dim WithEvents BoundObject As IVB6SimpleBoundClass
    Dim m_PropertyName As String

    Public Property DataChanged() As Boolean
        Get
            Return m_DataChanged
        End Get
        Set(ByVal value As Boolean)
            m_DataChanged = value
        End Set
    End Property

    Public Property DataField() As String
        Get
            Return m_DataField
        End Get
        Set(ByVal value As String)
            m_DataField = value
        End Set
    End Property

    Public Property DataFormat() As Object
        Get
            Return m_DataFormat
        End Get
        Set(ByVal value As Object)
            m_DataFormat = value
        End Set
    End Property

    Public Property Key() As String
        Get
            Return m_Key
        End Get
        Set(ByVal value As String)
            m_Key = value
        End Set
    End Property

    Public Property [Object]() As Object
        Get
            Return m_Object
        End Get
        Set(ByVal value As Object)
            m_Object = value
            ' An object that does not implement IVB6SimpleBoundClass leaves BoundObject as
            ' Nothing, so its changes never set DataChanged.
            BoundObject = TryCast(value, IVB6SimpleBoundClass)
        End Set
    End Property

    Public Property PropertyName() As String
        Get
            Return m_PropertyName
        End Get
        Set(ByVal value As String)
            m_PropertyName = value
        End Set
    End Property

    Private Sub BoundObject_BoundPropertyChanged(ByVal sender As Object, ByVal e As BoundPropertyChangedEventArgs) Handles BoundObject.BoundPropertyChanged
        ' Changes to other properties are ignored. Nothing in this class sets the flag back to
        ' False.
        If e.PropertyName = PropertyName Then DataChanged = True
    End Sub

    Public Shared Widening Operator CType(ByVal var As VB6Variant) As VB6Binding
        Return VB6Variant.ConvertToType(Of VB6Binding)(var)
    End Operator
    Public Shared Widening Operator CType(ByVal obj As VB6Binding) As VB6Variant
        Return VB6Variant.ConvertFromType(obj)
    End Operator
End Class

''' <summary>
''' Adds no members of its own; it carries VB6Binding's behavior under a second VB6 object name.
''' </summary>
<VB6Translate("VB6Binding", VB6WarningID.None, MemberNameCS:="VB6Binding"), VB6Object("MSBind.DBinding")> _
Public Class VB6DBinding
    Inherits VB6Binding

End Class
#End Region
