''' <summary>
''' Entry point for a screenshot tool. With no arguments it runs the main form, but exits at once if
''' another process of the same name is already running. With arguments it first parses the switches
''' into a bit set, a rectangle and a customer-number field held at module level. It then picks one
''' output action and one capture mode from those bits and hands them to clsScreenshot. Parsing must
''' come before execution, because the execute step reads only the fields that parsing fills.
''' </summary>
Module modScrSupport

    Private varCommands As Integer
    Private varParLeft As Integer
    Private varParTop As Integer
    Private varParWidth As Integer
    Private varParHeight As Integer
    Private varParKlantnummer As String

    ''' <summary>
    ''' Each value is a distinct single bit, so several switches can be OR-ed into varCommands and
    ''' each one tested on its own with And.
    ''' </summary>
    Private Enum enmCommands
        encCommandFull = &H2
        encCommandSelectPart = &H4
        encCommandPart = &H8
        encCommandSaveToFile = &H10
        encCommandSaveToClipboard = &H20
        encSendToFendaVel = &H40
    End Enum

    <STAThread()>
    Public Sub Main(ByVal parCommandLineArgs() As String)

        'alleen 1x tegelijk laten draaien
        If Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 And parCommandLineArgs.Length = 0 Then
            ' Reached only when no arguments were given and another process with this name is
            ' already running; runs with arguments may overlap a running instance.
            Exit Sub
        End If

        AddHandler Application.ThreadException, AddressOf mtdScrHandleUnhandledError

        If parCommandLineArgs.GetLength(0) = 0 Then
            System.Windows.Forms.Application.Run(New FendaVel.nspScreen.frmScrMain())
        Else
            mtdParseCommandLineParameters(parCommandLineArgs)

            Try
                ' Errors from capturing or saving, and from CInt on a non-numeric customer number,
                ' end up here and are shown in a message box.
                mtdCommandLineArgsExecute()
            Catch objException As Exception
                MsgBox(objException.Message, vbInformation, "Schermafdruk")
            End Try
        End If
    End Sub

    Private Sub mtdCommandLineArgsExecute()
        Dim varActieSoort As clsScreenshot.enmActieSoort
        Dim objScreenshot As New clsScreenshot

        ' The output action is chosen by precedence: clipboard beats file, and file beats email.
        ' For example, "/klembord /opslaan" copies to the clipboard only. If none of these bits is
        ' set, varActieSoort keeps its default enum value.
        If (varCommands And enmCommands.encCommandSaveToClipboard) > 0 Then
            varActieSoort = clsScreenshot.enmActieSoort.encSaveToClipboard
        ElseIf (varCommands And enmCommands.encCommandSaveToFile) > 0 Then
            varActieSoort = clsScreenshot.enmActieSoort.encSaveToFile
        ElseIf (varCommands And enmCommands.encSendToFendaVel) > 0 Then
            varActieSoort = clsScreenshot.enmActieSoort.encSaveToFendaVel
            If varParKlantnummer <> "" Then
                objScreenshot.prpKlantnummerSet = CInt(varParKlantnummer)
            End If
        End If

        ' The capture mode is also chosen by precedence: full, then selectpart, then part. "/part
        ' 0 0 10 10 /full" captures the full screen even though the /part values were parsed. When
        ' varCommands is 0 after a failed parse, no branch runs and nothing is captured.
        If (varCommands And enmCommands.encCommandFull) > 0 Then
            objScreenshot.mtdScreenshotTotal(varActieSoort)

        ElseIf (varCommands And enmCommands.encCommandSelectPart) > 0 Then
            objScreenshot.mtdScreenshotPart(varActieSoort)

        ElseIf (varCommands And enmCommands.encCommandPart) > 0 Then
            ' The values are used exactly as given, so "/part 10 20 300 200" captures a 300x200
            ' area whose top-left corner is at (10,20).
            Dim objRectangle As New Rectangle(varParLeft, varParTop, varParWidth, varParHeight)
            objScreenshot.mtdScreenshotPartGet(objRectangle)
            objScreenshot.mtdSave(varActieSoort)

        End If

    End Sub

    ''' <summary>
    ''' Switches are case-insensitive. A missing or non-numeric value, or no recognized switch, ends
    ''' in the help message instead of an exception, and then nothing is captured.
    ''' </summary>
    Private Sub mtdParseCommandLineParameters(ByVal parCommandLineArgs() As String)
        'vb paramChar is standaard -, /opslaan /klembord /part 1 2 3 4 /full /selectpart /email

        Try
            Dim intCounter As Integer

            For intCounter = 0 To parCommandLineArgs.GetUpperBound(0)
                Select Case LCase(parCommandLineArgs(intCounter))
                    Case "/selectpart"
                        varCommands = varCommands Or enmCommands.encCommandSelectPart

                    Case "/full"
                        varCommands = varCommands Or enmCommands.encCommandFull

                    Case "/part"
                        varCommands = varCommands Or enmCommands.encCommandPart
                        ' A missing value throws IndexOutOfRangeException and a non-numeric one
                        ' throws in CInt; both land in the Catch below. The loop does not skip the
                        ' four numbers, but they match no Case and are ignored.
                        varParLeft = CInt(parCommandLineArgs(intCounter + 1))
                        varParTop = CInt(parCommandLineArgs(intCounter + 2))
                        varParWidth = CInt(parCommandLineArgs(intCounter + 3))
                        varParHeight = CInt(parCommandLineArgs(intCounter + 4))

                    Case "/opslaan"
                        varCommands = varCommands Or enmCommands.encCommandSaveToFile

                    Case "/klembord"
                        varCommands = varCommands Or enmCommands.encCommandSaveToClipboard
                    Case "/email"
                        varCommands = varCommands Or enmCommands.encSendToFendaVel
                        varParKlantnummer = parCommandLineArgs(intCounter + 1)
                        ' The customer number must be non-empty and must not start with "/". This
                        ' way "/email /full" fails instead of taking "/full" as the number.
                        If varParKlantnummer.Length > 0 And varParKlantnummer.Substring(0, 1) <> "/" Then
                        Else
                            Throw New System.Exception("console")
                        End If
                End Select

            Next

            ' Unknown arguments are ignored without notice; the run is rejected only when no
            ' switch set any bit.
            If varCommands = 0 Then
                Throw New System.Exception("console")
            End If

        Catch objException As Exception
            mtdShowHelpMessage()
            ' Clearing the bits after any failure means execution selects no capture mode, even if
            ' earlier switches were valid.
            varCommands = 0
        End Try

    End Sub

    Private Sub mtdShowHelpMessage()
        Dim strHelp As String
        strHelp = "===========================================" & vbNewLine
        strHelp += "Commandline parameters." & vbNewLine
        strHelp += "===========================================" & vbNewLine
        strHelp += "/selectpart" & vbNewLine
        strHelp += "Geeft de mogelijkheid om een deel van het scherm als screenshot te selecteren." & vbNewLine
        strHelp += "/full" & vbNewLine
        strHelp += "Maakt een screenshot van het volledige scherm." & vbNewLine
        strHelp += "/part [left] [top] [width] [height]" & vbNewLine
        strHelp += "Maakt een screenshot van het meegegeven vierkant van het scherm. (wordt gebruikt om van het actieve venster van FendaVel een screenshot te maken)" & vbNewLine
        strHelp += "/opslaan" & vbTab & vbNewLine
        strHelp += "toont een savedialog om de screenshot op te slaan." & vbNewLine
        strHelp += "/klembord" & vbNewLine
        strHelp += "slaat de afbeelding op in het klembord" & vbNewLine
        strHelp += "/email [klantnummer] [licentiehouder]" & vbNewLine
        strHelp += "toont een dialog waarin een bericht toegevoegd kan worden waarna de mail verstuurd wordt naar FendaVel, klantnummer en licentiehouder worden meegestuurd in de mail.."
        MsgBox(strHelp)
    End Sub

    Private Sub mtdScrHandleUnhandledError(ByVal sender As Object, ByVal t As System.Threading.ThreadExceptionEventArgs)
        MsgBox("Er is een niet afgehandelde fout opgetreden: " & t.Exception.Message, , "FendaVel")
    End Sub
End Module
