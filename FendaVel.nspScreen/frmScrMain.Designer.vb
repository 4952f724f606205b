<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmScrMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents notifyFendaVel As System.Windows.Forms.NotifyIcon
    Friend WithEvents mnuMain As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuSeparator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenshotTotal As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenshotTotalFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenshotTotalClipboard As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenShotSelectPart As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenShotSelectApp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenshotSelectPartToFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenshotSelectPartToClipboard As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenShotSelectAppToFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenShotSelectAppToClipboard As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenshotTotalMail As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenshotSelectPartToMail As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenShotTotalTimed As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenShotTotalTimedFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenShotTotalTimedClipboard As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenShotTotalTimedMail As System.Windows.Forms.MenuItem
    Friend WithEvents mnuScreenShotSelectAppToMail As System.Windows.Forms.MenuItem
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmScrMain))
        Me.notifyFendaVel = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.mnuMain = New System.Windows.Forms.ContextMenu
        Me.mnuScreenshotTotal = New System.Windows.Forms.MenuItem
        Me.mnuScreenshotTotalFile = New System.Windows.Forms.MenuItem
        Me.mnuScreenshotTotalClipboard = New System.Windows.Forms.MenuItem
        Me.mnuScreenshotTotalMail = New System.Windows.Forms.MenuItem
        Me.mnuScreenShotSelectPart = New System.Windows.Forms.MenuItem
        Me.mnuScreenshotSelectPartToFile = New System.Windows.Forms.MenuItem
        Me.mnuScreenshotSelectPartToClipboard = New System.Windows.Forms.MenuItem
        Me.mnuScreenshotSelectPartToMail = New System.Windows.Forms.MenuItem
        Me.mnuScreenShotSelectApp = New System.Windows.Forms.MenuItem
        Me.mnuScreenShotSelectAppToFile = New System.Windows.Forms.MenuItem
        Me.mnuScreenShotSelectAppToClipboard = New System.Windows.Forms.MenuItem
        Me.mnuScreenShotSelectAppToMail = New System.Windows.Forms.MenuItem
        Me.mnuScreenShotTotalTimed = New System.Windows.Forms.MenuItem
        Me.mnuScreenShotTotalTimedFile = New System.Windows.Forms.MenuItem
        Me.mnuScreenShotTotalTimedClipboard = New System.Windows.Forms.MenuItem
        Me.mnuScreenShotTotalTimedMail = New System.Windows.Forms.MenuItem
        Me.mnuSeparator = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.SuspendLayout()
        '
        'notifyFendaVel
        '
        Me.notifyFendaVel.ContextMenu = Me.mnuMain
        Me.notifyFendaVel.Icon = CType(resources.GetObject("notifyFendaVel.Icon"), System.Drawing.Icon)
        Me.notifyFendaVel.Text = "FendaVel screenshot"
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuScreenshotTotal, Me.mnuScreenShotSelectPart, Me.mnuScreenShotSelectApp, Me.mnuScreenShotTotalTimed, Me.mnuSeparator, Me.mnuExit})
        '
        'mnuScreenshotTotal
        '
        Me.mnuScreenshotTotal.Index = 0
        Me.mnuScreenshotTotal.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuScreenshotTotalFile, Me.mnuScreenshotTotalClipboard, Me.mnuScreenshotTotalMail})
        Me.mnuScreenshotTotal.Text = "Maak schermafdruk (geheel)"
        '
        'mnuScreenshotTotalFile
        '
        Me.mnuScreenshotTotalFile.Index = 0
        Me.mnuScreenshotTotalFile.Text = "Bestand"
        '
        'mnuScreenshotTotalClipboard
        '
        Me.mnuScreenshotTotalClipboard.Index = 1
        Me.mnuScreenshotTotalClipboard.Text = "Klembord"
        '
        'mnuScreenshotTotalMail
        '
        Me.mnuScreenshotTotalMail.Index = 2
        Me.mnuScreenshotTotalMail.Text = "Mail"
        '
        'mnuScreenShotSelectPart
        '
        Me.mnuScreenShotSelectPart.Index = 1
        Me.mnuScreenShotSelectPart.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuScreenshotSelectPartToFile, Me.mnuScreenshotSelectPartToClipboard, Me.mnuScreenshotSelectPartToMail})
        Me.mnuScreenShotSelectPart.Text = "Maak schermafdruk (Selecteer deel)"
        '
        'mnuScreenshotSelectPartToFile
        '
        Me.mnuScreenshotSelectPartToFile.Index = 0
        Me.mnuScreenshotSelectPartToFile.Text = "Bestand"
        '
        'mnuScreenshotSelectPartToClipboard
        '
        Me.mnuScreenshotSelectPartToClipboard.Index = 1
        Me.mnuScreenshotSelectPartToClipboard.Text = "Klembord"
        '
        'mnuScreenshotSelectPartToMail
        '
        Me.mnuScreenshotSelectPartToMail.Index = 2
        Me.mnuScreenshotSelectPartToMail.Text = "Mail"
        '
        'mnuScreenShotSelectApp
        '
        Me.mnuScreenShotSelectApp.Index = 2
        Me.mnuScreenShotSelectApp.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuScreenShotSelectAppToFile, Me.mnuScreenShotSelectAppToClipboard, Me.mnuScreenShotSelectAppToMail})
        Me.mnuScreenShotSelectApp.Text = "Maak schermafdruk (Selecteer applicatie)"
        '
        'mnuScreenShotSelectAppToFile
        '
        Me.mnuScreenShotSelectAppToFile.Index = 0
        Me.mnuScreenShotSelectAppToFile.Text = "Bestand"
        '
        'mnuScreenShotSelectAppToClipboard
        '
        Me.mnuScreenShotSelectAppToClipboard.Index = 1
        Me.mnuScreenShotSelectAppToClipboard.Text = "Klembord"
        '
        'mnuScreenShotSelectAppToMail
        '
        Me.mnuScreenShotSelectAppToMail.Index = 2
        Me.mnuScreenShotSelectAppToMail.Text = "Mail"
        '
        'mnuScreenShotTotalTimed
        '
        Me.mnuScreenShotTotalTimed.Index = 3
        Me.mnuScreenShotTotalTimed.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuScreenShotTotalTimedFile, Me.mnuScreenShotTotalTimedClipboard, Me.mnuScreenShotTotalTimedMail})
        Me.mnuScreenShotTotalTimed.Text = "Maak schermafdruk (geheel over 10 sec)"
        '
        'mnuScreenShotTotalTimedFile
        '
        Me.mnuScreenShotTotalTimedFile.Index = 0
        Me.mnuScreenShotTotalTimedFile.Text = "Bestand"
        '
        'mnuScreenShotTotalTimedClipboard
        '
        Me.mnuScreenShotTotalTimedClipboard.Index = 1
        Me.mnuScreenShotTotalTimedClipboard.Text = "Klembord"
        '
        'mnuScreenShotTotalTimedMail
        '
        Me.mnuScreenShotTotalTimedMail.Index = 2
        Me.mnuScreenShotTotalTimedMail.Text = "Mail"
        '
        'mnuSeparator
        '
        Me.mnuSeparator.Index = 4
        Me.mnuSeparator.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 5
        Me.mnuExit.Text = "Afsluiten"
        '
        'frmScrMain
        '
        Me.ClientSize = New System.Drawing.Size(96, 40)
        Me.Font = New System.Drawing.Font(ssMethods.FendaVel.Controls.BaseForm._FONTFAMILY, ssMethods.FendaVel.Controls.BaseForm._FONTSIZE)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmScrMain"
        Me.ShowInTaskbar = False
        Me.Text = "frmScrMain"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ResumeLayout(False)

    End Sub

End Class
