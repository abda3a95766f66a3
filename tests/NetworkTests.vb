Imports System.Net
Imports System.Threading.Tasks

' test.sh starts an FTP server (user tester) on 127.0.0.1:2121 serving FTP_ROOT, and an SMTP
' server on 127.0.0.1:25 that keeps the mail in the maildir MAIL_DIR; the mail relay's name
' points at this machine.
Public Class NetworkTests
    Inherits FolderTest

    <Fact>
    Public Sub UploadsAFileByFtp()
        File.WriteAllText("report.txt", "uploaded")
        ' The local path is sent under the user and password given, and the file lands in the in
        ' directory of the served folder.
        Main.FTP_Upload("ftp://127.0.0.1:2121/in/report.txt", Path.Combine(Folder, "report.txt"), "tester", "Ftp#1")
        Assert.Equal("uploaded", File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("FTP_ROOT"), "in", "report.txt")))
        ' A folder the server lacks makes the upload fail with a WebException, which reaches the
        ' caller.
        Assert.Throws(Of WebException)(Sub() Main.FTP_Upload("ftp://127.0.0.1:2121/missing/report.txt", Path.Combine(Folder, "report.txt"), "tester", "Ftp#1"))
    End Sub

    <Fact>
    Public Sub PostsAFormOverHttp()
        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:18090/")
            listener.Start()
            ' The listener answers exactly one request with thanks and hands back that request's
            ' method, content type and body for checking.
            Dim server As Task(Of String) = Task.Run(Function()
                                                         Dim context As HttpListenerContext = listener.GetContext()
                                                         Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                                                         Dim answer As Byte() = Text.Encoding.UTF8.GetBytes("thanks")
                                                         context.Response.OutputStream.Write(answer, 0, answer.Length)
                                                         context.Response.Close()
                                                         Return context.Request.HttpMethod & " " & context.Request.ContentType & " " & body
                                                     End Function)
            Assert.Equal("thanks", Main.HTTP_POST("http://127.0.0.1:18090/form", "name=Dana Cohen&city=Haifa"))
            ' The form goes out as an urlencoded POST, with the space escaped as %20 while & and =
            ' stay as they are; HTTP_POST returns the response body.
            Assert.Equal("POST application/x-www-form-urlencoded name=Dana%20Cohen&city=Haifa", server.Result)
        End Using
    End Sub

    <Fact>
    Public Sub SendsMailThroughTheRelay()
        Dim subject As String = "Order " & Guid.NewGuid().ToString()
        Main.SendMail("shop@example.com", subject, "<b>Thanks</b>", {"dana@example.com", "dan@example.com"}, {"cc@example.com"}, {"bcc@example.com"})
        ' The Guid in the subject picks this test's message out of whatever else sits in the
        ' maildir.
        Dim mail As String = Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("MAIL_DIR"), "new")).Select(Function(f) File.ReadAllText(f)).Single(Function(m) m.Contains(subject))
        Assert.Contains("From: shop@example.com", mail)
        Assert.Contains("To: dana@example.com, dan@example.com", mail)
        Assert.Contains("Cc: cc@example.com", mail)
        Assert.Contains("text/html", mail)
        ' Blind copies reach the server as recipients, yet the message carries no Bcc header.
        Assert.Contains("X-RcptTo: dana@example.com, dan@example.com, cc@example.com, bcc@example.com", mail)
        Assert.DoesNotContain("Bcc:", mail)
    End Sub

    <Fact>
    Public Sub ReportsAMailThatCannotBeSent()
        ' A bad sender address surfaces as a plain Exception whose message starts with a fixed
        ' prefix.
        Dim ex = Assert.Throws(Of Exception)(Sub() Main.SendMail("not an address", "Order", "body", {"dana@example.com"}))
        Assert.StartsWith("Cannot send email: ", ex.Message)
    End Sub

End Class
