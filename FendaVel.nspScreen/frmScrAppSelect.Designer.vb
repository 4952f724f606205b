<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmScrAppSelect
    Inherits System.Windows.Forms.Form

    'Component overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Note: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lstApps = New System.Windows.Forms.ListBox
        Me.btnTakeScreenshot = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnReloadApps = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lstApps
        '
        Me.lstApps.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstApps.ItemHeight = 15
        Me.lstApps.Location = New System.Drawing.Point(0, 0)
        Me.lstApps.Name = "lstApps"
        Me.lstApps.Size = New System.Drawing.Size(403, 169)
        Me.lstApps.TabIndex = 0
        '
        'btnTakeScreenshot
        '
        Me.btnTakeScreenshot.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTakeScreenshot.AutoSize = True
        Me.btnTakeScreenshot.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnTakeScreenshot.Location = New System.Drawing.Point(272, 192)
        Me.btnTakeScreenshot.Name = "btnTakeScreenshot"
        Me.btnTakeScreenshot.Size = New System.Drawing.Size(122, 32)
        Me.btnTakeScreenshot.TabIndex = 1
        Me.btnTakeScreenshot.Text = "Maak schermafdruk"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.AutoSize = True
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(8, 192)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(96, 32)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Annuleren"
        '
        'btnReloadApps
        '
        Me.btnReloadApps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnReloadApps.AutoSize = True
        Me.btnReloadApps.Location = New System.Drawing.Point(110, 192)
        Me.btnReloadApps.Name = "btnReloadApps"
        Me.btnReloadApps.Size = New System.Drawing.Size(156, 32)
        Me.btnReloadApps.TabIndex = 3
        Me.btnReloadApps.Text = "Applicaties opnieuw laden"
        '
        'frmScrAppSelect
        '
        Me.ClientSize = New System.Drawing.Size(403, 237)
        Me.Controls.Add(Me.btnReloadApps)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnTakeScreenshot)
        Me.Controls.Add(Me.lstApps)
        Me.Font = New System.Drawing.Font(ssMethods.FendaVel.Controls.BaseForm._FONTFAMILY, ssMethods.FendaVel.Controls.BaseForm._FONTSIZE)
        Me.Name = "frmScrAppSelect"
        Me.Text = "Selecteer de applicatie"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstApps As System.Windows.Forms.ListBox
    Friend WithEvents btnTakeScreenshot As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnReloadApps As System.Windows.Forms.Button

End Class
