' Stand-in for the maker's VB6 support library (DorteTia.VB6Library): VB6MAPISession and
' VB6MAPIMessages, standing in for the mail client. Send writes the composed message into an
' outbox folder: the environment variable MAPI_OUTBOX, or "mapi-outbox" in the temp folder.
Imports System.IO

Namespace DorteTia.VB6Library

    Public Class VB6MAPISession

        Private Shared varLastSessionID As Integer

        Public Property LogonUI As Boolean
        Public Property DownLoadMail As Boolean
        Public Property SessionID As Integer

        Public Sub SignOn()
            ' Unlike the MAPI control, no mail session is opened and LogonUI and DownLoadMail are
            ' ignored; SignOn only hands out the next number.
            varLastSessionID += 1
            SessionID = varLastSessionID
        End Sub

        Public Sub SignOff()
            SessionID = 0
        End Sub

    End Class

    Public Class VB6MAPIMessages

        Public Property SessionID As Integer
        Public Property RecipDisplayName As String = ""
        Public Property RecipAddress As String = ""
        Public Property MsgSubject As String = ""
        Public Property MsgNoteText As String = ""
        Public Property AttachmentPathName As String = ""

        Public Shared ReadOnly Property OutboxFolder As String
            Get
                Dim strFolder As String = Environment.GetEnvironmentVariable("MAPI_OUTBOX")
                If String.IsNullOrEmpty(strFolder) Then strFolder = Path.Combine(Path.GetTempPath(), "mapi-outbox")
                Return strFolder
            End Get
        End Property

        Public Sub Compose()
            RecipDisplayName = "" : RecipAddress = "" : MsgSubject = "" : MsgNoteText = "" : AttachmentPathName = ""
        End Sub

        ''' <summary>Writes the message (and a copy of its attachment) into the outbox folder.</summary>
        Public Sub Send(Optional ByVal DialogBox As Boolean = False)
            ' DialogBox is ignored here; the MAPI control shows its send dialog when it is True.
            If SessionID = 0 Then Throw New InvalidOperationException("No MAPI session: call SignOn first.")
            Directory.CreateDirectory(OutboxFolder)
            Dim strName As String = Path.Combine(OutboxFolder, DateTime.Now.ToString("yyyyMMdd-HHmmss-fffffff"))
            Dim strAttachment As String = ""
            If AttachmentPathName <> "" Then
                strAttachment = strName & "-" & Path.GetFileName(AttachmentPathName.Replace("\"c, "/"c))
                File.Copy(AttachmentPathName, strAttachment)
            End If
            File.WriteAllText(strName & ".eml",
                "To: " & RecipDisplayName & " <" & RecipAddress & ">" & vbCrLf &
                "Subject: " & MsgSubject & vbCrLf &
                "X-Attachment: " & AttachmentPathName & vbCrLf &
                "X-Attachment-Copy: " & strAttachment & vbCrLf & vbCrLf &
                MsgNoteText & vbCrLf)
        End Sub

    End Class

End Namespace
