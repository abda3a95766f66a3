Imports System.Drawing
Imports System.Globalization
Imports System.Xml

' Tests share the current directory, the culture and the servers: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainTests
    Inherits FolderTest

    <Fact>
    Public Sub FormatMsgFillsTagsFromTheHash()
        Dim tags As New MyHash
        tags.Update("name", "Dana")
        ' [[item,order]] names a tag the hash lacks, so the text after the comma is used, and {0}
        ' is filled from the extra argument.
        Dim text As String = Main.Format_Msg("Dear [[name]], your [[item,order]] {0} is ready", tags, 42)
        Assert.Equal("Dear Dana, your order 42 is ready", text)
    End Sub

    <Fact>
    Public Sub ConvertsTextToNumbersAndDates()
        ' Spaces around the number are trimmed before it is parsed.
        Assert.Equal(42, Main.str2int(" 42 "))
        Assert.Equal(2.5, Main.str2double("2.5"))
        ' IsraeliDateFormat reads the day first, so 14/04/2010 is 14 April.
        Assert.Equal(New DateTime(2010, 4, 14), Main.str2date("14/04/2010", Main.IsraeliDateFormat))
        Assert.True(Main.IsInteger("7"))
        ' The value is rounded to two decimals, so 3.14159 gives 3.14.
        Assert.Equal(3.14, Main.doubleChangePercision(3.14159))
        ' With 10 as the second argument, 12 is passed over and 7 is returned.
        Assert.Equal(7.0, Main.getDoubleFromRandomString("lot 12 of 7", 10))
        Assert.Equal(5, Main.isNothing(Nothing, 5))
    End Sub

    <Fact>
    Public Sub ConversionsFallBackToDefaultsOrFail()
        ' The third argument is a fallback, used alike for text that is no number, for Nothing and
        ' for blank text.
        Assert.Equal(5, Main.str2int("abc", "qty", "5"))
        Assert.Equal(5, Main.str2int(Nothing, "qty", "5"))
        Assert.Equal(5, Main.str2int(" ", "qty", "5"))
        ' Without a fallback, each case throws a plain Exception whose message names the field
        ' given.
        Assert.Equal("Trying to cast empty object (Nothing) to integer (qty)", Assert.Throws(Of Exception)(Function() Main.str2int(Nothing, "qty")).Message)
        Assert.Equal("Cannot cast value 'abc' to integer (qty)", Assert.Throws(Of Exception)(Function() Main.str2int("abc", "qty")).Message)
        Assert.Equal("Trying to cast blank string to integer (price)", Assert.Throws(Of Exception)(Function() Main.str2double("", "price")).Message)
        Assert.Equal("Cannot cast value '1,2,x' to integer (price)", Assert.Throws(Of Exception)(Function() Main.str2double("1,2,x", "price")).Message)
        Dim someDay As New DateTime(2011, 1, 2)
        Assert.Equal(someDay, Main.str2date(someDay))
        ' With no format, the dashed ISO form is refused, and an explicit format that does not
        ' match also throws.
        Assert.Equal("Cannot cast '2010-04-14' to a date", Assert.Throws(Of Exception)(Function() Main.str2date("2010-04-14")).Message)
        Assert.Throws(Of Exception)(Function() Main.str2date("2010-04-14", "yyyyMMdd"))
        Assert.False(Main.IsInteger("2.5"))
        ' The value is outside the Int32 range, so it is not an integer even though it is all
        ' digits.
        Assert.False(Main.IsInteger("99999999999"))
        Assert.False(Main.IsInteger("x"))
        Assert.True(Double.IsNaN(Main.getDoubleFromRandomString("no digits")))
        ' Only Nothing takes the fallback; DBNull is returned as it is.
        Assert.Equal(DBNull.Value, Main.isNothing(DBNull.Value, 5))
    End Sub

    <Fact>
    Public Sub HelpsWithText()
        ' Single quotes are doubled to make a T-SQL literal, and Nothing comes back as Nothing.
        Assert.Equal("O''Brien", Main.TSQL_Escape("O'Brien"))
        Assert.Null(Main.TSQL_Escape(Nothing))
        Assert.Equal("ababab", Main.Repeat("ab", 3))
        ' A zero count gives Nothing.
        Assert.Null(Main.Repeat("ab", 0))
        ' Each character becomes the four hex digits of its UTF-16 code: A is 0041 and alef is
        ' 05D0.
        Assert.Equal("004105D0", Main.String_to_Unicode_Hex("Aא"))
        ' Unsplit takes any ICollection, wraps each item in the prefix and suffix, and joins them
        ' with the separator; the separator defaults to a comma, and an empty collection gives
        ' Nothing.
        Assert.Equal("[1];[2]", Main.Unsplit(New Object() {1, 2}, ";", "[", "]"))
        Assert.Equal("'a','b'", Main.Unsplit(New String() {"a", "b"}, ",", "'", "'"))
        Assert.Equal("<x>|<y>", Main.Unsplit(New ArrayList From {"x", "y"}, "|", "<", ">"))
        Assert.Equal("p,q", Main.Unsplit(CType(New Queue(New String() {"p", "q"}), ICollection)))
        Assert.Equal("m-n", Main.Unsplit(New List(Of String) From {"m", "n"}, "-"))
        Assert.Null(Main.Unsplit(New String() {}))
    End Sub

    <Fact>
    Public Sub ReadsIsoDates()
        ' Only the eight-digit yyyyMMdd form is read; empty text gives DateTime.MinValue, and a
        ' short string throws.
        Assert.Equal(New DateTime(2010, 4, 15), Main.ISODate2Date("20100415"))
        Assert.Equal(DateTime.MinValue, Main.ISODate2Date(""))
        Assert.ThrowsAny(Of Exception)(Function() Main.ISODate2Date("2010"))
        Assert.True(Main.IsISODate("20100228"))
        ' IsISODate checks the calendar as well as the form, so 30 February fails.
        Assert.False(Main.IsISODate("20100230"))
        Assert.False(Main.IsISODate("2010-02-28"))
    End Sub

    <Fact>
    Public Sub ProcessTagsPrefersTranslationsThenFallbacks()
        Dim tags As New MyHash
        tags.Update("city", "Haifa")
        ' Update replaces the value of an existing key, so city ends as Eilat.
        tags.Update("city", "Eilat")
        Dim text As String = "[[city,Tel Aviv]] [[zip]] [[country,Israel,Earth]] [[city]]"
        Main.Process_Tags(text, tags)
        ' An unknown tag with no fallback becomes empty, hence the double space; when several
        ' fallbacks are listed, only the first is used.
        Assert.Equal("Eilat  Israel Eilat", text)
        ' Tags inside a format argument are filled too, so tags are processed after the
        ' placeholders are substituted.
        Assert.Equal("to Eilat", Main.Format_Msg("to {0}", tags, "[[city]]"))
        Dim untouched As String = "[[city]]"
        ' With no hash, the text is left unchanged.
        Main.Process_Tags(untouched, Nothing)
        Assert.Equal("[[city]]", untouched)
    End Sub

    <Fact>
    Public Sub ComputesDiscountsAndMaxima()
        ' The discounts compound: 1 - 0.9 × 0.8 = 0.28, so 10 and 20 give 28, checked to ten
        ' decimals.
        Assert.Equal(28.0, Main.effectiveDiscount(10, 20), 10)
        Assert.Equal(5, Main.Max(3, 5))
        Assert.Equal(2.5, Main.Max(2.5, 1.5))
        ' With NaN as the first argument, the other value is returned.
        Assert.Equal(1.0, Main.Max(Double.NaN, 1.0))
    End Sub

    <Fact>
    Public Sub WritesNamesAndCountsFiles()
        ' The missing sub folder is created, and the default encoding is UTF-16.
        Main.Save_File("one" & vbCrLf & "two", Path.Combine("sub", "a.txt"))
        Assert.Equal("one" & vbCrLf & "two", File.ReadAllText(Path.Combine("sub", "a.txt"), System.Text.Encoding.Unicode))
        Main.Save_File(New String() {"x", "y", "z"}, "b.txt", System.Text.Encoding.UTF8)
        Assert.Equal(3, Main.CountLinesInFile("b.txt"))
        Assert.Equal(3L, Main.File_Count_Rows("b.txt"))
        ' Both counters must still work while another stream holds the file open for reading.
        Using reading As New FileStream("b.txt", FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.Equal(3, Main.CountLinesInFile("b.txt"))
            Assert.Equal(3L, Main.File_Count_Rows("b.txt"))
        End Using
        Dim name As String = String.Format("brameVik-{0:yyyy-MM-dd}-1.log", Now)
        Main.saveTemporaryFile("log", "log")
        Assert.Equal("log", File.ReadAllText(name))
        ' Counter 1 is taken by the file just saved, so the next free name gets 2, and the folder
        ' part is dropped.
        Assert.Equal(String.Format("brameVik-{0:yyyy-MM-dd}-2.log", Now), Main.getRealFileNameFromWildCardFileName(Path.Combine("sub", "*.log")))
        Assert.Equal("plain.log", Main.getRealFileNameFromWildCardFileName("plain.log"))
        ' A missing file counts as zero lines in one counter but makes the other throw.
        Assert.Equal(0, Main.CountLinesInFile("missing.txt"))
        Assert.Throws(Of FileNotFoundException)(Function() Main.File_Count_Rows("missing.txt"))
    End Sub

    <Fact>
    Public Sub ReadsAnImagesSize()
        Using picture As New Bitmap(30, 20)
            picture.Save("picture.png", Imaging.ImageFormat.Png)
        End Using
        Dim height, width As Integer
        ' Height and width come back through the ByRef arguments, in that order; Bitmap(30, 20) is
        ' 30 wide and 20 high.
        Assert.True(Main.Image_Get_Dimension("picture.png", height, width))
        Assert.Equal(20, height)
        Assert.Equal(30, width)
        ' A missing file gives False rather than an exception.
        Assert.False(Main.Image_Get_Dimension("missing.png", height, width))
    End Sub

    <Fact>
    Public Sub SavesAndLoadsXmlSettings()
        Dim settings As New MyHash
        settings.Update("color", "blue")
        settings.Update("size", 3)
        Main.Save_XML_Settings("settings.xml", settings)
        settings.Update("size", 4)
        ' Saving again replaces the earlier file rather than adding to it.
        Main.Save_XML_Settings("settings.xml", settings)
        Dim loaded As New MyHash
        Main.Load_XML_Settings("settings.xml", loaded)
        Assert.Equal(2, loaded.Count)
        Assert.Equal("blue", loaded("color"))
        ' Values come back as strings, whatever type was saved.
        Assert.Equal("4", loaded("size"))
        File.WriteAllText("partial.xml", "<Root><Setting Name='a' Value='1'/><setting name='b'/><other name='c' value='3'/></Root>")
        ' Only the Setting element with both Name and Value adds an entry; the lowercase setting
        ' and the other element add none, and a missing file leaves the hash unchanged without
        ' error.
        Main.Load_XML_Settings("partial.xml", loaded)
        Main.Load_XML_Settings("missing.xml", loaded)
        Assert.Equal(3, loaded.Count)
        Assert.Equal("1", loaded("a"))
    End Sub

    <Fact>
    Public Sub RemovesXmlNodesOfUnlistedFeatures()
        Dim doc As New XmlDocument
        doc.LoadXml("<menu><item Feature='sms'><sub Feature='sms'/></item><item Feature='excel'><sub Feature='reports'/></item><item Feature='reports'/><item/></menu>")
        ' Nodes whose Feature is not in the list are removed along with their children; the match
        ' is case-sensitive, so excel goes despite Excel, and nodes with no Feature stay.
        Main.removeFeaturesFromXML(doc, doc.DocumentElement, New String() {"sms", "Excel"})
        Assert.Equal("<menu><item Feature=""sms""><sub Feature=""sms"" /></item><item /></menu>", doc.OuterXml)
    End Sub

    <Fact>
    Public Sub ReadsACsvFile()
        File.WriteAllText("data.csv", "name,city" & vbCrLf & """Cohen, Dana"",""Tel """"Aviv""""""" & vbCrLf & vbCrLf & "Levi,Haifa,extra" & vbCrLf)
        Dim csv As New Main.csvFile("data.csv")
        ' The blank line is skipped; cols is the widest row, headerCols counts the header alone,
        ' and cols(2) counts the fields of one row.
        Assert.Equal(3, csv.rows)
        Assert.Equal(3, csv.cols)
        Assert.Equal(2, csv.headerCols)
        Assert.Equal(3, csv.cols(2))
        Assert.Equal("Cohen, Dana", csv.data(1, 0))
        Assert.Equal("Tel ""Aviv""", csv.data(1, 1))
        Assert.Equal("extra", csv.data(2, 2))
    End Sub

    <Fact>
    Public Sub CsvFileKeepsOneFieldLinesAndStopsAtMaxRows()
        File.WriteAllText("names.csv", "name" & vbCrLf & "alice" & vbCrLf & "bob")
        Dim csv As New Main.csvFile("names.csv")
        ' The last line is read even though it has no line end, and maxRowsToRead caps the count.
        Assert.Equal(3, csv.rows)
        Assert.Equal("bob", csv.data(2, 0))
        Assert.Equal(2, New Main.csvFile("names.csv", maxRowsToRead:=2).rows)
        File.WriteAllText("multi.csv", """line one" & vbCr & "line two"";x")
        ' A quoted field may hold a bare CR, and the third argument sets the separator.
        Assert.Equal("line one" & vbCr & "line two", New Main.csvFile("multi.csv", Nothing, ";"c).data(0, 0))
    End Sub

    <Fact>
    Public Sub AsksWmiForTheOwnerOfAProcess()
        ' Mono does not implement WMI's queries; on Windows this gives the user name.
        Assert.Throws(Of NotImplementedException)(Function() Main.GetProcessUserName(Process.GetCurrentProcess()))
    End Sub

    <Fact>
    Public Sub SwitchesTheResourceCulture()
        Try
            ' setCulture switches the library's messages; Finally restores the default so that
            ' later tests see the default messages.
            Main.setCulture(New CultureInfo("he"))
            Assert.Equal("לא ניתן להמיר את 'x' לתאריך", Assert.Throws(Of Exception)(Function() Main.str2date("x")).Message)
        Finally
            Main.setCulture(Nothing)
        End Try
    End Sub

End Class
