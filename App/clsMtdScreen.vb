Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms


'''<summary>
''' Processes a screen.
''' </summary>
''' <remarks>
''' </remarks>
Public Class clsMtdScreen

    '''<summary>
    ''' Structure RectangleApi.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure strRectangle
        ''' <summary>
        ''' The layout is sequential, so the field order must stay left, top, right, bottom to match
        ''' the Win32 RECT structure.
        ''' </summary>
        Dim strRectangleLeft As Integer
        Dim strRectangleTop As Integer
        Dim strRectangleRight As Integer
        Dim strRectangleBottom As Integer
    End Structure


    '''<summary>
    ''' Windows API constants.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Const SRCCOPY As Integer = &HCC0020


    '''<summary>
    ''' Get DeskTop.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Declare Auto Function GetDesktopWindow Lib "user32" () As IntPtr


    '''<summary>
    ''' Get DC.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Declare Auto Function GetDC Lib "user32" (ByVal parHwnd As IntPtr) As IntPtr


    '''<summary>
    ''' Stretch Blt.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Declare Auto Function StretchBlt Lib "gdi32" (ByVal parHdc As IntPtr, ByVal parX As Integer, ByVal parY As Integer, ByVal parWidth As Integer, ByVal parHeight As Integer, ByVal parSrcDC As IntPtr, ByVal parXSrc As Integer, ByVal parYSrc As Integer, ByVal parSrcWidth As Integer, ByVal parSrcHeight As Integer, ByVal parDwRop As Integer) As Integer


    '''<summary>
    ''' Relase DC.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Declare Auto Function ReleaseDC Lib "user32" (ByVal parHwnd As IntPtr, ByVal parHdc As IntPtr) As Integer


    '''<summary>
    ''' Create Bitmap of DeskTop.
    ''' </summary>
    ''' <returns>
    ''' The image of the DeskTop.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Private Function mtdDesktopGet() As Bitmap

        Dim bseBitmap As Bitmap
        Dim bseGraphics As Graphics
        Dim bapHDCDest As IntPtr
        Dim bapHWndSrc As IntPtr
        Dim bapHDCSrc As IntPtr
        Dim bseRectangle As Rectangle
        Dim bapTWidth As Integer
        Dim bapTHeight As Integer

        bapHWndSrc = GetDesktopWindow()
        bapHDCSrc = GetDC(bapHWndSrc)

        ' Only the screen containing point (1, 1) is captured, normally the primary monitor. Other
        ' monitors do not appear in the bitmap.
        bseRectangle = Screen.GetBounds(New Point(1, 1))
        bapTWidth = bseRectangle.Width
        bapTHeight = bseRectangle.Height

        bseBitmap = New Bitmap(bapTWidth, bapTHeight)
        bseGraphics = Graphics.FromImage(bseBitmap)

        ' The Graphics object cannot be used while the HDC is held, so ReleaseHdc must come before
        ' the bitmap is returned.
        bapHDCDest = bseGraphics.GetHdc()

        ' Source and destination sizes are equal, so StretchBlt copies pixel for pixel without
        ' scaling. SRCCOPY copies the source unchanged.
        StretchBlt(bapHDCDest, 0, 0, bapTWidth, bapTHeight, _
            bapHDCSrc, 0, 0, bapTWidth, bapTHeight, SRCCOPY)

        bseGraphics.ReleaseHdc(bapHDCDest)
        bseGraphics.Dispose()
        ' A DC obtained from GetDC must be released with the same window handle it was obtained
        ' for.
        ReleaseDC(bapHWndSrc, bapHDCSrc)

        Return bseBitmap

    End Function


    '''<summary>
    ''' Create Bitmap of DeskTop.
    ''' </summary>
    ''' <returns>
    ''' The image of the DeskTop.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function mtdDesktopImageGet() As Bitmap
        ' An instance is created because mtdDesktopGet is an instance method.
        Dim lclsScreen As New clsMtdScreen()
        Return lclsScreen.mtdDesktopGet()
    End Function


    '''<summary>
    ''' Create Bitmap of a part of the DeskTop.
    ''' </summary>
    ''' <param name="parLeft">
    ''' Screenstart left in pixels.
    ''' </param>
    ''' <param name="parTop">
    ''' Screenstart top in pixels.
    ''' </param>
    ''' <param name="parWidth">
    ''' Screenwidth  in pixels.
    ''' </param>
    ''' <param name="parHeight">
    ''' Screenheight in pixels.
    ''' </param>
    ''' <returns>
    ''' The image of the part of the DeskTop.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function mtdDesktopImagePartGet(ByVal parLeft As Integer, ByVal parTop As Integer, ByVal parWidth As Integer, ByVal parHeight As Integer) As Bitmap
        Dim bseRectangle As New Rectangle(parLeft, parTop, parWidth, parHeight)
        Return mtdDesktopImagePartGet(bseRectangle)
    End Function


    '''<summary>
    ''' Create Bitmap of a part of the DeskTop.
    ''' </summary>
    ''' <param name="parRectangle">
    ''' Part of the screen.
    ''' </param>
    ''' <returns>
    ''' The image of the part of the DeskTop.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function mtdDesktopImagePartGet(ByVal parRectangle As Rectangle) As Bitmap

        ' Zero width or height is rejected. A negative size is not checked here.
        If (parRectangle.Width = 0) Or (parRectangle.Height = 0) Then
            Throw New Exception("Er is niets geselecteerd.")
        End If

        Dim bseRectanglePoint As Point
        ' A negative Left or Top is moved to 0 and the size reduced by as much, so the rectangle
        ' is clipped. Left -10 with width 100 captures columns 0 to 89.
        If parRectangle.Left < 0 Then
            parRectangle.Width += parRectangle.Left
            bseRectanglePoint = New Point(0, parRectangle.Top)
            parRectangle.Location = bseRectanglePoint
        End If

        If parRectangle.Top < 0 Then
            parRectangle.Height += parRectangle.Top
            bseRectanglePoint = New Point(parRectangle.Left, 0)
            parRectangle.Location = bseRectanglePoint
        End If

        ' The size is limited to the primary working area, which excludes the taskbar. What still
        ' reaches past the captured bitmap is cut off below.
        If parRectangle.Width > Screen.PrimaryScreen.WorkingArea.Width Then
            parRectangle.Width = Screen.PrimaryScreen.WorkingArea.Width
        End If

        If parRectangle.Height > Screen.PrimaryScreen.WorkingArea.Height Then
            parRectangle.Height = Screen.PrimaryScreen.WorkingArea.Height
        End If

        Using bseBitmap As Bitmap = mtdDesktopImageGet()
            parRectangle.Intersect(New Rectangle(Point.Empty, bseBitmap.Size))
            Return bseBitmap.Clone(parRectangle, bseBitmap.PixelFormat)
        End Using

    End Function


    '''<summary>
    ''' Create Bitmap of a window.
    ''' </summary>
    ''' <param name="parWindowsHandle">
    ''' The Handle of the window.
    ''' </param>
    ''' <returns>
    ''' The image of the window.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function mtdWindowImageGet(ByVal parWindowsHandle As IntPtr) As Bitmap
        ' The window is cut from a desktop capture, so anything covering it appears in the image
        ' too.
        Return mtdDesktopImagePartGet(clsMtdWindow.mtdWindowRectangleGet(parWindowsHandle))
    End Function

End Class
