Imports System.IO
Imports Microsoft.Win32
Imports Xunit

' The jobs of App as a caller calls them, and the rules they rest on. Registry tests use
' the key Software\BackendMyTests of CurrentUser and remove it; files live in a temp folder of
' their own.
Public Class MyTests
    Implements IDisposable

    ''' <summary>
    ''' Base path handed to every registry call. Its trailing backslash lets the methods append the
    ''' subkey directly, and Dispose trims it before deleting the tree.
    ''' </summary>
    Private Const conKey As String = "Software\BackendMyTests\"
    Private ReadOnly varCU As clsMtdRegistry.enmBaseRegistryKey = clsMtdRegistry.enmBaseRegistryKey.encBaseRegistryKeyCurrentUser
    Private ReadOnly varDir As String = Path.Combine(Path.GetTempPath(), "BackendMyTests")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts with an empty, freshly
    ''' created folder even if an earlier run left files behind.
    ''' </summary>
    Public Sub New()
        If Directory.Exists(varDir) Then Directory.Delete(varDir, True)
        Directory.CreateDirectory(varDir)
    End Sub

    ''' <summary>
    ''' Runs after each test. DeleteSubKeyTree with False does not throw when no test wrote to the
    ''' registry.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(conKey.TrimEnd("\"c), False)
        If Directory.Exists(varDir) Then Directory.Delete(varDir, True)
    End Sub

    ''' <summary>
    ''' parName may hold subfolders, which must already exist. The full path is returned for use in
    ''' asserts.
    ''' </summary>
    Private Function mtdFile(ByVal parName As String, ByVal parText As String) As String
        Dim strPath As String = Path.Combine(varDir, parName)
        File.WriteAllText(strPath, parText)
        Return strPath
    End Function

    ' Job 1: text.
    <Fact>
    Public Sub TextJobsReshapeAndFormat()
        ' Both are filled ByRef by mtdStringDateTimeSplit.
        Dim strDate As String = "", strTime As String = ""

        Assert.Equal("abc;", clsMtdStringNet.mtdStringCharEndWith("abc", ";"))
        ' The character is added only when missing, so a second call changes nothing.
        Assert.Equal("abc;", clsMtdStringNet.mtdStringCharEndWith("abc;", ";"))
        Assert.Equal("\abc", clsMtdStringNet.mtdStringCharBeginWith("abc", "\"))
        ' Every hyphen and underscore goes, wherever it stands, so "a-b_c-" keeps just "abc".
        Assert.Equal("abc", clsMtdStringNet.mtdStringCharsDelete("a-b_c-", clsMtdStringNet.conStringHyphens))
        ' Date parts are joined by hyphens and time parts by dots, each padded to two digits.
        Assert.Equal("2024-03-05 14.07.09", clsMtdStringNet.mtdStringDateTime(New DateTime(2024, 3, 5, 14, 7, 9), clsMtdStringNet.enmDateTimeFormat.encDateTimeFormatYMDHMSEnkPnt))
        ' Trace: "05-03-2024" is split on "-" and read as day, month, year, then written year
        ' first.
        Assert.Equal("2024-03-05", clsMtdStringNet.mtdStringDateShuffle("05-03-2024", "-", clsMtdStringNet.enmDateShuffleFormat.encDataShuffleFormatDMY, clsMtdStringNet.enmDateShuffleFormat.encDataShuffleFormatYMD))
        ' With two parts where three are expected, the input comes back unchanged.
        Assert.Equal("05-03", clsMtdStringNet.mtdStringDateShuffle("05-03", "-", clsMtdStringNet.enmDateShuffleFormat.encDataShuffleFormatDMY, clsMtdStringNet.enmDateShuffleFormat.encDataShuffleFormatYMD))
        ' Surrounding spaces are trimmed before the split on the inner space.
        clsMtdStringNet.mtdStringDateTimeSplit(" 2024-03-05 14:07:09 ", strDate, strTime)
        Assert.Equal("2024-03-05|14:07:09", strDate & "|" & strTime)
        ' Inner quotes are doubled and the whole text is wrapped, so ab"c becomes "ab""c".
        Assert.Equal("""ab""""c""", clsMtdStringNet.mtdStringQuoteFormat("ab""c"))
        Assert.Equal("abc", clsMtdStringNet.mtdStringChopTrailing("abcdef", 3))
        ' Trace: 21012034 splits as 21, 012 and 034. The middle group gives the major number
        ' without leading zeros and the last group gives two digits, so 12.34. In the same way
        ' 21007005 gives 7.05.
        Assert.Equal("FendaVel v12.34", clsMtdStringNet.mtdStringVersieNummer(21012034))
        Assert.Equal("FendaVel v7.05", clsMtdStringNet.mtdStringVersieNummer(21007005))
        ' Removes the given number of characters from 1-based position 2, so "abcdef" loses "bc".
        Assert.Equal("adef", clsMtdStringNet.mtdStringWordRemove("abcdef", 2, 2))
        ' In Verboden mode each listed character that is found is returned once: "|" occurs twice
        ' but appears once.
        Assert.Equal("|?", clsMtdStringNet.mtdStringCharsVerbodenGet("my|file?.txt|", clsMtdFile.conFileCharsNotAllowed, clsMtdStringNet.enmCharsType.encCharsVerboden))
        ' In Toegestaan mode the characters outside the allowed set are returned, so the digits
        ' vanish.
        Assert.Equal("ab", clsMtdStringNet.mtdStringCharsVerbodenGet("a1b1", clsMtdStringNet.conStringDigits, clsMtdStringNet.enmCharsType.encCharsToegestaan))

        Dim strCode As String = clsMtdStringNet.mtdStringRandomCreate(40)
        Assert.Equal(40, strCode.Length)
        ' An empty result proves every character of the code comes from conStringRndChars.
        Assert.Equal("", clsMtdStringNet.mtdStringCharsVerbodenGet(strCode, clsMtdStringNet.conStringRndChars, clsMtdStringNet.enmCharsType.encCharsToegestaan))
        Assert.NotEqual(strCode, clsMtdStringNet.mtdStringRandomCreate(40))
    End Sub

    ' Every trailing or leading repeat goes, not just one; encDoRepeat replaces until none is left
    ' and refuses a replacement that holds the search word, which encDoOnce still makes.
    <Fact>
    Public Sub RepeatsAreRemovedAndReplacedUntilGone()
        Assert.Equal("a", clsMtdStringNet.mtdStringCharEndRemove("a;;", ";"))
        Assert.Equal("abc", clsMtdStringNet.mtdStringCharBeginRemove("\\abc", "\"))
        Assert.Equal("c", clsMtdStringNet.mtdStringWordsDeleteTrailing("cabab", "ab"))
        Assert.Equal("c", clsMtdStringNet.mtdStringWordsDeleteLeading("ababc", "ab"))
        ' Trace: "aaaa" becomes "aa" on the first pass and "a" on the second, after which no "aa"
        ' is left.
        Assert.Equal("a", clsMtdStringNet.mtdStringWordsReplace("aaaa", "aa", "a", clsMtdStringNet.enmDoNumberOfTimes.encDoRepeat))
        Assert.Equal("aa", clsMtdStringNet.mtdStringWordsReplace("aaaa", "aa", "a", clsMtdStringNet.enmDoNumberOfTimes.encDoOnce))
        ' The replacement "bb" contains "b", so repeating would never end. The input comes back
        ' unchanged.
        Assert.Equal("abc", clsMtdStringNet.mtdStringWordsReplace("abc", "b", "bb", clsMtdStringNet.enmDoNumberOfTimes.encDoRepeat))
        Assert.Equal("abbc", clsMtdStringNet.mtdStringWordsReplace("abc", "b", "bb", clsMtdStringNet.enmDoNumberOfTimes.encDoOnce))
    End Sub

    <Theory>
    <InlineData("jan@example.nl", True)>
    <InlineData("j.an+x@sub.ex-ample.com", True)>
    <InlineData("a@b.cd", True)>
    <InlineData("a@bc.d", False)>
    <InlineData("@ex.nl", False)>
    <InlineData("jan@.example.nl", False)>
    <InlineData("jan@ex..nl", False)>
    <InlineData("jan piet@ex.nl", False)>
    <InlineData("jan@ex.nl@x", False)>
    <InlineData("jan@exnl", False)>
    <InlineData("a@b.c", False)>
    Public Sub EMailAddressRules(ByVal parAddress As String, ByVal parValid As Boolean)
        Assert.Equal(parValid, clsMtdStringNet.mtdStringIsEMailAdres(parAddress))
    End Sub

    <Fact>
    Public Sub EMailLocalPartHoldsAtMost64Characters()
        Assert.True(clsMtdStringNet.mtdStringIsEMailAdres(New String("x"c, 64) & "@ex.nl"))
        Assert.False(clsMtdStringNet.mtdStringIsEMailAdres(New String("x"c, 65) & "@ex.nl"))
    End Sub

    ''' <summary>
    ''' Braces must match the chosen mode and hex digits may be either case. Groups must be
    ''' 8-4-4-4-12 long, and "g" is not a hex digit.
    ''' </summary>
    <Theory>
    <InlineData("{954e8711-78c6-47ec-a7bb-7dc9e2412e36}", clsMtdStringNet.enmGuidContole.encGuidContoleMetAccoladen, True)>
    <InlineData("{954E8711-78C6-47EC-A7BB-7DC9E2412E36}", clsMtdStringNet.enmGuidContole.encGuidContoleMetAccoladen, True)>
    <InlineData("954e8711-78c6-47ec-a7bb-7dc9e2412e36", clsMtdStringNet.enmGuidContole.encGuidContoleZonderAccoladen, True)>
    <InlineData("{954e8711-78c6-47ec-a7bb-7dc9e2412e36}", clsMtdStringNet.enmGuidContole.encGuidContoleZonderAccoladen, False)>
    <InlineData("954e8711-78c6-47ec-a7bb-7dc9e2412e36", clsMtdStringNet.enmGuidContole.encGuidContoleMetAccoladen, False)>
    <InlineData("{954e87117-8c6-47ec-a7bb-7dc9e2412e36}", clsMtdStringNet.enmGuidContole.encGuidContoleMetAccoladen, False)>
    <InlineData("{954g8711-78c6-47ec-a7bb-7dc9e2412e36}", clsMtdStringNet.enmGuidContole.encGuidContoleMetAccoladen, False)>
    Public Sub GuidRules(ByVal parGuid As String, ByVal parControle As clsMtdStringNet.enmGuidContole, ByVal parValid As Boolean)
        Assert.Equal(parValid, clsMtdStringNet.mtdStringIsGuid(parGuid, parControle))
    End Sub

    ' Job 2: registry settings.
    <Fact>
    Public Sub RegistryValueIsWrittenAndReadWithDefault()
        ' Nothing has been written yet, so both reads fall back to the given default, typed by the
        ' overload.
        Assert.Equal("dflt", clsMtdRegistry.mtdRegistryValueGet(varCU, conKey, "Waarde", "Naam", "dflt"))
        Assert.Equal(7L, clsMtdRegistry.mtdRegistryValueGet(varCU, conKey, "Waarde", "Getal", 7L))

        ' A trailing backslash on the subkey name reaches the same key as the name without it. The
        ' value "42" is stored as text.
        Assert.True(clsMtdRegistry.mtdRegistryValueSet(varCU, conKey, "Waarde\", "Naam", "Tekst"))
        Assert.True(clsMtdRegistry.mtdRegistryValueSet(varCU, conKey, "Waarde", "Getal", "42"))
        Assert.Equal("Tekst", clsMtdRegistry.mtdRegistryValueGet(varCU, conKey, "Waarde", "Naam", "dflt"))
        ' Text holding a number is read back as Long through the Long overload.
        Assert.Equal(42L, clsMtdRegistry.mtdRegistryValueGet(varCU, conKey, "Waarde\", "Getal", 7L))
        ' Text that is not a number yields the default instead.
        Assert.Equal(7L, clsMtdRegistry.mtdRegistryValueGet(varCU, conKey, "Waarde", "Naam", 7L))
        ' Reads the key directly through Microsoft.Win32 to show where the value landed: conKey
        ' plus the subkey.
        Assert.Equal("Tekst", Registry.CurrentUser.OpenSubKey(conKey & "Waarde").GetValue("Naam"))
    End Sub

    ' The list of recent values: a new value goes on top, a repeat (of any case) moves to the top,
    ' the list keeps at most parEntriesMax, and reading gives the values in that order.
    <Fact>
    Public Sub RegistryRangeKeepsOrderAndMaximum()
        Dim strList As String = ""

        For Each strValue As String In {"Een", "Twee", "Drie", "TWEE", "Vier"}
            Assert.True(clsMtdRegistry.mtdRegistryRangeValueSet(varCU, conKey, "Lijst", "Recent", strValue, 3))
            ' Each read gives an array whose first element is Nothing, so String.Join yields a
            ' leading comma. Values come back lower-cased.
            strList &= String.Join(",", clsMtdRegistry.mtdRegistryRangeValuesGet(varCU, conKey, "Lijst", "Recent", 3)) & ";"
        Next

        ' Trace: "TWEE" moves twee to the top without a duplicate, and "Vier" pushes een out
        ' because the list keeps three values.
        Assert.Equal(",een;,twee,een;,drie,twee,een;,twee,drie,een;,vier,twee,drie;", strList)
        ' Asking for two values returns the newest two after the Nothing element.
        Assert.Equal({Nothing, "vier", "twee"}, clsMtdRegistry.mtdRegistryRangeValuesGet(varCU, conKey, "Lijst", "Recent", 2))
        ' A list that was never written gives only the Nothing element.
        Assert.Equal({CStr(Nothing)}, clsMtdRegistry.mtdRegistryRangeValuesGet(varCU, conKey, "Leeg", "Recent", 3))
    End Sub

    ' Job 3: folders.
    <Fact>
    Public Sub FolderComesFromRegistryOrDefault()
        Dim strReg As String = Directory.CreateDirectory(Path.Combine(varDir, "reg")).FullName
        Dim strDefault As String = Directory.CreateDirectory(Path.Combine(varDir, "dflt")).FullName

        ' The returned folder ends in a backslash. With no registry value the default is used.
        Assert.Equal(strDefault & "\", clsMtdFolder.mtdFolderNameFromRegistryGet(conKey, "Map", "Pad", strDefault))
        clsMtdRegistry.mtdRegistryValueSet(varCU, conKey, "Map", "Pad", strReg)
        Assert.Equal(strReg & "\", clsMtdFolder.mtdFolderNameFromRegistryGet(conKey, "Map", "Pad", strDefault))
        clsMtdRegistry.mtdRegistryValueSet(varCU, conKey, "Map", "Pad", Path.Combine(varDir, "weg"))
        ' A registry folder that does not exist falls back to the default.
        Assert.Equal(strDefault & "\", clsMtdFolder.mtdFolderNameFromRegistryGet(conKey, "Map", "Pad", strDefault))
        ' If the default does not exist either, the result is empty.
        Assert.Equal("", clsMtdFolder.mtdFolderNameFromRegistryGet(conKey, "Map", "Pad", Path.Combine(varDir, "geen")))

        ' The folder of a file path comes back with a trailing backslash.
        Assert.Equal(strReg & "\", clsMtdFolder.mtdFolderNameGet(Path.Combine(strReg, "a.txt")))
        Assert.True(clsMtdFolder.mtdFolderExist(strReg))
        Assert.False(clsMtdFolder.mtdFolderExist(Path.Combine(varDir, "weg")))
    End Sub

    ' Deleting a tree is refused on a fixed disk (here every path lies on the fixed disk "/").
    <Fact>
    Public Sub FoldersDeleteAllRefusesAFixedDisk()
        ' The parent of "tak" is "boom", the top of a two-level tree.
        Dim strTree As String = Directory.CreateDirectory(Path.Combine(varDir, "boom", "tak")).Parent.FullName
        mtdFile(Path.Combine("boom", "tak", "blad.txt"), "x")

        Assert.False(clsMtdFolder.mtdFoldersDeleteAll(strTree))
        ' A refusal leaves the whole tree in place.
        Assert.True(File.Exists(Path.Combine(strTree, "tak", "blad.txt")))
    End Sub

    ' Job 4: files.
    <Fact>
    Public Sub FileNamesSizesAndDeletes()
        Dim strA As String = mtdFile("a.txt", "hallo")
        Dim strB As String = mtdFile("backup.zip", "12345678")
        Dim strSub As String = Directory.CreateDirectory(Path.Combine(varDir, "sub")).FullName
        Dim strOnly As String = mtdFile(Path.Combine("sub", "c.txt"), "x")

        Assert.Equal(strA, clsMtdFile.mtdFileNameFullGet(strA))
        ' The postfix goes in before the extension, and the folder is joined to the name with a
        ' backslash.
        Assert.Equal(varDir & "\backup Bestand2.zip", clsMtdFile.mtdFileNamePostFixInsert(strB, " Bestand2"))
        Assert.Equal(varDir & "\backup.zip", clsMtdFile.mtdFileNamePostFixDelete(Path.Combine(varDir, "backup Bestand2.zip"), " Bestand2"))
        ' A name without the postfix comes back unchanged.
        Assert.Equal(strB, clsMtdFile.mtdFileNamePostFixDelete(strB, " Bestand2"))
        Assert.Equal(8L, clsMtdFile.mtdFileSizeGet(strB))
        ' Sizes add up and a missing file counts as zero: 5 + 8 = 13.
        Assert.Equal(13L, clsMtdFile.mtdFileSizeGet({strA, strB, Path.Combine(varDir, "geen")}))
        Assert.Equal(clsMtdFile.enmFileExtName.encFileExtNameExists, clsMtdFile.mtdFileExtNameCheck(strA))
        Assert.Equal(clsMtdFile.enmFileExtName.encFileExtNameExistsNot, clsMtdFile.mtdFileExtNameCheck(Path.Combine(varDir, "geen")))
        Assert.Equal(clsMtdFile.enmFileExtName.encFileExtNameMissing, clsMtdFile.mtdFileExtNameCheck(""))
        ' The name of the single file in a folder is returned. varDir holds two files and a
        ' folder, so its answer is empty.
        Assert.Equal(strOnly, clsMtdFile.mtdFileNameOnlyGet(strSub))
        Assert.Equal("", clsMtdFile.mtdFileNameOnlyGet(varDir))
        ' The drive root "/" is joined with a backslash and the bare file name.
        Assert.Equal("/\backup.zip", clsMtdFile.mtdFileNameRootGet(strB))
        ' Only the last extension is stripped.
        Assert.Equal("backup.tar", clsMtdFile.mtdFileFileNameGet("C:\data\backup.tar.gz"))
        Assert.Equal(".zip", clsMtdFile.mtdFileExtNameGet(strB))
        ' A name without an extension yields just ".".
        Assert.Equal(".", clsMtdFile.mtdFileExtNameGet("C:\data\backup"))

        ' The delete succeeds even on a read-only file.
        File.SetAttributes(strA, FileAttributes.ReadOnly)
        Assert.True(clsMtdFile.mtdFileDelete(strA))
        ' An empty entry in the list does not make the delete fail.
        Assert.True(clsMtdFile.mtdFileDelete({strB, ""}))
        ' With True the files inside sub are removed but sub itself stays, as the two asserts
        ' below show.
        Assert.True(clsMtdFile.mtdFileDelete(strSub, True))
        Assert.Empty(Directory.GetFileSystemEntries(varDir, "*", SearchOption.AllDirectories).Where(Function(x) File.Exists(x)))
        Assert.True(Directory.Exists(strSub))
    End Sub

    ' Moving to a removable disk: the user is asked for disk 1; the disk (the root "/", never
    ' empty here) holds data, so the user is asked whether to clear it; No asks for another disk,
    ' and Cancel there ends the run, deleting the files with encFilesMoveAbortDelete.
    <Fact>
    Public Sub FilesMoveToRemovableDiskAsksAndAborts()
        Dim strFiles() As String = {mtdFile("a.zip", "a"), mtdFile("b.zip", "b")}
        Dim lstAnswers As New Queue(Of String)({"OK", "No", "Cancel"})
        Dim lstAsked As New List(Of String)
        Dim lstMoved As New List(Of String)
        ' A Windows Forms timer ticks on the thread running the message loop. The modal loops of
        ' the message boxes pump that loop, so answers arrive while the call under test blocks.
        Dim tmrAnswer As New Timer With {.Interval = 100}
        Dim hndMoved As clsMtdFile.evtFilesMoveToRemovableDiskEventHandler = Sub(parPath) lstMoved.Add(parPath)

        AddHandler tmrAnswer.Tick,
            Sub()
                ' Each tick answers the first open form that has buttons and records its title and
                ' button texts. It clicks the next queued answer, falls back to Cancel when the
                ' queue is empty, and uses the last button when the answer is not offered.
                For Each frmBox As Form In Application.OpenForms
                    Dim btnButtons = frmBox.Controls.OfType(Of Button)().ToList()
                    If btnButtons.Count = 0 Then Continue For
                    lstAsked.Add(frmBox.Text & ":" & String.Join(",", btnButtons.Select(Function(b) b.Text)))
                    Dim strAnswer As String = If(lstAnswers.Count > 0, lstAnswers.Dequeue(), "Cancel")
                    If Not btnButtons.Any(Function(b) b.Text = strAnswer) Then strAnswer = btnButtons.Last().Text
                    btnButtons.First(Function(b) b.Text = strAnswer).PerformClick()
                    Exit For
                Next
            End Sub
        AddHandler clsMtdFile.evtFilesMoveToRemovableDisk, hndMoved
        tmrAnswer.Start()
        Try
            Assert.False(clsMtdFile.mtdFilesMoveToRemovableDisk("Backup", strFiles, Path.Combine(varDir, "backup.zip"), clsMtdFile.enmFilesMoveAbort.encFilesMoveAbortDelete))
        Finally
            tmrAnswer.Stop()
            RemoveHandler clsMtdFile.evtFilesMoveToRemovableDisk, hndMoved
        End Try

        ' Trace: OK answers the first box, No answers the Yes/No/Cancel box, and Cancel answers
        ' the second request for a disk.
        Assert.Equal({"Backup:OK,Cancel", "Backup:Yes,No,Cancel", "Backup:OK,Cancel"}, lstAsked)
        ' No file reached a disk, so the event never fired.
        Assert.Empty(lstMoved)
        Assert.False(File.Exists(strFiles(0)) Or File.Exists(strFiles(1)))
    End Sub

    ' Job 5: drives. Mono reports the one drive "/" (fixed, ready); "\\" paths are network drives.
    <Fact>
    Public Sub DriveInfoAndDeleteOnThisMachine()
        ' blnRemovable starts True so that the assert shows it is set to False.
        Dim strLetter As String = "", typDrive As DriveType, blnRemovable As Boolean = True, blnReady As Boolean
        Dim lngFree As Long, lngSize As Long

        Assert.True(clsMtdDrive.mtdDriveInfoGet(varDir, strLetter, typDrive, blnRemovable, blnReady, lngFree, lngSize))
        Assert.Equal("/|Fixed|False|True", strLetter & "|" & typDrive.ToString() & "|" & blnRemovable & "|" & blnReady)
        Assert.True(lngFree > 0 And lngSize >= lngFree)
        ' A "\\" path counts as a ready network drive, with Integer.MaxValue as its size.
        Assert.True(clsMtdDrive.mtdDriveInfoGet("\\server\share\x.zip", strLetter, typDrive, blnRemovable, blnReady, lngFree, lngSize))
        Assert.Equal("\\|Network|False|True|2147483647", strLetter & "|" & typDrive.ToString() & "|" & blnRemovable & "|" & blnReady & "|" & lngSize)
        ' A failed call must leave this value untouched.
        strLetter = "blijft"
        Assert.False(clsMtdDrive.mtdDriveInfoGet("", strLetter, typDrive, blnRemovable, blnReady, lngFree, lngSize))
        ' On failure the letter stays, the type becomes Unknown and ready becomes False. The size
        ' from the previous call is reset to 0.
        Assert.Equal("blijft|Unknown|False|0", strLetter & "|" & typDrive.ToString() & "|" & blnReady & "|" & lngSize)

        Dim strFile As String = mtdFile("x.zip", "x")
        Assert.False(clsMtdDrive.mtdDriveEmpty(strFile))
        Assert.False(clsMtdDrive.mtdDriveHasOneFileOnly(strFile))
        ' A fixed drive is never cleared, and an empty path gives the not-ready answer. The file
        ' survives both calls.
        Assert.Equal(clsMtdDrive.enmDriveDelete.encDriveDeleteAbortFixed, clsMtdDrive.mtdDriveDelete(strFile, "Backup"))
        Assert.Equal(clsMtdDrive.enmDriveDelete.encDriveDeleteAbortNotReady, clsMtdDrive.mtdDriveDelete("", "Backup"))
        Assert.True(File.Exists(strFile))
    End Sub

    ' Job 6: arrays and collections.
    <Fact>
    Public Sub ArraysAndCollections()
        Dim strSource() As String = {"a", "b"}
        ' The copy is a separate array, so changing the source afterwards leaves it alone.
        Dim strCopy() As String = clsMtdArray.mtdArrayCopy(strSource)
        strSource(0) = "z"
        Assert.Equal({"a", "b"}, strCopy)
        Assert.Equal(New Byte() {1, 2}, clsMtdArray.mtdArrayCopy(New Byte() {1, 2}))

        Dim strMove() As String = {"a", "b", "c", "d"}
        ' The item at index 3 ends up at index 1, shifting "b" and "c" down one place.
        clsMtdArray.mtdArrayMoveItemUp(strMove, 3)
        Assert.Equal({"a", "d", "b", "c"}, strMove)
        ' Both empty strings and Nothing are removed, and the order of the rest is kept.
        Assert.Equal({"x", "a", "b"}, clsMtdArray.mtdArrayEmptyRemove({"x", "", "a", "", "b", Nothing}))

        ' Starting from Nothing, the first add creates the array.
        Dim strAdd() As String = Nothing
        clsMtdArray.mtdArrayItemAdd(strAdd, "een")
        clsMtdArray.mtdArrayItemAdd(strAdd, "twee")
        Assert.Equal({"een", "twee"}, strAdd)

        Dim colItems As New Collection
        Dim objItem As New Object
        colItems.Add("v", "Sleutel")
        colItems.Add(objItem, "obj")
        ' Collection keys are matched regardless of case.
        Assert.True(clsMtdCollection.mtdCollectionKeyExists(colItems, "sleutel"))
        Assert.False(clsMtdCollection.mtdCollectionKeyExists(colItems, "geen"))
        ' Objects are matched by reference, so a different new Object is not found.
        Assert.True(clsMtdCollection.mtdCollectionObjectExists(colItems, objItem))
        Assert.False(clsMtdCollection.mtdCollectionObjectExists(colItems, New Object))
    End Sub

    ' Job 6: conversions and maths. CInt/CLng round halves to even; out of range clamps.
    <Fact>
    Public Sub ConversionsRoundHalvesToEvenAndClamp()
        Assert.Equal(2, clsMtdConv.mtdConvToInteger("2.5"))
        Assert.Equal(4, clsMtdConv.mtdConvToInteger(3.5))
        Assert.Equal(0, clsMtdConv.mtdConvToInteger("abc"))
        ' "1e10" is beyond the Integer range and gives 0, while the Long conversion below holds
        ' it.
        Assert.Equal(0, clsMtdConv.mtdConvToInteger("1e10"))
        Assert.Equal(10000000000L, clsMtdConv.mtdConvToLong("1e10"))
        Assert.Equal(2L, clsMtdConv.mtdConvToLong("2.5"))
        ' Rounds up toward positive infinity: 2.3 and 2.5 give 3, and -2.5 gives -2. Values beyond
        ' the Integer range are clamped to its limits.
        Assert.Equal({3, 3, 3, -2, Integer.MaxValue, Integer.MinValue},
                     {2.3, 2.5, 2.7, -2.5, 1.0E+20, -1.0E+20}.Select(Function(d) clsMtdConv.mtdConvDblToIntRoundUp(d)).ToArray())

        ' 50 percent of 5 is 2.5, which comes back as 2. 25 percent of 200 is 50.
        Assert.Equal(2L, clsMtdMath.mtdMathPercentageOf(50, 5))
        Assert.Equal(50L, clsMtdMath.mtdMathPercentageOf(25, 200))
        ' 1 of 3 is 33.3 percent, giving 33, and 2 of 3 is 66.7, giving 67. A zero total gives 0
        ' instead of dividing by zero.
        Assert.Equal(33L, clsMtdMath.mtdMathPercentage(1L, 3L))
        Assert.Equal(67, clsMtdMath.mtdMathPercentage(2, 3))
        Assert.Equal(0, clsMtdMath.mtdMathPercentage(1, 0))
        ' The arguments are low, value, high. 5 is cut to 3, -5 is raised to 1 and 2 is kept. With
        ' low 5 above high 1, the value 4 comes back as 5.
        Assert.Equal({3, 1, 2, 5}, {clsMtdMath.mtdMathNumberLimitLowHigh(1, 5, 3), clsMtdMath.mtdMathNumberLimitLowHigh(1, -5, 3), clsMtdMath.mtdMathNumberLimitLowHigh(1, 2, 3), clsMtdMath.mtdMathNumberLimitLowHigh(5, 4, 1)})
        Assert.Equal(3000000000L, clsMtdMath.mtdMathNumberLimitLowHigh(1L, 5000000000L, 3000000000L))
        ' A count reaching past the end removes characters only up to the end.
        Assert.Equal("abcd", clsMtdStringNet.mtdStringWordRemove("abcdef", 5, 10))
        Assert.False(clsMtdMath.mtdMathNumberIsEven(-3))
        Assert.True(clsMtdMath.mtdMathNumberIsEven(-4L))
    End Sub

    ' Job 6: separators follow the application's culture.
    <Fact>
    Public Sub SeparatorsFollowTheCulture()
        ' Application.CurrentCulture is set for the thread, so the previous value is restored in
        ' Finally for later tests on that thread.
        Dim celWas As Globalization.CultureInfo = Application.CurrentCulture
        Try
            Application.CurrentCulture = New Globalization.CultureInfo("nl-NL")
            Assert.Equal(".,", clsMtdInfo.mtdInfoSeperatorNumberGroupGet() & clsMtdInfo.mtdInfoSeperatorNumberDecimalGet())
            Application.CurrentCulture = New Globalization.CultureInfo("en-US")
            Assert.Equal(",.", clsMtdInfo.mtdInfoSeperatorNumberGroupGet() & clsMtdInfo.mtdInfoSeperatorNumberDecimalGet())
        Finally
            Application.CurrentCulture = celWas
        End Try
    End Sub

    ' Job 8: constants, their Com properties and the FendaVel icon from My.Resources.
    <Fact>
    Public Sub ConstantsAndFendaVelIcon()
        Dim objConstants As New clsMtdConstants

        ' The instance property returns the shared prefix, which ends in a backslash.
        Assert.Equal("Software\FendaVel\v7\", objConstants.conStringFendaVelPreFolderCom)
        Assert.Equal(clsMtdConstants.conStringFolderInvalidChars, objConstants.conStringFolderInvalidCharsCom)
        ' Using disposes the icon after its 32 by 32 size is checked.
        Using icoFendaVel As Icon = clsMtdConstants.prpFendavelIcon
            Assert.Equal(New Size(32, 32), icoFendaVel.Size)
        End Using
    End Sub

End Class
