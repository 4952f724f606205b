' Resolves folder names and empties removable disks. mtdFolderNameFromRegistryGet and
' mtdFolderNameGet pass their folder through mtdStringCharEndWith with a backslash, and
' mtdFolderExist decides whether a candidate is used. mtdFoldersDeleteAll guards the recursive
' delete with a drive check, so only ready removable drives are cleared. mtdFoldersDeleteAllRcr
' then removes children before their parents.
Imports System.IO

Public Class clsMtdFolder

    Public Const conFolderCharsNotAllowed As String = "/[]`!'""|<>*?"

    Public Shared Function mtdFolderExist(ByVal parFolderName As String) As Boolean

        Dim objDirInfo As DirectoryInfo

        ' Checked first because DirectoryInfo throws on an empty string; other invalid names are
        ' not caught.
        If parFolderName = "" Then
            Return False
        End If
        objDirInfo = New DirectoryInfo(parFolderName)
        With objDirInfo
            Return .Exists
        End With

    End Function

    Public Shared Function mtdFolderNameFromRegistryGet(ByVal parRegistryPreFolder As String, ByVal parRegistryFolder As String, ByVal parRegistryKey As String, ByVal parDefaultFolder As String) As String

        Dim strFolderName As String

        ' Als er helemaal geen value is meegegeven, dan kan deze inspanning zonder resultaat blijven.
        If parRegistryKey <> "" Then
            strFolderName = clsMtdRegistry.mtdRegistryValueGet(clsMtdRegistry.enmBaseRegistryKey.encBaseRegistryKeyCurrentUser, parRegistryPreFolder, parRegistryFolder, parRegistryKey, "")
            If strFolderName <> "" Then
                strFolderName = clsMtdStringNet.mtdStringCharEndWith(strFolderName, "\")
                If mtdFolderExist(strFolderName) Then
                    Return strFolderName
                End If
            End If
        End If

        If parDefaultFolder <> "" Then
            parDefaultFolder = clsMtdStringNet.mtdStringCharEndWith(parDefaultFolder, "\")
            If mtdFolderExist(parDefaultFolder) Then
                Return parDefaultFolder
            End If

        End If

        Return ""

    End Function

    Public Shared Function mtdFolderNameGet(ByVal parFolderFileExtName As String) As String

        Dim strFullName As String

        If parFolderFileExtName = "" Then
            Return ""
        End If

        ' The name is made absolute first, so a relative file name yields its full folder.
        strFullName = clsMtdFile.mtdFileNameFullGet(parFolderFileExtName)
        Return clsMtdStringNet.mtdStringCharEndWith(Path.GetDirectoryName(strFullName), "\")

    End Function

    Public Shared Function mtdFoldersDeleteAll(ByVal parFolderName As String) As Boolean

        Dim b_DriveReady As Boolean
        Dim b_DriveRemovable As Boolean

        Try
            If clsMtdDrive.mtdDriveInfoGet(parFolderName, Nothing, Nothing, b_DriveRemovable, b_DriveReady, Nothing, Nothing) = False Then
                Return False
            End If

            ' Fixed disk en Disk not ready
            If (b_DriveRemovable = False Or b_DriveReady = False) Then
                Return False
            End If

            Return mtdFoldersDeleteAllRcr(parFolderName)

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Depth-first: subfolders are emptied and removed, then this folder's files, then the folder,
    ''' because Delete without arguments only succeeds on an empty folder. A failing subfolder does
    ''' not stop its siblings; b_OK collects the failures.
    ''' </summary>
    Private Shared Function mtdFoldersDeleteAllRcr(ByVal parFolderName As String) As Boolean

        Dim objDirInfoPath As DirectoryInfo
        Dim objDirInfoArrayMap() As DirectoryInfo
        Dim objDirInfo As DirectoryInfo

        Dim b_OK As Boolean = True

        objDirInfoPath = New DirectoryInfo(parFolderName)
        Try
            objDirInfoArrayMap = objDirInfoPath.GetDirectories()
        Catch
            Return False
        End Try

        ' Mappen doorlopen.
        If (objDirInfoArrayMap.GetLength(0)) > 0 Then
            For Each objDirInfo In objDirInfoArrayMap
                If mtdFoldersDeleteAllRcr(objDirInfo.FullName) = False Then
                    b_OK = False
                End If
            Next
        End If

        ' Verwijderen File(s)
        clsMtdFile.mtdFileDelete(objDirInfoPath.FullName, True)

        ' verversen FileInfo + InfoDir
        objDirInfoPath.Refresh()

        ' Verwijderen Folder
        Try
            ' A drive root has no parent, so the root itself is kept and only its contents are
            ' removed.
            If objDirInfoPath.Parent IsNot Nothing Then
                ' Eerst veilig zetten.
                objDirInfoPath.Attributes = FileAttributes.Normal
                objDirInfoPath.Delete()
            End If
        Catch
            b_OK = False
        End Try
        Return b_OK

    End Function

End Class
