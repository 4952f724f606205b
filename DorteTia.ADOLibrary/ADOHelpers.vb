' Provides shared helpers for an ADO-style data library: regular expressions that recognize and
' tokenize SQL text, editing of Access-style name=value; attribute strings, reflection-based
' property access, argument checks, and mappings between ADO data type codes, .NET types, DbType
' and provider type enumerations. The regexes are exposed through read-only properties, so each
' thread builds its own compiled Regex on first use. BuildSelectStatement, EvalStatementKind and
' the token-based parsing functions build on those regexes. ConvertToDatabaseValue relies on
' IsStringType, IsNumericType and IsDateType, and finally on GetRealValue, to turn VB6 Null, Empty
' and wrapper values into values a provider accepts. The adapter and command builder factories
' choose their concrete class from the runtime type of the command or adapter passed in.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Threading
Imports System.Reflection
Imports System.IO

Imports System.Data
Imports System.Data.Common
Imports OleDbTypeEnum = System.Data.OleDb.OleDbType
Imports SqlDbTypeEnum = System.Data.SqlDbType
Imports OdbcTypeEnum = System.Data.Odbc.OdbcType
Imports OracleTypeEnum = System.Data.OracleClient.OracleType

Imports DorteTia.VB6Library


' ===============================================================================
' ADOHelpers
' ===============================================================================
Partial Friend Module ADOHelpers

