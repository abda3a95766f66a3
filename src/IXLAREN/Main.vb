' Shared helpers: number and string formatting, ISO date parsing, joining collections into
' delimited text, [[tag]] substitution, saving and opening files under generated names, XML
' settings storage, FTP upload, HTTP POST, SMTP mail, WMI owner lookup, strict casts, pruning XML
' by a Feature attribute, and a small CSV reader. Format_Msg runs Process_Tags over the message
' and each argument before calling String.Format. The Save_And_Open routines resolve names through
' getRealFileNameFromWildCardFileName, write through Save_File and then hand the file to
' Open_File. removeFeaturesFromXML asks xmlNodeShouldBeRemoved about each candidate node. csvFile
' fills its private row lists once, in its constructor, and its properties only read them
' afterwards.
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.ComponentModel
Imports System.Xml
Imports System.Net
Imports System.Drawing

Namespace IXLAREN
Public Module Main

    ''' <summary>
    ''' Year-month-day layout without separators; IsISODate and ISODate2Date use the same layout
    ''' written out directly instead of reading this field.
    ''' </summary>
    Public ISODateFormat As String = "yyyyMMdd"
    Public IsraeliDateFormat As String = "dd/MM/yyyy"

#Region "Textual"
    ''' <summary>
    ''' Builds a custom format from Repeat, such as "{0:0.00}" for 2 digits, so 3.14159 formats to
    ''' "3.14". That string is converted back to Double on return, so the result is rounded but
    ''' carries no trailing zeros. Both steps use the current culture.
    ''' </summary>
    Function doubleChangePercision(ByVal value As Double, Optional ByVal percision As Integer = 2) As Double
        Dim newValue As String = String.Format("{0:0." & Repeat("0", percision) & "}", value)
        Return newValue
    End Function

    ''' <summary>
    ''' Doubles every apostrophe so the value can sit inside a quoted T-SQL literal: O'Neil becomes
    ''' O''Neil. Nothing passes through as Nothing.
    ''' </summary>
    Function TSQL_Escape(ByVal s As String) As String
        If s Is Nothing Then Return Nothing
        s = s.Replace("'", "''")
        Return s
    End Function
#End Region

#Region "Dates"

    ''' <summary>
    ''' Expects exactly yyyyMMdd, so "20100315" gives year 2010, month 3, day 15. An empty string,
    ''' or Nothing (VB compares it equal to ""), returns Nothing, which is DateTime.MinValue.
    ''' Shorter input throws from Substring, and an impossible month or day throws from the DateTime
    ''' constructor.
    ''' </summary>
    Public Function ISODate2Date(ByVal ISODate As String) As DateTime
        If ISODate = "" Then Return Nothing
        Dim day, month, year As Integer

        year = ISODate.Substring(0, 4)
        month = ISODate.Substring(4, 2)
        day = ISODate.Substring(6, 2)
        Return New DateTime(year, month, day)
    End Function

#End Region

#Region "Basic Arrays"

    ''' <summary>
    ''' Every element is converted to String by the loop. A separator is added before each element
    ''' except the first, detected while UnsplitString is still Nothing. With prefix and postfix
    ''' "'", {"a","b"} becomes 'a','b'. An empty or Nothing list returns Nothing rather than "".
    ''' </summary>
    Function Unsplit(ByRef List() As Object, Optional ByVal Seperator As String = ",", Optional ByVal Prefix As String = Nothing, Optional ByVal Postfix As String = Nothing) As String
        If List Is Nothing Then Return Nothing
        Dim UnsplitString As String = Nothing
        For Each Value As String In List
            If UnsplitString IsNot Nothing Then UnsplitString += Seperator
            UnsplitString += Prefix & Value & Postfix
        Next
        Return UnsplitString
    End Function

    ''' <summary>
    ''' Same joining as the Object() overload, picked by overload resolution for String arrays.
    ''' </summary>
    Function Unsplit(ByRef List() As String, Optional ByVal Seperator As String = ",", Optional ByVal Prefix As String = Nothing, Optional ByVal Postfix As String = Nothing) As String
        If List Is Nothing Then Return Nothing
        Dim UnsplitString As String = Nothing
        For Each Value As String In List
            If UnsplitString IsNot Nothing Then UnsplitString += Seperator
            UnsplitString += Prefix & Value & Postfix
        Next
        Return UnsplitString
    End Function

    ''' <summary>
    ''' Puts the separator after each item except the last, using an index loop. Items go through
    ''' ToString, so a Nothing item throws. An empty list returns Nothing.
    ''' </summary>
    Function Unsplit(ByRef List As ArrayList, Optional ByVal Seperator As String = ",", Optional ByVal Prefix As String = Nothing, Optional ByVal Postfix As String = Nothing) As String
        If List Is Nothing Then Return Nothing
        Dim UnsplitString As String = Nothing
        Dim size As Integer = List.Count
        For i As Integer = 0 To size - 1
            UnsplitString += Prefix & List(i).ToString & Postfix
            If i < size - 1 Then UnsplitString += Seperator
        Next
        Return UnsplitString
    End Function

    ''' <summary>
    ''' Joins without prefix or postfix, and each element is converted to String by the loop.
    ''' </summary>
    Function Unsplit(ByRef list As ICollection, Optional ByVal Seperator As String = ",") As String
        If list Is Nothing Then Return Nothing
        Dim UnsplitString As String = Nothing
        For Each Value As String In list
            If UnsplitString IsNot Nothing Then UnsplitString += Seperator
            UnsplitString += Value
        Next
        Return UnsplitString
    End Function

    ''' <summary>
    ''' Same joining rule as the array overloads, for List(Of String), with no prefix or postfix.
    ''' </summary>
    Function Unsplit(ByRef list As List(Of String), Optional ByVal Seperator As String = ",") As String
        If list Is Nothing Then Return Nothing
        Dim UnsplitString As String = Nothing
        For Each Value In list
            If UnsplitString IsNot Nothing Then UnsplitString += Seperator
            UnsplitString += Value
        Next
        Return UnsplitString
    End Function

#End Region

#Region "Formating and manipulations"

    ' Format message
    Public Function Format_Msg(ByVal Message As String, ByRef TagsHash As MyHash, Optional ByVal Arg0 As Object = Nothing, Optional ByVal Arg1 As Object = Nothing, Optional ByVal Arg2 As Object = Nothing, Optional ByVal Arg3 As Object = Nothing, Optional ByVal Arg4 As Object = Nothing) As String
        ' Process custom tags
        Process_Tags(Message, TagsHash)

        ' arguments
        Dim txt0 As String = Nothing
        ' Message is tag-processed first, then each argument that is present is stringified and
        ' tag-processed the same way. String.Format then fills slots {0} to {4}, and a Nothing
        ' argument fills its slot with empty text. With name mapped to "Client", "Dear [[name]],
        ' total {0}" and Arg0 = 5 becomes "Dear Client, total 5".
        Dim txt1 As String = Nothing
        Dim txt2 As String = Nothing
        Dim txt3 As String = Nothing
        Dim txt4 As String = Nothing

        If Arg0 IsNot Nothing Then
            txt0 = Arg0.ToString
            ' Process custom tags
            Process_Tags(txt0, TagsHash)
        End If

        If Arg1 IsNot Nothing Then
            txt1 = Arg1.ToString
            ' Process custom tags
            Process_Tags(txt1, TagsHash)
        End If

        If Arg2 IsNot Nothing Then
            txt2 = Arg2.ToString
            ' Process custom tags
            Process_Tags(txt2, TagsHash)
        End If

        If Arg3 IsNot Nothing Then
            txt3 = Arg3.ToString
            ' Process custom tags
            Process_Tags(txt3, TagsHash)
        End If

        If Arg4 IsNot Nothing Then
            txt4 = Arg4.ToString
            ' Process custom tags
            Process_Tags(txt4, TagsHash)
        End If

        ' Format string
        Return String.Format(Message, txt0, txt1, txt2, txt3, txt4)
    End Function

    ' Repeat string n times
    Public Function Repeat(ByVal Str As String, ByVal Times As Integer) As String
        ' Repeat("0", 3) gives "000". A Times of zero or less returns Nothing, not "".
        Dim Ans As String = Nothing
        For i As Integer = 1 To Times
            Ans += Str
        Next
        Return Ans
    End Function

    ''' <summary>
    ''' IsNumeric screens the text, then the implicit Integer conversion rounds and the result is
    ''' compared back against the numeric value. "12" gives True, and "12.5" rounds to 12, which
    ''' does not equal 12.5, so it gives False. Values past the Integer range throw
    ''' OverflowException, which is caught and gives False.
    ''' </summary>
    Function IsInteger(ByVal Value As String) As Boolean
        Try
            If Not IsNumeric(Value) Then Return False
            Dim i As Integer = Value
            Return i = Value
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Images"

    ''' <summary>
    ''' Sizes come back through the ByRef arguments. On any load failure the function returns False
    ''' and leaves them unchanged. Using disposes the image, which releases the lock that
    ''' Image.FromFile holds on the file.
    ''' </summary>
    Public Function Image_Get_Dimension(ByVal FullPath As String, ByRef Height As Integer, ByRef Width As Integer) As Boolean
        Try
            Using myImage As Image = Image.FromFile(FullPath)
                Height = myImage.Height
                Width = myImage.Width
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Files"

    ''' <summary>
    ''' Reads with the system default encoding. A trailing line without a newline counts, and a
    ''' final newline adds no extra line, so "a\nb\n" gives 2. Any exception returns Nothing, which
    ''' as an Integer is 0.
    ''' </summary>
    Public Function CountLinesInFile(ByVal FileName As String) As Integer
        Dim LineCount As Integer = 0
        Try
            Dim Reader As StreamReader = Nothing
            Dim Stream As FileStream = New FileStream(FileName, FileMode.Open, FileAccess.Read)
            Reader = New StreamReader(Stream, System.Text.Encoding.Default)
            While Reader.ReadLine IsNot Nothing
                LineCount += 1
            End While
            Reader.Close()
        Catch ex As Exception
            Return Nothing
        End Try
        Return LineCount
    End Function

    ''' <summary>
    ''' A name containing '*' is replaced entirely, directory included, by a fixed prefix, today's
    ''' date as yyyy-MM-dd, a counter and the original extension. The counter starts at 1 and rises
    ''' until File.Exists, which resolves against the current directory, finds no such file. "*.csv"
    ''' therefore becomes prefix-date-1.csv, or -2 if that file exists. A name without '*' is
    ''' returned unchanged.
    ''' </summary>
    Function getRealFileNameFromWildCardFileName(ByVal filenameWithWildcards As String) As String
        If filenameWithWildcards.IndexOf("*"c) > -1 Then
            Dim extension As String = Path.GetExtension(filenameWithWildcards)
            Dim counter As Integer = 1
            Do
                filenameWithWildcards = String.Format("brameVik-{0:yyyy-MM-dd}-{1}{2}", Now, counter, extension)
                counter += 1
            Loop While File.Exists(filenameWithWildcards)
        End If
        Return filenameWithWildcards
    End Function

    ''' <summary>
    ''' Defaults to UTF-16 (Encoding.Unicode) and resolves wildcards before writing, then opens the
    ''' written file.
    ''' </summary>
    Public Sub Save_And_Open_File(ByVal fileContent As String, ByVal filename As String, Optional ByVal encoding As System.Text.Encoding = Nothing)
        If encoding Is Nothing Then encoding = System.Text.Encoding.Unicode
        filename = getRealFileNameFromWildCardFileName(filename)
        Save_File(fileContent, filename, encoding)
        Open_File(filename)
    End Sub

    Public Sub Save_And_Open_tempCSV(ByVal fileContent As String)
        'brameVik-2010-06-15-412.csv
        Dim filename As String = getRealFileNameFromWildCardFileName("*.csv")
        ' Writes with the system default encoding rather than the UTF-16 default of
        ' Save_And_Open_File.
        Save_File(fileContent, filename, System.Text.Encoding.Default)
        Open_File(filename)
    End Sub

    ''' <summary>
    ''' This overload does not resolve wildcards. A Nothing encoding goes through to the array
    ''' Save_File, which falls back to Encoding.Default.
    ''' </summary>
    Public Sub Save_And_Open_File(ByVal Contents As String(), ByVal filename As String, Optional ByVal encoding As System.Text.Encoding = Nothing)
        Save_File(Contents, filename, encoding)
        Open_File(filename)
    End Sub


    ' 2008-04-12
    Public Sub Save_File(ByVal Contents() As String, ByVal Filename As String, Optional ByVal Encoding As System.Text.Encoding = Nothing)

        ' build directory
        Dim Directory As String = Path.GetDirectoryName(Filename)
        ' GetDirectoryName returns "" for a bare file name, so that file lands in the current
        ' directory. CreateDirectory builds any missing folders and does nothing if they exist.
        ' WriteAllLines below ends each element, the last included, with a line break.
        If Directory <> "" Then System.IO.Directory.CreateDirectory(Directory)

        ' default encoding
        If Encoding Is Nothing Then Encoding = System.Text.Encoding.Default

        ' save file
        System.IO.File.WriteAllLines(Filename, Contents, Encoding)

    End Sub


    ''' <summary>
    ''' Unlike the array overload, this one defaults to UTF-16 and writes the text exactly as given,
    ''' with no line breaks added.
    ''' </summary>
    Public Sub Save_File(ByVal Content As String, ByVal Filename As String, Optional ByVal Encoding As Encoding = Nothing)
        ' build directory
        Dim Directory As String = Path.GetDirectoryName(Filename)
        If Directory <> "" Then System.IO.Directory.CreateDirectory(Directory)

        ' default encoding
        If Encoding Is Nothing Then Encoding = System.Text.Encoding.Unicode

        ' save file
        System.IO.File.WriteAllText(Filename, Content, Encoding)

    End Sub

    ''' <summary>
    ''' Uses the same generated-name scheme as getRealFileNameFromWildCardFileName, but extension
    ''' comes without the dot, for example "txt". The file is only saved, not opened, and a Nothing
    ''' encoding becomes UTF-16 inside Save_File.
    ''' </summary>
    Public Sub saveTemporaryFile(ByVal content As String, ByVal extension As String, Optional ByVal encoding As System.Text.Encoding = Nothing)
        Dim Counter As Integer
        Dim TextTempFileName As String = ""

        Counter = 1
        Do
            TextTempFileName = String.Format("brameVik-{0:yyyy-MM-dd}-{1}.{2}", Now, Counter, extension)
            Counter += 1
        Loop While File.Exists(TextTempFileName)
        Save_File(content, TextTempFileName, encoding)
    End Sub

    Public Sub Open_File(ByVal Filename As String)
        ' Hands the path to the shell, which opens it in the application associated with its
        ' extension.
        System.Diagnostics.Process.Start(Filename)
    End Sub


#End Region

    '2010-01-27 ' this function translates all fields in brackets (e.g. [[cus_address1]], [[cus_address2]]) to plain information
    Public Sub Process_Tags(ByRef Text As String, ByRef Translations As MyHash)
        ' Default
        If Translations Is Nothing Then Exit Sub

        ' Process each tag
        For Each Match As RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(Text, "\[\[(.+?)\]\]")
            ' The group is the text between [[ and ]], matched non-greedily up to the first ]]. If
            ' the tag has a translation, that value wins. Otherwise the part after the first comma
            ' is used as a fallback, and a bare tag becomes Nothing, which removes it. Examples:
            ' "[[city,unknown]]" with no city key gives "unknown", and "[[zip]]" gives "". When
            ' Translations is Nothing the text is left untouched.
            Dim TagWithBrackets As String = Match.Groups(1).ToString
            Dim Tag As String = TagWithBrackets
            Dim KeyTag As String = Nothing
            ' Only the first two comma pieces count, so "[[a,b,c]]" has tag a and fallback b.
            If TagWithBrackets.Split(","c).Length > 1 Then
                Tag = TagWithBrackets.Split(","c)(0)
                KeyTag = TagWithBrackets.Split(","c)(1)
            End If

            If Translations.Contains(Tag) Then KeyTag = Translations(Tag).ToString ' 2010-03-28

            ' Replace rewrites every copy of the same tag at once. Matches were collected from the
            ' original text, so later replacements do not create new matches.
            Text = Text.Replace("[[" & TagWithBrackets & "]]", KeyTag)
        Next
    End Sub

    '2010-01-30 ' Changes the running culture of the program
    Public Sub setCulture(ByVal CultureInfo As System.Globalization.CultureInfo)
        ' Affects only the culture used for My.Resources string lookups, such as the message in
        ' str2date. Number and date parsing elsewhere still use the thread culture.
        My.Resources.Culture = CultureInfo
    End Sub

#Region "FTP"

    '2010-01-13 ' Upload to FTP
    Public Sub FTP_Upload(ByVal RemoteFileName As String, ByVal LocalFileName As String, ByVal LoginName As String, ByVal LoginPassword As String)
        ' get the object used to communicate with the server
        Dim Serverinfo As New Uri(RemoteFileName)
        Dim request As FtpWebRequest = Net.WebRequest.Create(Serverinfo)
        request.Method = Net.WebRequestMethods.Ftp.UploadFile
        request.UseBinary = True
        request.KeepAlive = True
        request.Credentials = New NetworkCredential(LoginName, LoginPassword)

        ' The whole local file is read into memory and written in one call.
        Dim byteContents As Byte() = File.ReadAllBytes(LocalFileName)
        Dim requestStream As IO.Stream = request.GetRequestStream
        requestStream.Write(byteContents, 0, byteContents.Length)
        requestStream.Close()

        ' Fetching the response after closing the request stream completes the transfer and turns
        ' server errors into a WebException. Nothing here catches it.
        Dim response As Net.FtpWebResponse = request.GetResponse()
        response.Close()
    End Sub


#End Region

    '2009-07-19 ' function to calculate effective discount given to types of discounts
    Public Function effectiveDiscount(ByVal discount1 As Double, ByVal discount2 As Double) As Double
        ' Applies the discounts one after the other: 10 and 20 give 100 * (1 - 0.9 * 0.8) = 28,
        ' not 30. A zero second discount returns the first unchanged.
        Return 100.0 * (1.0 - (1.0 - discount1 / 100.0) * (1.0 - discount2 / 100.0))
    End Function

    ''' <summary>
    ''' On a tie, y is returned.
    ''' </summary>
    Function Max(ByVal x As Integer, ByVal y As Integer) As Integer
        If x > y Then
            Return x
        Else
            Return y
        End If
    End Function

    ''' <summary>
    ''' If either value is NaN the comparison is False, so y is returned.
    ''' </summary>
    Function Max(ByVal x As Double, ByVal y As Double) As Double
        If x > y Then
            Return x
        Else
            Return y
        End If
    End Function

#Region "Settings"

    Function IsISODate(ByVal anyString As String) As Boolean
        ' The length check rejects other lengths before parsing. TryParseExact rejects non-digits
        ' and impossible days such as month 13.
        If anyString.Length = 8 Then
            Dim tempDate As DateTime = Nothing
            Return DateTime.TryParseExact(anyString, "yyyyMMdd", Nothing, System.Globalization.DateTimeStyles.AdjustToUniversal, tempDate)
        End If
        Return False
    End Function

    Public Sub Load_XML_Settings(ByVal FileName As String, ByRef SettingsHash As MyHash)
        ' Check if file exists
        If Not File.Exists(FileName) Then Exit Sub

        ' Create xmlDocument
        Dim xmlDoc As New XmlDocument
        ' Turns off resolution of external DTDs and entities while loading.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(File.ReadAllText(FileName))

        ' Reads only the direct children of a root element named Root. Each child counts only if
        ' its name is "setting" in any letter case and it has both a name and a value attribute.
        ' Any other attribute raises a message box, but the loop carries on. A missing file leaves
        ' SettingsHash unchanged.
        Dim XmlNodeList As XmlNodeList = xmlDoc.SelectNodes("/Root/*")
        For Each xmlNode As XmlNode In XmlNodeList
            If xmlNode.Name.ToLower <> "setting" Then Continue For
            Dim nodeName As String = Nothing
            Dim nodeValue As String = Nothing
            For Each Attribute As XmlAttribute In xmlNode.Attributes
                Select Case Attribute.Name.ToLower
                    Case "name"
                        nodeName = Attribute.Value
                    Case "value"
                        nodeValue = Attribute.Value
                    Case Else
                        MsgBox("Invalid attribute: " & Attribute.Name)
                End Select
            Next

            If nodeName Is Nothing OrElse nodeValue Is Nothing Then Continue For

            ' At this point we have name and value
            SettingsHash.Update(nodeName, nodeValue)
        Next

    End Sub

    Public Sub Save_XML_Settings(ByVal FileName As String, ByRef SettingsHash As MyHash)
        ' Writes the layout that Load_XML_Settings reads: Root holding one setting element per
        ' key, with name and value attributes. Each value is stored through ToString, so a Nothing
        ' value throws, and values come back as strings. Close flushes the output to the file.
        Dim xmlSettings As New XmlWriterSettings
        xmlSettings.Indent = True
        xmlSettings.IndentChars = ("    ")
        Dim XmlWriter As XmlWriter = XmlWriter.Create(FileName, xmlSettings)

        XmlWriter.WriteStartElement("Root")

        For Each key As String In SettingsHash.Keys
            XmlWriter.WriteStartElement("setting")
            XmlWriter.WriteAttributeString("name", key)
            XmlWriter.WriteAttributeString("value", SettingsHash.Item(key).ToString)
            XmlWriter.WriteEndElement()
        Next
        XmlWriter.WriteEndElement()

        XmlWriter.Close()
    End Sub

#End Region

    '2010-03-22
    Public Function HTTP_POST(ByVal URL As String, Optional ByVal DataToSend As String = Nothing) As String
        ' Get the object used to communicate with the server.
        Dim Serverinfo As New Uri(URL)
        ' Without DataToSend the request keeps the default GET method. Otherwise only spaces
        ' become %20, any other characters go out as they are, and the text is encoded as UTF-8.
        ' ContentLength is set before the request stream is opened.
        Dim utf8 As New UTF8Encoding
        Dim webRequest As HttpWebRequest = Net.WebRequest.Create(Serverinfo)

        If DataToSend IsNot Nothing Then
            DataToSend = DataToSend.Replace(" ", "%20")
            Dim byteContents As Byte() = utf8.GetBytes(DataToSend)
            ' Assign the metadata about the web form data sent
            webRequest.Method = "POST"
            webRequest.ContentType = "application/x-www-form-urlencoded"
            webRequest.ContentLength = byteContents.Length

            Dim requestWriter As Stream = webRequest.GetRequestStream
            requestWriter.Write(byteContents, 0, byteContents.Length)
            requestWriter.Close()
        End If

        ' Get the response from the Server
        webRequest.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.0;.NET CLR 1.0.3705; .NET CLR 1.1.4322)"
        ' A non-success status makes GetResponse throw a WebException. The body is read whole with
        ' the reader's default decoding.
        Dim webResponse As HttpWebResponse = webRequest.GetResponse
        Dim responseReader As New StreamReader(webResponse.GetResponseStream)

        Dim output As String = responseReader.ReadToEnd()
        webResponse.Close()
        Return output
    End Function

#Region "Net Mail"

    Public Sub SendMail(ByVal fromEmail As String, ByVal subject As String, ByVal emailbody As String, Optional ByVal toAddresses As String() = Nothing, Optional ByVal ccAddresses As String() = Nothing, Optional ByVal bccAddresses As String() = Nothing)
        ' Each address array is joined with commas because MailAddressCollection.Add accepts a
        ' comma-separated list. The body is sent as HTML to a fixed server on the client's default
        ' port.
        Try
            'SMTP server
            Dim SmtpClient = New Net.Mail.SmtpClient("mail.netvision.net.il")
            'Mail
            Dim Message = New Net.Mail.MailMessage
            'From Adress
            Message.From = New Net.Mail.MailAddress(fromEmail)
            'Too Adress
            If toAddresses IsNot Nothing Then Message.To.Add(String.Join(",", toAddresses))
            'CC
            If ccAddresses IsNot Nothing Then Message.CC.Add(String.Join(",", ccAddresses))
            'Bcc
            If bccAddresses IsNot Nothing Then Message.Bcc.Add(String.Join(",", bccAddresses))
            'Subject
            Message.Subject = subject
            'Allow HTML as body
            Message.IsBodyHtml = True
            'Email Body
            Message.Body = emailbody
            'Send the mail
            SmtpClient.Send(Message)
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception that carries only the original message
            ' text. The original is not attached as InnerException.
            Throw New Exception(String.Format("Cannot send email: {0}", ex.Message))
        End Try
    End Sub

#End Region

#Region "Database"

    Public Function File_Count_Rows(ByVal FileName As String) As Long
        Dim Stream As FileStream = Nothing
        Dim Reader As StreamReader = Nothing

        ' Unlike CountLinesInFile, errors propagate here instead of becoming 0, and the count is a
        ' Long. If the FileStream cannot be opened, Stream stays Nothing and Finally closes
        ' nothing.
        Try
            ' Open file
            Stream = New FileStream(FileName, FileMode.Open, FileAccess.Read)

            ' Open reader
            Reader = New StreamReader(Stream)

            ' Count rows
            Dim Rows As Long = 0
            While (Reader.ReadLine() IsNot Nothing)
                Rows += 1
            End While

            ' Finish
            Return Rows
        Finally
            ' Close
            If Stream IsNot Nothing Then
                Reader.Close()
                Stream.Close()
            End If
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns the fallback only for Nothing. DBNull and empty strings pass through unchanged.
    ''' </summary>
    Function isNothing(ByVal something As Object, ByVal valueIfNothing As Object) As Object
        If something Is Nothing Then Return valueIfNothing
        Return something
    End Function

