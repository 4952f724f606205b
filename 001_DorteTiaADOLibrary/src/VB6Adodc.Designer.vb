Imports System.Windows.Forms
Imports System.ComponentModel
Imports MSAdodcLib

<DorteTia.VB6Library.VB6Object("MSAdodcLib.Adodc", IgnoreMembers:="ConnectStringType|CursorOptions|DataSourceName|IsolationLevel|OLEDBFile|OLEDBString|OtherAttributes")>
<DefaultEvent("WillMove")>
Partial Public Class VB6Adodc

	Inherits DorteTia.VB6Library.VB6DataControlBase


	Public Sub New()
		MyBase.New()

	End Sub

End Class
