' Runs a hidden form whose tray menu items and Print Screen hotkey start screen captures. Each
' capture handler creates a fresh clsScreenshot. It captures the whole screen, a selected part, or
' a window rectangle taken from frmScrAppSelect. It then passes an enmActieSoort value that sends
' the image to the clipboard, a file or FendaVel. The hotkey is registered on this form's handle
' during construction, and WndProc turns its WM_HOTKEY message into the part-to-clipboard handler.
' Any exception from a capture is caught in its handler and shown in a message box titled
' "Schermafdruk", so the tray program keeps running.
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class frmScrMain

    Inherits System.Windows.Forms.Form

#Region "DllImport"
    ''' <summary>
    ''' Declared to return IntPtr; the caller below does not read the result.
    ''' </summary>
    <DllImport("user32", EntryPoint:="RegisterHotKey", CharSet:=CharSet.Auto, SetLastError:=True)> Private Shared Function RegisterHotKey(ByVal parHWnd As IntPtr, ByVal parID As Integer, ByVal parFsModifiers As Integer, ByVal parVk As Integer) As IntPtr
    End Function
#End Region


#Region "New"
    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        mtdScrNew()
    End Sub


    ''' <summary>
    ''' Reading Me.Handle inside the constructor creates the window handle before the form is ever
    ''' shown, so hotkey messages reach this form's WndProc even though it stays hidden.
    ''' </summary>
    Private Sub mtdScrNew()
        ' Sneltoets Print Screen (VK_SNAPSHOT, zonder modifiers) op dit venster; WndProc vangt WM_HOTKEY op.
        RegisterHotKey(Me.Handle, 1, 0, &H2C)
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Because it handles Activated as well as Load, this runs again on every activation, hiding
    ''' the form and re-showing the tray icon each time.
    ''' </summary>
    Private Sub frmScrMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load, MyBase.Activated
        ' The form must stay hidden. Only the tray icon is shown to the user. Load comes before the
        ' form is shown (where Minimized does not hide it, as under X11), so it is hidden again
        ' once Activated.
        Me.Visible = False
        Me.notifyFendaVel.Visible = True
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        ' Closing disposes the components container, which holds the tray icon, so the icon is
        ' removed too.
        ' Mono's NotifyIcon does not join the container, so it is disposed here itself (else it
        ' stays in the tray, and its finalizer fails at the program's end).
        Me.notifyFendaVel.Dispose()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each capture handler builds its own clsScreenshot, so no capture state carries over between
    ''' clicks; the enmActieSoort value passed alone chooses the destination.
    ''' </summary>
    Private Sub mnuScreenshotTotalClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenshotTotalClipboard.Click
        Dim objScreenshot As New clsScreenshot

        Try
            objScreenshot.mtdScreenshotTotal(clsScreenshot.enmActieSoort.encSaveToClipboard)
        Catch ex As Exception
            ' The exception text is shown with an Information icon, and the handler then returns
            ' normally.
            MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
        End Try
    End Sub
    Private Sub mnuScreenshotTotalFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenshotTotalFile.Click
        Dim objScreenshot As New clsScreenshot

        Try
            objScreenshot.mtdScreenshotTotal(clsScreenshot.enmActieSoort.encSaveToFile)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
        End Try
    End Sub

    Private Sub mnuScreenshotSelectPartToClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenshotSelectPartToClipboard.Click
        Dim objScreenshot As New clsScreenshot

        Try
            objScreenshot.mtdScreenshotPart(clsScreenshot.enmActieSoort.encSaveToClipboard)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
        End Try
    End Sub
    Private Sub mnuScreenshotSelectPartToFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenshotSelectPartToFile.Click
        Dim objScreenshot As New clsScreenshot

        Try
            objScreenshot.mtdScreenshotPart(clsScreenshot.enmActieSoort.encSaveToFile)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the other whole-screen handlers, but encSaveToFendaVel sends the image to
    ''' FendaVel instead of the clipboard or a file.
    ''' </summary>
    Private Sub mnuScreenshotTotalMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenshotTotalMail.Click
        Dim objScreenshot As New clsScreenshot

        Try
            objScreenshot.mtdScreenshotTotal(clsScreenshot.enmActieSoort.encSaveToFendaVel)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
        End Try
    End Sub

    Private Sub mnuScreenshotSelectPartToMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenshotSelectPartToMail.Click
        Dim objScreenshot As New clsScreenshot

        Try
            objScreenshot.mtdScreenshotPart(clsScreenshot.enmActieSoort.encSaveToFendaVel)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
        End Try
    End Sub

    ''' <summary>
    ''' Window capture: the user picks a window in frmScrAppSelect, its rectangle is captured, this
    ''' form is focused again, and then the image is saved. Cancelling the dialog skips every step.
    ''' </summary>
    Private Sub mnuScreenShotSelectAppToFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenShotSelectAppToFile.Click
        Dim objFrmScrAppSelect As New frmScrAppSelect
        Dim varRectangleApp As Rectangle
        Dim objScreenshot As New clsScreenshot

        If objFrmScrAppSelect.ShowDialog() = DialogResult.OK Then
            Try
                'rectangle genereren vanuit geselecteerde applicatie
                varRectangleApp = objFrmScrAppSelect.prpRectangleGet

                ' Waits 250 ms after the dialog has closed and before the capture, so the area the
                ' dialog covered has time to be redrawn.
                Thread.Sleep(250)

                'screenshot van rectangle maken
                objScreenshot.mtdScreenshotPartGet(varRectangleApp)

                ' A second 250 ms wait separates the capture from refocusing this form, so the
                ' save step runs with this form focused again.
                Thread.Sleep(250)

                'focus instellen op huidige form
                clsMtdWindow.mtdWindowFocusSet(Me.Handle, True)

                'screenshot opslaan naar bestand
                objScreenshot.mtdSave(clsScreenshot.enmActieSoort.encSaveToFile)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
            End Try
        End If
        ' Outside the Try, so the dialog is disposed whether the capture succeeded, failed or was
        ' cancelled.
        objFrmScrAppSelect.Dispose()
    End Sub

    ''' <summary>
    ''' Same steps and waits as the file variant; only the enmActieSoort passed to mtdSave differs.
    ''' </summary>
    Private Sub mnuScreenShotSelectAppToClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenShotSelectAppToClipboard.Click
        Dim objFrmScrAppSelect As New frmScrAppSelect
        Dim varRectangleApp As Rectangle
        Dim objScreenshot As New clsScreenshot

        If objFrmScrAppSelect.ShowDialog() = DialogResult.OK Then
            Try
                'rectangle genereren vanuit geselecteerde applicatie
                varRectangleApp = objFrmScrAppSelect.prpRectangleGet

                Thread.Sleep(250)

                'screenshot van rectangle maken
                objScreenshot.mtdScreenshotPartGet(varRectangleApp)

                Thread.Sleep(250)

                'focus instellen op huidige form
                clsMtdWindow.mtdWindowFocusSet(Me.Handle, True)

                'screenshot opslaan naar klembord
                objScreenshot.mtdSave(clsScreenshot.enmActieSoort.encSaveToClipboard)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
            End Try
        End If
        objFrmScrAppSelect.Dispose()

    End Sub

    ''' <summary>
    ''' Same steps as the file and clipboard window variants, ending with encSaveToFendaVel.
    ''' </summary>
    Private Sub mnuScreenShotSelectAppToMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenShotSelectAppToMail.Click
        Dim objFrmScrAppSelect As New frmScrAppSelect
        Dim varRectangleApp As Rectangle
        Dim objScreenshot As New clsScreenshot

        If objFrmScrAppSelect.ShowDialog() = DialogResult.OK Then
            Try
                'rectangle genereren vanuit geselecteerde applicatie
                varRectangleApp = objFrmScrAppSelect.prpRectangleGet

                Thread.Sleep(250)

                'screenshot van rectangle maken
                objScreenshot.mtdScreenshotPartGet(varRectangleApp)

                Thread.Sleep(250)

                'focus instellen op huidige form
                clsMtdWindow.mtdWindowFocusSet(Me.Handle, True)

                'screenshot versturen per mail
                objScreenshot.mtdSave(clsScreenshot.enmActieSoort.encSaveToFendaVel)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
            End Try
        End If
        objFrmScrAppSelect.Dispose()
    End Sub

    ''' <summary>
    ''' Sees every message sent to this window before the base form handles it.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_HOTKEY As Int32 = &H312

        ' The hotkey id in WParam is not compared, so any WM_HOTKEY sent to this window starts a
        ' part capture to the clipboard, with sender Me and e Nothing.
        If (m.Msg = WM_HOTKEY) Then
            mnuScreenshotSelectPartToClipboard_Click(Me, Nothing)
        End If

        ' Every message, WM_HOTKEY included, is still passed on to the base form afterwards.
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' The timed variants call Sleep on the thread that runs the form.
    ''' </summary>
    Private Sub mnuScreenShotTotalTimedClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenShotTotalTimedClipboard.Click
        Dim objScreenshot As New clsScreenshot

        Try
            ' Sleeps 10000 ms (10 seconds) before the whole-screen capture. During that time the
            ' form handles no messages, including tray menu clicks and the hotkey.
            Threading.Thread.Sleep(10000)

            objScreenshot.mtdScreenshotTotal(clsScreenshot.enmActieSoort.encSaveToClipboard)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
        End Try
    End Sub

    ''' <summary>
    ''' Same 10-second wait as the timed clipboard handler, then the whole screen is saved to a
    ''' file.
    ''' </summary>
    Private Sub mnuScreenShotTotalTimedFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenShotTotalTimedFile.Click
        Dim objScreenshot As New clsScreenshot

        Try
            Threading.Thread.Sleep(10000)

            objScreenshot.mtdScreenshotTotal(clsScreenshot.enmActieSoort.encSaveToFile)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
        End Try
    End Sub

    ''' <summary>
    ''' Same 10-second wait, then the whole-screen image goes to FendaVel.
    ''' </summary>
    Private Sub mnuScreenShotTotalTimedMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuScreenShotTotalTimedMail.Click
        Dim objScreenshot As New clsScreenshot

        Try
            Threading.Thread.Sleep(10000)

            objScreenshot.mtdScreenshotTotal(clsScreenshot.enmActieSoort.encSaveToFendaVel)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Schermafdruk")
        End Try
    End Sub
#End Region

End Class