#Region "Regular Expression Patterns"
    ''' <summary>
    ''' Quoted strings and #...# literals are alternatives in the same group, so a question mark
    ''' inside them is consumed as part of the longer match; callers keep only matches whose qm text
    ''' is exactly "?". Example: in WHERE a = ? AND b = '?' the group yields "?" once and "'?'"
    ''' once.
    ''' </summary>
    Const QuestionMarkPattern As String = "(?<qm>"".*?""|'.*?'|#.*?#|\?)"
    ''' <summary>
    ''' Matches a field reference, either a bracketed name or a word with one optional dot-qualified
    ''' part, such as [ORDER DATE] or o.Id; the negative lookahead refuses a match at a position
    ''' where one of the listed keywords begins.
    ''' </summary>
    Const FieldPattern As String = "(?!(and|or|select|from|where|join))(\[[A-Z0-9_. ]+\]|\b\w+(\.\w+)?\b)"
    ''' <summary>
    ''' Comparison operator with surrounding whitespace; "&lt;" is listed before "&lt;=", but the
    ''' engine backtracks into the alternation when the rest of the combined pattern fails, so
    ''' "&lt;=" and "&gt;=" still match.
    ''' </summary>
    Const OperatorPattern As String = "\s*(=|<>|<|<=|>|>=|\bLIKE\b)\s*"
    ''' <summary>
    ''' Classifies each token of parameterized SQL through a named group (and, cmp, keyw, fn, betw,
    ''' in, str, item), while the punctuation ? ( ) , ; matches with no named group. Keywords and
    ''' "name(" calls are tried before the generic item alternative. Example: WHERE Price BETWEEN ?
    ''' AND ? yields keyw WHERE, item Price, betw BETWEEN, ?, and AND, ?.
    ''' </summary>
    Const reParamPattern As String = "([?(),;]|\b(?<and>AND|OR)\b|(?<cmp>=|<>|<=|<|>=|>|\bLIKE\b)|\b(?<keyw>SELECT|DELETE(\s+FROM)?|UPDATE|INSERT(\s+INTO)?|EXEC(UTE)?|AS|WITH|TOP|FROM|SET|VALUES|WHERE|ORDER|GROUP|HAVING)\b|(?<fn>\b\w+\()|(?<betw>\bBETWEEN\b)|(?<in>\b(NOT\s+)?IN\s*\()|(?<str>'.*?'|"".*?""|{.*?})|(?<item>#.+?#|\[.*?\]|\b\w+(\.\w*)?(\..+?)?\b))"

    ' thread-safe property (Visual Studio 2005 supports ThreadStaticAttribute on fields only)
    <ThreadStatic()> Dim m_reSelect, m_reWhere, m_reOrder, m_reAction As Regex
    ''' <summary>
    ''' Backing fields for the regex properties below. ThreadStatic gives each thread its own slot,
    ''' and such a field starts out Nothing on every thread except the one that ran its initializer,
    ''' so the properties create each Regex lazily instead of relying on initializers.
    ''' </summary>
    <ThreadStatic()> Dim m_reQuestionMark, m_reQuestionMarkPlusFieldInfo, m_reSplitSql, m_reSqlStmt, m_reSqlStmtSpace As Regex
    <ThreadStatic()> Dim m_reGetSet, m_reSelectSql, m_reNumericTypes, m_reTextTypes As Regex
    <ThreadStatic()> Dim m_reParam, m_reNumericScale, m_reParamSigned, m_reSqlCommand, m_reSqlView As Regex
    <ThreadStatic()> Dim m_reSpace, m_reEqualOrSemicolon, m_reSelectTop, m_reToken, m_reNumber As Regex

    ''' <summary>
    ''' True for text that starts, after optional whitespace, with SELECT and contains FROM
    ''' somewhere later; Singleline lets FROM sit on a later line. Example: SELECT 1 with no FROM
    ''' does not match.
    ''' </summary>
    Private ReadOnly Property reSelect() As Regex
        Get
            ' The first call on a thread builds the compiled Regex and caches it in that thread's
            ' field; later calls on the same thread reuse it. Every property below follows the
            ' same pattern.
            If m_reSelect Is Nothing Then
                m_reSelect = New Regex( _
                    "^\s*SELECT\b.+?\bFROM\b", RegexOptions.Compiled Or _
                    RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            End If
            Return m_reSelect
        End Get
    End Property

    Private ReadOnly Property reWhere() As Regex
        Get
            If m_reWhere Is Nothing Then
                ' Finds the first whole-word WHERE anywhere in the text, in any case;
                ' BuildSelectStatement uses the end of this match as the place to insert an extra
                ' filter.
                m_reWhere = New Regex("\bWHERE\b", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
            End If
            Return m_reWhere
        End Get
    End Property

    Private ReadOnly Property reOrder() As Regex
        Get
            If m_reOrder Is Nothing Then
                ' Matches an ORDER BY list of one or more keys, each a bracketed name or a run
                ' without spaces or commas, each optionally followed by a direction. Example:
                ' ORDER BY [Last Name] DESC, Id matches in full, so a replace swaps the whole
                ' clause.
                m_reOrder = New Regex( _
                    "\bORDER\s+BY\s+(\[[^\]]+\]|[^ ,]+)(\s+(ASCENDING|DESCENDING|ASC|DESC))?(\s*,\s*(\[[^\]]+\]|[^ ,]+)(\s+(ASCENDING|DESCENDING|ASC|DESC))?)*", _
                     RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            End If
            Return m_reOrder
        End Get
    End Property

    Private ReadOnly Property reAction() As Regex
        Get
            If m_reAction Is Nothing Then
                ' The keyword must come first after optional whitespace and stand as a whole word,
                ' in any case; a statement that merely contains INSERT later on does not match.
                m_reAction = New Regex("^\s*(INSERT|DELETE|UPDATE|SET|CREATE|ALTER)\b", _
                    RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            End If
            Return m_reAction
        End Get
    End Property

    Private ReadOnly Property reQuestionMark() As Regex
        Get
            If m_reQuestionMark Is Nothing Then
                m_reQuestionMark = New Regex(QuestionMarkPattern, RegexOptions.Compiled Or RegexOptions.Singleline)
            End If
            Return m_reQuestionMark
        End Get
    End Property

    Private ReadOnly Property reQuestionMarkPlusFieldInfo() As Regex
        Get
            If m_reQuestionMarkPlusFieldInfo Is Nothing Then
                ' Wraps the placeholder pattern with an optional field and operator before it
                ' (group pre) and an optional operator and field after it (group post). Example:
                ' Price >= ? gives pre = Price, and ? = Qty gives post = Qty.
                m_reQuestionMarkPlusFieldInfo = New Regex( _
                    String.Format("((?<pre>{0}){1})?{2}({1}(?<post>{0}))?", FieldPattern, OperatorPattern, QuestionMarkPattern), _
                    RegexOptions.Compiled Or RegexOptions.Singleline)
            End If
            Return m_reQuestionMarkPlusFieldInfo
        End Get
    End Property

    Private ReadOnly Property reSplitSql() As Regex
        Get
            If m_reSplitSql Is Nothing Then
                ' Each match is a run of quoted strings and of characters other than semicolons
                ' and quotes; the semicolon itself is never matched, so it works as the separator
                ' while semicolons inside quotes stay in place. Example: a;b 'x;y' yields a and b
                ' 'x;y'.
                m_reSplitSql = New Regex("(""[^""]*""|'[^']*'|[^;""']+)+", RegexOptions.Compiled Or RegexOptions.Singleline)
            End If
            Return m_reSplitSql
        End Get
    End Property

    Private ReadOnly Property reSqlStmt() As Regex
        Get
            If m_reSqlStmt Is Nothing Then
                ' Tokens are quoted strings, bracketed names, single punctuation characters, the
                ' phrase order by with exactly one space, and runs of word characters, dots and
                ' asterisks; whitespace is skipped.
                m_reSqlStmt = New Regex("("".*?""|'.*?'|\[.*?\]|[,()=;]|order by|[\w.*]+)", _
                    RegexOptions.Compiled Or RegexOptions.IgnoreCase)
            End If
            Return m_reSqlStmt
        End Get
    End Property

    Private ReadOnly Property reSqlStmtSpace() As Regex
        Get
            If m_reSqlStmtSpace Is Nothing Then
                ' Same alternatives as reSqlStmt plus whitespace runs, so joining the tokens keeps
                ' the spacing between them; GetStrictSelectText depends on this.
                m_reSqlStmtSpace = New Regex("("".*?""|'.*?'|\[.*?\]|[,()=;]|order by|[\w.*]+|\s+)", _
                    RegexOptions.Compiled Or RegexOptions.IgnoreCase)
            End If
            Return m_reSqlStmtSpace
        End Get
    End Property

    Friend ReadOnly Property reGetSet() As Regex
        Get
            If m_reGetSet Is Nothing Then
                ' Matches the get_ and set_ prefixes of .NET property accessor method names.
                m_reGetSet = New Regex("^(get_|set_)", RegexOptions.Compiled)
            End If
            Return m_reGetSet
        End Get
    End Property

    Friend ReadOnly Property reSelectSql() As Regex
        Get
            If m_reSelectSql Is Nothing Then
                ' Accepts a whole string that is a SELECT statement, a bracketed name, or a single
                ' token without whitespace, ignoring surrounding whitespace.
                m_reSelectSql = New Regex("^\s*(SELECT\b.+|\[.+\]|\S+)\s*$", _
                    RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            End If
            Return m_reSelectSql
        End Get
    End Property

    Friend ReadOnly Property reNumericTypes() As Regex
        Get
            If m_reNumericTypes Is Nothing Then
                ' Matches lowercase numeric type names with an optional parenthesized suffix, such
                ' as decimal(18,2); the match is case-sensitive.
                m_reNumericTypes = New Regex("^(int|smallint|decimal|numeric|money|smallmoney|float|real|)(\(.+\))?$", RegexOptions.Compiled)
            End If
            Return m_reNumericTypes
        End Get
    End Property

    Friend ReadOnly Property reTextTypes() As Regex
        Get
            If m_reTextTypes Is Nothing Then
                ' Exact, case-sensitive match for the long text and image type names only.
                m_reTextTypes = New Regex("^(text|ntext|image)$", RegexOptions.Compiled)
            End If
            Return m_reTextTypes
        End Get
    End Property

    Friend ReadOnly Property reParam() As Regex
        Get
            If m_reParam Is Nothing Then
                m_reParam = New Regex(reParamPattern, _
                    RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            End If
            Return m_reParam
        End Get
    End Property

    Friend ReadOnly Property reNumericScale() As Regex
        Get
            If m_reNumericScale Is Nothing Then
                ' Matches Type.FullName strings of the fixed-size integer types, Boolean, Byte,
                ' SByte, String and DateTime.
                m_reNumericScale = New Regex("^System\.(U?Int(16|32|64)|Boolean|S?Byte|String|DateTime)$", RegexOptions.Compiled)
            End If
            Return m_reNumericScale
        End Get
    End Property

    Friend ReadOnly Property reParamSigned() As Regex
        Get
            If m_reParamSigned Is Nothing Then
                ' Matches Type.FullName strings of the signed integer and floating-point numeric
                ' types.
                m_reParamSigned = New Regex("^System\.(Int16|Int32|Int64|Single|Double|Decimal)$", RegexOptions.Compiled)
            End If
            Return m_reParamSigned
        End Get
    End Property

    Friend ReadOnly Property reSqlCommand() As Regex
        Get
            If m_reSqlCommand Is Nothing Then
                ' Requires whitespace after the leading keyword, so text consisting of a bare
                ' SELECT with nothing after it does not match.
                m_reSqlCommand = New Regex("^\s*(SELECT|INSERT|DELETE|UPDATE|EXEC|CREATE|ALTER)\s+", _
                    RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            End If
            Return m_reSqlCommand
        End Get
    End Property

    Friend ReadOnly Property reSqlView() As Regex
        Get
            If m_reSqlView Is Nothing Then
                ' Matches a single token with no whitespace or a bracketed name that may contain
                ' spaces.
                m_reSqlView = New Regex("^(\S+|\[.+\])$", RegexOptions.Compiled Or RegexOptions.Singleline)
            End If
            Return m_reSqlView
        End Get
    End Property

    Friend ReadOnly Property reSpace() As Regex
        Get
            If m_reSpace Is Nothing Then
                m_reSpace = New Regex("\s", RegexOptions.Compiled)
            End If
            Return m_reSpace
        End Get
    End Property

    Friend ReadOnly Property reEqualOrSemicolon() As Regex
        Get
            If m_reEqualOrSemicolon Is Nothing Then
                m_reEqualOrSemicolon = New Regex("=|;", RegexOptions.Compiled)
            End If
            Return m_reEqualOrSemicolon
        End Get
    End Property

    Friend ReadOnly Property reSelectTop() As Regex
        Get
            If m_reSelectTop Is Nothing Then
                ' Captures an optional TOP n in group top. Example: SELECT TOP 10 * FROM t gives
                ' top = 10, while SELECT * FROM t still matches with the group empty.
                m_reSelectTop = New Regex("^SELECT(\s+TOP\s+(?<top>\d+))?\s+", _
                    RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            End If
            Return m_reSelectTop
        End Get
    End Property

    Friend ReadOnly Property reToken() As Regex
        Get
            If m_reToken Is Nothing Then
                ' General tokenizer: quoted strings, #...# literals, bracketed names, runs of
                ' comparison characters, signed numbers with optional separators and E or D
                ' exponents, words, parentheses, then any other non-space run. Alternatives are
                ' tried in order, so 12.5 is read as one number rather than as two words.
                m_reToken = New Regex("(?<qm>"".*?""|'.*?'|#.*?#|\[.*?\]|[=<>]+|[+-]?(\d*[,\.])*\d+([EeDd][+-]?\d+)?|\w+|\(|\)|\S+)", _
                    RegexOptions.Compiled Or RegexOptions.Singleline)
            End If
            Return m_reToken
        End Get
    End Property

    Friend ReadOnly Property reNumber() As Regex
        Get
            If m_reNumber Is Nothing Then
                ' Finds a number anywhere in the text, not anchored. Example: -1,234.5E3 matches
                ' in full, and a D exponent such as 2D5 is accepted too.
                m_reNumber = New Regex("[+-]?(\d*[,\.])*\d+([EeDd][+-]?\d+)?", RegexOptions.Compiled)
            End If
            Return m_reNumber
        End Get
    End Property
#End Region


#Region "String Manipulation Helpers"
    ''' <summary>
    ''' Shared by all threads, unlike the fields above; EmbedInSquareBrackets uses it to tell
    ''' whether a name consists of word characters only.
    ''' </summary>
    Private reIdentifier As New Regex("^\w+$")

    ' check for nothing string (can be an ADOFieldEx representing a One-to-Many field)
    Function FixNullString(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value
    End Function

    ' check for nothing string (can be an ADODatabase property)
    Function FixNullString(ByVal value As Object) As String
        ' The argument is unwrapped from a VB6 wrapper first, so a VB6Variant holding a String is
        ' accepted; any other resulting type goes to WrongArgument.
        value = GetRealValue(value)
        If Not TypeOf value Is String Then ADOException.WrongArgument()
        Return FixNullString(DirectCast(value, String))
    End Function

    ' check if a string is equal to a list of strings
    Function IsAnyOf(ByVal search As String, ByVal ParamArray values() As String) As Boolean
        ' The comparison ignores case, so IsAnyOf("Where", "where", "group") is True; an empty
        ' list gives False.
        For i As Integer = 0 To values.Length - 1
            If String.Compare(search, values(i), True) = 0 Then Return True
        Next
        Return False
    End Function

    ' remove the square brackets that might wrap an identifier
    Function DropSquareBrackets(ByVal text As String) As String
        ' Strips one pair only when both ends are present: [Order Details] becomes Order Details,
        ' while [Name is returned unchanged.
        If text.StartsWith("[") AndAlso text.EndsWith("]") Then
            Return text.Substring(1, text.Length - 2)
        End If
        Return text
    End Function

    ' embed a name in square braces if it is not a simple identifier
    Function EmbedInSquareBrackets(ByVal text As String) As String
        ' Any character outside letters, digits and underscore triggers bracketing: Order Details
        ' becomes [Order Details], while Orders is returned as is.
        If Not reIdentifier.IsMatch(text) Then
            Return "[" & text & "]"
        End If
        Return text
    End Function

    ' use reflection to get a property (returns defaultValue for any reflection error)
    Function GetProperty(ByVal obj As Object, ByVal propertyName As String, _
        Optional ByVal defaultValue As Object = Nothing) As Object
        If obj Is Nothing Then Return defaultValue
        Try
            ' get the first public property with the specified name
            Dim pi As PropertyInfo = obj.GetType().GetProperty(propertyName)
            ' A missing property gives defaultValue; Type.GetProperty throws when several public
            ' properties share the name, as with a shadowed property, and the Catch turns that and
            ' any getter exception into defaultValue too.
            If pi Is Nothing Then Return defaultValue
            ' GetValue is called without index arguments, so an indexed property throws here and
            ' the caller receives defaultValue.
            Return pi.GetValue(obj, Nothing)
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ' use reflection to set property value (returns false for any reflection error)
    Function SetProperty(ByVal obj As Object, ByVal propertyName As String, ByVal val As Object) As Boolean
        If obj Is Nothing Then Return False
        Try
            ' get the first public property with the specified name (don't inherit)
            Dim pi As PropertyInfo = Nothing
            ' Walking from the runtime type up through BaseType with DeclaredOnly finds the most
            ' derived declaration first, which avoids the ambiguity error a plain GetProperty
            ' raises when a property is shadowed.
            Dim tp As Type = obj.GetType()
            While pi Is Nothing AndAlso tp IsNot Nothing
                pi = tp.GetProperty(propertyName, BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Public)
                tp = tp.BaseType
            End While
            If pi Is Nothing Then Return False

            ' convert the val parameter to the type that the setter wants to avoid possible exceptions
            If pi.PropertyType Is GetType(Boolean) Then
                ' The conversion is chosen by the property type: Boolean through CBool, enums
                ' through CInt, other IConvertible types through Convert.ChangeType. Example: the
                ' string "42" for an Integer property becomes 42, while a value that cannot
                ' convert lands in the Catch and yields False.
                val = CBool(val)
            ElseIf pi.PropertyType.IsEnum Then
                val = CInt(val)
            ElseIf GetType(IConvertible).IsAssignableFrom(pi.PropertyType) Then
                val = Convert.ChangeType(val, pi.PropertyType)
            End If

            pi.SetValue(obj, val, Nothing)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Text Manipulation Helpers"
    ' placeholders {n} are replaced with vbCrLf
    Friend Function FormatSql(ByVal text As String, ByVal ParamArray args() As Object) As String
        ' embed vbCrLf in the SQL text
        text = text.Replace("{n}", vbCrLf)

        ' apply formatting
        Return String.Format(text, args)
    End Function

    ' make a relative path absolute, based on the current directory
    Function GetAbsolutePath(ByVal fileName As String) As String
        ' Relative names are resolved against Environment.CurrentDirectory at call time, so the
        ' result follows any change of the process's current directory. Example: data\db.mdb with
        ' current directory C:\App gives C:\App\data\db.mdb.
        If Not Path.IsPathRooted(fileName) Then
            fileName = Path.Combine(Environment.CurrentDirectory, fileName)
        End If
        Return fileName
    End Function

#Region "Attribute Manipulation"
    ' get Access-style attributes embedded into a string (may return Nothing)
    '   attribute pattern: name=value;
    '       text: the string to parse
    '       name: attribute name
    Function GetAttribute(ByVal text As String, ByVal name As String, _
            Optional ByVal alternateName As String = Nothing) As String
        ' The lookbehind ties the name to the start of the text or to the position after a
        ' semicolon, spaces are allowed around =, and the value is either a double-quoted string,
        ' quotes kept, or the shortest run up to the next semicolon or the end. Example:
        ' Provider=X; Data Source=db.mdb with name data source returns db.mdb.
        Dim rx As String = "(?<=^|;)\s*" & name & "\s*=\s*(?<value>("".*?""|.+?))\s*(;|$)"
        Dim m As Match = Regex.Match(text, rx, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' try first with the current name
        If m.Success Then
            Return m.Groups("value").Value
        ElseIf Not String.IsNullOrEmpty(alternateName) Then
            ' try with the alternate name
            Return GetAttribute(text, alternateName)
        End If
        ' Nothing means neither name matched; the recursive lookup for alternateName passes no
        ' further alternate, so at most two names are tried.
        Return Nothing
    End Function

    ' get Access-style attributes embedded into a string 
    '   attribute pattern: name=value;
    '       attributeValue: value of the attribute (if found)
    '       text: the string to parse 
    '       name: attribute name
    Function TryGetAttribute(ByRef attributeValue As String, ByVal text As String, _
            ByVal name As String, Optional ByVal alternateName As String = Nothing) As Boolean
        ' attributeValue is written only on success, so a default the caller placed in it survives
        ' a missing attribute.
        Dim value As String = GetAttribute(text, name, alternateName)
        If value IsNot Nothing Then
            attributeValue = value
            Return True
        End If
        Return False
    End Function

    ' remove a named attribute from a string
    Sub ClearAttribute(ByRef text As String, ByVal name As String)
        ' Uses the same name and value rules as GetAttribute and removes the trailing semicolon as
        ' well. Example: A=1;B=2; with name A becomes B=2;.
        Dim rx As String = "(?<=^|;)\s*" & name & "\s*=\s*(?<value>)(""" & _
            ".*?""|.+?)\s*(;|$)"
        text = Regex.Replace(text, rx, "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Sub

    ' set or replace an attribute embedded into a string 
    '   attribute pattern: name=value;
    '       text: the string to parse
    '       name: attribute name
    '       objValue: attribute value
    ' return the updated value of the Access-style attribute
    Function SetAttribute(ByRef text As String, ByVal name As String, ByVal objValue As Object) As String
        ' format the attribute (values with spaces are not embedded in quotes)
        Dim value As String = objValue.ToString()
        ' An empty value produces an empty replacement, so setting "" removes an existing
        ' attribute and appends nothing when it is absent; objValue must not be Nothing, since
        ' ToString is called on it.
        Dim attr As String = CStr(IIf(value.Length > 0, name & "=" & value & ";", ""))
        ' Unlike GetAttribute, quoted values get no special treatment here: the value is the
        ' shortest run up to the next semicolon or the end.
        Dim rx As String = "(?<=(^|;)\s*)" & name & "\s*=\s*.+?\s*(?<end>;|$)"
        Dim m As Match = Regex.Match(text, rx, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' if an attribute is present, replace it
        If m.Success Then
            ' Example: A=1;B=2; with A set to 5 becomes A=5;B=2;, because the matched attribute
            ' includes its own semicolon.
            text = Regex.Replace(text, rx, attr, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ElseIf value.Length > 0 Then
            ' if the attribute is not present, append it
            If Not text.EndsWith(";") Then text &= ";"
            ' Example: A=1 with B set to 2 first gains the missing separator and becomes A=1;B=2;.
            text &= name & "=" & value & ";"
        End If
        ' The updated string is both written back through the ByRef text and returned.
        Return text
    End Function

#End Region

    ' evaluate the Attributes value for an ADOField, adding information about the ADO type passed as parameter
    Friend Function EvalStandaloneFieldAttributes(ByVal type As ADODataTypeEnum, _
        Optional ByVal currValue As Integer = 0) As Integer
        ' Example: adVarChar with currValue holding adFldFixed returns adFldFixed Or
        ' adFldUpdatable.
        Dim value As Integer = 0
        Select Case type
            Case ADODataTypeEnum.adBoolean, _
                ADODataTypeEnum.adTinyInt, ADODataTypeEnum.adUnsignedTinyInt, ADODataTypeEnum.adSmallInt, ADODataTypeEnum.adUnsignedSmallInt, _
                ADODataTypeEnum.adInteger, ADODataTypeEnum.adUnsignedInt, ADODataTypeEnum.adBigInt, ADODataTypeEnum.adUnsignedBigInt, _
                ADODataTypeEnum.adSingle, ADODataTypeEnum.adDouble, ADODataTypeEnum.adCurrency, ADODataTypeEnum.adDecimal, ADODataTypeEnum.adNumeric, ADODataTypeEnum.adVarNumeric, _
                ADODataTypeEnum.adError, ADODataTypeEnum.adVariant, ADODataTypeEnum.adChar, ADODataTypeEnum.adWChar, _
                ADODataTypeEnum.adDate, ADODataTypeEnum.adDBDate, ADODataTypeEnum.adDBTime, ADODataTypeEnum.adDBTimeStamp, ADODataTypeEnum.adFileTime, _
                ADODataTypeEnum.adGUID, ADODataTypeEnum.adBinary, ADODataTypeEnum.adIUnknown, ADODataTypeEnum.adIDispatch
                ' fixed-length, updatable
                value = ADOFieldAttributeEnum.adFldFixed Or ADOFieldAttributeEnum.adFldUpdatable
            Case ADODataTypeEnum.adBSTR, ADODataTypeEnum.adLongVarChar, ADODataTypeEnum.adLongVarWChar, ADODataTypeEnum.adLongVarBinary
                ' long, updatable
                value = ADOFieldAttributeEnum.adFldLong Or ADOFieldAttributeEnum.adFldUpdatable
            Case ADODataTypeEnum.adVarChar, ADODataTypeEnum.adVarWChar
                ' updatable
                value = ADOFieldAttributeEnum.adFldUpdatable
            Case ADODataTypeEnum.adVarBinary
                ' updatable
                value = ADOFieldAttributeEnum.adFldUpdatable
            Case Else
                ADOException.WrongArgument()
        End Select
        ' The bits are ORed into currValue, so flags already set are kept and never cleared.
        ' Unlisted types such as adEmpty or adChapter raise WrongArgument.
        Return currValue Or value
    End Function
#End Region

#Region "Validation Helpers"
    Public Sub CheckNonNegative(ByVal value As Integer)
        ' Zero is accepted; only negative values raise WrongArgument.
        If value < 0 Then ADOException.WrongArgument()
    End Sub

    ' if an enumerator value is not defined or is contained within invalidValues, raise wrong argument error
    Public Sub CheckEnumValue(Of T)(ByVal value As T, ByVal ParamArray invalidValues As T())
        ' value.GetType() is the enum type itself, so IsDefined rejects anything that is not a
        ' single named member, OR-combined flags included; invalidValues lets a caller also reject
        ' named members, as in CheckEnumValue(cursorType, ADOCursorTypeEnum.adOpenDynamic),
        ' compared through Equals.
        If Not [Enum].IsDefined(value.GetType(), value) OrElse ( _
                Array.IndexOf(invalidValues, value) >= 0) Then ADOException.WrongArgument()
    End Sub

    Public Sub CheckCursorType(ByVal adoConn As ADOConnection, _
        ByRef cursorType As ADOCursorTypeEnum, ByRef cursorLocation As ADOCursorLocationEnum, _
        ByRef lockType As ADOLockTypeEnum)
        ' check that all values are defined
        CheckEnumValue(Of ADOCursorTypeEnum)(cursorType)
        CheckEnumValue(Of ADOLockTypeEnum)(lockType)
        CheckEnumValue(Of ADOCursorLocationEnum)(cursorLocation)

        ' Client requests are normalized first and the ByRef arguments return the new values to
        ' the caller. Example: client location with adOpenDynamic and adLockPessimistic comes back
        ' as adOpenStatic and adLockBatchOptimistic.
        If cursorLocation = ADOCursorLocationEnum.adUseClient Then
            ' client-side cursors are always static
            cursorType = ADOCursorTypeEnum.adOpenStatic
            ' pessimistic locks become batch optimistic locks
            If lockType = ADOLockTypeEnum.adLockPessimistic Then
                lockType = ADOLockTypeEnum.adLockBatchOptimistic
            End If
        End If
        ' exit now if we are using forward-only cursor
        If cursorType = ADOCursorTypeEnum.adOpenForwardOnly AndAlso _
            cursorLocation = ADOCursorLocationEnum.adUseServer Then
            ' Server-side forward-only passes for every connection kind; it is also the cursor
            ' type EvalCursorType picks for server location.
            Return
        End If
        ' exit now if we are using client-side static cursor
        If cursorType = ADOCursorTypeEnum.adOpenStatic AndAlso _
            cursorLocation = ADOCursorLocationEnum.adUseClient Then
            ' After the normalization above every client-side request returns here, so the checks
            ' below see only server-side cursors other than forward-only, or other location
            ' values.
            Return
        End If
        If cursorLocation = ADOCursorLocationEnum.adUseServer Then
            ' Example: server location with adOpenKeyset passes unchanged when
            ' IsSqlServerConnection is True and throws ArgumentException otherwise.
            If Not adoConn.IsSqlServerConnection() Then
                Throw New ArgumentException("Server-side cursors are supported only on Microsoft SQL Server")
            End If
        Else
            ' Reached only by location values other than adUseServer and adUseClient that passed
            ' the IsDefined check.
            ADOException.UnsupportedMember("Unsupported CursorType value")
        End If
    End Sub

    Public Sub CheckLibraryKind(ByVal element1 As ADOElementBase, _
            ByVal element2 As ADOElementBase, _
            Optional ByVal errorMessage As String = "LibraryKind property mismatch")
        ' A Nothing element skips the check, so only two present elements with different
        ' LibraryKind values fail.
        If element1 IsNot Nothing AndAlso element2 IsNot Nothing AndAlso _
            element1.LibraryKind <> element2.LibraryKind Then
            Throw New ArgumentException(errorMessage)
        End If
    End Sub

    ' raise an error if the argument is not a valid ADOLibraryKind value
    Public Sub CheckLibraryKindValue(ByVal value As ADOLibraryKind)
        ' The accepted set depends on ADOConfig.OracleSupport: OracleClient is allowed only when
        ' it is on, and every other kind, Odbc included, raises UnsupportedMember.
        If ADOConfig.OracleSupport Then
            Select Case value
                Case ADOLibraryKind.OleDb, ADOLibraryKind.SqlClient, ADOLibraryKind.OracleClient
                    ' OK: do nothing
                Case Else
                    ADOException.UnsupportedMember("Current ADOLibrary version supports only OleDb, SqlClient, and OracleClient values for LibraryKind property")
            End Select
        Else
            Select Case value
                Case ADOLibraryKind.OleDb, ADOLibraryKind.SqlClient
                    ' OK: do nothing
                Case Else
                    ADOException.UnsupportedMember("Current ADOLibrary version supports only OleDb and SqlClient values for LibraryKind property")
            End Select
        End If
    End Sub
#End Region

#Region "Data Type Helpers"
    ' convert from an ADO FieldTypeEnum value to a .NET System.Type
    Public Function NetTypeFromAdoFieldType(ByVal value As ADODataTypeEnum) As System.Type
        ' Unlisted codes fall back to Object and adEmpty gives Nothing, so callers must handle a
        ' Nothing type; adDBDate and adDBTime map to String here, while adDate, adFileTime and
        ' adDBTimeStamp map to Date.
        Select Case value
            Case ADODataTypeEnum.adBSTR, ADODataTypeEnum.adChar, ADODataTypeEnum.adWChar, _
                ADODataTypeEnum.adVarChar, ADODataTypeEnum.adVarWChar, _
                ADODataTypeEnum.adLongVarChar, ADODataTypeEnum.adLongVarWChar, _
                ADODataTypeEnum.adDBDate, ADODataTypeEnum.adDBTime
                Return GetType(String)

            Case ADODataTypeEnum.adSmallInt
                Return GetType(Short)

            Case ADODataTypeEnum.adInteger
                Return GetType(Integer)

            Case ADODataTypeEnum.adSingle
                Return GetType(Single)

            Case ADODataTypeEnum.adDouble
                Return GetType(Double)

            Case ADODataTypeEnum.adCurrency, ADODataTypeEnum.adNumeric, _
                ADODataTypeEnum.adDecimal, ADODataTypeEnum.adVarNumeric
                Return GetType(Decimal)

            Case ADODataTypeEnum.adUnsignedTinyInt
                Return GetType(Byte)

            Case ADODataTypeEnum.adUnsignedSmallInt
                Return GetType(UShort)

            Case ADODataTypeEnum.adUnsignedInt
                Return GetType(UInt32)

            Case ADODataTypeEnum.adBigInt
                Return GetType(Long)

            Case ADODataTypeEnum.adUnsignedBigInt
                Return GetType(ULong)

            Case ADODataTypeEnum.adTinyInt
                Return GetType(SByte)

            Case ADODataTypeEnum.adBinary, ADODataTypeEnum.adLongVarBinary, ADODataTypeEnum.adVarBinary
                Return GetType(Byte())

            Case ADODataTypeEnum.adDate, ADODataTypeEnum.adFileTime, ADODataTypeEnum.adDBTimeStamp
                Return GetType(Date)

            Case ADODataTypeEnum.adBoolean
                Return GetType(Boolean)

            Case ADODataTypeEnum.adGUID
                Return GetType(Guid)

            Case ADODataTypeEnum.adIDispatch, ADODataTypeEnum.adIUnknown, _
                 ADODataTypeEnum.adChapter, ADODataTypeEnum.adUserDefined, _
                 ADODataTypeEnum.adVariant, ADODataTypeEnum.adPropVariant
                Return GetType(Object)

            Case ADODataTypeEnum.adError
                Return GetType(Exception)

            Case ADODataTypeEnum.adEmpty
                Return Nothing

            Case Else
                Return GetType(Object)
        End Select
    End Function

    ' convert from an ADO DataTypeEnum to a DbType value
    Public Function FromAdoFieldType(ByVal value As ADODataTypeEnum) As System.Data.DbType
        ' ANSI character codes (adChar, adVarChar, adLongVarChar) map to AnsiString, their wide
        ' counterparts and adBSTR to String; object-like codes and any unlisted value map to
        ' Object, so every input gets a DbType.
        Select Case value
            Case ADODataTypeEnum.adEmpty
                Return System.Data.DbType.Object
            Case ADODataTypeEnum.adSmallInt
                Return System.Data.DbType.Int16
            Case ADODataTypeEnum.adInteger
                Return System.Data.DbType.Int32
            Case ADODataTypeEnum.adSingle
                Return System.Data.DbType.[Single]
            Case ADODataTypeEnum.adDouble
                Return System.Data.DbType.[Double]
            Case ADODataTypeEnum.adCurrency
                Return System.Data.DbType.Currency
            Case ADODataTypeEnum.adDate
                Return System.Data.DbType.[Date]
            Case ADODataTypeEnum.adBSTR
                Return System.Data.DbType.[String]
            Case ADODataTypeEnum.adIDispatch
                Return System.Data.DbType.Object
            Case ADODataTypeEnum.adError
                Return System.Data.DbType.Object
            Case ADODataTypeEnum.adBoolean
                Return System.Data.DbType.Boolean
            Case ADODataTypeEnum.adVariant
                Return System.Data.DbType.Object
            Case ADODataTypeEnum.adIUnknown
                Return System.Data.DbType.Object
            Case ADODataTypeEnum.adDecimal
                Return System.Data.DbType.Decimal
            Case ADODataTypeEnum.adTinyInt
                Return System.Data.DbType.SByte
            Case ADODataTypeEnum.adUnsignedTinyInt
                Return System.Data.DbType.[Byte]
            Case ADODataTypeEnum.adUnsignedSmallInt
                Return System.Data.DbType.UInt16
            Case ADODataTypeEnum.adUnsignedInt
                Return System.Data.DbType.UInt32
            Case ADODataTypeEnum.adBigInt
                Return System.Data.DbType.[Int64]
            Case ADODataTypeEnum.adUnsignedBigInt
                Return System.Data.DbType.UInt64
            Case ADODataTypeEnum.adGUID
                Return System.Data.DbType.Guid
            Case ADODataTypeEnum.adBinary
                Return System.Data.DbType.Binary
            Case ADODataTypeEnum.adChar
                Return System.Data.DbType.AnsiString
            Case ADODataTypeEnum.adWChar
                Return System.Data.DbType.[String]
            Case ADODataTypeEnum.adNumeric, ADODataTypeEnum.adVarNumeric
                Return System.Data.DbType.Decimal
            Case ADODataTypeEnum.adUserDefined
                Return System.Data.DbType.Object
            Case ADODataTypeEnum.adDBDate
                Return System.Data.DbType.[Date]
            Case ADODataTypeEnum.adDBTime
                Return System.Data.DbType.Time
            Case ADODataTypeEnum.adDBTimeStamp
                Return System.Data.DbType.DateTime
            Case ADODataTypeEnum.adChapter
                Return System.Data.DbType.Object
                ' OLE DB specific
            Case ADODataTypeEnum.adVarChar
                Return System.Data.DbType.AnsiString
            Case ADODataTypeEnum.adLongVarChar
                Return System.Data.DbType.AnsiString
            Case ADODataTypeEnum.adVarWChar
                Return System.Data.DbType.[String]
            Case ADODataTypeEnum.adLongVarWChar
                Return System.Data.DbType.[String]
            Case ADODataTypeEnum.adVarBinary
                Return System.Data.DbType.Binary
            Case ADODataTypeEnum.adLongVarBinary
                Return System.Data.DbType.Binary
            Case Else
                Return System.Data.DbType.Object
        End Select
    End Function

    Friend Function FromProviderDataType(ByVal value As Integer, ByVal libraryKind As ADOLibraryKind, ByVal fieldSize As Integer, _
        Optional ByVal conn As ADOConnection = Nothing) As ADODataTypeEnum
        ' OleDb type codes are already ADO codes and pass through unchanged; the other branches
        ' reinterpret value as the provider's own type enumeration.
        If libraryKind = ADOLibraryKind.OleDb Then
            ' we get the correct type from ADO for OleDb connections
            Return CType(value, ADODataTypeEnum)

        ElseIf libraryKind = ADOLibraryKind.SqlClient Then
            ' fieldSize matters only in this branch, where it decides the (max) adjustment below.
            Dim fieldType As SqlDbTypeEnum = CType(value, SqlDbTypeEnum)
            Dim result As ADODataTypeEnum
            ' check the SqlDataType enumerator for each unmapped ADO type
            Select Case fieldType
                Case SqlDbTypeEnum.BigInt
                    result = ADODataTypeEnum.adBigInt
                Case SqlDbTypeEnum.Binary
                    result = ADODataTypeEnum.adVarBinary
                Case SqlDbTypeEnum.Bit
                    result = ADODataTypeEnum.adBoolean
                Case SqlDbTypeEnum.Char
                    result = ADODataTypeEnum.adVarChar
                Case SqlDbTypeEnum.[Date]
                    ' Date, DateTime2, DateTimeOffset and Time all map to adVarWChar.
                    result = ADODataTypeEnum.adVarWChar
                Case SqlDbTypeEnum.DateTime
                    result = ADODataTypeEnum.adDBTimeStamp
                Case SqlDbTypeEnum.DateTime2
                    result = ADODataTypeEnum.adVarWChar
                Case SqlDbTypeEnum.DateTimeOffset
                    result = ADODataTypeEnum.adVarWChar
                Case SqlDbTypeEnum.Decimal
                    result = ADODataTypeEnum.adNumeric
                Case SqlDbTypeEnum.Float
                    result = ADODataTypeEnum.adDouble
                Case SqlDbTypeEnum.Image
                    result = ADODataTypeEnum.adLongVarBinary
                Case SqlDbTypeEnum.Int
                    result = ADODataTypeEnum.adInteger
                Case SqlDbTypeEnum.Money
                    result = ADODataTypeEnum.adCurrency
                Case SqlDbTypeEnum.NChar
                    result = ADODataTypeEnum.adVarWChar
                Case SqlDbTypeEnum.NText
                    result = ADODataTypeEnum.adLongVarWChar
                Case SqlDbTypeEnum.NVarChar
                    result = ADODataTypeEnum.adVarWChar
                Case SqlDbTypeEnum.Real
                    result = ADODataTypeEnum.adSingle
                Case SqlDbTypeEnum.SmallDateTime
                    result = ADODataTypeEnum.adDBTimeStamp
                Case SqlDbTypeEnum.SmallInt
                    result = ADODataTypeEnum.adSmallInt
                Case SqlDbTypeEnum.SmallMoney
                    result = ADODataTypeEnum.adCurrency
                Case SqlDbTypeEnum.Structured
                    ' Structured and any unlisted SqlDbType become adEmpty, which
                    ' NetTypeFromAdoFieldType turns into a Nothing type.
                    result = ADODataTypeEnum.adEmpty
                Case SqlDbTypeEnum.Text
                    result = ADODataTypeEnum.adLongVarChar
                Case SqlDbTypeEnum.Time
                    result = ADODataTypeEnum.adVarWChar
                Case SqlDbTypeEnum.Timestamp
                    result = ADODataTypeEnum.adVarBinary
                Case SqlDbTypeEnum.TinyInt
                    result = ADODataTypeEnum.adUnsignedTinyInt
                Case SqlDbTypeEnum.Udt
                    result = ADODataTypeEnum.adVarBinary
                Case SqlDbTypeEnum.UniqueIdentifier
                    result = ADODataTypeEnum.adGUID
                Case SqlDbTypeEnum.VarBinary
                    result = ADODataTypeEnum.adVarBinary
                Case SqlDbTypeEnum.VarChar
                    result = ADODataTypeEnum.adVarChar
                Case SqlDbTypeEnum.[Variant]
                    result = ADODataTypeEnum.adVariant
                Case SqlDbTypeEnum.Xml
                    result = ADODataTypeEnum.adLongVarWChar
                Case Else
                    result = ADODataTypeEnum.adEmpty
            End Select
            ' (max) fields map to the corresponding long types
            If fieldSize = Integer.MaxValue Then
                ' A size of Integer.MaxValue marks a (max) column; adding 1 picks the next
                ' ADODataTypeEnum value, which this mapping treats as the long counterpart.
                ' Example: NVarChar with fieldSize Integer.MaxValue yields the value after
                ' adVarWChar, while other result types stay as they are.
                Select Case result
                    Case ADODataTypeEnum.adVarChar, ADODataTypeEnum.adVarWChar, ADODataTypeEnum.adVarBinary
                        result = CType(result + 1, ADODataTypeEnum)
                End Select
            End If
            Return result

        ElseIf libraryKind = ADOLibraryKind.Odbc Then
            ' fieldSize is ignored for ODBC; Bit, Image, SmallDateTime, Time and unlisted types
            ' all return adEmpty.
            Dim fieldType As OdbcTypeEnum = CType(value, OdbcTypeEnum)
            ' check the OdbcDataType enumerator for each unmapped ADO type
            Select Case fieldType
                Case OdbcTypeEnum.BigInt
                    Return ADODataTypeEnum.adBigInt
                Case OdbcTypeEnum.Binary
                    Return ADODataTypeEnum.adBinary
                Case OdbcTypeEnum.Bit
                    Return ADODataTypeEnum.adEmpty
                Case OdbcTypeEnum.Char
                    Return ADODataTypeEnum.adChar
                Case OdbcTypeEnum.Date
                    Return ADODataTypeEnum.adDate
                Case OdbcTypeEnum.DateTime
                    Return ADODataTypeEnum.adDate
                Case OdbcTypeEnum.Decimal
                    Return ADODataTypeEnum.adDecimal
                Case OdbcTypeEnum.Double
                    Return ADODataTypeEnum.adDouble
                Case OdbcTypeEnum.Image
                    Return ADODataTypeEnum.adEmpty
                Case OdbcTypeEnum.[Int]
                    Return ADODataTypeEnum.adInteger
                Case OdbcTypeEnum.NChar
                    Return ADODataTypeEnum.adWChar
                Case OdbcTypeEnum.NText
                    Return ADODataTypeEnum.adVarWChar
                Case OdbcTypeEnum.Numeric
                    Return ADODataTypeEnum.adNumeric
                Case OdbcTypeEnum.NVarChar
                    Return ADODataTypeEnum.adVarWChar
                Case OdbcTypeEnum.Real
                    Return ADODataTypeEnum.adSingle
                Case OdbcTypeEnum.SmallDateTime
                    Return ADODataTypeEnum.adEmpty
                Case OdbcTypeEnum.[SmallInt]
                    Return ADODataTypeEnum.adSmallInt
                Case OdbcTypeEnum.Text
                    Return ADODataTypeEnum.adLongVarChar
                Case OdbcTypeEnum.Time
                    Return ADODataTypeEnum.adEmpty
                Case OdbcTypeEnum.Timestamp
                    Return ADODataTypeEnum.adDBTimeStamp
                Case OdbcTypeEnum.TinyInt
                    Return ADODataTypeEnum.adTinyInt
                Case OdbcTypeEnum.UniqueIdentifier
                    Return ADODataTypeEnum.adGUID
                Case OdbcTypeEnum.VarBinary
                    Return ADODataTypeEnum.adVarBinary
                Case OdbcTypeEnum.VarChar
                    Return ADODataTypeEnum.adVarChar
                Case Else
                    Return ADODataTypeEnum.adEmpty
            End Select

        ElseIf libraryKind = ADOLibraryKind.OracleClient Then
            ' Only character, date-time, floating-point and Timestamp types get an ADO code; the
            ' explicit list and the Else both return adEmpty, so every other OracleType, Number
            ' and the integer types included, maps to adEmpty.
            Dim fieldType As OracleTypeEnum = CType(value, OracleTypeEnum)
            ' check the OracleDataType enumerator for each unmapped ADO type
            Select Case fieldType
                Case OracleTypeEnum.Char
                    Return ADODataTypeEnum.adVarChar
                Case OracleTypeEnum.DateTime
                    Return ADODataTypeEnum.adDBTimeStamp
                Case OracleTypeEnum.Double
                    Return ADODataTypeEnum.adDouble
                Case OracleTypeEnum.Float
                    Return ADODataTypeEnum.adDouble
                Case OracleTypeEnum.NChar, OracleTypeEnum.NVarChar
                    Return ADODataTypeEnum.adVarWChar
                Case OracleTypeEnum.Timestamp
                    Return ADODataTypeEnum.adVarBinary
                Case OracleTypeEnum.VarChar
                    Return ADODataTypeEnum.adVarChar
                    ' data types not mapped by ADO
                Case OracleTypeEnum.BFile, OracleTypeEnum.Blob, OracleTypeEnum.Byte, OracleTypeEnum.Clob, _
                    OracleTypeEnum.Cursor, OracleTypeEnum.Int16, OracleTypeEnum.Int32, _
                    OracleTypeEnum.IntervalDayToSecond, OracleTypeEnum.IntervalYearToMonth, _
                    OracleTypeEnum.LongRaw, OracleTypeEnum.LongVarChar, OracleTypeEnum.NClob, _
                    OracleTypeEnum.Number, OracleTypeEnum.Raw, OracleTypeEnum.RowId, OracleTypeEnum.SByte, _
                    OracleTypeEnum.TimestampLocal, OracleTypeEnum.TimestampWithTZ, _
                    OracleTypeEnum.UInt16, OracleTypeEnum.UInt32
                    Return ADODataTypeEnum.adEmpty
                Case Else
                    Return ADODataTypeEnum.adEmpty
            End Select
        End If
    End Function

    ' convert a value for a VB6-style value
    Friend Function ConvertToDatabaseValue(ByVal type As ADODataTypeEnum, ByVal value As Object) As Object
        ' convert empty or null values
        If VB6VariantMethods.IsNull6(value) Then
            ' The cases are checked in a fixed order, Null first, then Empty, then GUID parsing,
            ' then the string to adVarBinary conversion, and only the first matching one applies.
            value = DBNull.Value
        ElseIf VB6VariantMethods.IsEmpty6(value) Then
            ' Empty becomes the zero value of the target type class: "" for string codes, 0 for
            ' numeric codes, a fixed Date for date codes, Guid.Empty for adGUID; for any other
            ' code Empty passes on unchanged.
            If IsStringType(type) Then
                value = ""
            ElseIf IsNumericType(type) Then
                value = 0
            ElseIf IsDateType(type) Then
                value = New Date(599264352000000000L)
            ElseIf type = ADODataTypeEnum.adGUID Then
                value = Guid.Empty
            End If
        ElseIf type = ADODataTypeEnum.adGUID Then
            ' handle Guid string conversion
            Try
                ' FixNullString unwraps a VB6Variant and expects a String; malformed GUID text or
                ' any other exception in this block ends in MultipleStepOperation with the given
                ' code.
                Dim guidValue As New Guid(ADOHelpers.FixNullString(value))
                value = guidValue
            Catch ex As Exception
                ADOException.MultipleStepOperation(-2147217887)
            End Try
        ElseIf type = ADODataTypeEnum.adVarBinary AndAlso TypeOf value Is String Then
            ' convert VB6 strings to Byte() arrays
            value = VB6Support.StringToByteArray6(DirectCast(value, String))
        End If
        ' Final unwrap, so a VB6Variant or an Object-element VB6Array left by the cases above
        ' reaches the caller as a plain value or .NET array.
        Return FromVB6VariantType(value)
    End Function

    ' return True if the DataType enumerator type represent a character value
    Friend Function IsStringType(ByVal type As ADODataTypeEnum) As Boolean
        ' adBSTR counts as a string code; adDBDate and adDBTime are classed as dates by
        ' IsDateType, not here, although NetTypeFromAdoFieldType maps them to String.
        Select Case type
            Case ADODataTypeEnum.adBSTR, ADODataTypeEnum.adChar, ADODataTypeEnum.adVarChar, _
                ADODataTypeEnum.adLongVarChar, ADODataTypeEnum.adWChar, ADODataTypeEnum.adVarWChar, _
                ADODataTypeEnum.adLongVarWChar
                Return True
        End Select
        Return False
    End Function

    ' return True if the DataType enumerator type represent a numeric value
    Friend Function IsNumericType(ByVal type As ADODataTypeEnum) As Boolean
        ' adVarNumeric is not listed, so ConvertToDatabaseValue does not turn an Empty value for
        ' that code into 0.
        Select Case type
            Case ADODataTypeEnum.adUnsignedTinyInt, ADODataTypeEnum.adUnsignedSmallInt, ADODataTypeEnum.adUnsignedInt, ADODataTypeEnum.adUnsignedBigInt, _
                ADODataTypeEnum.adTinyInt, ADODataTypeEnum.adSmallInt, ADODataTypeEnum.adInteger, ADODataTypeEnum.adBigInt, _
                ADODataTypeEnum.adSingle, ADODataTypeEnum.adDouble, ADODataTypeEnum.adCurrency, _
                ADODataTypeEnum.adNumeric, ADODataTypeEnum.adDecimal
                Return True
        End Select
        Return False
    End Function

    ' return True if the DataType enumerator type represent a date-time value
    Friend Function IsDateType(ByVal type As ADODataTypeEnum) As Boolean
        Select Case type
            Case ADODataTypeEnum.adDate, ADODataTypeEnum.adDBDate, ADODataTypeEnum.adDBTime, _
                ADODataTypeEnum.adDBTimeStamp, ADODataTypeEnum.adFileTime
                Return True
        End Select
        Return False
    End Function

    ' replacement for the VB6 IsDBNull function
    Function IsDBNull(ByVal value As Object) As Boolean
        ' True only for the DBNull.Value instance; Nothing returns False.
        Return System.DBNull.Value.Equals(value)
    End Function
#End Region

#Region "SQL Manipulation Helpers"
    ' return True if a string is a full SELECT statement
    Function IsSelectStatement(ByVal sql As String) As Boolean
        Return reSelect.IsMatch(sql)
    End Function

    ' return a SELECT statement to return all fields in the table
    '   sql: A table or a full SELECT SQL statement
    '   filter: The default WHERE filter for the select statement
    '   sortKey: The default ORDER BY clause
    Function BuildSelectStatement(ByVal sql As String, _
        Optional ByVal filter As String = Nothing, Optional ByVal sortKey As String = Nothing) As String
        Dim m As Match
        ' A plain name becomes SELECT * FROM [name], and a dbo.name with a single simple part
        ' loses the dbo. prefix first. Example: dbo.Orders becomes SELECT * FROM [Orders], while a
        ' name already starting with [ is used as is.
        If Not IsSelectStatement(sql) Then
            ' at least remove possible dbo. prefix and add square brackets if necessary
            If sql.StartsWith("dbo.") AndAlso Regex.IsMatch(sql, "^dbo\.\w+$") Then sql = sql.Substring(4)
            If Not sql.StartsWith("[") Then sql = String.Format("[{0}]", sql)
            ' only the name is assumed
            sql = "SELECT * FROM " & sql
        End If
        ' add the filter
        If Not String.IsNullOrEmpty(filter) Then
            ' look for a WHERE clause
            m = reWhere.Match(sql)
            ' Example: SELECT * FROM t WHERE a=1 with filter b=2 becomes SELECT * FROM t WHERE
            ' (b=2) AND a=1; without a WHERE the filter is appended unparenthesized, as in SELECT
            ' * FROM t WHERE b=2.
            If Not m.Success Then
                ' if not found, add at the end
                sql = sql & " WHERE " & filter
            Else
                ' if found, insert our clause just after
                sql = sql.Insert(m.Index + m.Length, " (" & filter & ") AND")
            End If
        End If
        ' add a ORDER BY clause
        If Not String.IsNullOrEmpty(sortKey) Then
            ' Example: sortKey Name on SELECT * FROM t ORDER BY Id DESC replaces the clause,
            ' giving SELECT * FROM t ORDER BY Name; without an existing clause the new one is
            ' appended after any added filter.
            Dim orderByText As String = "ORDER BY " & sortKey
            ' look for an ORDER clause
            m = reOrder.Match(sql)
            If m.Success Then
                ' replace the existing clause
                sql = reOrder.Replace(sql, orderByText)
            Else
                sql = sql & " " & orderByText
            End If
        End If

        Return sql
    End Function

    ' inquire whether the SQL text or the commandType value correspond to a select statement
    Friend Function EvalStatementKind(ByVal sql As String, _
        Optional ByVal commandType As ADOCommandTypeEnum = ADOCommandTypeEnum.adCmdUnknown) As SqlStatementKind
        ' a table name request records
        If commandType = ADOCommandTypeEnum.adCmdTable OrElse _
            commandType = ADOCommandTypeEnum.adCmdTableDirect Then Return SqlStatementKind.RecordsReturning
        ' select statements returns records
        If IsSelectStatement(sql) Then Return SqlStatementKind.RecordsReturning
        ' some SQL action
        If reAction.IsMatch(sql) Then Return SqlStatementKind.Action
        ' Table command types win over the text, then SELECT detection, then the leading action
        ' keywords; anything else, such as an EXEC call or a bare procedure name, is Unknown.
        Return SqlStatementKind.Unknown
    End Function

    ' return the cursor type to use given an ADORecordset.CursorLocation value
    Function EvalCursorType(ByVal cursorLocation As ADOCursorLocationEnum) As ADOCursorTypeEnum
        ' Server location yields forward-only and client yields static, the two combinations
        ' CheckCursorType accepts without further checks.
        If cursorLocation = ADOCursorLocationEnum.adUseServer Then
            Return ADOCursorTypeEnum.adOpenForwardOnly
        Else
            Return ADOCursorTypeEnum.adOpenStatic
        End If
    End Function

    ' return the lock type to use given an ADORecordset.CursorLocation value
    Function EvalLockType(ByVal cursorLocation As ADOCursorLocationEnum) As ADOLockTypeEnum
        ' Paired with EvalCursorType: server cursors default to read-only locks and client cursors
        ' to batch optimistic ones, the same lock CheckCursorType substitutes for pessimistic
        ' client requests.
        If cursorLocation = ADOCursorLocationEnum.adUseServer Then
            Return ADOLockTypeEnum.adLockReadOnly
        Else
            Return ADOLockTypeEnum.adLockBatchOptimistic
        End If
    End Function

    ' return True if an option argument is a valid asyncExecute/asyncFetchXxx
    Function IsAsyncCommand(ByVal options As Integer) As Boolean
        ' adAsyncExecute, adAsyncFetch, adAsyncFetchNonBlocking
        Return (options And (ADOExecuteOptionEnum.adAsyncExecute Or ADOExecuteOptionEnum.adAsyncFetch Or ADOExecuteOptionEnum.adAsyncFetchNonBlocking)) <> 0
    End Function

    ' find the placeholders within an SQL string, can also capture automatic field info
    Function FindPlaceholderMatches(ByVal text As String, Optional ByVal includeFieldInfo As Boolean = False) As Match()
        ' Without field info the plain placeholder regex is used; with it, each match also carries
        ' pre and post groups naming the compared field.
        Dim rx As Regex = reQuestionMark
        If includeFieldInfo Then rx = reQuestionMarkPlusFieldInfo

        Dim matches As New List(Of Match)
        For Each m As Match In rx.Matches(text)
            ' Matches of quoted strings and # literals are dropped here, so only real ?
            ' placeholders are returned, in text order.
            If m.Groups("qm").Value = "?" Then matches.Add(m)
        Next

        Return matches.ToArray()
    End Function
#End Region

#Region "Other Helpers"
    Sub AbortThread(ByRef thread As Thread)
        Try
            ' Any exception from Abort is ignored, and the caller's variable is cleared through
            ' ByRef whether the abort succeeded, failed, or the thread was Nothing.
            If thread IsNot Nothing Then thread.Abort()
        Catch ex As Exception
            ' ignore Abort exception
        End Try
        thread = Nothing
    End Sub

    ' build a command builder for the specified data adapter
    Function CreateCommandBuilder(ByVal dataAdapter As DbDataAdapter) As DbCommandBuilder
        Dim cb As DbCommandBuilder = Nothing
        ' Only OleDb gets explicit bracket quote characters for the generated statements;
        ' SqlClient and Odbc keep their builder defaults, and any other adapter, Oracle included,
        ' raises UnsupportedLibraryKind.
        If TypeOf dataAdapter Is System.Data.OleDb.OleDbDataAdapter Then
            cb = New System.Data.OleDb.OleDbCommandBuilder()
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
        ElseIf TypeOf dataAdapter Is System.Data.SqlClient.SqlDataAdapter Then
            cb = New System.Data.SqlClient.SqlCommandBuilder()
        ElseIf TypeOf dataAdapter Is System.Data.Odbc.OdbcDataAdapter Then
            cb = New System.Data.Odbc.OdbcCommandBuilder()
        Else
            ADOException.UnsupportedLibraryKind()
        End If
        ' Linking the builder to the adapter lets it generate insert, update and delete commands
        ' from the adapter's select command.
        cb.DataAdapter = dataAdapter
        Return cb
    End Function


    ' split an SQL statement that might contain multiple SQL statements, 
    ' handling quotes and apostrophes
    Public Function SplitSqlStatements(ByVal sqlText As String) As String()
        Dim result As New List(Of String)
        ' Pieces keep their surrounding whitespace and carry no semicolon; consecutive semicolons
        ' produce no empty entry.
        For Each m As Match In reSplitSql.Matches(sqlText)
            If m.Value.Length > 0 Then result.Add(m.Value)
        Next
        Return result.ToArray()
    End Function

    ' raise an unsupported member error if required
    Public Sub RaiseUnsupportedMember(ByVal obj As Object, ByVal message As String)
        ' normally unsupported members are ignored
        If ADOConfig.ThrowOnUnsupportedMembers Then Throw New NotSupportedException(message)
    End Sub

    ' return a clear version of an argument value that might be a VB6Variant 
    ' or a VB6Array to be converted to a `standard` .NET Array
    Friend Function GetRealValue(ByVal obj As Object) As Object
        ' VB6Variant values are unwrapped; among arrays only a VB6Array(Of Object) becomes a .NET
        ' array, while arrays of other element types, like every other object, come back
        ' unchanged.
        If TypeOf obj Is VB6Variant Then
            obj = VB6VariantMethods.GetVB6VariantValue(obj)
        ElseIf TypeOf obj Is IVB6Array Then
            Dim a As VB6Array(Of Object) = TryCast(obj, VB6Array(Of Object))
            If a IsNot Nothing Then obj = a.ToArray()
        End If
        Return obj
    End Function

#Region "SQL Object Based Parsing"
    Public Function GetSqlTokens(ByVal sql As String, Optional ByVal includeSpaces As Boolean = False) As List(Of String)
        ' includeSpaces selects the regex that also returns whitespace runs as tokens.
        Dim rx As Regex = CType(IIf(includeSpaces, reSqlStmtSpace, reSqlStmt), Regex)
        Dim stmts As New List(Of String)
        ' open counts unclosed parentheses; while it is above zero every token is glued onto the
        ' last entry, so a parenthesized group becomes one token. Example: SELECT a, f(b, c) FROM
        ' t gives SELECT, a, the comma, f, (b,c), FROM and t.
        Dim open As Integer = 0
        For Each m As Match In rx.Matches(sql)
            Dim value As String = m.Value
            ' if we are within braces, add this value to last
            If open = 0 Then
                stmts.Add(value)
            Else
                stmts(stmts.Count - 1) &= value
            End If
            ' The counters change after the token is placed, so an opening ( starts a new entry at
            ' top level and the closing ) still lands inside the group it closes.
            If value = "(" Then open += 1
            If value = ")" Then open -= 1
        Next
        Return stmts
    End Function

    Function AdvanceSqlTokenIndex(ByVal tokens() As String, ByVal index As Integer, ByVal ParamArray searchTokens() As String) As Integer
        ' Returns the index of the first token at or after index that equals one of searchTokens,
        ' ignoring case, or tokens.Length when none does; index must not exceed tokens.Length.
        Do Until index = tokens.Length OrElse IsAnyOf(tokens(index), searchTokens)
            index += 1
        Loop
        Return index
    End Function

    ' get a string of the contents of an SQL SELECT statement that will not have any WHERE, GROUP, ORDER BY clause (and no closing paren is allowed)
    Public Function GetStrictSelectText(ByVal sql As String) As String
        Dim sb As New StringBuilder
        ' Tokens include whitespace, so the kept text keeps its spacing; the scan stops at the
        ' first top-level where, group or order by token, while such words inside parentheses are
        ' hidden in a grouped token. Example: SELECT * FROM t WHERE x=1 gives SELECT * FROM t plus
        ' the space before WHERE.
        For Each stmt As String In GetSqlTokens(sql, True)
            If IsAnyOf(stmt, "where", "group", "order by") Then Exit For
            sb.Append(stmt)
        Next
        Return sb.ToString()
    End Function
#End Region

#Region "Data Binding Helpers"
    ' create a DataAdapter with the proper type
    Public Function CreateDataAdapter(ByVal command As DbCommand) As DbDataAdapter
        ' The adapter class follows the concrete command class and the command becomes the
        ' adapter's SelectCommand; an unrecognized command raises UnsupportedLibraryKind.
        If TypeOf command Is System.Data.OleDb.OleDbCommand Then
            Return New System.Data.OleDb.OleDbDataAdapter(DirectCast(command, System.Data.OleDb.OleDbCommand))
        ElseIf TypeOf command Is System.Data.SqlClient.SqlCommand Then
            Return New System.Data.SqlClient.SqlDataAdapter(DirectCast(command, System.Data.SqlClient.SqlCommand))
        ElseIf TypeOf command Is System.Data.Odbc.OdbcCommand Then
            Return New System.Data.Odbc.OdbcDataAdapter(DirectCast(command, System.Data.Odbc.OdbcCommand))
        ElseIf TypeOf command Is System.Data.OracleClient.OracleCommand Then
            Return New System.Data.OracleClient.OracleDataAdapter(DirectCast(command, System.Data.OracleClient.OracleCommand))
        Else
            ADOException.UnsupportedLibraryKind()
        End If
        Return Nothing
    End Function

    Public Function CreateDataAdapter(ByVal command As ADOCommand) As DbDataAdapter
        ' Unwraps the ADOCommand to its provider command and reuses the DbCommand overload.
        Return ADOHelpers.CreateDataAdapter(command.Command)
    End Function
#End Region

#Region "Additional Conversion Helpers"
    ' convert a value to a VB6 variant 
    Friend Function ToVB6VariantType(ByVal value As Object) As Object
        Return ToVB6VariantType(value, False)
    End Function

    ' convert from a VB6 variant to the underlying type
    Friend Function FromVB6VariantType(ByVal value As Object) As Object
        ' Both FromVB6VariantType overloads only unwrap through GetRealValue; the VB6Variant
        ' overload is picked when the argument is statically typed as VB6Variant.
        Return ADOHelpers.GetRealValue(value)
    End Function

    ' convert from a VB6 variant to the underlying type
    Friend Function FromVB6VariantType(ByVal value As VB6Variant) As Object
        Return GetRealValue(value)
    End Function

#End Region

#End Region

End Module
