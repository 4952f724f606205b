Partial Class frmScrSelectPart
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pbScreen As System.Windows.Forms.PictureBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.pbScreen = New System.Windows.Forms.PictureBox()
        Me.SuspendLayout()
        '
        'pbScreen
        '
        Me.pbScreen.Cursor = System.Windows.Forms.Cursors.Cross
        Me.pbScreen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pbScreen.Location = New System.Drawing.Point(0, 0)
        Me.pbScreen.Name = "pbScreen"
        Me.pbScreen.Size = New System.Drawing.Size(292, 273)
        Me.pbScreen.TabIndex = 0
        Me.pbScreen.TabStop = False
        '
        'frmScrSelectPart
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 273)
        Me.Controls.Add(Me.pbScreen)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmScrSelectPart"
        Me.Text = "frmScrSelectPart"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
