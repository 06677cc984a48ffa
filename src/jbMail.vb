' Sends one e-mail described by a text file whose path is the first command-line argument, then
' overwrites that file with the outcome. Main splits the file into lines: 0 recipients, 1 sender,
' 2 user name, 3 password, 4 SMTP host, 5 port and 6 SSL flag, followed by an optional attachment
' line, the subject and the body file path. Main builds the MailMessage and passes it with these
' settings to jbSendMail. That string result, or a code for a missing setting, becomes the new
' file content.
Imports VCSreg
Module jbMail

    <STAThread()>
    Sub Main(ByVal args() As String)
        On Error Resume Next
        Dim Usemaildefinition As String = ""
        Dim regkey As String = ""
        Dim regresult As String = ""
        Dim AttachmentFiles(), contents, InboundFilename As String
        Dim Parameters() As String
        Dim RecipientsA(), Address As String
        Dim sSmtpHost, sUserName, sPassword As String
        Dim bSSL As Boolean
        Dim Port, i As Long
        Dim mailMSG

        ' Without an argument nothing is read or written.
        If UBound(args) < 0 Then
            Exit Sub
        End If

        InboundFilename = args(0)
        contents = GetFileContents(InboundFilename)
        ' CRLF is turned into CR before lone LF; otherwise each CRLF would split into two lines
        ' with an empty one between them.
        contents = Replace(contents, vbCrLf, vbCr)
        contents = Replace(contents, vbLf, vbCr)
        Parameters = Split(contents, vbCr)

        'Prüfen ob die Attachments oder Empfänger in der Datei als Text stehen.
        'Die Anlagen werden in der Mailfunktion verwendet
        'Der oder die Adressen kämen in den Parameter bzw. den Variablen RecipientsA


        'Neue e-Mail erzeugen
        mailMSG = New Net.Mail.MailMessage()

        i = 7
        Err.Clear()
        ' Line 7 is passed over only when line 8 is an attachments line, so a subject and a body
        ' file line still follow it; otherwise line 8 is the body file.
        If InStr(Parameters(i + 1), ":\") <> 0 And UBound(Parameters) > i + 2 Then
            ' Under Resume Next, an out-of-range index in the condition continues into the If
            ' body, so Err.Number confirms that the condition really held.
            If Err.Number = 0 Then
                i += 1
            End If
        End If

        'Mehrere Anlagen?
        Err.Clear()
        If InStr(Parameters(i), ":\") <> 0 Then
            If Err.Number = 0 Then
                ' Empty entries are skipped, so "C:\a.pdf;;C:\b.txt;" attaches two files.
                AttachmentFiles = Split(Parameters(i), ";")
                Dim c As Long
                For c = 0 To UBound(AttachmentFiles)
                    If Len(AttachmentFiles(c)) = 0 Then Continue For
                    mailMSG.Attachments.Add(New Net.Mail.Attachment(AttachmentFiles(c)))
                Next
                i += 1
            End If
        End If


        mailMSG.Subject = Parameters(i)          'Betreff
        i += 1
        If Len(mailMSG.Subject) = 0 Then
            mailMSG.Subject = "Test mail from PureSync"
        End If


        'Empfänger-Adressen Kommas durch Semikolon ersetzen
        Address = Replace(Parameters(0), ",", ";") : RecipientsA = Split(Address, ";")
        Dim c1 As Long
        For c1 = 0 To UBound(RecipientsA)
            RecipientsA(c1) = Trim(RecipientsA(c1))
            ' Entries of five characters or fewer, such as the empty one after a trailing
            ' separator, are dropped.
            If Len(RecipientsA(c1)) > 5 Then
                mailMSG.To.Add(New System.Net.Mail.MailAddress(RecipientsA(c1), ""))
            End If
        Next

        Address = Parameters(1)
        mailMSG.From = New System.Net.Mail.MailAddress(Address)

        sUserName = Parameters(2)
        sPassword = Parameters(3)
        sSmtpHost = Parameters(4)
        ' Val gives 0 for non-numeric text, which the check below turns into 25.
        Port = Val(Parameters(5))

        ' Any nonzero number, such as 1 or -1, enables SSL.
        bSSL = (Val(Parameters(6)) <> 0)

        If Len(Parameters(i)) <> 0 Then
            'Inhaltsdatei
            mailMSG.Body = GetFileContents(Parameters(i))
        End If

        If Port = 0 Then Port = 25


        If Len(Usemaildefinition) <> 0 Then
            VCSreg.RegSet(Usemaildefinition, "-", regkey, "", True)
        End If

        ' -1 means no user name and -3 means no host; either one skips sending.
        If Len(sUserName) = 0 Then
            regresult = "-1"
            GoTo sendmailend
        End If
        If Len(sSmtpHost) = 0 Then
            regresult = "-3"
            GoTo sendmailend
        End If

        System.Threading.Thread.Sleep(200)
        regresult = jbSendMail(sUserName, sPassword, sSmtpHost, mailMSG, Port, bSSL)

sendmailend:
        ' The caller reads the result from the same file, "1" on success.
        WriteFileContents(InboundFilename, regresult)

    End Sub

    Public Function jbSendMail(ByVal Kontoname As String, ByVal Password As String, ByVal SmtpAddress As String, ByRef MailMessageobj As System.Net.Mail.MailMessage, Optional ByVal Port As Long = 0, Optional ByVal SSL As Boolean = False) As String
        Dim credentials As New System.Net.NetworkCredential()
        Dim smtpClient As New System.Net.Mail.SmtpClient()

        credentials.UserName = Kontoname
        credentials.Password = Password

        smtpClient.Timeout = 4000
        smtpClient.Host = SmtpAddress
        If Port > 0 Then smtpClient.Port = CInt(Port)
        smtpClient.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
        smtpClient.EnableSsl = SSL
        smtpClient.UseDefaultCredentials = False
        smtpClient.Credentials = credentials

        Try
            smtpClient.Send(MailMessageobj)
            jbSendMail = "1"
        Catch e As Exception
            ' Inside Catch, Err.Description holds the exception's message, which becomes the
            ' result.
            jbSendMail = Err.Description

        End Try
    End Function

End Module