#Region "UniCode"

    Public Function String_to_Unicode_Hex(ByVal Str As String) As String
        ' Convert to bytes
        Dim Ans As String = Nothing
        ' Encoding.Unicode yields little-endian UTF-16 byte pairs. The loop swaps each pair so
        ' every code unit is written high byte first as four hex digits: "A" gives bytes 41 00,
        ' which become "0041". A surrogate pair becomes two four-digit units, and an empty string
        ' returns Nothing.
        Dim Bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(Str)

        ' Convert to strings
        For i As Integer = 0 To Bytes.Length - 2 Step 2
            ' translate to hex
            Dim highByte As String = Bytes(i + 1).ToString("X")
            ' Pads single-digit hex so each byte always takes two characters: 0 becomes "00".
            If highByte.Length = 1 Then highByte = "0" & highByte
            Dim lowByte As String = Bytes(i).ToString("X")
            If lowByte.Length = 1 Then lowByte = "0" & lowByte

            ' Add hex
            Ans += highByte + lowByte
        Next
        Return Ans
    End Function

#End Region

#Region "Casting"

    ''' <summary>
    ''' Order of checks: Nothing falls back to defaultValue, and a still-Nothing value throws. Blank
    ''' text also falls back, and if the result is still blank it throws. The value is then parsed,
    ''' and if that fails defaultValue itself is parsed. Example: " 42 " gives 42, since TryParse
    ''' allows outer whitespace, and "abc" with default "0" gives 0.
    ''' </summary>
    Function str2int(ByVal stringToCast As Object, Optional ByVal extraInfo As String = "No extra info", Optional ByVal defaultValue As String = Nothing) As Integer
        If stringToCast Is Nothing Then stringToCast = defaultValue
        If stringToCast Is Nothing Then Throw New Exception(String.Format("Trying to cast empty object (Nothing) to integer ({0})", extraInfo))
        If stringToCast.ToString.Trim.Length = 0 Then stringToCast = defaultValue
        If stringToCast Is Nothing OrElse stringToCast.ToString.Trim.Length = 0 Then Throw New Exception(String.Format("Trying to cast blank string to integer ({0})", extraInfo))

        Dim intParsed As Integer = -1
        If Int32.TryParse(stringToCast.ToString, intParsed) Then Return intParsed
        If Int32.TryParse(defaultValue, intParsed) Then Return intParsed
        Throw New Exception(String.Format("Cannot cast value '{0}' to integer ({1})", stringToCast, extraInfo))
    End Function

    ''' <summary>
    ''' No default value here. Nothing or blank input throws at once. Double.TryParse uses the
    ''' current culture, so in an en-US culture "1,234.5" gives 1234.5.
    ''' </summary>
    Function str2double(ByVal StringToCast As Object, Optional ByVal ExtraInfo As String = "No extra info") As Double
        If StringToCast Is Nothing Then Throw New Exception(String.Format("Trying to cast empty object (Nothing) to integer ({0})", ExtraInfo))
        If StringToCast.ToString.Trim.Length = 0 Then Throw New Exception(String.Format("Trying to cast blank string to integer ({0})", ExtraInfo))

        Dim doubleParsed As Double = -1
        If Not Double.TryParse(StringToCast.ToString, doubleParsed) Then Throw New Exception(String.Format("Cannot cast value '{0}' to integer ({1})", StringToCast, ExtraInfo))
        Return doubleParsed
    End Function

    '2010-04-14 ' function that casts given string into date structure
    Function str2date(ByVal obj As Object, Optional ByVal templateString As String = Nothing) As DateTime
        ' A boxed DateTime is returned as it is. Any other value parses only through an exact
        ' match with templateString, so without a template it always throws. obj must not be
        ' Nothing when a template is given.
        If TypeOf (obj) Is DateTime Then Return CType(obj, DateTime)

        If templateString IsNot Nothing Then
            Dim dateParsed As DateTime
            If DateTime.TryParseExact(obj.ToString, templateString, Nothing, System.Globalization.DateTimeStyles.None, dateParsed) Then Return dateParsed
        End If


        Throw New Exception(String.Format(My.Resources.exCannotCastXtoDate, obj))
    End Function

