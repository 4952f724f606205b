Imports System.Windows.Forms
Imports System.ComponentModel
Imports MSAdodcLib

<DorteTia.VB6Library.VB6Object("MSAdodcLib.Adodc", IgnoreMembers:="ConnectStringType|CursorOptions|DataSourceName|IsolationLevel|OLEDBFile|OLEDBString|OtherAttributes")>
<DefaultEvent("WillMove")>
Partial Public Class VB6Adodc

	Inherits DorteTia.VB6Library.VB6DataControlBase


	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub

	Friend WithEvents btnMoveFirst As Button
	Friend WithEvents btnMovePrevious As Button
	Friend WithEvents btnMoveNext As Button
	Friend WithEvents btnMoveLast As Button

	Private Sub InitializeComponent()
		btnMoveFirst = New Button() With {.Text = "|<", .Dock = DockStyle.Left, .Width = 24, .Enabled = False}
		btnMovePrevious = New Button() With {.Text = "<", .Dock = DockStyle.Left, .Width = 24, .Enabled = False}
		btnMoveNext = New Button() With {.Text = ">", .Dock = DockStyle.Right, .Width = 24, .Enabled = False}
		btnMoveLast = New Button() With {.Text = ">|", .Dock = DockStyle.Right, .Width = 24, .Enabled = False}
		SuspendLayout()
		Controls.Add(btnMovePrevious)
		Controls.Add(btnMoveFirst)
		Controls.Add(btnMoveNext)
		Controls.Add(btnMoveLast)
		Size = New Drawing.Size(240, 24)
		ResumeLayout(False)
	End Sub

End Class
