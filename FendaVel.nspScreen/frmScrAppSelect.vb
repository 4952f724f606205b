Imports System.Windows.Forms.ListBox

Public Class frmScrAppSelect
    'Private
    Private varRectangle As Rectangle

    Public ReadOnly Property prpRectangleGet() As Rectangle
        Get
            Return varRectangle
        End Get
    End Property

    ''' <summary>
    ''' The list is filled on every load, so it reflects the processes running at that moment.
    ''' </summary>
    Private Sub frmScrAppSelect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mtdLoadApps()
    End Sub

    ''' <summary>
    ''' Items are Process objects shown by their MainWindowTitle. Processes with an empty title are
    ''' left out.
    ''' </summary>
    Private Sub mtdLoadApps()
        ' Proceslijst aanmaken
        Dim parProcesses As System.Diagnostics.Process()
        ' Ophalen van processen 
        parProcesses = System.Diagnostics.Process.GetProcesses
        ' Lijst legen
        lstApps.Items.Clear()
        ' Lijst data bron instellen
        lstApps.DisplayMember = "MainWindowTitle"
        ' Voor elke applicatie in de zoekactie
        Dim parProcess As System.Diagnostics.Process

        For Each parProcess In parProcesses
            ' Selecteer enkel de window - applicaties
            If parProcess.MainWindowTitle.Length > 0 Then
                ' Voeg deze als een item in de lijst toe
                lstApps.Items.Add(parProcess)
            Else
                ' Selecteer speciaal Explorer venster - indien geen hoofdproces:
                If parProcess.ProcessName = "explorer" Then
                End If
            End If
        Next
    End Sub

    Private Sub btnReloadApps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReloadApps.Click
        mtdLoadApps()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Nothing gives an all zero rectangle, which is what callers get after a cancel.
        varRectangle = Nothing
        Me.Close()
    End Sub

    Private Sub lstApps_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstApps.DoubleClick
        ' A double-click acts the same as the screenshot button.
        btnTakeScreenshot_Click(Me, e)
    End Sub

    Private Sub btnTakeScreenshot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTakeScreenshot.Click
        ' Rechthoek van het hoofdvenster van de gekozen applicatie (leeg als er niets gekozen is)
        If lstApps.SelectedItem IsNot Nothing Then varRectangle = clsMtdWindow.mtdWindowRectangleGet(CType(lstApps.SelectedItem, System.Diagnostics.Process).MainWindowHandle)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
End Class