#End Region

#Region "Get User Process Is Running"

    Public Function GetProcessUserName(ByVal Process As Process) As String
        ' Looks up the process in WMI by its Id.
        Dim query As New System.Management.ObjectQuery("Select * from Win32_Process Where ProcessID = '" & Process.Id & "'")
        Dim Search As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher(query)

        ' Handle no matching processes
        If Search.Get.Count = 0 Then
            ' No match, for example when the process has already exited, returns Nothing.
            Return Nothing
        End If

        For Each obj As System.Management.ManagementObject In Search.Get
            Dim OutParameters(1) As String
            ' GetOwner writes its out parameters into the array, with the user name in slot 0 and
            ' the domain in slot 1. Only the user name is returned.
            obj.InvokeMethod("GetOwner", OutParameters)
            Return OutParameters(0)
        Next
        Return ""
    End Function

#End Region

    Function getDoubleFromRandomString(ByVal someRandomString As String, Optional ByVal maxPossibleValue As Double = Double.MaxValue) As Double
        ' Scans runs of digits, dots and commas from left to right. It returns the first run that
        ' parses in the current culture and is strictly below maxPossibleValue, or NaN if none
        ' does. In an en-US culture "Total 1,250.50 due" gives 1250.5. With a maximum of 1000,
        ' that run is rejected and later runs are tried, and a lone "." fails to parse and is
        ' skipped.
        For Each Match As RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(someRandomString, "[\.\,\d]+")
            Dim randomDouble As Double = Double.NaN
            If Double.TryParse(Match.Value, randomDouble) AndAlso randomDouble < maxPossibleValue Then Return randomDouble
        Next
        Return Double.NaN
    End Function

    ' Private functions

    Private Function xmlNodeShouldBeRemoved(ByVal xmlNode As XmlNode, ByVal featuresToKeep() As String) As Boolean
        ' A node counts as removable only if it has a Feature attribute whose value is missing
        ' from featuresToKeep, compared exactly. Any exception means keep: for example, Attributes
        ' is Nothing for non-element nodes, and Array.IndexOf throws on a Nothing list.
        Try
            ' Get attribute
            Dim featureAttribute As XmlAttribute = xmlNode.Attributes("Feature")

            ' The node has no feature, thus it should be kept always
            If featureAttribute Is Nothing Then Return False

            ' Check if the feature is in the list. If not - remove
            If Array.IndexOf(featuresToKeep, featureAttribute.Value) = -1 Then Return True

            ' feature is in the list - keep
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


    ' Public functions
    Public Sub removeFeaturesFromXML(ByRef xmlDocument As XmlDocument, ByRef xmlNode As XmlNode, ByRef featuresToKeepInXML() As String)

        ' The path begins with "//", so it searches the whole document xmlNode belongs to, not
        ' only its subtree.
        ' The nodes are listed before any is removed: the list is read lazily, and a removal ends it.
        For Each xmlChildNode As XmlNode In xmlNode.SelectNodes("//node()[@Feature]").Cast(Of XmlNode).ToList()
            ' If parent is remvied - remove sub nodes aswell
            If xmlChildNode.ParentNode IsNot Nothing AndAlso xmlNodeShouldBeRemoved(xmlChildNode.ParentNode, featuresToKeepInXML) Then
                ' A node whose direct parent is removable is skipped, because removing the parent
                ' takes the child with it.
                Continue For
            End If

            ' Remove node?
            If xmlNodeShouldBeRemoved(xmlChildNode, featuresToKeepInXML) Then
                ' RemoveChild detaches the node with its whole subtree, so any descendants still
                ' waiting in the list go with it.
                xmlChildNode.ParentNode.RemoveChild(xmlChildNode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses a whole delimited text file in the constructor into rows of string cells. Rows may
    ''' have different lengths, and the counts are kept in parallel lists.
    ''' </summary>
    Class csvFile
        ''' <summary>
        ''' Number of rows stored, which excludes skipped blank lines.
        ''' </summary>
        Private _rows As Integer = 0
        ''' <summary>
        ''' Width of the widest row seen.
        ''' </summary>
        Private _maxColumns As Integer = 0
        ''' <summary>
        ''' One ArrayList of cell strings per row, in file order.
        ''' </summary>
        Private _data As New ArrayList
        ''' <summary>
        ''' Column count of each row, indexed like _data.
        ''' </summary>
        Private _columnsCount As ArrayList = New ArrayList

        ''' <summary>
        ''' Row and col are zero-based, and out-of-range indexes throw from ArrayList. The setter
        ''' only replaces an existing cell and cannot widen a row.
        ''' </summary>
        Public Property data(ByVal row As Integer, ByVal col As Integer) As String
            Get
                Dim rowAL As ArrayList = CType(_data.Item(row), ArrayList)
                Return CStr(rowAL.Item(col))
            End Get
            Set(ByVal value As String)
                Dim rowAL As ArrayList = CType(_data.Item(row), ArrayList)
                rowAL.Item(col) = value
            End Set
        End Property

        Public ReadOnly Property rows() As Integer
            Get
                Return _rows
            End Get
        End Property

        ''' <summary>
        ''' Maximum width over all rows. Use cols(row) for the width of one row.
        ''' </summary>
        Public ReadOnly Property cols() As Integer
            Get
                Return _maxColumns
            End Get
        End Property

        Public ReadOnly Property cols(ByVal row As Integer) As Integer
            Get
                Return CInt(_columnsCount.Item(row))
            End Get
        End Property

        ''' <summary>
        ''' Width of the first row. It throws when the file produced no rows.
        ''' </summary>
        Public ReadOnly Property headerCols() As Integer
            Get
                Return Me.cols(0)
            End Get
        End Property

        ''' <summary>
        ''' Defaults to UTF-8 and a comma separator. A maxRowsToRead of -1 reads every row.
        ''' </summary>
        Sub New(ByVal fileName As String, Optional ByVal encoding As Encoding = Nothing, Optional ByVal separator As Char = ","c, Optional ByVal maxRowsToRead As Integer = -1)
            Dim fileEncoding As System.Text.Encoding = System.Text.Encoding.UTF8
            If encoding IsNot Nothing Then fileEncoding = encoding

            ' descriptor for the file
            Dim txt As String = IO.File.ReadAllText(fileName, fileEncoding)
            ' The appended CR makes sure the last field and row are committed when the file does
            ' not end with a line break.
            txt += vbCr

            ' counters
            Dim position As Integer = 0
            Dim fieldStart As Integer = 0
            Dim inQuotes As Boolean = False
            Dim rowAL As New ArrayList

            ' rows and columns
            Dim rowColumns As Integer = 0
            Dim value As String
            For Each ch As Char In txt
                ' Every quote flips the state, so the escaped pair "" flips twice and leaves it
                ' unchanged. A CR or separator inside quotes therefore does not split a field or
                ' row.
                If ch = """"c Then inQuotes = Not inQuotes

                ' A CR before any column of the current row, with only whitespace since
                ' fieldStart, is a blank line and is skipped. fieldStart stays put, and Trim later
                ' drops that whitespace.
                If ch = vbCr AndAlso rowColumns = 0 AndAlso txt.Substring(fieldStart, position - fieldStart).Trim = "" Then
                    ' Ignore an empty line
                    position += 1
                Else
                    ' Rows end only at CR. The LF of a CRLF pair becomes leading whitespace of the
                    ' next field and is removed by Trim. The trim happens before the outer quotes
                    ' are stripped, so spaces inside quotes survive: "x, ""y""" becomes x, "y".
                    If (ch = separator OrElse ch = vbCr) AndAlso Not inQuotes Then
                        ' New column
                        value = txt.Substring(fieldStart, position - fieldStart).Trim
                        If value.StartsWith("""") AndAlso value.EndsWith("""") Then
                            value = value.Substring(1)
                            value = value.Substring(0, value.Length - 1)
                            '    Double quotes are escaped as "" in csv, so they need to be unescaped here.
                            value = value.Replace("""""", """")
                        End If
                        rowColumns += 1
                        rowAL.Add(value)
                        fieldStart = position + 1
                    End If

                    ' A row is stored only if it got at least one column. Its width updates
                    ' _maxColumns, and the counters reset for the next row.
                    If ch = vbCr AndAlso Not inQuotes Then
                        ' New row
                        If rowColumns > 0 Then
                            _data.Add(rowAL)
                            rowAL = New ArrayList

                            If rowColumns > _maxColumns Then _maxColumns = rowColumns
                            _columnsCount.Add(rowColumns)
                            _rows += 1
                            rowColumns = 0
                        End If

                    End If
                    ' Checked after each character, so parsing stops as soon as maxRowsToRead rows
                    ' are stored.
                    If maxRowsToRead > -1 AndAlso _rows >= maxRowsToRead Then Exit Sub
                    ' position mirrors the index of ch in txt for the Substring calls, so both
                    ' branches advance it.
                    position += 1
                End If
            Next
        End Sub

    End Class
End Module
End Namespace
