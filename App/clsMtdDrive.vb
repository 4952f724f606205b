' Inspects the drive behind a path and empties removable disks after asking the user.
' mtdDriveInfoGet is the base query: it takes the drive from the path's root, or treats a path
' starting with two backslashes as a network share, and reports type, removability, readiness and
' sizes through ByRef arguments. mtdDriveEmpty and mtdDriveHasOneFileOnly look only at the root of
' that drive, not at the given folder. mtdDriveDelete chains these checks and hands the clearing
' to clsMtdFolder.mtdFoldersDeleteAll, which queries the drive again before deleting anything.
Imports System.IO

Public Class clsMtdDrive

    ''' <summary>
    ''' Results of mtdDriveDelete: the Abort values come from the drive checks, while Cancel and
    ''' DiskOther come from the user's answer or a failed clear.
    ''' </summary>
    Public Enum enmDriveDelete
        encDriveDeleteAbortFixed = 0
        encDriveDeleteAbortNotReady = 1
        encDriveDeleteCancel = 2
        encDriveDeleteDiskOther = 3
        encDriveDeleteOk = 4
    End Enum

    Public Enum enmDriveType
        encDriveTypeCDRom = 4
        encDriveTypeFixed = 2
        encDriveTypeRamDisk = 5
        encDriveTypeRemote = 3
        encDriveTypeRemovable = 1
        encDriveTypeUnknownType = 0
    End Enum

    ''' <summary>
    ''' Returns True when the drive could be determined. Blank input or any exception returns False
    ''' and resets every output except parDriveLetter, which keeps the caller's value.
    ''' </summary>
    Public Shared Function mtdDriveInfoGet(ByVal parFolderName As String, ByRef parDriveLetter As String, ByRef parDriveType As DriveType, ByRef parDriveRemovable As Boolean, ByRef parDriveReady As Boolean, ByRef parDriveSpaceFree As Long, ByRef parDriveSpaceDisk As Long) As Boolean

        If String.IsNullOrWhiteSpace(parFolderName) = False Then
            Try

                Dim DirInfo As New DirectoryInfo(parFolderName)
                Dim DriveInfo As DriveInfo

                ' A share path has no drive letter, so fixed values are reported: ready, not
                ' removable, and Integer.MaxValue as both sizes. Because removable is False here,
                ' mtdDriveDelete and mtdFoldersDeleteAll refuse share paths.
                If (parFolderName.StartsWith("\\")) Then
                    parDriveLetter = "\\"
                    parDriveReady = True
                    parDriveType = DriveType.Network
                    parDriveRemovable = False
                    parDriveSpaceDisk = Integer.MaxValue
                    parDriveSpaceFree = Integer.MaxValue

                Else
                    ' Only the first character of the root is used. For example, E:\Data\x.zip has
                    ' root E:\ and gives DriveInfo("E"), whose Name is E:\. A relative path
                    ' resolves against the current directory's drive.
                    DriveInfo = New DriveInfo(DirInfo.Root.Name.Substring(0, 1))
                    parDriveLetter = DriveInfo.Name
                    parDriveType = DriveInfo.DriveType
                    parDriveRemovable = (DriveInfo.DriveType = DriveType.Removable)
                    parDriveReady = DriveInfo.IsReady

                    ' Sizes are read only from a ready drive; a drive that is not ready reports 0
                    ' for both.
                    If (parDriveReady) Then
                        parDriveSpaceFree = DriveInfo.TotalFreeSpace
                        parDriveSpaceDisk = DriveInfo.TotalSize
                    Else
                        parDriveSpaceFree = 0
                        parDriveSpaceDisk = 0
                    End If
                End If
                Return True

            Catch
            End Try
        End If

        parDriveRemovable = False
        parDriveReady = False
        parDriveSpaceFree = 0
        parDriveSpaceDisk = 0
        parDriveType = DriveType.Unknown
        Return False

    End Function

    ''' <summary>
    ''' Short form: the literals passed for the ready flag and sizes go to ByRef parameters as
    ''' temporaries, so those results are discarded.
    ''' </summary>
    Public Shared Function mtdDriveInfoGet(ByVal parFolderName As String, ByRef parDriveLetter As String, ByRef parDriveType As DriveType, ByRef parDriveRemovable As Boolean) As Boolean

        Return mtdDriveInfoGet(parFolderName, parDriveLetter, parDriveType, parDriveRemovable, False, 0, 0)

    End Function

    Public Shared Function mtdDriveEmpty(ByVal parDriveName As String) As Boolean
        ' Controleert of de drive leeg is.
        ' ------------------------------------------------------------------------------------
        ' INPUT
        ' parDriveName        : Naam van de gevraagde drive.

        Try
            ' DirectoryInfo is used only for its Root, so passing a folder checks the whole
            ' drive's root; for example, E:\Data checks E:\.
            Dim DirInfo As New DirectoryInfo(parDriveName)

            ' Controleren op impliciet aanwezige Subfolders in de root van de Drive. 
            If (DirInfo.Root.GetDirectories.GetLength(0)) > 0 Then
                Return False
            End If

            ' Controleren op Aanwezigheid van files in de root van de drive.
            If (DirInfo.Root.GetFiles.GetLength(0)) > 0 Then
                Return False
            End If

            Return True

        Catch
            ' A missing or unreadable drive counts as not empty.
            Return False
        End Try

    End Function

    Public Shared Function mtdDriveHasOneFileOnly(ByVal parDriveName As String) As Boolean

        Try
            Dim DirInfo As New DirectoryInfo(parDriveName)

            ' Controleren op impliciet aanwezige Subfolders in de root van de Drive. 
            If DirInfo.Root.GetDirectories.GetLength(0) > 0 Then
                Return False
            Else
                ' True only when the root holds no subfolders and exactly one file; any error
                ' gives False.
                If DirInfo.Root.GetFiles.GetLength(0) = 1 Then
                    Return True
                End If
            End If

            Return False

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The checks run in a fixed order: failed query, not removable, not ready, already empty, then
    ''' the prompt. So a fixed disk that is not ready reports AbortFixed, and an empty removable
    ''' disk is accepted without asking.
    ''' </summary>
    Public Shared Function mtdDriveDelete(ByVal parFolderFileExt As String, ByVal parMsgBoxTitle As String) As enmDriveDelete

        ' OUTPUT
        ' mtdDriveDelete     : encDriveDeleteOk             : Disk is succesvol geleegd.
        '                      encDriveDeleteAbortFixed     : Drive is een Vaste disk.
        '                      encDriveDeleteAbortNotReady  : Drive niet gereed.
        '                      encDriveDeleteDiskOther      : Geschikte disk niet aanwezig.
        '                      encDriveDeleteCancel         : Actie afgebroken.

        Dim DriveName As String = ""
        Dim RootName As String
        Dim DriveReady As Boolean
        Dim DriveRemovable As Boolean
        Dim DriveType As DriveType = DriveType.Unknown

        If mtdDriveInfoGet(parFolderFileExt, DriveName, DriveType, DriveRemovable, DriveReady, 0, 0) = False Then
            mtdDriveDelete = enmDriveDelete.encDriveDeleteAbortNotReady
            Exit Function
        End If

        RootName = DriveName

        If DriveRemovable = False Then
            mtdDriveDelete = enmDriveDelete.encDriveDeleteAbortFixed
            Exit Function
        End If
        If DriveReady = False Then
            mtdDriveDelete = enmDriveDelete.encDriveDeleteAbortNotReady
            Exit Function
        End If

        ' leeg disk is OK
        If mtdDriveEmpty(parFolderFileExt) Then
            mtdDriveDelete = enmDriveDelete.encDriveDeleteOk
            Exit Function
        End If

        Select Case MsgBox("De disk in drive " + DriveName + " bevat gegevens, wilt u deze disk leeg maken ?", MsgBoxStyle.YesNoCancel, parMsgBoxTitle)
            Case MsgBoxResult.Cancel
                mtdDriveDelete = enmDriveDelete.encDriveDeleteCancel
                Exit Function
            Case MsgBoxResult.No
                mtdDriveDelete = enmDriveDelete.encDriveDeleteDiskOther
                Exit Function
            Case MsgBoxResult.Yes
                ' Bestanden verwijderen.
                If (clsMtdFolder.mtdFoldersDeleteAll(RootName) = False) Then
                    MsgBox("Het is niet gelukt om de disk in drive " + DriveName + " leeg te maken. Verwijder de disk.", MsgBoxStyle.OkOnly, parMsgBoxTitle)
                    mtdDriveDelete = enmDriveDelete.encDriveDeleteDiskOther
                    Exit Function
                End If
                mtdDriveDelete = enmDriveDelete.encDriveDeleteOk
                Exit Function
        End Select

    End Function

End Class
