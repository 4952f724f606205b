' Captures the desktop, either whole or as a part the user selects, into one held bitmap, and then
' copies it to the clipboard, saves it to a file, or attaches it to a new mail message. Each
' capture replaces the held bitmap and disposes the previous one. The save paths all read that
' bitmap, so a capture must come first. mtdScreenshotTotal and mtdScreenshotPart do a capture and
' then the chosen action, while mtdSave acts on whatever was captured last. The number set through
' prpKlantnummerSet only changes the mail body.
Imports System.Drawing.Bitmap

Public Class clsScreenshot
    'Private
    Private varScreenshot As Bitmap
    Private varMailKlantnummer As Long

    Public Function mtdScreenshotTotalGet() As Bitmap
        ' Neem screenshot
        Dim varScreenshotOld As Bitmap = varScreenshot
        ' The new image is assigned before the old one is disposed. A bitmap returned by an
        ' earlier call or by prpBitmapGet is unusable once this runs again.
        varScreenshot = clsMtdScreen.mtdDesktopImageGet
        If varScreenshotOld IsNot Nothing Then varScreenshotOld.Dispose()
        Return varScreenshot
    End Function
    ''' <summary>
    ''' Replaces and disposes the held bitmap in the same way as mtdScreenshotTotalGet, but captures
    ''' only the given desktop rectangle.
    ''' </summary>
    Public Sub mtdScreenshotPartGet(ByVal parRectangle As Rectangle)
        Dim varScreenshotOld As Bitmap = varScreenshot
        varScreenshot = clsMtdScreen.mtdDesktopImagePartGet(parRectangle)
        If varScreenshotOld IsNot Nothing Then varScreenshotOld.Dispose()
    End Sub
    Public ReadOnly Property prpBitmapGet() As Bitmap
        Get
            Return varScreenshot
        End Get
    End Property
    Public WriteOnly Property prpKlantnummerSet() As Long
        Set(ByVal Value As Long)
            varMailKlantnummer = Value
        End Set
    End Property

    ''' <summary>
    ''' Acts on the current bitmap without capturing. A value outside the three enum members does
    ''' nothing.
    ''' </summary>
    Public Sub mtdSave(ByVal parSaveAction As clsScreenshot.enmActieSoort)
        Select Case parSaveAction
            Case Is = clsScreenshot.enmActieSoort.encSaveToClipboard
                Call mtdScrSaveToClipBoard()
            Case Is = clsScreenshot.enmActieSoort.encSaveToFile
                Call mtdScrSaveToFile()
            Case Is = clsScreenshot.enmActieSoort.encSaveToFendaVel
                Call mtdScrSaveToMailClient()
        End Select
    End Sub

    ''' <summary>
    ''' Writes the capture as a JPEG to a fixed file name in TEMP, so every mail reuses the same
    ''' file. It then builds a MAPI message with that file attached.
    ''' </summary>
    Private Sub mtdScrSaveToMailClient()
        'Aanmaken van session object
        Dim parSession As New DorteTia.VB6Library.VB6MAPISession
        'Aanmaken van message object
        Dim parMessage As New DorteTia.VB6Library.VB6MAPIMessages
        'File toevoeg pad bepalen
        Dim parTmpLocatie As String = _
            System.IO.Path.Combine(Environment.GetEnvironmentVariable("TEMP"), _
            "FendaVelScr.jpg")
        'File toevoeg object aanmaken
        Dim parTmpFile As New System.IO.FileInfo(parTmpLocatie)

        'Tijdelijke file verwijderen (indien bestaat)
        If parTmpFile.Exists = True Then
            parTmpFile.Delete()
        End If
        'Opslaan als JPG naar tijdelijke map
        varScreenshot.Save(parTmpLocatie, _
            System.Drawing.Imaging.ImageFormat.Jpeg)

        'Mail sessie parameters instellen
        parSession.LogonUI = True
        ' LogonUI lets MAPI show its logon dialog if needed, and DownLoadMail False stops new mail
        ' being fetched during sign-on.
        parSession.DownLoadMail = False

        'Inloggen
        parSession.SignOn()
        ' The message must get the session ID after SignOn and before Compose, or it is not tied
        ' to the signed-on session.
        parMessage.SessionID = parSession.SessionID

        'Mail message opstellen
        parMessage.Compose()
        parMessage.RecipDisplayName = "FendaVel Software"
        parMessage.RecipAddress = "helpdesk@support.example"

        'Tekst kiezen
        If varMailKlantnummer <> 0 Then
            parMessage.MsgNoteText = _
                "Mijn relatienummer is: " & _
                varMailKlantnummer.ToString & _
                vbCrLf & "<Type hier uw bericht>"
        Else
            parMessage.MsgNoteText = "<Type hier uw bericht>"
        End If

        'Onderwerp
        parMessage.MsgSubject = "E-mail met bijlage (schermafdruk): " & parTmpFile.Name

        'Fileverwijzing
        parMessage.AttachmentPathName = parTmpLocatie

        ' Send(True) opens the mail client's compose window for the user. Any failure is
        ' swallowed, and SignOff in Finally still ends the session.
        Try
            'Verzenden & weergeven (Collections Optional)
            parMessage.Send(True)
        Catch
            'Niets doen, plaats een schermafdruk
        Finally
            parSession.SignOff()
        End Try

    End Sub

    Private Sub mtdScrSaveToFile()
        Dim parSaveFileDialog As New SaveFileDialog
        ' Reads the last-used folder from HKLM, falling back to "c:\" when the value is absent.
        Dim parSavepath As String = clsMtdRegistry.mtdRegistryValueGet( _
            clsMtdRegistry.enmBaseRegistryKey.encBaseRegistryKeyLocalMachine, _
            "Software\FendaVel", _
            "Folder", _
            "ScreenShotSaveFolder", _
            "c:\")
        Dim parFileInfo As System.IO.FileInfo
        Dim parSaveFormat As Imaging.ImageFormat

        With parSaveFileDialog
            .AddExtension = True
            .Filter = "BMP - Windows bitmap (*.bmp)|*.bmp|" & _
                "GIF - CompuServe-bitmap (*.gif)|*.gif|" & _
                "JPG - JPEG-bitmaps (*.jpg)|*.jpg"
            ' FilterIndex counts from 1, so 3 preselects the JPG filter.
            .FilterIndex = 3
            .FileName = "schermafdruk"
            .InitialDirectory = parSavepath
        End With

        If parSaveFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            parFileInfo = New System.IO.FileInfo(parSaveFileDialog.FileName)
            ' Stores the chosen folder so the next dialog opens there.
            clsMtdRegistry.mtdRegistryValueSet( _
                clsMtdRegistry.enmBaseRegistryKey.encBaseRegistryKeyLocalMachine, _
                "Software\FendaVel", _
                "Folder", _
                "ScreenShotSaveFolder", _
                parFileInfo.Directory.ToString)

            ' The extension is lowercased before matching. Any other extension falls back to JPEG,
            ' so "shot.png" gets JPEG data under a .png name.
            Select Case LCase(parFileInfo.Extension)
                Case Is = ".bmp"
                    parSaveFormat = Imaging.ImageFormat.Bmp
                Case Is = ".gif"
                    parSaveFormat = Imaging.ImageFormat.Gif
                Case Is = ".jpg"
                    parSaveFormat = Imaging.ImageFormat.Jpeg
                Case Else
                    parSaveFormat = Imaging.ImageFormat.Jpeg
            End Select


            ' Deleting first and catching errors means a failed save shows a message box instead
            ' of raising to the caller.
            Try
                If parFileInfo.Exists Then
                    parFileInfo.Delete()
                End If
                varScreenshot.Save(parSaveFileDialog.FileName, parSaveFormat)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
        parSaveFileDialog.Dispose()
    End Sub

    Private Sub mtdScrSaveToClipBoard()
        If varScreenshot IsNot Nothing Then
            ' True keeps the image on the clipboard after the application exits.
            Clipboard.SetDataObject(varScreenshot, True)
        End If
    End Sub
    Public Sub mtdScreenshotTotal(ByVal parActie As clsScreenshot.enmActieSoort)
        mtdScreenshotTotalGet()
        Select Case parActie
            Case clsScreenshot.enmActieSoort.encSaveToFile
                Call mtdScrSaveToFile()
            Case clsScreenshot.enmActieSoort.encSaveToClipboard
                Call mtdScrSaveToClipBoard()
            Case clsScreenshot.enmActieSoort.encSaveToFendaVel
                Call mtdScrSaveToMailClient()
        End Select
    End Sub

    Public Sub mtdScreenshotPart(ByVal parActie As clsScreenshot.enmActieSoort)
        ' A fresh full capture is handed to the selection form and also becomes the held bitmap,
        ' which the part capture below then replaces.
        Dim parFrmScrSelectPart As New frmScrSelectPart( _
            mtdScreenshotTotalGet)

        parFrmScrSelectPart.ShowDialog()
        parFrmScrSelectPart.Dispose()

        ' The pause lets the screen redraw without the closed form before the selected area is
        ' captured again from the live desktop.
        System.Threading.Thread.Sleep(250)

        ' The selected rectangle is read from the form after Dispose, from the value it stored
        ' while open.
        mtdScreenshotPartGet(parFrmScrSelectPart.prpDesktopSelectedRectangleGet)

        Select Case parActie
            Case clsScreenshot.enmActieSoort.encSaveToFile
                Call mtdScrSaveToFile()
            Case clsScreenshot.enmActieSoort.encSaveToClipboard
                Call mtdScrSaveToClipBoard()
            Case clsScreenshot.enmActieSoort.encSaveToFendaVel
                Call mtdScrSaveToMailClient()
        End Select
    End Sub


    Public Enum enmActieSoort
        'Parameters voor processtruct
        encSaveToFile
        encSaveToClipboard
        encSaveToFendaVel
    End Enum

End Class
