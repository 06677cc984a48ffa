Imports System.IO
Imports netDumbster.smtp
Imports Xunit

Public Class MailTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test and calls Dispose after it, so each test gets its
    ''' own SMTP server on its own port, and the message counts start at zero.
    ''' </summary>
    Private ReadOnly Server As SimpleSmtpServer = SimpleSmtpServer.Start()
    ''' <summary>
    ''' Each test gets a fresh temporary folder for its parameter, body and attachment files, and
    ''' Dispose deletes the folder with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName

    ' Writes the parameter file, runs the program's Main on it as the command line does and
    ' returns what it wrote back.
    Private Function Run(ParamArray Lines() As String) As String
        Dim ParameterFile As String = Write("params.txt", String.Join(vbCrLf, Lines))
        ' Main takes the parameter file path as its only argument and writes its result code back
        ' into that same file, which is why the next line reads it.
        Global.jbMail.jbMail.Main(New String() {ParameterFile})
        Return File.ReadAllText(ParameterFile)
    End Function

    Private Function Write(Name As String, Text As String) As String
        Dim FilePath As String = Path.Combine(Folder, Name)
        File.WriteAllText(FilePath, Text)
        Return FilePath
    End Function

    <Fact>
    Public Sub SendsMailToSeveralRecipientsWithAttachmentsAndBody()
        ' Attachments go on one line separated by ";", and the names hold ":\" so each written
        ' path holds it too.
        Dim Attachments As String = Write("C:\a.txt", "first") & ";" & Write("C:\b.txt", "second")
        Dim Body As String = Write("body.txt", "Body text")

        ' Line order is recipients, sender, user, password, host, port, "0", attachments, subject,
        ' body file; "1" means sent.
        Assert.Equal("1", Run("a@example.com, b@example.org;x@y", "sender@example.com", "user", "secret",
                              "127.0.0.1", Server.Configuration.Port.ToString(), "0", Attachments, "Subject line", Body))

        Dim Message = Assert.Single(Server.ReceivedEmail)
        Assert.Equal("sender@example.com", Message.FromAddress.Address)
        ' Only two addresses are expected, so the test expects the third entry on the recipient
        ' line not to arrive.
        Assert.Equal({"a@example.com", "b@example.org"}, Message.ToAddresses.Select(Function(a) a.Address))
        Assert.Equal("Subject line", Message.Subject)
        Assert.Contains(Message.MessageParts, Function(p) p.BodyData.Trim() = "Body text")
        ' Three parts are the body plus the two attachments.
        Assert.Equal(3, Message.MessageParts.Length)
    End Sub

    <Fact>
    Public Sub ReportsWhatWentWrongIntoTheParameterFile()
        Dim Port As String = Server.Configuration.Port.ToString()
        ' An empty user name yields "-1" and an empty host yields "-3".
        Assert.Equal("-1", Run("a@example.com", "sender@example.com", "", "secret", "127.0.0.1", Port, "0", "Subject", ""))
        Assert.Equal("-3", Run("a@example.com", "sender@example.com", "user", "secret", "", Port, "0", "Subject", ""))
        ' Without a parameter file the program returns at once.
        Global.jbMail.jbMail.Main(New String() {})
        Assert.Equal(0, Server.ReceivedEmailCount)

        ' Port 0 lets the system pick a free port, and stopping the listener leaves nothing
        ' listening there, so the connection is refused.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim ClosedPort As String = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port.ToString()
        Listener.Stop()
        Dim Result As String = Run("a@example.com", "sender@example.com", "user", "secret", "127.0.0.1", ClosedPort, "0", "Subject", "")
        ' No particular error code is fixed here; the test only checks that the run did not report
        ' success and wrote something back.
        Assert.NotEqual("1", Result)
        Assert.NotEmpty(Result)
    End Sub

    <Fact>
    Public Sub PassesOverLineSevenBeforeAttachmentsAndDefaultsAnEmptySubject()
        ' With eleven lines, the value after "0" is skipped, so attachments move down a line and
        ' are followed by an empty subject and an empty body.
        Assert.Equal("1", Run("a@example.com", "sender@example.com", "user", "secret", "127.0.0.1",
                              Server.Configuration.Port.ToString(), "0", "passed over", Write("C:\a.txt", "first"), "", ""))
        Dim Message = Assert.Single(Server.ReceivedEmail)
        Assert.StartsWith("Test mail from ", Message.Subject)
        Assert.Equal(2, Message.MessageParts.Length)

        ' Without attachments, a body file path holding :\ on line 8 stays the body file. A second
        ' server takes this send, as the first send's connection is not closed within this process.
        Dim Second As SimpleSmtpServer = SimpleSmtpServer.Start()
        Assert.Equal("1", Run("a@example.com", "sender@example.com", "user", "secret", "127.0.0.1",
                              Second.Configuration.Port.ToString(), "0", "Subject line", Write("C:\body.txt", "Body text")))
        Second.Stop()
        Dim Plain = Assert.Single(Second.ReceivedEmail)
        Assert.Equal("Subject line", Plain.Subject)
        ' A single part shows the file went in as the body, not as an attachment.
        Assert.Equal("Body text", Assert.Single(Plain.MessageParts).BodyData.Trim())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
        Directory.Delete(Folder, True)
    End Sub
End Class
