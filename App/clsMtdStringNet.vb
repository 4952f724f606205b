''' <summary>
''' Shared string helpers with no instance state: character and word trimming and padding,
''' replacement, quoting, date and time text formatting and reordering, a version label, Dutch-style
''' list joining, email and GUID shape checks, and random strings from a cryptographic generator.
''' Several helpers build on each other: the single-character removers delegate to the recursive
''' word strippers, and the email check uses mtdStringCharsDelete with the allowed-character
''' constants, so anything left over marks a disallowed character. Most methods return the input
''' unchanged on empty input rather than throwing.
''' </summary>
Public Class clsMtdStringNet

    Public Const conStringAlfabetUpper As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    Public Const conStringAlfabetLower As String = "abcdefghijklmnopqrstuvwxyz"
    Public Const conStringDigits As String = "0123456789"
    Public Const conStringQoute As String = """"
    Public Const conStringHyphens As String = "-_"
    ''' <summary>
    ''' Default alphabet for mtdStringRandomCreate: 44 characters (18 lower, 18 upper, digits 2 to
    ''' 9), with vowels, 0, 1 and some other letters left out.
    ''' </summary>
    Public Const conStringRndChars As String = "bcdfghjkmnprstvwxzBCDFGHJKMNPRSTVWXZ23456789"

    ''' <summary>
    ''' Used as a deletion set: mtdStringIsEMailAdres strips these characters from the local part,
    ''' and any character that remains makes the address invalid.
    ''' </summary>
    Public Const conStringEMailLocalPartCharsAllowed As String = "!#$%&*+/=?^`{}|~.ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789" & """" & "-_"
    Public Const conStringDomainNameCharsAllowed As String = ".ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789" & "-_"

    ''' <summary>
    ''' Selects whether mtdStringWordsReplace makes a single Replace pass or repeats until no
    ''' occurrence remains.
    ''' </summary>
    Enum enmDoNumberOfTimes
        encDoOnce = 0
        encDoRepeat = 1
    End Enum

    ''' <summary>
    ''' Chooses how mtdStringCharsVerbodenGet reads its character list: encCharsVerboden reports
    ''' input characters found in the list, encCharsToegestaan reports those missing from it.
    ''' </summary>
    Enum enmCharsType
        encCharsToegestaan = 0
        encCharsVerboden = 1
    End Enum

    Enum enmDateTimeFormat
        encDateTimeFormatYMD = 0
        encDateTimeFormatDMY = 1
        encDateTimeFormatHMSDblPnt = 2
        encDateTimeFormatHMSEnkPnt = 3
        encDateTimeFormatYMDHMSDblPnt = 4
        encDateTimeFormatYMDHMSEnkPnt = 5
    End Enum

    Enum enmDateShuffleFormat
        encDataShuffleFormatYMD = 0
        encDataShuffleFormatYDM = 1
        encDataShuffleFormatMDY = 2
        encDataShuffleFormatDMY = 3
    End Enum

    Enum enmGuidContole
        encGuidContoleMetAccoladen = 0
        encGuidContoleZonderAccoladen = 1
    End Enum


    Public Shared Function mtdStringCharEndWith(ByVal parString As String, ByVal parChar As String) As String
        If parString = "" Then
            mtdStringCharEndWith = ""
            Exit Function
        End If


        ' Only the last single character is compared; for example "abc" with "/" gives "abc/", and
        ' "abc/" is returned unchanged.
        mtdStringCharEndWith = IIf(Mid(parString, Len(parString)) = parChar, parString, parString & parChar).ToString

    End Function

    Public Shared Function mtdStringCharEndRemove(ByVal parString As String, ByVal parChar As String) As String

        If parString = "" Then
            mtdStringCharEndRemove = ""
            Exit Function
        End If

        ' The recursive stripper removes every trailing repeat, so "a//" with "/" gives "a", not
        ' "a/".
        Return mtdStringWordsDeleteTrailing(parString, parChar)

    End Function

    Public Shared Function mtdStringCharBeginWith(ByVal parString As String, ByVal parChar As String) As String

        If parString = "" Then
            mtdStringCharBeginWith = ""
            Exit Function
        End If


        mtdStringCharBeginWith = IIf(Mid(parString, 1, 1) = parChar, parString, parChar & parString).ToString

    End Function

    Public Shared Function mtdStringCharBeginRemove(ByVal parString As String, ByVal parChar As String) As String

        If parString = "" Then
            mtdStringCharBeginRemove = ""
            Exit Function
        End If

        ' Like the end variant, every leading repeat is removed: "--x" with "-" gives "x".
        Return mtdStringWordsDeleteLeading(parString, parChar)

    End Function

    Public Shared Function mtdStringCharsDelete(ByVal parString As String, ByVal parChars As String) As String

        If parString = "" Or parChars = "" Then Return parString

        Dim strStringChar As String

        ' Each character of parChars is removed everywhere in the string, so order in parChars
        ' does not matter: "a-b_c" with "-_" gives "abc".
        For intCounter As Integer = 1 To parChars.Length
            strStringChar = Mid(parChars, intCounter, 1)
            parString = Replace(parString, strStringChar, "")
        Next

        mtdStringCharsDelete = parString

    End Function

    Public Shared Function mtdStringWordsReplace(ByVal parString As String, ByVal parReplaceWord As String, ByVal parWithWord As String, ByVal parNumberOfTimes As enmDoNumberOfTimes) As String


        If parString = "" Or parReplaceWord = "" Then Return parString

        ' In repeat mode, a replacement that contains the searched word would recreate it on every
        ' pass and never end the loop, so the input is returned untouched instead.
        If (InStr(parWithWord, parReplaceWord) > 0 And parNumberOfTimes = enmDoNumberOfTimes.encDoRepeat) Then Return parString


        ' The Do runs at least once, so encDoOnce is a single Replace pass; with encDoRepeat
        ' "aaa", replacing "aa" with "a", goes "aaa" to "aa" to "a".
        Do
            parString = Replace(parString, parReplaceWord, parWithWord)
        Loop While InStr(parString, parReplaceWord) > 0 And parNumberOfTimes = enmDoNumberOfTimes.encDoRepeat

        mtdStringWordsReplace = parString

    End Function

    Public Shared Function mtdStringWordsDeleteLeading(ByVal parString As String, ByVal parWord As String) As String

        If parString = "" Or parWord = "" Then
            mtdStringWordsDeleteLeading = parString
            Exit Function
        End If

        Dim intStringLen As Integer = Len(parString)
        Dim intWordLen As Integer = Len(parWord)

        If intStringLen < intWordLen Then Return parString

        ' Strips one leading occurrence and recurses on the rest, so repeated prefixes all go;
        ' recursion stops when the prefix no longer matches or the remainder is shorter than the
        ' word.
        If Mid(parString, 1, intWordLen) = parWord Then
            mtdStringWordsDeleteLeading = mtdStringWordsDeleteLeading(Mid(parString, intWordLen + 1), parWord)
        Else
            mtdStringWordsDeleteLeading = parString
        End If

    End Function

    Public Shared Function mtdStringWordsDeleteTrailing(ByVal parString As String, ByVal parWord As String) As String

        If parString = "" Or parWord = "" Then Return parString

        Dim intStringLen As Integer = Len(parString)
        Dim intWordLen As Integer = Len(parWord)

        If intStringLen < intWordLen Then Return parString

        ' Compares the last intWordLen characters; on a match it recurses on the string without
        ' them, so "x.." with "." ends as "x".
        If Mid(parString, intStringLen - intWordLen + 1, intWordLen) = parWord Then
            Return mtdStringWordsDeleteTrailing(Mid(parString, 1, intStringLen - intWordLen), parWord)
        Else
            Return parString
        End If

    End Function

    Public Shared Function mtdStringDateTime(ByVal parDateTime As DateTime, ByVal parNowFormat As enmDateTimeFormat) As String

        ' Custom patterns use HH, so hours are 24-hour; an enum value outside the listed cases
        ' yields vbNullString.
        Select Case parNowFormat
            Case enmDateTimeFormat.encDateTimeFormatYMD
                mtdStringDateTime = Format(parDateTime, "yyyy-MM-dd")
            Case enmDateTimeFormat.encDateTimeFormatDMY
                mtdStringDateTime = Format(parDateTime, "dd-MM-yyyy")
            Case enmDateTimeFormat.encDateTimeFormatHMSDblPnt
                mtdStringDateTime = Format(parDateTime, "HH:mm:ss")
            Case enmDateTimeFormat.encDateTimeFormatHMSEnkPnt
                mtdStringDateTime = Format(parDateTime, "HH.mm.ss")
            Case enmDateTimeFormat.encDateTimeFormatYMDHMSDblPnt
                mtdStringDateTime = Format(parDateTime, "yyyy-MM-dd HH:mm:ss")
            Case enmDateTimeFormat.encDateTimeFormatYMDHMSEnkPnt
                mtdStringDateTime = Format(parDateTime, "yyyy-MM-dd HH.mm.ss")
            Case Else
                mtdStringDateTime = vbNullString
        End Select

    End Function

    Public Shared Function mtdStringItemsToString(ByVal parItemArray() As String) As String

        Dim intItemCounter As Integer
        Dim strRegelOplossing As New DorteTia.VB6Library.StringBuilder6

        If parItemArray Is Nothing Then
            Return ""
        End If

        ' Each item is wrapped in double quotes and followed by a space, so {"a","b"} becomes "a"
        ' "b" once the final space is trimmed below.
        For intItemCounter = 0 To UBound(parItemArray)
            strRegelOplossing &= """" & parItemArray(intItemCounter) & """" & " "
        Next

        If strRegelOplossing = vbNullString Or strRegelOplossing = " " Then
            Return ""
        End If

        ' Removes the single separator space left after the last item.
        If Mid(strRegelOplossing, Len(strRegelOplossing), 1) = " " Then
            strRegelOplossing = Left(strRegelOplossing, Len(strRegelOplossing) - 1)
        End If

        Return strRegelOplossing

    End Function
    Public Shared Function mtdStringQuotesAdd(ByVal parString As String) As String

        Return """" & parString & """"

    End Function

    Public Shared Function mtdStringDateShuffle(ByVal parStringDate As String _
                                                    , ByVal parCharSplit As String _
                                                    , ByVal parDateFormatIn As enmDateShuffleFormat _
                                                    , ByVal parDateFormatOut As enmDateShuffleFormat _
                                               ) As String

        Dim strDateArray() As String
        Dim strYear As String
        Dim strMonth As String
        Dim strDay As String
        Dim strReturnValue As String

        Try

            ' Parts are taken by position from the split, so the input must have at least three
            ' parts; fewer raises IndexOutOfRange, which the Catch turns into returning the
            ' original text.
            strDateArray = Split(parStringDate, parCharSplit)

            strYear = Nothing
            strMonth = Nothing
            strDay = Nothing

            ' An input format outside the four cases leaves all three parts Nothing, so the output
            ' holds only the two separators.
            Select Case parDateFormatIn
                Case enmDateShuffleFormat.encDataShuffleFormatYMD
                    strYear = strDateArray(0)
                    strMonth = strDateArray(1)
                    strDay = strDateArray(2)
                Case enmDateShuffleFormat.encDataShuffleFormatYDM
                    strYear = strDateArray(0)
                    strMonth = strDateArray(2)
                    strDay = strDateArray(1)
                Case enmDateShuffleFormat.encDataShuffleFormatMDY
                    strYear = strDateArray(2)
                    strMonth = strDateArray(0)
                    strDay = strDateArray(1)
                Case enmDateShuffleFormat.encDataShuffleFormatDMY
                    strYear = strDateArray(2)
                    strMonth = strDateArray(1)
                    strDay = strDateArray(0)
            End Select

            ' Reassembles with the same separator: "y-m-d" read as YMD and written as DMY gives
            ' "d-m-y".
            Select Case parDateFormatOut
                Case enmDateShuffleFormat.encDataShuffleFormatYMD
                    strReturnValue = strYear & parCharSplit & strMonth & parCharSplit & strDay
                Case enmDateShuffleFormat.encDataShuffleFormatYDM
                    strReturnValue = strYear & parCharSplit & strDay & parCharSplit & strMonth
                Case enmDateShuffleFormat.encDataShuffleFormatMDY
                    strReturnValue = strMonth & parCharSplit & strDay & parCharSplit & strYear
                Case enmDateShuffleFormat.encDataShuffleFormatDMY
                    strReturnValue = strDay & parCharSplit & strMonth & parCharSplit & strYear
                Case Else
                    strReturnValue = Nothing
            End Select

        Catch
            strReturnValue = parStringDate
        End Try

        Return strReturnValue

    End Function
    Public Shared Sub mtdStringDateTimeSplit(ByVal parStringDateTime As String, Optional ByRef parStringDate As String = "" _
                                           , Optional ByRef parStringTime As String = "")

        Dim strDateTime As String

        Try

            strDateTime = Trim(parStringDateTime)

            ' The date is everything before the first space and the time everything after the
            ' last; InStrRev is 1-based, so used as a 0-based Substring index it starts just past
            ' that space.
            parStringDate = strDateTime.Substring(0, InStr(strDateTime, " ") - 1)
            parStringTime = strDateTime.Substring(InStrRev(strDateTime, " "))

        Catch
            parStringDate = ""
            parStringTime = ""
        End Try

    End Sub
    Public Shared Function mtdStringChopTrailing(ByVal parString As String, ByVal parLengthMax As Integer) As String

        If parString Is Nothing Then Return parString
        ' Keeps the first parLengthMax characters; a negative limit below the length makes Remove
        ' throw.
        If parString.Length <= parLengthMax Then Return parString

        mtdStringChopTrailing = parString.Remove(parLengthMax, parString.Length - parLengthMax)

    End Function
    Public Shared Function mtdStringVersieNummer(ByVal parVersie As Integer) As String

        Dim intVersieMinor As Long
        Dim intVersieMajor As Long

        ' Splits the number at the thousands: for example 21003045 gives minor 45 and major 21003
        ' - 21000 = 3, formatted as "v3.45" after the prefix text.
        intVersieMinor = parVersie Mod 1000
        intVersieMajor = (parVersie - intVersieMinor) \ 1000 - 21000

        mtdStringVersieNummer = "FendaVel v" & intVersieMajor & "." & Format(intVersieMinor, "00")

    End Function
    Public Shared Function mtdStringWordRemove(ByVal parString As String, ByVal parWordBegin As Integer, ByVal parWordLength As Integer) As String

        If parString = "" Then Return ""

        ' Begin is bounded to 1..Len+1 and the length to what remains from begin, so the 0-based
        ' Remove below stays inside the string; "abcdef" with begin 3 and length 2 gives "abef".
        parWordBegin = clsMtdMath.mtdMathNumberLimitLowHigh(1, parWordBegin, Len(parString) + 1)
        parWordLength = clsMtdMath.mtdMathNumberLimitLowHigh(0, parWordLength, Len(parString) - parWordBegin + 1)
        Return parString.Remove(parWordBegin - 1, parWordLength)

    End Function

    Public Shared Function mtdStringQuoteFormat(ByVal parString As String) As String

        Dim strQuote As String = """"

        ' Doubles embedded quotes before wrapping, so a"b becomes "a""b".
        mtdStringQuoteFormat = strQuote & Replace(parString, strQuote, strQuote & strQuote) & strQuote

    End Function
    Public Shared Function mtdStringABCFormatAkommaBenC(ByVal parString As String) As String

        Dim strWork As New DorteTia.VB6Library.StringBuilder6
        Dim intCursor As Integer

        ' Strings of zero or one character come back as is; a Nothing argument throws on .Length.
        If parString.Length <= 1 Then
            Return parString
        End If

        ' Builds the list from the end: for "abcd", cursor 4 gives " en d", 3 gives ", c en d", 2
        ' gives ", b, c en d", and the first character is prefixed afterwards to give "a, b, c en
        ' d".
        For intCursor = parString.Length To 2 Step -1
            If intCursor = parString.Length Then
                strWork = " en " & Mid(parString, intCursor, 1)
            Else
                strWork = ", " & Mid(parString, intCursor, 1) & strWork
            End If
        Next

        strWork = Mid(parString, 1, 1) & strWork

        Return strWork

    End Function
    Public Shared Function mtdStringCharsVerbodenGet(ByVal parString As String _
                                 , ByVal parStringChars As String _
                                 , ByVal parCharsType As enmCharsType _
                                ) As String

        Dim booTest As Boolean
        Dim strChar As String
        Dim strCharsVerboden As String
        Dim stcString As Char

        strCharsVerboden = ""
        strChar = ""

        ' Each distinct offending character is recorded once, in first-seen order: "a1b1a" in
        ' encCharsToegestaan mode with list "0123456789" gives "ab".
        For Each stcString In parString
            If parCharsType = enmCharsType.encCharsVerboden Then
                booTest = InStr(parStringChars, stcString.ToString) > 0
            Else
                booTest = InStr(parStringChars, stcString.ToString) = 0
            End If
            If booTest Then
                If InStr(strCharsVerboden, stcString.ToString) = 0 Then strCharsVerboden = strCharsVerboden & stcString.ToString
            End If
        Next

        Return strCharsVerboden

    End Function
    Public Shared Function mtdStringIsEMailAdres(ByVal parString As String) As Boolean

        Dim strDomainName As String
        Dim strLocalPart As String

        Dim intCursor As Integer

        ' Splitting at the first "@" means any later "@" lands in the domain, where it is not an
        ' allowed character and causes rejection.
        intCursor = InStr(parString, "@")

        If intCursor = 0 Then
            mtdStringIsEMailAdres = False
            Exit Function
        End If

        strLocalPart = Mid(parString, 1, intCursor - 1)
        strDomainName = Mid(parString, intCursor + 1)

        ' The local part must be 1 to 64 characters; the domain check that follows requires 4 to
        ' 255.
        If Len(strLocalPart) < 1 Then
            mtdStringIsEMailAdres = False
            Exit Function
        ElseIf Len(strLocalPart) > 64 Then
            mtdStringIsEMailAdres = False
            Exit Function
        End If

        If Len(mtdStringCharsDelete(strLocalPart, conStringEMailLocalPartCharsAllowed)) > 0 Then
            mtdStringIsEMailAdres = False
            Exit Function
        End If


        If Len(strDomainName) < 4 Then
            mtdStringIsEMailAdres = False
            Exit Function
        ElseIf Len(strDomainName) > 255 Then
            mtdStringIsEMailAdres = False
            Exit Function
        End If

        intCursor = InStr(strDomainName, ".")

        ' The domain needs a dot that is not its first character; InStr returns 0 for no dot and 1
        ' for a leading dot.
        Select Case intCursor
            Case 0, 1
                mtdStringIsEMailAdres = False
                Exit Function
        End Select

        If InStr(strDomainName, "..") > 0 Then
            mtdStringIsEMailAdres = False
            Exit Function
        End If

        If Len(mtdStringCharsDelete(strDomainName, conStringDomainNameCharsAllowed)) > 0 Then
            mtdStringIsEMailAdres = False
            Exit Function
        End If

        intCursor = InStrRev(strDomainName, ".")

        ' At least two characters must follow the last dot: "bc.de" (dot at 3, length 5) passes,
        ' "bcd.e" (dot at 4) fails.
        If intCursor > Len(strDomainName) - 2 Then
            mtdStringIsEMailAdres = False
            Exit Function
        End If

        If intCursor < 1 Then
            mtdStringIsEMailAdres = False
            Exit Function
        End If

        mtdStringIsEMailAdres = True

    End Function
    Public Shared Function mtdStringRandomCreate(ByVal parLength As Integer) As String

        mtdStringRandomCreate = mtdStringRandomCreate(conStringRndChars, parLength)

    End Function

    Public Shared Function mtdStringRandomCreate(ByVal parString As String, ByVal parLength As Integer) As String

        ' Each output character uses four fresh random bytes read as an unsigned 32-bit number,
        ' reduced modulo the alphabet length and shifted to Mid's 1-based index; an empty alphabet
        ' makes the Mod divide by zero and throw.
        Dim objRandomGenerator As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
        Dim bytRandom(3) As Byte
        Dim intChar As Integer
        Dim strRandomString As New DorteTia.VB6Library.StringBuilder6

        For intChar = 1 To parLength
            objRandomGenerator.GetBytes(bytRandom)
            strRandomString &= Mid(parString, CInt(BitConverter.ToUInt32(bytRandom, 0) Mod CUInt(parString.Length)) + 1, 1)
        Next

        Return strRandomString

    End Function
    Public Shared Function mtdStringIsGuid(ByVal parString As String, ByVal parGuidControle As enmGuidContole) As Boolean

        Dim intCharacter As Integer

        ' Without braces the text is wrapped first, so both modes are then checked as a
        ' 38-character braced form.
        If parGuidControle = enmGuidContole.encGuidContoleZonderAccoladen Then
            parString = "{" & parString & "}"
        End If

        If Len(parString) <> 38 Then
            mtdStringIsGuid = False
            Exit Function
        End If

        If Mid(parString, 1, 1) <> "{" Then
            mtdStringIsGuid = False
            Exit Function
        End If

        If Mid(parString, 38, 1) <> "}" Then
            mtdStringIsGuid = False
            Exit Function
        End If

        ' Lowercasing lets uppercase hex digits pass the lowercase digit set below.
        parString = LCase(parString)

        For intCharacter = 2 To 37
            Select Case intCharacter
                ' In the braced form hyphens sit at positions 10, 15, 20 and 25, giving groups of
                ' 8, 4, 4, 4 and 12 hex digits.
                Case 10, 15, 20, 25
                    If Mid(parString, intCharacter, 1) <> "-" Then
                        mtdStringIsGuid = False
                        Exit Function
                    End If
                Case Else
                    If InStr(1, "0123456789abcdef", Mid(parString, intCharacter, 1)) = 0 Then
                        mtdStringIsGuid = False
                        Exit Function
                    End If
            End Select
        Next

        mtdStringIsGuid = True

    End Function


End Class
