Imports System.IO

' Calls a few jobs of App as a caller does and prints what they give. Its registry
' entries (CurrentUser\Software\BackendMyExample) are removed at the end.
Module Program

    Sub Main()
        ' Every registry call below takes this base key, but the cleanup at the end of the
        ' register section deletes from Registry.CurrentUser directly, so the two must name the
        ' same hive.
        Dim enmCU As clsMtdRegistry.enmBaseRegistryKey = clsMtdRegistry.enmBaseRegistryKey.encBaseRegistryKeyCurrentUser
        ' The empty strings are the starting values of the variables that the date and time split
        ' fills further down.
        Dim strDate As String = "", strTime As String = ""
        ' typDrive starts as the default DriveType and blnRemovable as False until mtdDriveInfoGet
        ' has run.
        Dim strLetter As String = "", typDrive As DriveType, blnRemovable As Boolean

        Console.WriteLine("Tekst")
        Console.WriteLine("  lijst:        " & clsMtdStringNet.mtdStringABCFormatAkommaBenC("xyz"))
        Console.WriteLine("  vervangen:    " & clsMtdStringNet.mtdStringWordsReplace("a    b", "  ", " ", clsMtdStringNet.enmDoNumberOfTimes.encDoRepeat))
        Console.WriteLine("  datum:        " & clsMtdStringNet.mtdStringDateShuffle("05-03-2024", "-", clsMtdStringNet.enmDateShuffleFormat.encDataShuffleFormatDMY, clsMtdStringNet.enmDateShuffleFormat.encDataShuffleFormatYMD))
        ' The Now timestamp is formatted first and then split, and the two parts come back through
        ' strDate and strTime, which the next line prints.
        clsMtdStringNet.mtdStringDateTimeSplit(clsMtdStringNet.mtdStringDateTime(Now, clsMtdStringNet.enmDateTimeFormat.encDateTimeFormatYMDHMSDblPnt), strDate, strTime)
        Console.WriteLine("  nu:           " & strDate & " om " & strTime)
        Console.WriteLine("  versie:       " & clsMtdStringNet.mtdStringVersieNummer(21007012))
        Console.WriteLine("  e-mail:       jan@example.nl " & clsMtdStringNet.mtdStringIsEMailAdres("jan@example.nl") & ", jan@example " & clsMtdStringNet.mtdStringIsEMailAdres("jan@example"))
        Console.WriteLine("  guid:         " & clsMtdStringNet.mtdStringIsGuid(Guid.NewGuid().ToString("B"), clsMtdStringNet.enmGuidContole.encGuidContoleMetAccoladen))
        Console.WriteLine("  code:         " & clsMtdStringNet.mtdStringRandomCreate(8))

        Console.WriteLine("Register (recent gebruikt, max 3)")
        ' Five values with a limit of 3, with "Een" given twice, show how the list copes with a
        ' repeat and with more values than it holds.
        For Each strValue As String In {"Een", "Twee", "Drie", "Een", "Vier"}
            ' The setter and the getter below take the same subkey, section, name and limit 3.
            clsMtdRegistry.mtdRegistryRangeValueSet(enmCU, "Software\BackendMyExample\", "Recent", "Bestand", strValue, 3)
            ' Trim drops the spaces that empty entries at either end of the joined list leave
            ' behind.
            Console.WriteLine("  na " & strValue & ": " & String.Join(" ", clsMtdRegistry.mtdRegistryRangeValuesGet(enmCU, "Software\BackendMyExample\", "Recent", "Bestand", 3)).Trim())
        Next
        ' TrimEnd strips a closing separator from the temp path, so "/tmp/" is stored as "/tmp".
        clsMtdRegistry.mtdRegistryValueSet(enmCU, "Software\BackendMyExample\", "Map", "Pad", Path.GetTempPath().TrimEnd("/"c, "\"c))
        ' This reads back the entry written on the line before, under the same subkey, section and
        ' name.
        Console.WriteLine("  map:          " & clsMtdFolder.mtdFolderNameFromRegistryGet("Software\BackendMyExample\", "Map", "Pad", ""))
        ' Passing False means no exception is thrown when the key is already gone. The call
        ' removes both the Recent list and the Map entry.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\BackendMyExample", False)

        Console.WriteLine("Bestanden en drives")
        Console.WriteLine("  met postfix:  " & clsMtdFile.mtdFileNamePostFixInsert(Path.Combine(Path.GetTempPath(), "backup.zip"), " Bestand2"))
        Console.WriteLine("  extensie:     " & clsMtdFile.mtdFileExtNameGet("backup.zip"))
        ' The three variables are filled by the call and then printed on the next line.
        clsMtdDrive.mtdDriveInfoGet(Path.GetTempPath(), strLetter, typDrive, blnRemovable)
        Console.WriteLine("  drive:        " & strLetter & " " & typDrive.ToString() & ", verwijderbaar " & blnRemovable)

        Console.WriteLine("Rekenen")
        Console.WriteLine("  CInt(""2.5""):  " & clsMtdConv.mtdConvToInteger("2.5") & ", naar boven 2.3: " & clsMtdConv.mtdConvDblToIntRoundUp(2.3))
        Console.WriteLine("  1 van 3:      " & clsMtdMath.mtdMathPercentage(1, 3) & "%")
        Console.WriteLine("  scheiders:    " & clsMtdInfo.mtdInfoSeperatorNumberGroupGet() & " " & clsMtdInfo.mtdInfoSeperatorNumberDecimalGet())

        Console.WriteLine("Constanten")
        Console.WriteLine("  map FendaVel: " & New clsMtdConstants().conStringFendaVelPreFolderCom)
        Console.WriteLine("  icoon:        " & clsMtdConstants.prpFendavelIcon.Size.ToString())
    End Sub

End Module
