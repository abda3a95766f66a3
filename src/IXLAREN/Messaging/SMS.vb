Namespace IXLAREN.Messaging

''' <summary>
''' Result returned by send; the HTTP gateway path fills both fields from the XML reply.
''' </summary>
Public Class smsSendingResult
    Public totalSmsSent As Integer = 0
    Public userReference As String = Nothing
End Class

Public Class SMS

#Region "Inner Classes"

    ''' <summary>
    ''' Wraps one Messaging.provider value so that ToString yields its one-letter registry key. The
    ''' shared providers lookup turns that key back into the enum, and send relies on this round
    ''' trip to choose a sending path.
    ''' </summary>
    Public Class provider
        ''' <summary>
        ''' The initializer's default is always replaced by the only constructor.
        ''' </summary>
        Private _provider As IXLAREN.Messaging.provider = _defaultProvider
        Public Sub New(ByVal providerToUse As IXLAREN.Messaging.provider)
            _provider = providerToUse
        End Sub
        Public Overrides Function ToString() As String
            ' Returns the key of the first registry entry whose value matches; a value never
            ' registered falls through to the exception, so send fails for it.
            For Each key As Char In _providers.Keys
                If _provider = _providers(key) Then Return key.ToString()
            Next
            Throw New Exception("No SMS Provider")
        End Function
    End Class
    Public Class sum
        Public a As Double = 0
        Public currency As String = ""
        Public Overrides Function ToString() As String
            ' Groups thousands and keeps two decimals using the current culture, e.g. a = 1234.5
            ' with currency "EUR" gives "1,234.50 EUR" under comma grouping, and 0 gives "0.00
            ' EUR".
            Return String.Format("{0:#,###,##0.00} {1}", a, currency)
        End Function
    End Class

#End Region

#Region "Variables"

    ''' <summary>
    ''' Maps one-letter codes to providers; filled once by the shared constructor and read by the
    ''' provider wrapper and the providers lookup.
    ''' </summary>
    Private Shared _providers As New Dictionary(Of Char, IXLAREN.Messaging.provider)
    Private Shared _defaultProvider As IXLAREN.Messaging.provider = IXLAREN.Messaging.provider.cardBoardFish

    Private _provider As provider
    Private _userName As String
    Private _password As String
    Private _appName As String
    ''' <summary>
    ''' Cached credit reply; Nothing makes the next read of currentCredit ask the server, and send
    ''' resets it after a successful gateway send.
    ''' </summary>
    Private _currentCredit As sum = Nothing
    ''' <summary>
    ''' Price cache keyed by the Integer country code given to the default property; entries are
    ''' only added, so a price stays for the object's lifetime.
    ''' </summary>
    Private _currentPricing As New Hashtable()
    ''' <summary>
    ''' Message expiry in minutes, sent to both providers; 1440 is one day, and the setter allows 0
    ''' to 10080 (one week).
    ''' </summary>
    Private _minutesToExpire As Integer = 1440

#End Region

#Region "Properties"

    ''' <summary>
    ''' Falls back to the default for Nothing, strings of any other length or unknown letters, e.g.
    ''' "O" gives officeCore while "OC" or "X" give cardBoardFish.
    ''' </summary>
    Public Shared ReadOnly Property providers(ByVal p As String) As IXLAREN.Messaging.provider
        Get
            If p Is Nothing Then Return _defaultProvider
            If p.Length <> 1 Then Return _defaultProvider
            If Not _providers.ContainsKey(p.Chars(0)) Then Return _defaultProvider
            Return _providers(p.Chars(0))
        End Get
    End Property

    Public Property miutesToExpire() As Integer
        Get
            Return _minutesToExpire
        End Get
        Set(ByVal value As Integer)
            ' Bounds are inclusive: 10080 and 0 are accepted, while 10081 and -1 throw with
            ' different messages.
            If value > 10080 Then Throw New Exception("Minutes-to-expire cannot be larger than 10080")
            If value < 0 Then Throw New Exception("Minutes-to-expire must be a positive number between 0 and 10080")
            _minutesToExpire = value
        End Set
    End Property

#End Region

#Region "Create/Destroy"

    ''' <summary>
    ''' Credentials are kept as given and URL-encoded into every gateway request; applicationName is
    ''' only sent as the appname field by send.
    ''' </summary>
    Public Sub New(ByVal userName As String, ByVal userPassword As String, ByVal providerToUse As IXLAREN.Messaging.provider, Optional ByVal applicationName As String = "Excel Addin")
        _userName = userName
        _password = userPassword
        _appName = applicationName
        _provider = New provider(providerToUse)
    End Sub

    ''' <summary>
    ''' Runs once before the class is first used, after the shared initializers have created the
    ''' dictionary.
    ''' </summary>
    Shared Sub New()
        _providers.Add("O"c, IXLAREN.Messaging.provider.officeCore)
        _providers.Add("C"c, IXLAREN.Messaging.provider.cardBoardFish)
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Builds one comma-separated list of full international numbers and sends them all in a single
    ''' SendMessagesV2 call.
    ''' </summary>
    Private Function send_officeCore(ByVal destinationCountryCode As String, ByVal destinationPhoneNumbers As String, ByVal sourceNameOrPhoneNumber As String, ByVal message As String, ByVal isTest As Boolean, ByVal isUnicode As Boolean) As smsSendingResult

        Dim res As New smsSendingResult()
        Dim service As New smsCenter.SendSMS
        Dim result As smsCenter.SendMessageReturnValues
        Dim recipients As String = Nothing

        _userName = "SMS_USERNAME"
        _password = "SMS_PASSWORD"

        ' E.g. country code "44" with numbers "07700,0012" yields recipients "447700,4412";
        ' entries are not trimmed, so spaces around commas stay inside the numbers.
        Dim numbersList As String() = destinationPhoneNumbers.Split(","c)
        For Each number As String In numbersList
            ' Strips every leading zero, so an entry such as "000" becomes empty and contributes
            ' only the country code.
            While number.StartsWith("0")
                number = number.Substring(1)
            End While
            Dim phoneNumber As String = destinationCountryCode & number
            ' recipients starts as Nothing, so commas go only between entries.
            If Not (recipients Is Nothing) Then
                recipients &= ","
            End If
            recipients &= phoneNumber
        Next

        result = service.SendMessagesV2(_userName, _password, sourceNameOrPhoneNumber, recipients, "", message, smsCenter.SMSOperation.Push, 0, _minutesToExpire, smsCenter.MessageOptions.Concatenated, 0)

        ' Any status other than OK is thrown with the enum member's name as the message.
        If result <> smsCenter.SendMessageReturnValues.OK Then Throw New Exception(result.ToString())

        Return res
    End Function

    ''' <summary>
    ''' Turns the wrapped provider into its letter and back: officeCore goes to send_officeCore, any
    ''' other registered provider posts to the HTTP gateway below.
    ''' </summary>
    Public Function send(ByVal destinationCountryCode As String, ByVal destinationPhoneNumbers As String, ByVal sourceNameOrPhoneNumber As String, ByVal message As String, ByVal isTest As Boolean, ByVal isUnicode As Boolean) As smsSendingResult
        If providers(_provider.ToString()) = IXLAREN.Messaging.provider.officeCore Then Return send_officeCore(destinationCountryCode, destinationPhoneNumbers, sourceNameOrPhoneNumber, message, isTest, isUnicode)

        'Remove leading zeros in phone numbers ( if exist )
        Dim numbersList As String() = destinationPhoneNumbers.Split(","c)
        ' Indexes into the array so the trimmed numbers are written back into numbersList for
        ' unsplitArray to join.
        For i As Integer = 0 To UBound(numbersList)
            While numbersList(i).StartsWith("0")
                numbersList(i) = numbersList(i).Substring(1)
            End While
        Next i

        'Create the result class
        Dim req, rsp As String
        Dim res As smsSendingResult
        ' IIf evaluates both arms and returns Object; the "Y" or "N" is converted to String on
        ' assignment.
        Dim isTestStr As String = IIf(isTest, "Y", "N")
        Dim isUnicodeString As String = IIf(isUnicode, "Y", "N")

        ' Every text field passes through formValue, so the joined numbers arrive with commas as
        ' %2C; the Integer minutes value goes in unencoded.
        req = String.Format("appname={0}&numbers={1}&text={2}&test={3}&user={4}&password={5}&source={6}&unicode={7}&country={8}&minutes={9}", _
                formValue(_appName), formValue(unsplitArray(numbersList)), formValue(message), formValue(isTestStr), _
                formValue(_userName), formValue(_password), formValue(sourceNameOrPhoneNumber), formValue(isUnicodeString), formValue(destinationCountryCode), _minutesToExpire)

        rsp = HTTP_POST("https://www.sms-gateway.example/sms/send.php", req)

        Dim xDOC As New Xml.XmlDocument()
        ' With no resolver, DTDs or entities referenced in the reply are not fetched while
        ' loading.
        xDOC.XmlResolver = Nothing
        xDOC.LoadXml(rsp)

        ' Any error element aborts the send, even an empty one, which throws with an empty
        ' message; the credit and price reads ignore blank error text instead.
        If xDOC.SelectSingleNode("/root/error") IsNot Nothing Then
            'Check for error in the messages sent
            Throw New Exception(xDOC.SelectSingleNode("/root/error").InnerText.Trim())
        End If

        'Read result
        res = New smsSendingResult()
        ' A reply lacking these elements makes SelectSingleNode return Nothing, and reading
        ' InnerText throws NullReferenceException.
        res.userReference = xDOC.SelectSingleNode("/root/user_reference").InnerText
        ' The text is converted to Integer implicitly, so a non-numeric count throws
        ' InvalidCastException.
        res.totalSmsSent = xDOC.SelectSingleNode("/root/sent_count").InnerText

        'Remove the cached credit
        _currentCredit = Nothing

        'Return the result class
        Return res
    End Function

    ''' <summary>
    ''' Returns the cached credit when present; otherwise posts the credentials, parses the XML
    ''' reply and caches the result until the next successful send.
    ''' </summary>
    Public ReadOnly Property currentCredit() As sum
        Get
            'Check for cached credit
            If (Not (_currentCredit Is Nothing)) Then Return _currentCredit

            'Get the requested information from the server
            Dim req = String.Format("user={0}&password={1}", formValue(_userName), formValue(_password))
            Dim rsp = HTTP_POST("https://www.sms-gateway.example/sms/get-credit.php", req)

            'Get error message if exist
            Dim xDOC As New Xml.XmlDocument
            xDOC.XmlResolver = Nothing
            xDOC.LoadXml(rsp)
            If xDOC.SelectSingleNode("/root/error") IsNot Nothing Then
                'Check for error responsed from the online server
                Dim err As String = xDOC.SelectSingleNode("/root/error").InnerText.Trim()
                If err <> "" Then Throw New Exception(err)
            End If

            'Read the credit
            Dim credit As New sum
            ' The text is converted to Double with the current culture, so a mismatched decimal
            ' separator can misread or throw.
            credit.a = xDOC.SelectSingleNode("/root/credit").InnerText
            credit.currency = xDOC.SelectSingleNode("/root/currency").InnerText

            'Save this credit and return the data
            _currentCredit = credit
            Return credit
        End Get
    End Property

    ''' <summary>
    ''' Default indexer, so sms(44) gives the price of one message to that country code; only the
    ''' first call per code asks the server.
    ''' </summary>
    Default Public ReadOnly Property getSingleSMSPrice(ByVal countryCode As Integer) As sum
        Get
            'Check for cached pricing
            If _currentPricing.Contains(countryCode) Then
                Return CType(_currentPricing(countryCode), sum)
            End If

            'Get the requested information from the server
            Dim req = String.Format("user={0}&password={1}&country={2}", formValue(_userName), formValue(_password), countryCode)
            Dim rsp = HTTP_POST("https://www.sms-gateway.example/sms/get-price.php", req)

            'Get error message if exist
            Dim xDOC As New Xml.XmlDocument
            xDOC.XmlResolver = Nothing
            xDOC.LoadXml(rsp)
            If xDOC.SelectSingleNode("/root/error") IsNot Nothing Then
                'Check for error responsed from the online server
                Dim err As String = xDOC.SelectSingleNode("/root/error").InnerText.Trim()
                If err <> "" Then Throw New Exception(err)
            End If

            'Read the pricing table
            Dim price As New sum
            ' The price is cached only after both elements are read, so a failed reply is retried
            ' on the next call.
            price.a = xDOC.SelectSingleNode("/root/price").InnerText
            price.currency = xDOC.SelectSingleNode("/root/currency").InnerText

            'Save this pricing and return the data
            _currentPricing.Add(countryCode, price)
            Return price
        End Get
    End Property

    ''' <summary>
    ''' Plain text fits 160 characters in one part and 153 per joined part, so two parts hold 306
    ''' and three hold 459; Unicode uses 70, 134 and 201. E.g. 200 plain characters give 2, and 460
    ''' throw.
    ''' </summary>
    Public Shared Function getSMSCountForMessage(ByVal messageText As String, ByVal isUnicode As Boolean) As Integer
        Dim oneMessageLength As Integer = 160
        Dim twoMessagesLength As Integer = (oneMessageLength - 7) * 2
        Dim threeMessagesLength As Integer = (oneMessageLength - 7) * 3
        If isUnicode Then
            ' A Unicode SMS holds 70 characters, and 67 in each part of a joined message.
            oneMessageLength = 70
            twoMessagesLength = (oneMessageLength - 3) * 2
            threeMessagesLength = (oneMessageLength - 3) * 3
        End If

        ' Empty text counts as zero messages; Nothing throws when Length is read.
        If messageText.Length = 0 Then Return 0
        If messageText.Length <= oneMessageLength Then Return 1
        If messageText.Length <= twoMessagesLength Then Return 2
        If messageText.Length <= threeMessagesLength Then Return 3
        Throw New Exception(My.Resources.Resources.exMessageIsTooLongToSendAs3Messages)
    End Function

    ''' <summary>
    ''' Writes each UTF-16 code unit as four hex digits, high byte first, because Encoding.Unicode
    ''' yields little-endian pairs: "A" (bytes 41 00) gives "0041". An empty string returns Nothing.
    ''' </summary>
    Private Function String_to_Unicode_Hex(ByVal Str As String) As String
        Dim bytes As Byte() = System.Text.Encoding.Unicode.GetBytes(Str)
        Dim res As String = Nothing
        For i As Integer = 0 To bytes.Length - 2 Step 2
            Dim highByte As String = bytes(i + 1).ToString("X")
            ' "X" does not pad, so single-digit bytes get a leading zero.
            If highByte.Length = 1 Then highByte = "0" & highByte
            Dim lowByte As String = bytes(i).ToString("X")
            If lowByte.Length = 1 Then lowByte = "0" & lowByte
            res &= highByte & lowByte
        Next
        Return res
    End Function

    ''' <summary>
    ''' Percent-encodes one form value, e.g. "a b&amp;c" gives "a%20b%26c"; Nothing becomes an empty
    ''' value.
    ''' </summary>
    Private Function formValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return System.Uri.EscapeDataString(value)
    End Function

    ''' <summary>
    ''' Joins items with Seperator, wrapping each in Prefix and Postfix, e.g. {"1","2"} gives "1,2";
    ''' a Nothing or empty array returns Nothing.
    ''' </summary>
    Private Function unsplitArray(ByRef List As String(), Optional ByVal Seperator As String = ",", Optional ByVal Prefix As String = Nothing, Optional ByVal Postfix As String = Nothing) As String
        If List Is Nothing Then Return Nothing
        Dim res As String = Nothing
        For Each str As String In List
            If Not (res Is Nothing) Then res &= Seperator
            res &= Prefix & str & Postfix
        Next
        Return res
    End Function

    ''' <summary>
    ''' Sends DataToSend as a form body and returns the reply body as text; with no data the request
    ''' keeps its default GET method.
    ''' </summary>
    Private Function HTTP_POST(ByVal URL As String, ByVal Optional DataToSend As String = Nothing) As String
        Dim encoderObj As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
        Dim HTTP_REQUEST As System.Net.HttpWebRequest
        Dim HTTP_RESPONSE As System.Net.HttpWebResponse
        Dim HTTP_REQ_STREAM As System.IO.Stream
        Dim HTTP_RESP_STREAM As System.IO.StreamReader
        Dim RealDataToSend As Byte()
        Dim RES As String

        'Create the request object
        Dim myUri As New Uri(URL)
        HTTP_REQUEST = CType(Net.WebRequest.Create(myUri), System.Net.HttpWebRequest)

        If DataToSend IsNot Nothing Then
            'Change the request method to POST and encode the spaces in the data
            DataToSend = DataToSend.Replace(" ", "%20")

            'Encode the data as UTF-8
            RealDataToSend = encoderObj.GetBytes(DataToSend)
            HTTP_REQUEST.Method = "POST"

            'Set the content type of the posted form data
            HTTP_REQUEST.ContentType = "application/x-www-form-urlencoded"

            'Show the proper data length to the server
            HTTP_REQUEST.ContentLength = RealDataToSend.Length

            'Write the data to the stream and close the stream
            HTTP_REQ_STREAM = HTTP_REQUEST.GetRequestStream()
            HTTP_REQ_STREAM.Write(RealDataToSend, 0, RealDataToSend.Length)
            HTTP_REQ_STREAM.Close()
        End If
        HTTP_REQUEST.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.0;.NET CLR 1.0.3705; .NET CLR 1.1.4322)"

        'Read the response into a string
        HTTP_RESPONSE = CType(HTTP_REQUEST.GetResponse(), System.Net.HttpWebResponse)
        HTTP_RESP_STREAM = New System.IO.StreamReader(HTTP_RESPONSE.GetResponseStream())
        RES = HTTP_RESP_STREAM.ReadToEnd()
        HTTP_RESPONSE.Close()

        'Return the result
        Return RES
    End Function

#End Region

End Class
End Namespace
