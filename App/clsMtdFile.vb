' Handles file names, deletion and sizes, and guides a move of several files onto a series of
' removable disks. The name helpers build paths through clsMtdFolder.mtdFolderNameGet and
' System.IO.Path, so inserted and removed postfixes keep the folder and extension. The single-path
' delete is the building block for the array overload and treats an empty or missing path as
' success. mtdFilesMoveToRemovableDisk runs a dialog loop per file. It relies on clsMtdDrive for
' readiness and emptiness and on clsMtdFolder to clear a disk, and raises a shared event before
' each move.
Imports System.IO
Imports DorteTia.VB6Library

Public Class clsMtdFile

    ''' <summary>
    ''' Characters refused in a file name. Unlike conFolderCharsNotAllowed, this set includes the
    ''' backslash and colon and lacks the apostrophe.
    ''' </summary>
    Public Const conFileCharsNotAllowed As String = "/\:[]`!""|<>*?"

    ''' <summary>
    ''' Tells mtdFilesMoveToRemovableDisk what to do with the source files when it aborts: keep
    ''' them, or delete every listed source path. Files already moved are no longer at their old
    ''' path, and their deletion counts as success.
    ''' </summary>
    Public Enum enmFilesMoveAbort
        encFilesMoveAbortKeep = 0
        encFilesMoveAbortDelete = 1
    End Enum

    Public Enum enmFileExtName
        encFileExtNameError = 0
        encFileExtNameMissing = 1
        encFileExtNameExists = 4
        encFileExtNameExistsNot = 5
    End Enum

    Public Shared Function mtdFileNameFullGet(ByVal parFileNameShort As String) As String

        Dim objFileInfo As System.IO.FileInfo

        ' Empty input returns early because FileInfo rejects an empty path; other invalid paths
        ' are not caught here.
        If parFileNameShort = "" Then Return ""

        objFileInfo = New FileInfo(parFileNameShort)
        Return objFileInfo.FullName

    End Function

    Public Shared Function mtdFileNamePostFixInsert(ByVal parFolderFileExtName As String, ByVal parPostFix As String) As String

        ' Example: with mtdFolderNameGet giving C:\Data\, the path C:\Data\report.txt and postfix
        ' " Bestand2" give C:\Data\report Bestand2.txt. A relative input comes back with its full
        ' folder.
        Return clsMtdFolder.mtdFolderNameGet(parFolderFileExtName) + Path.GetFileNameWithoutExtension(parFolderFileExtName) + parPostFix + Path.GetExtension(parFolderFileExtName)

    End Function

    Public Shared Function mtdFileNamePostFixDelete(ByVal parFolderFileExtName As String, ByVal parPostFix As String) As String

        Dim strFileName As String

        Try

            strFileName = Path.GetFileNameWithoutExtension(parFolderFileExtName)

            ' InStrRev gives the 1-based position of the last occurrence, hence the -1 for Remove.
            ' Example: base name "report Bestand2" and postfix " Bestand2" give position 7, and
            ' Remove(6, 9) leaves "report". When the postfix is absent, InStrRev returns 0 and
            ' Remove gets -1 and throws, so the Catch returns the input unchanged.
            strFileName = strFileName.Remove(InStrRev(strFileName, parPostFix, -1, CompareMethod.Binary) - 1, parPostFix.Length)
            strFileName = clsMtdFolder.mtdFolderNameGet(parFolderFileExtName) + strFileName + Path.GetExtension(parFolderFileExtName)
            Return strFileName

        Catch
            Return parFolderFileExtName
        End Try
    End Function

    Public Shared Function mtdFileDelete(ByVal parFolderFileExt As String) As Boolean

        Dim objFileInfo As FileInfo

        Try
            ' Nothing to delete counts as success, so callers can pass empty or already removed
            ' paths.
            If parFolderFileExt = "" Then
                Return True
            End If

            objFileInfo = New FileInfo(parFolderFileExt)

            If (objFileInfo.Exists = False) Then
                Return True
            End If

            ' Resetting the attributes clears read-only, which would otherwise make Delete fail.
            objFileInfo.Attributes = FileAttributes.Normal
            objFileInfo.Delete()
            Return True

        Catch
            Return False
        End Try
    End Function

    Public Shared Function mtdFileDelete(ByVal parFolderFileExtArray() As String) As Boolean

        Dim strFolderFileExt As String
        Dim b_OK As Boolean = True

        Try
            If parFolderFileExtArray Is Nothing Then
                Return True
            End If
            ' Continues after a failure so that every path gets an attempt, and returns False if
            ' any deletion failed. A Nothing element compares equal to "" in VB and counts as
            ' success.
            For Each strFolderFileExt In parFolderFileExtArray
                If mtdFileDelete(strFolderFileExt) = False Then
                    b_OK = False
                End If
            Next
            Return b_OK

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The Boolean only separates this overload from the single-path one. It deletes the files
    ''' directly in the folder, not in subfolders. An exception from GetFiles is not caught here and
    ''' reaches the caller.
    ''' </summary>
    Public Shared Function mtdFileDelete(ByVal parFolderName As String, ByVal parNotUsed As Boolean) As Boolean

        Dim objFileInfoArray() As FileInfo
        Dim objFileInfo As FileInfo
        Dim objDirInfo As DirectoryInfo
        Dim b_OK As Boolean = True

        objDirInfo = New DirectoryInfo(parFolderName)
        objFileInfoArray = objDirInfo.GetFiles()
        If objFileInfoArray.GetLength(0) > 0 Then
            For Each objFileInfo In objFileInfoArray
                Try
                    objFileInfo.Attributes = FileAttributes.Normal
                    objFileInfo.Delete()
                Catch
                    b_OK = False
                End Try
            Next
        End If
        Return b_OK

    End Function


    ''' <summary>
    ''' Raised with the target path right before each move in mtdFilesMoveToRemovableDisk.
    ''' </summary>
    Public Shared Event evtFilesMoveToRemovableDisk(ByVal parFolderFileExt As String)

    ''' <summary>
    ''' Moves each source file to its own disk, named after parFolderFileExt plus " Bestand" and its
    ''' 1-based number; for example, E:\backup.zip gives E:\backup Bestand1.zip, then E:\backup
    ''' Bestand2.zip. Returns False when the array is Nothing, the user cancels, a source file is
    ''' missing or a move fails. Returns True once every file has moved, which includes an empty
    ''' array.
    ''' </summary>
    Public Shared Function mtdFilesMoveToRemovableDisk(ByVal parMsgBoxTitle As String, ByVal parFolderFileExtArray() As String, ByVal parFolderFileExt As String, ByVal parFilesMoveAbort As enmFilesMoveAbort) As Boolean

        ' Verwijderbare disk aanwezig ?

        Dim strFolderFileExtName_Old As String
        Dim strFolderFileExtName_New As String
        Dim strDriveName As String
        Dim strRootName As String
        Dim objDirInfo As DirectoryInfo
        Dim objFileInfoArray() As FileInfo
        Dim objFileInfo As FileInfo
        ' Holds the files already moved in this run, indexed by file number minus one, so a disk
        ' that still holds an earlier part can be recognised.
        Dim objFileInfoArrayWas() As FileInfo = Nothing
        Dim b_QuestionCd As Boolean
        Dim b_QuestionFiles As Boolean
        Dim b_DriveReady As Boolean
        Dim int_FileNr As Integer

        strDriveName = ""
        int_FileNr = 0

        If parFolderFileExtArray Is Nothing Then
            Return False
        End If

        For Each strFolderFileExtName_Old In parFolderFileExtArray
            int_FileNr = int_FileNr + 1
            ' Repeats the insert prompt for the same file while b_QuestionCd is True. That happens
            ' when the drive is not ready, the disk holds the part just written, the user declined
            ' to clear it, or clearing failed.
            Do
                b_QuestionCd = False
                b_QuestionFiles = False

                If (MsgBox("Plaats disk " + CStr(int_FileNr) + " in de drive", MsgBoxStyle.OkCancel, parMsgBoxTitle) = MsgBoxResult.Cancel) Then
                    If parFilesMoveAbort = enmFilesMoveAbort.encFilesMoveAbortDelete Then
                        mtdFileDelete(parFolderFileExtArray)
                    End If
                    Return False
                End If

                ' Only the drive name and readiness are used; each Nothing goes to a ByRef
                ' parameter as a temporary. The drive is taken from the target path, not from the
                ' source file. If the query fails, readiness comes back False and the prompt
                ' repeats.
                clsMtdDrive.mtdDriveInfoGet(parFolderFileExt, strDriveName, Nothing, Nothing, b_DriveReady, Nothing, Nothing)
                strRootName = strDriveName

                ' Controleren of de drive gereed is.
                If b_DriveReady = False Then
                    b_QuestionCd = True
                End If

                ' Controleren of de disk leeg is.
                If b_QuestionCd = False Then
                    ' leeg disk is ok
                    If clsMtdDrive.mtdDriveEmpty(parFolderFileExt) = False Then
                        b_QuestionFiles = True
                        objDirInfo = New DirectoryInfo(strRootName)

                        ' Inhoud van de root van de disk ophalen.
                        objFileInfoArray = objDirInfo.Root.GetFiles("*.*")
                        ' Het zou kunnen voorkomen dat de disk enkel en alleen het bestand bevatte dat net weggezet is.
                        If objFileInfoArray.GetLength(0) = 1 Then
                            If objFileInfoArrayWas IsNot Nothing Then
                                For Each objFileInfo In objFileInfoArrayWas
                                    If objFileInfo.Name = objFileInfoArray(0).Name AndAlso objFileInfo.CreationTime = objFileInfoArray(0).CreationTime Then
                                        MsgBox("De disk bevat gegevens die er zojuist opgezet zijn. Verwijder de disk.", MsgBoxStyle.OkOnly, parMsgBoxTitle)
                                        b_QuestionFiles = False : b_QuestionCd = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

                ' Er zijn files op de disk aanwezig
                If b_QuestionFiles = True Then
                    Select Case MsgBox("Deze disk bevat gegevens, wilt u de disk leeg maken ?", MsgBoxStyle.YesNoCancel, parMsgBoxTitle)
                        Case MsgBoxResult.Cancel
                            If parFilesMoveAbort = enmFilesMoveAbort.encFilesMoveAbortDelete Then
                                mtdFileDelete(parFolderFileExtArray)
                            End If
                            Return False
                        Case MsgBoxResult.No
                            ' No loops back to ask for another disk.
                            b_QuestionCd = True
                        Case MsgBoxResult.Yes
                            ' Bestanden verwijderen.
                            If clsMtdFolder.mtdFoldersDeleteAll(strRootName) = False Then
                                MsgBox("Het is niet gelukt om de disk leeg te maken. Verwijder de disk.", MsgBoxStyle.OkOnly, parMsgBoxTitle)
                                b_QuestionCd = True
                            Else
                                b_QuestionCd = False
                            End If
                    End Select
                End If
                If b_QuestionCd = False Then
                    ' Nieuw element toevoegen aan objFileInfoArrayWas.
                    ReDim Preserve objFileInfoArrayWas(int_FileNr - 1)

                    ' objFileInfoArrayWas aangevuld met FileInfo van te verplaatsen File.
                    objFileInfoArrayWas(int_FileNr - 1) = New FileInfo(strFolderFileExtName_Old)

                    ' Bestaat er een Bestand op de diskpath ?
                    If objFileInfoArrayWas(int_FileNr - 1).Exists = True Then
                        Try
                            strFolderFileExtName_New = mtdFileNamePostFixInsert(parFolderFileExt, " Bestand" + CStr(int_FileNr))
                            RaiseEvent evtFilesMoveToRemovableDisk(strFolderFileExtName_New)
                            objFileInfoArrayWas(int_FileNr - 1).MoveTo(strFolderFileExtName_New)

                            ' After MoveTo the FileInfo refers to the new location. Refresh
                            ' reloads its data so the name and creation-time comparison for the
                            ' next disk sees the moved file.
                            objFileInfoArrayWas(int_FileNr - 1).Refresh()

                        Catch
                            If parFilesMoveAbort = enmFilesMoveAbort.encFilesMoveAbortDelete Then
                                mtdFileDelete(parFolderFileExtArray)
                            End If
                            Return False
                        End Try
                    Else
                        ' Niet gelukt.
                        If parFilesMoveAbort = enmFilesMoveAbort.encFilesMoveAbortDelete Then
                            mtdFileDelete(parFolderFileExtArray)
                        End If
                        Return False
                    End If
                End If
            Loop While b_QuestionCd = True
        Next
        Return True

    End Function

    Public Shared Function mtdFileSizeGet(ByVal parFolderFileExt As String) As Long

        Dim objFileInfo As FileInfo

        Try
            If parFolderFileExt = "" Then Return 0
            objFileInfo = New FileInfo(parFolderFileExt)
            ' A missing file leaves the Try without a Return, so the function yields Long's
            ' default of 0.
            If objFileInfo.Exists Then
                Return objFileInfo.Length
            End If

        Catch
            Return 0
        End Try
    End Function

    Public Shared Function mtdFileSizeGet(ByVal parFolderFileExtArray() As String) As Long

        Dim lng_FileSize As Long = 0
        Dim strFolderFileExt As String

        Try
            If parFolderFileExtArray Is Nothing Then
                Return 0
            End If

            For Each strFolderFileExt In parFolderFileExtArray
                ' Each missing or empty path adds 0; any exception makes the whole result 0.
                lng_FileSize = lng_FileSize + mtdFileSizeGet(strFolderFileExt)
            Next

            Return lng_FileSize
        Catch
            Return 0
        End Try

    End Function

    Public Shared Function mtdFileExtNameCheck(ByVal parFolderFileExtName As String) As enmFileExtName
        ' OUTPUT
        ' mtdFileExtNameCheck     :     encFileExtNameError = 0
        '                               encFileExtNameMissing = 1
        '                               encFileExtNameExists = 4
        '                               encFileExtNameExistsNot = 5
        Dim objFileInfo As FileInfo

        Try

            If parFolderFileExtName = "" Then
                mtdFileExtNameCheck = enmFileExtName.encFileExtNameMissing
                Exit Function
            End If

            objFileInfo = New FileInfo(parFolderFileExtName)

            ' FileInfo.Exists is also False for a path that names a directory, which reports
            ' ExistsNot. Paths that make FileInfo throw report Error.
            If (objFileInfo.Exists = True) Then
                mtdFileExtNameCheck = enmFileExtName.encFileExtNameExists
                Exit Function
            Else
                mtdFileExtNameCheck = enmFileExtName.encFileExtNameExistsNot
                Exit Function
            End If

        Catch
            Return enmFileExtName.encFileExtNameError
        End Try

    End Function

    Public Shared Function mtdFileNameOnlyGet(ByVal parFolder As String) As String

        Dim objDirnfo As DirectoryInfo
        Dim objFileInfoArray() As FileInfo

        Try
            objDirnfo = New DirectoryInfo(parFolder)
            objFileInfoArray = objDirnfo.GetFiles("*.*")
            ' Returns the full path only when the folder holds exactly one file; no files, several
            ' files or an error give an empty string.
            If objFileInfoArray.GetLength(0) = 1 Then
                mtdFileNameOnlyGet = objFileInfoArray(0).FullName
                Exit Function
            End If
            mtdFileNameOnlyGet = ""

        Catch
            Return ""
        End Try

    End Function

    Public Shared Function mtdFileNameRootGet(ByVal parFolderFileExt As String) As String

        Dim strFileName As String

        ' Keeps the path root and file name and drops every folder in between; for a relative
        ' path, GetPathRoot returns an empty root.
        strFileName = clsMtdStringNet.mtdStringCharEndWith(Path.GetPathRoot(parFolderFileExt), "\")
        strFileName = strFileName + Path.GetFileName(parFolderFileExt)
        Return strFileName

    End Function

    Public Shared Function mtdFileFileNameGet(ByVal parFolderFileExtName As String) As String

        Dim objFSO As New VB6FileSystemObject

        Return objFSO.GetBaseName(parFolderFileExtName)

    End Function

    Public Shared Function mtdFileExtNameGet(ByVal parFolderFileExtName As String) As String

        Dim objFSO As New VB6FileSystemObject

        ' The dot is always prepended, so an empty extension from GetExtensionName gives ".".
        Return "." + objFSO.GetExtensionName(parFolderFileExtName)

    End Function

End Class
