''' <summary>
''' Borderless maximized form that shows the captured desktop. The user drags out a rectangle, and
''' the result is read from prpDesktopSelectedRectangleGet after the form closes.
''' </summary>
Public Class frmScrSelectPart

    Public Sub New(ByVal parBitmap As Bitmap)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        pbScreen.Image = parBitmap
        ' Keeps an untouched copy, because Paint replaces pbScreen.Image. Each redraw starts from
        ' this clean image so earlier rectangles do not pile up.
        varDesktopOriginal = parBitmap.Clone
        AddHandler pbScreen.MouseMove, AddressOf pbScreen_MouseMove
    End Sub

#Region " Private Mambers "

    Private varDesktopOriginal As Bitmap
    ' Save original screen as a starting point 
    Private varDesktopSelectedRectangle As Rectangle

    ' The selected portion of the screen 
    Private varDesktopPaintedRectangle As Rectangle
    ' The selection last drawn into pbScreen.Image 
    Private varBusyDrawing As Boolean = False
    ' Maintains state 
    Private varX1, varY1, varX2, varY2 As Integer
    ' Selected endpoints 
    Private varPen As Pen = New Pen(Color.DarkBlue, 1)
    ' Pen used to draw the selection rectangle 
    Private varSolidBrush As SolidBrush = New SolidBrush(Color.FromArgb(20, Color.DarkBlue.R, Color.DarkBlue.G, Color.DarkBlue.B))
    ''' <summary>
    ''' True from version 5.1 up: 5.0 gives False, 5.1 gives True, and 6.0 gives True through Major
    ''' &gt; 5. Without it only the outline is drawn.
    ''' </summary>
    Private varSupportsAlpha As Boolean = (Environment.OSVersion.Version.Major >= 5 And Environment.OSVersion.Version.Minor >= 1) Or (Environment.OSVersion.Version.Major > 5)
    ' Determine if OS supports non-opaque selection brush 

#End Region


#Region " MouseDown MouseMove MouseUp events "

    Private Sub pbScreen_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbScreen.MouseDown
        ' Pressing a button other than the left one during a drag ends the current selection
        ' through the MouseUp path.
        If (e.Button <> MouseButtons.Left) And varBusyDrawing Then pbScreen_MouseUp(sender, e)
        ' If user releases mouse other than the left button, end drawing rectangle 
        varBusyDrawing = True   '  Set to ...Hack with mouse button being released... 
        ' Start and end share one point, so the rectangle has no size until the mouse moves.
        varX1 = e.X
        varX2 = e.X
        varY1 = e.Y
        varY2 = e.Y
        pbScreen.Invalidate()
    End Sub

    Private Sub pbScreen_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' While a selection is being drawn, the second corner follows the mouse.
        If Not varBusyDrawing Then Return
        varX2 = e.X
        varY2 = e.Y
        varDesktopSelectedRectangle = New Rectangle(Math.Min(varX1, varX2), Math.Min(varY1, varY2), Math.Abs(varX1 - varX2), Math.Abs(varY1 - varY2))
        pbScreen.Invalidate()
    End Sub

    Private Sub pbScreen_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbScreen.MouseUp
        Dim varRectangle As Rectangle
        ' A MouseUp only counts after a MouseDown on this form started a selection; otherwise
        ' nothing is stored.
        If Not varBusyDrawing Then Return               '  Protects from messagebox displayed when form closed...

        varBusyDrawing = False
        ' Completed drawing selection rectangle 
        Me.Hide()

        ' Copy selected portion of screen and copy to picture box 
        varRectangle = New Rectangle(Math.Min(varX1, varX2), Math.Min(varY1, varY2), Math.Abs(varX1 - varX2), Math.Abs(varY1 - varY2))
        ' Min and Abs normalize a drag in any direction. Dragging from (50,40) to (10,100) gives X
        ' 10, Y 40, width 40, height 60.
        varDesktopSelectedRectangle = varRectangle
        Me.Close()
    End Sub


    Private Sub pbScreen_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbScreen.Paint
        ' Paint can still run while the form closes.
        If pbScreen.Image Is Nothing OrElse varDesktopOriginal Is Nothing Then Return
        '  Protects from error when form is closing...

        Dim varDesktopCloned As Bitmap = varDesktopOriginal.Clone
        ' Get new copy of original screen before each draw 
        Dim varDesktopGraphics As Graphics = Graphics.FromImage(varDesktopCloned)

        ' Draw selection rectangle to picture box 
        If Not (varDesktopSelectedRectangle.IsEmpty) Then
            varDesktopGraphics.DrawRectangle(varPen, varDesktopSelectedRectangle)
            If varSupportsAlpha Then varDesktopGraphics.FillRectangle(varSolidBrush, varDesktopSelectedRectangle)

            ' Copy selected portion of screen and copy to picture box 
            e.Graphics.DrawImage(varDesktopCloned, 0, 0, Me.ClientRectangle, GraphicsUnit.Pixel)

            ' Assigns a copy, because varDesktopCloned is disposed below. Setting Image raises Paint
            ' again, so it is set only for a changed selection.
            If varDesktopSelectedRectangle <> varDesktopPaintedRectangle Then
                Dim varImageOld As Image = pbScreen.Image
                pbScreen.Image = varDesktopCloned.Clone
                ' The first image is the caller's bitmap; the later ones are copies made here.
                If Not varDesktopPaintedRectangle.IsEmpty Then varImageOld.Dispose()
                varDesktopPaintedRectangle = varDesktopSelectedRectangle
            End If
        End If

        varDesktopCloned.Dispose()
        varDesktopGraphics.Dispose()
        GC.Collect()
    End Sub

#End Region

    ''' <summary>
    ''' Stays an empty rectangle if the form closes without a finished selection.
    ''' </summary>
    Public ReadOnly Property prpDesktopSelectedRectangleGet() As Rectangle
        Get
            Return varDesktopSelectedRectangle
        End Get
    End Property

End Class
