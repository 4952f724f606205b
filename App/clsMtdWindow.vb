''' <summary>
''' Wraps two user32 calls: one reads a window's screen bounds as a Drawing.Rectangle, one brings a
''' window to the foreground.
''' </summary>
Public Class clsMtdWindow

    Private Declare Auto Function GetWindowRect Lib "user32" (ByVal parHWnd As IntPtr _
                                                            , ByRef parRectangle As strRectangle _
                                                             ) As Integer
    Private Declare Auto Function SwitchToThisWindow Lib "user32" (ByVal parHWnd As IntPtr _
                                                                 , ByVal parViaAltTab As Boolean _
                                                                  ) As Integer

    ''' <summary>
    ''' Field order must match the native RECT layout of left, top, right, bottom, because
    ''' GetWindowRect fills it by position.
    ''' </summary>
    Private Structure strRectangle
        Dim strRectangleLeft As Integer
        Dim strRectangleTop As Integer
        Dim strRectangleRight As Integer
        Dim strRectangleBottom As Integer
    End Structure

    Public Shared Function mtdWindowRectangleGet(ByVal parWindowHandle As IntPtr) As Drawing.Rectangle
        Dim strRectangle As strRectangle

        ' A nonzero return means success; width and height are derived from right minus left and
        ' bottom minus top.
        If GetWindowRect(parWindowHandle, strRectangle) Then
            mtdWindowRectangleGet = New Drawing.Rectangle(strRectangle.strRectangleLeft _
                                                        , strRectangle.strRectangleTop _
                                                        , strRectangle.strRectangleRight - strRectangle.strRectangleLeft _
                                                        , strRectangle.strRectangleBottom - strRectangle.strRectangleTop _
                                                         )
        Else
            ' On failure the Win32 error code is thrown as the exception message.
            Throw New Exception(Err.LastDllError.ToString)
        End If

    End Function
    Public Shared Sub mtdWindowFocusSet(ByVal parWindowHandle As IntPtr _
                                      , ByVal parKeepAltTabOrder As Boolean _
                                       )
        ' The native return value is ignored, so no failure is reported.
        SwitchToThisWindow(parWindowHandle, parKeepAltTabOrder)
    End Sub

End Class
