' Stand-in for the SMS services, for machines that cannot reach them: a small HTTPS proxy on
' 127.0.0.1 that the library reaches through its proxy setting. A CONNECT to the services' hosts
' gets TLS under a self-signed certificate, which it writes to CERT_FILE for the client to trust;
' like the services, it takes logins only over HTTPS. It answers the HTTP gateway's pages
' (send.php, get-credit.php, get-price.php) and the SOAP call SendMessagesV2. It checks each
' login against the accounts it is started with, counts the messages (parts times numbers), takes
' their price off the account's credit and answers prices from its table.
' Start: dotnet SmsGateway.dll PORT CURRENCY USER:PASSWORD:CREDIT[,...] COUNTRY:PRICE[,...] CERT_FILE
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml

Module Program
    Private ReadOnly Passwords As New Dictionary(Of String, String)
    Private ReadOnly Credits As New Dictionary(Of String, Decimal)
    Private ReadOnly Prices As New Dictionary(Of String, Decimal)
    Private Currency As String
    Private _reference As Integer = 0
    Private Certificate As X509Certificate2

    Sub Main(ByVal args As String())
        Currency = args(1)
        For Each account As String In args(2).Split(","c)
            Dim parts As String() = account.Split(":"c)
            Passwords(parts(0)) = parts(1)
            Credits(parts(0)) = Decimal.Parse(parts(2), CultureInfo.InvariantCulture)
        Next
        For Each price As String In args(3).Split(","c)
            Prices(price.Split(":"c)(0)) = Decimal.Parse(price.Split(":"c)(1), CultureInfo.InvariantCulture)
        Next
        Using key As RSA = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=SMS services stand-in", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Dim hosts As New SubjectAlternativeNameBuilder()
            hosts.AddDnsName("www.sms-gateway.example")
            hosts.AddDnsName("www.smscenter.co.il")
            request.CertificateExtensions.Add(hosts.Build())
            Certificate = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(1))
        End Using
        File.WriteAllText(args(4), Certificate.ExportCertificatePem())
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SMS gateway stand-in listening on 127.0.0.1:{0}", args(0))
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Serve(client.GetStream())
                Catch ex As IOException
                End Try
            End Using
        Loop
    End Sub

    ''' <summary>Reads one HTTP request, answers it and closes the connection. A CONNECT request is
    ''' answered by TLS, and the request inside it is served the same way.</summary>
    Private Sub Serve(ByVal stream As Stream)
        Dim requestLine As String = ReadLine(stream)
        Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Do
            Dim line As String = ReadLine(stream)
            If line = "" Then Exit Do
            headers(line.Substring(0, line.IndexOf(":"c))) = line.Substring(line.IndexOf(":"c) + 1).Trim()
        Loop
        If requestLine.StartsWith("CONNECT ") Then
            Write(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
            Using tls As New SslStream(stream)
                tls.AuthenticateAsServer(Certificate)
                Serve(tls)
            End Using
            Return
        End If
        If headers.ContainsKey("Expect") Then Write(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        Dim body(If(headers.ContainsKey("Content-Length"), Integer.Parse(headers("Content-Length")), 0) - 1) As Byte
        Dim offset As Integer = 0
        While offset < body.Length
            offset += stream.Read(body, offset, body.Length - offset)
        End While
        Dim text As String = Encoding.UTF8.GetString(body)

        Dim answer As String
        Dim status As String = "200 OK"
        SyncLock Credits
            If Not TypeOf stream Is SslStream Then
                status = "403 Forbidden"
                answer = "Logins are taken over HTTPS only"
            ElseIf headers.ContainsKey("SOAPAction") Then
                answer = SendMessagesV2(text)
            Else
                Dim form As New Dictionary(Of String, String)
                For Each pair As String In text.Split("&"c)
                    If pair.Contains("="c) Then form(pair.Split("="c)(0)) = WebUtility.UrlDecode(pair.Split("="c)(1))
                Next
                answer = "<root>" & Gateway(requestLine.Split(" "c)(1), form) & "</root>"
            End If
        End SyncLock
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
        Write(stream, String.Format("HTTP/1.1 {2}{0}Content-Type: text/xml; charset=utf-8{0}Content-Length: {1}{0}Connection: close{0}{0}", vbCrLf, bytes.Length, status))
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Function ReadLine(ByVal stream As Stream) As String
        Dim line As New StringBuilder()
        Do
            Dim b As Integer = stream.ReadByte()
            If b = -1 Then Throw New IOException("The client closed the connection")
            If b = 10 Then Return line.ToString().TrimEnd(ChrW(13))
            line.Append(ChrW(b))
        Loop
    End Function

    Private Sub Write(ByVal stream As Stream, ByVal text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>The HTTP gateway's pages: the elements inside the answer's root.</summary>
    Private Function Gateway(ByVal url As String, ByVal form As Dictionary(Of String, String)) As String
        Dim user As String = If(form.ContainsKey("user"), form("user"), "")
        If Not Passwords.ContainsKey(user) OrElse Passwords(user) <> If(form.ContainsKey("password"), form("password"), Nothing) Then
            Return "<error>Wrong user name or password</error>"
        End If
        Select Case url.Substring(url.LastIndexOf("/"c) + 1)
            Case "get-credit.php"
                Return String.Format(CultureInfo.InvariantCulture, "<credit>{0}</credit><currency>{1}</currency>", Credits(user), Currency)
            Case "get-price.php"
                If Not Prices.ContainsKey(form("country")) Then Return String.Format("<error>No price for country {0}</error>", form("country"))
                Return String.Format(CultureInfo.InvariantCulture, "<price>{0}</price><currency>{1}</currency>", Prices(form("country")), Currency)
            Case "send.php"
                If Not Prices.ContainsKey(form("country")) Then Return String.Format("<error>No price for country {0}</error>", form("country"))
                Dim count As Integer = Parts(form("text"), form("unicode") = "Y") * form("numbers").Split(","c).Length
                If count = 0 Then Return "<error>The message is empty or too long</error>"
                Dim cost As Decimal = count * Prices(form("country"))
                If cost > Credits(user) Then Return "<error>Not enough credit</error>"
                ' A test message is checked and counted, but neither sent nor charged.
                If form("test") <> "Y" Then Credits(user) -= cost
                _reference += 1
                Return String.Format("<user_reference>{0}</user_reference><sent_count>{1}</sent_count>", _reference, count)
        End Select
        Return "<error>No such page</error>"
    End Function

    ''' <summary>The SOAP service's SendMessagesV2: the numbers start with their country code.</summary>
    Private Function SendMessagesV2(ByVal envelope As String) As String
        Dim doc As New XmlDocument()
        doc.LoadXml(envelope)
        Dim names As New XmlNamespaceManager(doc.NameTable)
        names.AddNamespace("s", "http://www.smscenter.co.il/")
        Dim field = Function(name As String) doc.SelectSingleNode("//s:SendMessagesV2/s:" & name, names).InnerText
        Dim user As String = field("UserName")
        Dim result As String = "Failed"
        If Passwords.ContainsKey(user) AndAlso Passwords(user) = field("Password") Then
            Dim message As String = field("Message")
            Dim count As Integer = Parts(message, message.Any(Function(c) AscW(c) > 127))
            Dim cost As Decimal = 0
            For Each number As String In field("SendToPhoneNumbers").Split(","c)
                Dim country As String = Prices.Keys.Where(Function(c) number.StartsWith(c)).OrderByDescending(Function(c) c.Length).FirstOrDefault()
                If country Is Nothing OrElse count = 0 Then cost = Decimal.MaxValue : Exit For
                cost += count * Prices(country)
            Next
            If cost <= Credits(user) Then
                Credits(user) -= cost
                result = "OK"
            End If
        End If
        Return "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
               "<SendMessagesV2Response xmlns=""http://www.smscenter.co.il/""><SendMessagesV2Result>" & result & "</SendMessagesV2Result></SendMessagesV2Response></soap:Body></soap:Envelope>"
    End Function

    ''' <summary>SMS parts of a message: 160 characters in one, 153 in each of up to three joined
    ''' parts, and 70 and 67 in Unicode; 0 for an empty or a longer message.</summary>
    Private Function Parts(ByVal text As String, ByVal unicode As Boolean) As Integer
        If text = "" Then Return 0
        If text.Length <= If(unicode, 70, 160) Then Return 1
        For count As Integer = 2 To 3
            If text.Length <= If(unicode, 67, 153) * count Then Return count
        Next
        Return 0
    End Function
End Module
