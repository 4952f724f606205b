Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit
Imports FendaVel.nspScreen

''' <summary>
''' The screenshot jobs of 004 (FendaVelnspScreen) and the screen and window helpers of 003, on the
''' X screen of the test run (Xvfb without a window manager) through the stand-in stubs/win32.
''' Coloured marker forms are drawn at known places; modal dialogs are filled and closed by a timer.
''' </summary>
Public Class ScreenTests
    Implements IDisposable

    ''' <summary>
    ''' Registry key under HKLM that holds the remembered save folder; the constructor records its
    ''' state and Dispose puts it back, so a test that changes it leaves no trace.
    ''' </summary>
    Private Const conKey As String = "Software\FendaVel\Folder"
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own temporary folder with a
    ''' fresh name.
    ''' </summary>
    Private varFolder As String = Path.Combine(Path.GetTempPath(), "screen-tests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' MAPI_OUTBOX points here in the constructor; mtdMail and mtdMailImage read the .eml and .jpg
    ''' files that a mailed screenshot leaves in this folder.
    ''' </summary>
    Private varOutbox As String = Path.Combine(varFolder, "outbox")
    ''' <summary>
    ''' Set before any test writes the key; Dispose uses it to choose between deleting the whole
    ''' tree and restoring one value.
    ''' </summary>
    Private varKeyExisted As Boolean
    Private varOldFolder As Object
    ''' <summary>
    ''' Texts of the message boxes that mtdDrive closed, in the order they appeared; tests assert on
    ''' the exact list.
    ''' </summary>
    Private varMessages As New List(Of String)
    ''' <summary>
    ''' Type names of every dialog that mtdDrive recognised and answered, so a test can prove that a
    ''' dialog opened at all.
    ''' </summary>
    Private varSeen As New List(Of String)

    ''' <summary>
    ''' The outbox must exist and the environment variable must be set before any mail is sent; the
    ''' registry is read before any test can write to it.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(varOutbox)
        Environment.SetEnvironmentVariable("MAPI_OUTBOX", varOutbox)
        Using key = Registry.LocalMachine.OpenSubKey("Software\FendaVel")
            varKeyExisted = key IsNot Nothing
        End Using
        Using key = Registry.LocalMachine.OpenSubKey(conKey)
            If key IsNot Nothing Then varOldFolder = key.GetValue("ScreenShotSaveFolder")
        End Using
    End Sub

    ''' <summary>
    ''' Restores the machine to its state before the test: the registry first, then the environment
    ''' variable, then the files.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not varKeyExisted Then
            ' The parent key did not exist before, so everything the test created under it goes;
            ' False means there is no error if it is still absent.
            Registry.LocalMachine.DeleteSubKeyTree("Software\FendaVel", False)
        Else
            Using key = Registry.LocalMachine.CreateSubKey(conKey)
                ' If the key existed without a folder value, any value that a test wrote is
                ' removed rather than kept.
                If varOldFolder Is Nothing Then key.DeleteValue("ScreenShotSaveFolder", False) Else key.SetValue("ScreenShotSaveFolder", varOldFolder)
            End Using
        End If
        Environment.SetEnvironmentVariable("MAPI_OUTBOX", Nothing)
        ' Recursive delete; this only succeeds if no test still holds one of its files open, which
        ' is why mtdMailImage copies its bitmap.
        Directory.Delete(varFolder, True)
    End Sub

#Region "Helpers"

    ''' <summary>Runs the body on a thread of its own (single-threaded apartment), as the program's Main.</summary>
    Private Shared Sub mtdSta(ByVal parBody As Action)
        ' Written by the worker thread and read here only after Join succeeds, so the exception
        ' crosses threads safely.
        Dim objError As Exception = Nothing
        Dim objThread As New Thread(Sub()
                                        Try
                                            parBody()
                                        Catch ex As Exception
                                            objError = ex
                                        End Try
                                    End Sub)
        ' Forms dialogs and the clipboard need a single-threaded apartment; the xUnit thread does
        ' not promise one, so each body runs on this new thread.
        objThread.SetApartmentState(ApartmentState.STA)
        ' If a dialog hangs, the thread is left behind after the timeout; as a background thread
        ' it cannot keep the test process alive.
        objThread.IsBackground = True
        objThread.Start()
        ' A body that never returns, usually because of a modal dialog that mtdDrive did not
        ' recognise, fails the test after two minutes instead of blocking the run.
        If Not objThread.Join(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("A dialog was left open.")
        ' The inner exception's ToString goes into the message, so the report keeps the stack
        ' trace from the worker thread.
        If objError IsNot Nothing Then Throw New Exception(objError.ToString(), objError)
    End Sub

    ''' <summary>
    ''' Keeps this thread's message loop running for about the given time, so windows get mapped and
    ''' painted and timers tick; 500 ms is about 25 rounds of DoEvents and a 20 ms sleep.
    ''' </summary>
    Private Shared Sub mtdPump(ByVal parMilliseconds As Integer)
        Dim datEnd As Date = Date.Now.AddMilliseconds(parMilliseconds)
        While Date.Now < datEnd
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>A borderless form of one colour at a known place of the screen.</summary>
    Private Shared Function mtdMarker(ByVal parX As Integer, ByVal parY As Integer, ByVal parWidth As Integer, ByVal parHeight As Integer, ByVal parColor As Color) As Form
        ' Manual placement makes the Bounds below take effect; with no border, every pixel of the
        ' bounds is the back colour, so the captured pixels can be predicted.
        Dim frm As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual,
                                  .ShowInTaskbar = False, .BackColor = parColor}
        frm.Bounds = New Rectangle(parX, parY, parWidth, parHeight)
        frm.Show()
        ' Gives the X server time to show and paint the form before a test captures the screen.
        mtdPump(500)
        Return frm
    End Function

    Private Shared Sub mtdAssertColor(ByVal parColor As Color, ByVal parBitmap As Bitmap, ByVal parX As Integer, ByVal parY As Integer)
        ' Compares ARGB values because a named Color such as Color.Red is not Equal to the unnamed
        ' colour that GetPixel returns, even when the channels match.
        Assert.Equal(parColor.ToArgb(), parBitmap.GetPixel(parX, parY).ToArgb())
    End Sub

    ''' <summary>
    ''' Reads a public or non-public instance property, and otherwise a field of that name; if
    ''' neither exists, GetField returns Nothing and the call throws.
    ''' </summary>
    Private Shared Function mtdMember(ByVal parObject As Object, ByVal parName As String) As Object
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim objProperty As PropertyInfo = parObject.GetType().GetProperty(parName, flags)
        If objProperty IsNot Nothing Then Return objProperty.GetValue(parObject)
        Return parObject.GetType().GetField(parName, flags).GetValue(parObject)
    End Function

    Private Shared Function mtdControls(ByVal parControl As Control) As IEnumerable(Of Control)
        ' Flattens the control tree depth first, each parent before its children, so mtdDrive can
        ' find buttons and combo boxes that sit inside panels.
        Return parControl.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(mtdControls(c)))
    End Function

    ''' <summary>
    ''' Answers the modal dialogs that open while the returned timer runs: message boxes are noted
    ''' in varMessages and closed; the save dialog gets parFile; the part selection gets a drag from
    ''' parFrom to parTo; the application choice gets parApp.
    ''' </summary>
    Private Function mtdDrive(Optional ByVal parFile As String = Nothing, Optional ByVal parFrom As Point = Nothing,
                              Optional ByVal parTo As Point = Nothing, Optional ByVal parApp As Action(Of frmScrAppSelect) = Nothing) As Windows.Forms.Timer
        ' A Forms timer ticks on this STA thread, also inside the nested message loop of
        ' ShowDialog, which is how it reaches modal dialogs while the code under test is blocked
        ' in them.
        Dim tmr As New Windows.Forms.Timer With {.Interval = 300}
        ' Each dialog is answered only once, so a save dialog that is still closing is not filled
        ' in and clicked a second time on the next tick.
        Dim setDone As New HashSet(Of Form)
        AddHandler tmr.Tick, Sub()
                                 ' Takes a snapshot with ToList, because closing a form inside the
                                 ' loop changes Application.OpenForms.
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                     If Not frm.Visible OrElse setDone.Contains(frm) Then Continue For
                                     ' A form whose type has a non-public instance field
                                     ' msgbox_text is treated as a message box; that field holds
                                     ' the shown text.
                                     Dim fldText As FieldInfo = frm.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                     Dim btnSave As Button = mtdControls(frm).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "Save")
                                     ' The save dialog is recognised by a Save button together
                                     ' with a combo box that shows exactly "schermafdruk" when it
                                     ' opens.
                                     Dim cboFile As ComboBox = mtdControls(frm).OfType(Of ComboBox)().FirstOrDefault(Function(c) c.Text = "schermafdruk")
                                     ' Only recognised dialogs are recorded; the marker forms and
                                     ' the main form pass through every tick untouched.
                                     If fldText IsNot Nothing OrElse (btnSave IsNot Nothing And cboFile IsNot Nothing) OrElse TypeOf frm Is frmScrSelectPart OrElse TypeOf frm Is frmScrAppSelect Then
                                         setDone.Add(frm)
                                         varSeen.Add(frm.GetType().Name)
                                     End If
                                     If fldText IsNot Nothing Then
                                         varMessages.Add(CStr(fldText.GetValue(frm)))
                                         frm.Close()
                                     ElseIf btnSave IsNot Nothing And cboFile IsNot Nothing Then
                                         ' A bare name such as "geheel.gif" is saved in the folder
                                         ' the dialog opened in, and a full path overrides it; the
                                         ' first test uses both.
                                         cboFile.Text = parFile
                                         ' The click is posted, so it runs after this tick handler
                                         ' has returned and not while the loop over open forms is
                                         ' still running.
                                         frm.BeginInvoke(New MethodInvoker(AddressOf btnSave.PerformClick))
                                     ElseIf TypeOf frm Is frmScrSelectPart Then
                                         ' The drag is played straight into the protected mouse
                                         ' handlers of the picture box through reflection, in the
                                         ' picture box's own coordinates; down at parFrom, then
                                         ' move and up at parTo.
                                         Dim pb As Control = CType(mtdMember(frm, "pbScreen"), Control)
                                         For Each objStep In {New With {.Name = "OnMouseDown", .At = parFrom}, New With {.Name = "OnMouseMove", .At = parTo}, New With {.Name = "OnMouseUp", .At = parTo}}
                                             GetType(Control).GetMethod(objStep.Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(pb, {New MouseEventArgs(MouseButtons.Left, 1, objStep.At.X, objStep.At.Y, 0)})
                                         Next
                                     ElseIf TypeOf frm Is frmScrAppSelect Then
                                         ' Hands the dialog to the test's own code; tests that
                                         ' open the application choice pass parApp.
                                         parApp(CType(frm, frmScrAppSelect))
                                     End If
                                 Next
                             End Sub
        ' Returned already running; callers dispose it in a Using block, which stops it once the
        ' code under test has returned.
        tmr.Start()
        Return tmr
    End Function

    Private Shared Sub mtdSetFolder(ByVal parFolder As String)
        Using key = Registry.LocalMachine.CreateSubKey(conKey)
            key.SetValue("ScreenShotSaveFolder", parFolder)
        End Using
    End Sub

    ''' <summary>Runs modScrSupport.Main with the switches, from a fresh parse as at a program start.</summary>
    Private Shared Sub mtdMain(ByVal ParamArray parArgs() As String)
        ' Main is reached through reflection on the module type, found by name in the assembly of
        ' clsScreenshot.
        Dim typModule As Type = GetType(clsScreenshot).Assembly.GetType("FendaVel.nspScreen.modScrSupport")
        For Each fld As FieldInfo In typModule.GetFields(BindingFlags.Static Or BindingFlags.NonPublic)
            ' Clears every static non-public field, strings to Nothing and the rest to zero, so
            ' switches parsed by an earlier call (such as /klembord) do not carry over into the
            ' next call.
            fld.SetValue(Nothing, If(fld.FieldType Is GetType(String), Nothing, CObj(0)))
        Next
        ' Main takes the whole array as its single argument, so the array is wrapped in an object
        ' array for Invoke.
        typModule.GetMethod("Main").Invoke(Nothing, {parArgs})
    End Sub

    Private Function mtdMail() As String
        ' Single throws unless exactly one mail exists, so a test that mails twice has to empty
        ' the outbox in between.
        Return File.ReadAllText(Directory.GetFiles(varOutbox, "*.eml").Single())
    End Function

    Private Function mtdMailImage() As Bitmap
        Using img = Image.FromFile(Directory.GetFiles(varOutbox, "*.jpg").Single())
            ' Image.FromFile keeps the file locked until it is disposed; the copy lets the Using
            ' block release the file so it can be deleted later.
            Return New Bitmap(img)
        End Using
    End Function

    ''' <summary>
    ''' Direct Xlib calls; XOpenDisplay with a null name opens the display named by the DISPLAY
    ''' environment variable.
    ''' </summary>
    <DllImport("libX11")> Private Shared Function XOpenDisplay(ByVal parName As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")> Private Shared Function XCloseDisplay(ByVal parDisplay As IntPtr) As Integer
    End Function
    <DllImport("libX11")> Private Shared Function XInternAtom(ByVal parDisplay As IntPtr, ByVal parName As String, ByVal parOnlyIfExists As Boolean) As IntPtr
    End Function
    <DllImport("libX11")> Private Shared Function XGetSelectionOwner(ByVal parDisplay As IntPtr, ByVal parSelection As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")> Private Shared Function XSetSelectionOwner(ByVal parDisplay As IntPtr, ByVal parSelection As IntPtr, ByVal parOwner As IntPtr, ByVal parTime As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The X window that owns the clipboard (0: none), after giving it up first with parClear. Mono
    ''' cannot hand an image out of the clipboard (not even to its own process): it only takes the
    ''' clipboard, offering the targets PIXMAP and BITMAP without data.
    ''' </summary>
    Private Shared Function mtdClipboardOwner(Optional ByVal parClear As Boolean = False) As IntPtr
        ' Pumps messages first, so clipboard work that the capture queued is done before the owner
        ' is read.
        mtdPump(300)
        Dim dpy As IntPtr = XOpenDisplay(IntPtr.Zero)
        Dim atm As IntPtr = XInternAtom(dpy, "CLIPBOARD", False)
        ' Owner None with CurrentTime releases the CLIPBOARD selection, so a later non-zero owner
        ' must come from the code under test.
        If parClear Then XSetSelectionOwner(dpy, atm, IntPtr.Zero, IntPtr.Zero)
        mtdClipboardOwner = XGetSelectionOwner(dpy, atm)
        ' Each call opens and closes its own display connection, so no X state is shared between
        ' calls.
        XCloseDisplay(dpy)
    End Function

#End Region

#Region "004: the jobs"

    <Fact>
    Public Sub WholeScreenToFileOpensInTheRememberedFolderWritesByExtensionAndRemembersIt()
        mtdSta(Sub()
                   ' The red form covers screen pixels 300 to 419 across and 300 to 379 down; the
                   ' point 350,330 lies inside it.
                   Using frm = mtdMarker(300, 300, 120, 80, Color.Red)
                       Dim strFolder As String = Directory.CreateDirectory(Path.Combine(varFolder, "shots")).FullName
                       mtdSetFolder(strFolder)
                       Using tmr = mtdDrive("geheel.gif")
                           ' The save dialog opens in the remembered "shots" folder, so the bare
                           ' name lands there; the file's format is chosen by its extension.
                           Call New clsScreenshot().mtdScreenshotTotal(clsScreenshot.enmActieSoort.encSaveToFile)
                       End Using
                       Using img = Image.FromFile(Path.Combine(strFolder, "geheel.gif"))
                           Assert.Equal(Imaging.ImageFormat.Gif, img.RawFormat)
                           Assert.Equal(Screen.PrimaryScreen.Bounds.Size, img.Size)
                       End Using
                       ' Lets the first dialog finish closing before the second capture, so it
                       ' does not appear in the screenshot.
                       mtdPump(500)
                       Using tmr = mtdDrive(Path.Combine(varFolder, "geheel.bmp"))
                           Call New clsScreenshot().mtdScreenshotTotal(clsScreenshot.enmActieSoort.encSaveToFile)
                       End Using
                       Using img = Image.FromFile(Path.Combine(varFolder, "geheel.bmp"))
                           Assert.Equal(Imaging.ImageFormat.Bmp, img.RawFormat)
                           mtdAssertColor(Color.Red, New Bitmap(img), 350, 330)
                       End Using
                       Using key = Registry.LocalMachine.OpenSubKey(conKey)
                           ' After the second save, the remembered folder is the folder of the
                           ' last file saved, not the one set before.
                           Assert.Equal(varFolder, key.GetValue("ScreenShotSaveFolder"))
                       End Using
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub WholeScreenToClipboardAndByMail()
        mtdSta(Sub()
                   Using frm = mtdMarker(300, 300, 120, 80, Color.Red)
                       Dim objShot As New clsScreenshot
                       ' Asserts first that the clipboard has no owner, so the owner seen after
                       ' the capture can only come from it.
                       Assert.Equal(IntPtr.Zero, mtdClipboardOwner(True))
                       objShot.mtdScreenshotTotal(clsScreenshot.enmActieSoort.encSaveToClipboard)
                       Assert.NotEqual(IntPtr.Zero, mtdClipboardOwner())
                       ' The clipboard cannot hand the image back, so the bitmap that the object
                       ' keeps is checked in its place.
                       Dim bmp As Bitmap = objShot.prpBitmapGet
                       Assert.Equal(Screen.PrimaryScreen.Bounds.Size, bmp.Size)
                       mtdAssertColor(Color.Red, bmp, 350, 330)

                       ' Sending to the mail target writes one .eml and one .jpg into the outbox.
                       Call New clsScreenshot().mtdScreenshotTotal(clsScreenshot.enmActieSoort.encSaveToFendaVel)
                       Assert.Contains("Subject: E-mail met bijlage (schermafdruk): FendaVelScr.jpg", mtdMail())
                       Assert.Equal(Screen.PrimaryScreen.Bounds.Size, mtdMailImage().Size)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub DraggedPartHoldsExactlyTheDraggedRectangleWhicheverWayDragged()
        mtdSta(Sub()
                   Using frm = mtdMarker(300, 300, 120, 80, Color.Red)
                       ' From bottom right to top left: the part is 280,290 .. 330,320.
                       Dim objShot As New clsScreenshot
                       ' The part is min(330,280)=280 by min(320,290)=290, with width 330−280=50
                       ' and height 320−290=30, whichever end the drag starts at.
                       Using tmr = mtdDrive(parFrom:=New Point(330, 320), parTo:=New Point(280, 290))
                           objShot.mtdScreenshotPart(clsScreenshot.enmActieSoort.encSaveToFendaVel)
                       End Using
                       Assert.Equal(New Size(50, 30), mtdMailImage().Size)
                       Dim bmp As Bitmap = objShot.prpBitmapGet
                       Assert.Equal(New Size(50, 30), bmp.Size)
                       ' Part pixel 20,10 is screen pixel 300,300, the red form's corner; this
                       ' holds only if the picture box coordinates match screen coordinates.
                       mtdAssertColor(Color.Red, bmp, 20, 10)
                       ' 19,10 and 20,9 are screen pixels 299,300 and 300,299, just outside the
                       ' form, so the part is not shifted by even one pixel.
                       Assert.NotEqual(Color.Red.ToArgb(), bmp.GetPixel(19, 10).ToArgb())
                       Assert.NotEqual(Color.Red.ToArgb(), bmp.GetPixel(20, 9).ToArgb())
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub PartSelectionStopsPaintingWhileTheMouseRests()
        mtdSta(Sub()
                   Using frm As New frmScrSelectPart(clsMtdScreen.mtdDesktopImageGet())
                       Dim pb As Control = CType(mtdMember(frm, "pbScreen"), Control)
                       Dim intPaints As Integer
                       frm.Show()
                       ' Presses at 10,10 and moves to 60,50 without a button release, then sends
                       ' no further mouse events.
                       For Each objStep In {New With {.Name = "OnMouseDown", .At = New Point(10, 10)}, New With {.Name = "OnMouseMove", .At = New Point(60, 50)}}
                           GetType(Control).GetMethod(objStep.Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(pb, {New MouseEventArgs(MouseButtons.Left, 1, objStep.At.X, objStep.At.Y, 0)})
                       Next
                       ' The first second lets the painting caused by the drag settle; paints are
                       ' only counted after it.
                       mtdPump(1000)
                       AddHandler pb.Paint, Sub() intPaints += 1
                       mtdPump(1000)
                       ' At most one paint in the second idle second, so a selection that keeps
                       ' repainting while the mouse rests fails.
                       Assert.InRange(intPaints, 0, 1)
                   End Using
               End Sub)
    End Sub

    ''' <summary>
    ''' On Mono every process has MainWindowHandle 0 (and the title "null"), so the take button
    ''' fails with Windows' invalid-handle error and the dialog closes with nothing chosen; Cancel
    ''' closes it with nothing chosen too.
    ''' </summary>
    <Fact>
    Public Sub ApplicationWindowChoiceOnMonoEndsInTheInvalidHandleError()
        mtdSta(Sub()
                   Dim strError As String = Nothing
                   Dim intItems As Integer
                       ' The timer is created in the same Using statement and starts before
                       ' ShowDialog, so it is already ticking once the dialog is modal.
                       Using frm As New frmScrAppSelect, tmr = mtdDrive(parApp:=Sub(f)
                                                                                    Dim lst As ListBox = CType(mtdMember(f, "lstApps"), ListBox)
                                                                                    intItems = lst.Items.Count
                                                                                    ' Chooses the first application, so the take button
                                                                                    ' has a selection to act on.
                                                                                    lst.SelectedIndex = 0
                                                                                    Try
                                                                                        CType(mtdMember(f, "btnTakeScreenshot"), Button).PerformClick()
                                                                                    Catch ex As Exception
                                                                                        strError = ex.Message
                                                                                    End Try
                                                                                End Sub)
                           ' The dialog still returns OK after the take failed, and the chosen
                           ' rectangle stays empty.
                           Assert.Equal(DialogResult.OK, frm.ShowDialog())
                           Assert.True(intItems > 0)
                           Assert.Equal("1400", strError)
                           Assert.True(frm.prpRectangleGet.IsEmpty)
                       End Using
                       Using frm As New frmScrAppSelect, tmr = mtdDrive(parApp:=Sub(f) CType(mtdMember(f, "btnCancel"), Button).PerformClick())
                           Assert.Equal(DialogResult.Cancel, frm.ShowDialog())
                           Assert.True(frm.prpRectangleGet.IsEmpty)
                       End Using
               End Sub)
    End Sub

    ''' <summary>Taking a window with no application chosen ends in the caller's message alone.</summary>
    <Fact>
    Public Sub ApplicationWindowTakenWithNothingChosenGivesOnlyTheCallersMessage()
        mtdSta(Sub()
                   ' The menu click opens the application choice, and the take button is pressed
                   ' with no application selected.
                   Using frm As New frmScrMain, tmr = mtdDrive(parApp:=Sub(f)
                                                                            Try
                                                                                CType(mtdMember(f, "btnTakeScreenshot"), Button).PerformClick()
                                                                            Catch ex As Exception
                                                                                varMessages.Add(ex.Message)
                                                                                f.Close()
                                                                            End Try
                                                                        End Sub)
                       CType(mtdMember(frm, "mnuScreenShotSelectAppToFile"), MenuItem).PerformClick()
                   End Using
                   ' Exactly one entry: a message box shown by the caller; if the take button had
                   ' thrown, its message would be a second entry.
                   Assert.Equal({"Er is niets geselecteerd."}, varMessages)
               End Sub)
    End Sub

    <Fact>
    Public Sub TimedMenuMailsTheWholeScreenAfterTenSeconds()
        mtdSta(Sub()
                   Using frm As New frmScrMain
                       Dim datStart As Date = Date.Now
                       ' PerformClick blocks through the wait and the mail, so the elapsed time
                       ' and the mail can be checked right after it.
                       CType(mtdMember(frm, "mnuScreenShotTotalTimedMail"), MenuItem).PerformClick()
                       Assert.True((Date.Now - datStart).TotalSeconds >= 10)
                       Assert.Equal(Screen.PrimaryScreen.Bounds.Size, mtdMailImage().Size)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub HotkeyMessageStartsThePartCaptureToTheClipboard()
        mtdSta(Sub()
                   Assert.Equal(IntPtr.Zero, mtdClipboardOwner(True))
                   Using frm As New frmScrMain, tmr = mtdDrive(parFrom:=New Point(200, 200), parTo:=New Point(240, 230))
                       ' The message is sent straight to WndProc, with WParam 1 and LParam 0,
                       ' instead of through a registered key press.
                       Dim msg As Message = Message.Create(frm.Handle, &H312, New IntPtr(1), IntPtr.Zero)
                       frm.GetType().GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frm, {msg})
                   End Using
                   ' Proves that the message opened the part selection dialog, which mtdDrive then
                   ' dragged.
                   Assert.Contains("frmScrSelectPart", varSeen)
                   Assert.NotEqual(IntPtr.Zero, mtdClipboardOwner())
               End Sub)
    End Sub

    <Fact>
    Public Sub CommandLinePartByMailCarriesTheCustomerNumber()
        mtdSta(Sub()
                   ' The four numbers after /part are x, y, width and height, so 30 and 40 give a
                   ' 30 by 40 image; the number after /email appears in the mail text.
                   mtdMain("/part", "10", "20", "30", "40", "/email", "4711")
                   Assert.Contains("Mijn relatienummer is: 4711", mtdMail())
                   Assert.Equal(New Size(30, 40), mtdMailImage().Size)
               End Sub)
    End Sub

    <Fact>
    Public Sub AfsluitenRemovesTheTrayIconAndEndsTheProgram()
        mtdSta(Sub()
                   ' Not in a Using block: Application.Run disposes the main form when its loop
                   ' ends, which the test asserts.
                   Dim frm As New frmScrMain
                   Dim blnIconShown As Boolean
                   Dim ntf As NotifyIcon = CType(mtdMember(frm, "notifyFendaVel"), NotifyIcon)
                   Using tmr As New Windows.Forms.Timer With {.Interval = 300}
                       AddHandler tmr.Tick, Sub()
                                                ' Stops first, so the exit menu is clicked only
                                                ' once.
                                                tmr.Stop()
                                                ' The icon is read as shown through the NotifyIcon's
                                                ' non-public field systray_active, after the message
                                                ' loop has been running for a tick.
                                                blnIconShown = CBool(mtdMember(ntf, "systray_active"))
                                                CType(mtdMember(frm, "mnuExit"), MenuItem).PerformClick()
                                            End Sub
                       tmr.Start()
                       Application.Run(frm)
                   End Using
                   Assert.True(blnIconShown)
                   Assert.True(frm.IsDisposed)
                   Assert.False(CBool(mtdMember(ntf, "systray_active")))
               End Sub)
    End Sub

#End Region

#Region "004: the rules"

    <Fact>
    Public Sub CommandLineOutputPrecedenceClipboardThenFileThenMail()
        mtdSta(Sub()
                   mtdSetFolder(varFolder)
                   Using tmr = mtdDrive(Path.Combine(varFolder, "part.jpg"))
                       Assert.Equal(IntPtr.Zero, mtdClipboardOwner(True))
                       ' With /klembord present, the clipboard wins over both /opslaan and /email:
                       ' no file is written and no mail is sent.
                       mtdMain("/part", "10", "20", "30", "40", "/email", "12", "/opslaan", "/klembord")
                       Assert.NotEqual(IntPtr.Zero, mtdClipboardOwner())
                       Assert.False(File.Exists(Path.Combine(varFolder, "part.jpg")))
                       Assert.Empty(Directory.GetFiles(varOutbox))

                       ' Without /klembord, /opslaan wins over /email, whatever the order of the
                       ' switches; the save dialog gets the full path to part.jpg.
                       mtdMain("/email", "12", "/opslaan", "/part", "10", "20", "30", "40")
                       Assert.True(File.Exists(Path.Combine(varFolder, "part.jpg")))
                       Assert.Empty(Directory.GetFiles(varOutbox))
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub CommandLineCapturePrecedenceFullThenSelectPartThenPart()
        mtdSta(Sub()
                   Using tmr = mtdDrive(parFrom:=New Point(100, 100), parTo:=New Point(160, 150))
                       ' /full wins over both /selectpart and /part, so the mail holds the whole
                       ' screen.
                       mtdMain("/part", "10", "20", "30", "40", "/selectpart", "/full", "/email", "1")
                       Assert.Equal(Screen.PrimaryScreen.Bounds.Size, mtdMailImage().Size)
                       ' The outbox is emptied so the next call's mail is the only one there.
                       Array.ForEach(Directory.GetFiles(varOutbox), AddressOf File.Delete)
                       mtdMain("/part", "10", "20", "30", "40", "/selectpart", "/email", "1")
                       ' /selectpart wins over /part: the drag from 100,100 to 160,150 gives 60 by
                       ' 50, not the 30 by 40 of /part.
                       Assert.Equal(New Size(60, 50), mtdMailImage().Size)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub CommandLineWithoutAValueOrSwitchShowsTheHelp()
        mtdSta(Sub()
                   Using tmr = mtdDrive()
                       ' The cases are: two values after /part, a non-number after /part, /email
                       ' followed by a switch, an unknown switch, and /email with nothing after
                       ' it.
                       For Each arrArgs In {({"/part", "1", "2"}), ({"/part", "a", "1", "2", "3"}), ({"/email", "/full"}), ({"/foo"}), ({"/part", "10", "20", "30", "40", "/email"})}
                           varMessages.Clear()
                           mtdMain(arrArgs)
                           ' Each bad command line shows exactly one message box, the help text,
                           ' and nothing else.
                           Assert.StartsWith("=====", varMessages.Single())
                           Assert.Contains("Commandline parameters.", varMessages.First())
                       Next
                       ' None of the bad command lines sent a mail.
                       Assert.Empty(Directory.GetFiles(varOutbox))
                   End Using
               End Sub)
    End Sub

#End Region

#Region "003: clsMtdScreen and clsMtdWindow (screen, part, window image and rectangle, focus)"

    <Fact>
    Public Sub DesktopImageAndPartShowTheScreen()
        mtdSta(Sub()
                   Using frm = mtdMarker(300, 300, 120, 80, Color.Red)
                       Dim bmp As Bitmap = clsMtdScreen.mtdDesktopImageGet()
                       Assert.Equal(Screen.PrimaryScreen.Bounds.Size, bmp.Size)
                       ' The screen image is taken at the exact origin: pixel 300,300 is red, and
                       ' 299,300 just to its left is not.
                       mtdAssertColor(Color.Red, bmp, 300, 300)
                       Assert.NotEqual(Color.Red.ToArgb(), bmp.GetPixel(299, 300).ToArgb())
                       Dim bmpPart As Bitmap = clsMtdScreen.mtdDesktopImagePartGet(300, 300, 120, 80)
                       Assert.Equal(New Size(120, 80), bmpPart.Size)
                       ' A part with the form's exact bounds is red from corner 0,0 to corner
                       ' 119,79.
                       mtdAssertColor(Color.Red, bmpPart, 0, 0)
                       mtdAssertColor(Color.Red, bmpPart, 119, 79)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub WindowRectangleAndImageOfAFormAndTheErrorForNoWindow()
        mtdSta(Sub()
                   Using frm = mtdMarker(500, 200, 160, 90, Color.Lime)
                       ' The rectangle equals the form's bounds exactly, because the form has no
                       ' border and nothing adds a frame around it.
                       Assert.Equal(New Rectangle(500, 200, 160, 90), clsMtdWindow.mtdWindowRectangleGet(frm.Handle))
                       Dim bmp As Bitmap = clsMtdScreen.mtdWindowImageGet(frm.Handle)
                       Assert.Equal(New Size(160, 90), bmp.Size)
                       mtdAssertColor(Color.Lime, bmp, 0, 0)
                       mtdAssertColor(Color.Lime, bmp, 159, 89)
                   End Using
                   ' A zero handle makes the rectangle call throw, with the message "1400".
                   Assert.Equal("1400", Assert.ThrowsAny(Of Exception)(Function() clsMtdWindow.mtdWindowRectangleGet(IntPtr.Zero)).Message)
               End Sub)
    End Sub

    <Fact>
    Public Sub WindowFocusSetRaisesAndFocusesTheWindow()
        mtdSta(Sub()
                   ' The front form, shown later, covers 620 to 719 by 420 to 519, and the back
                   ' form covers 600 to 699 by 400 to 499; the point 650,450 lies in both.
                   Using frmBack = mtdMarker(600, 400, 100, 100, Color.Blue), frmFront = mtdMarker(620, 420, 100, 100, Color.Yellow)
                       clsMtdWindow.mtdWindowFocusSet(frmBack.Handle, True)
                       mtdPump(500)
                       Assert.True(frmBack.ContainsFocus OrElse Form.ActiveForm Is frmBack)
                       ' Blue at 650,450 shows that the back form was raised above the front form,
                       ' not just focused.
                       mtdAssertColor(Color.Blue, clsMtdScreen.mtdDesktopImagePartGet(650, 450, 10, 10), 5, 5)
                   End Using
               End Sub)
    End Sub

#End Region

#Region "003: the rules of mtdDesktopImagePartGet"

    <Fact>
    Public Sub PartOfZeroWidthOrHeightIsRejected()
        ' Runs on the test thread without mtdSta and asserts only the thrown message, for a zero
        ' width and then a zero height.
        Assert.Equal("Er is niets geselecteerd.", Assert.ThrowsAny(Of Exception)(Function() clsMtdScreen.mtdDesktopImagePartGet(10, 10, 0, 20)).Message)
        Assert.Equal("Er is niets geselecteerd.", Assert.ThrowsAny(Of Exception)(Function() clsMtdScreen.mtdDesktopImagePartGet(10, 10, 20, 0)).Message)
    End Sub

    <Fact>
    Public Sub NegativeOriginClipsThePart()
        mtdSta(Sub()
                   Using frmLeft = mtdMarker(0, 400, 60, 40, Color.Blue), frmTop = mtdMarker(700, 0, 60, 40, Color.Yellow)
                       ' The part from x −20 to 10 is clipped to 0 to 10, giving 10 by 10; pixel
                       ' 9,9 is screen 9,409, inside the blue form at 0 to 59 by 400 to 439.
                       Dim bmp As Bitmap = clsMtdScreen.mtdDesktopImagePartGet(-20, 400, 30, 10)
                       Assert.Equal(New Size(10, 10), bmp.Size)
                       mtdAssertColor(Color.Blue, bmp, 9, 9)
                       ' The part from y −20 to 10 is clipped to 0 to 10, giving 30 by 10; pixel
                       ' 29,9 is screen 729,9, inside the yellow form at 700 to 759 by 0 to 39.
                       bmp = clsMtdScreen.mtdDesktopImagePartGet(700, -20, 30, 30)
                       Assert.Equal(New Size(30, 10), bmp.Size)
                       mtdAssertColor(Color.Yellow, bmp, 29, 9)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub PartCaptureFreesTheScreenImage()
        mtdSta(Sub()
                   Dim lngBefore As Long = Process.GetCurrentProcess().WorkingSet64
                   For intCount As Integer = 1 To 50
                       clsMtdScreen.mtdDesktopImagePartGet(0, 0, 10, 10).Dispose()
                   Next
                   ' The lower bound allows the working set to shrink; for example, a 1024 by 768
                   ' screen at four bytes per pixel is 3,145,728 bytes, so fifty kept copies would
                   ' be about 157 MB, above the limit.
                   Assert.InRange(Process.GetCurrentProcess().WorkingSet64 - lngBefore, Long.MinValue, 100000000L)
               End Sub)
    End Sub

    <Fact>
    Public Sub SizeIsClippedToTheWorkingAreaAndAWindowPastTheEdgeToTheScreen()
        mtdSta(Sub()
                   Dim rctArea As Rectangle = Screen.PrimaryScreen.WorkingArea
                   ' A request of 5000 by 5000 from 0,0 comes back at the size of the working
                   ' area.
                   Assert.Equal(New Size(rctArea.Width, rctArea.Height), clsMtdScreen.mtdDesktopImagePartGet(0, 0, 5000, 5000).Size)
                   Dim rctScreen As Rectangle = Screen.PrimaryScreen.Bounds
                   ' Only the top-left 30 by 20 of the 60 by 40 form is on the screen, so the
                   ' window image is clipped to that area, and its pixel 29,19 is the screen's
                   ' last pixel.
                   Using frm = mtdMarker(rctScreen.Width - 30, rctScreen.Height - 20, 60, 40, Color.Blue)
                       Dim bmp As Bitmap = clsMtdScreen.mtdWindowImageGet(frm.Handle)
                       Assert.Equal(New Size(30, 20), bmp.Size)
                       mtdAssertColor(Color.Blue, bmp, 29, 19)
                   End Using
               End Sub)
    End Sub

#End Region

End Class
