' Each call here saves a file and hands it to the desktop, which Mono cannot do on Linux: these
' tests check all that comes before the hand-off.
Public Class HandOffTests
    Inherits FolderTest

    Private Shared ReadOnly Today As String = String.Format("{0:yyyy-MM-dd}", Now)

    <Fact>
    Public Sub SavesFilesBeforeOpeningThem()
        ' A wildcard name drops its folder: the file lands in the current folder under a fixed
        ' prefix, the day and counter 1, with the wildcard's extension, and is written as UTF-16.
        HandOff(Sub() Main.Save_And_Open_File("a,b", "out/*.txt"))
        Assert.Equal("a,b", File.ReadAllText("brameVik-" & Today & "-1.txt", System.Text.Encoding.Unicode))
        ' A plain name keeps its folder and uses the encoding given.
        HandOff(Sub() Main.Save_And_Open_File({"x", "y"}, Path.Combine("out", "lines.txt"), System.Text.Encoding.UTF8))
        Assert.Equal({"x", "y"}, File.ReadAllLines(Path.Combine("out", "lines.txt")))
        HandOff(Sub() Main.Save_And_Open_tempCSV("c,d"))
        Assert.Equal("c,d", File.ReadAllText("brameVik-" & Today & "-1.csv"))
    End Sub

    <Fact>
    Public Sub SavesTheErrorReportWithQuotedLines()
        Dim report As New SimpleErrorReporter()
        Assert.False(report.errorsExists)
        report.AddColumns(New String() {"Row"})
        ' Nothing becomes an empty quoted field and inner quotes are doubled; in the expected text
        ' the header line ends with a comma, but the data lines do not.
        report.AddReportLine("bad, value", "say ""hi""", Nothing, 5)
        report.AddReportLine(New String() {"plain", "a, b"})
        Assert.True(report.errorsExists)
        HandOff(Sub() report.showReport())
        Dim expected As String = "Error,More info,Row," & vbCrLf & """bad, value"",""say """"hi"""""","""",""5""" & vbCrLf & """plain"",""a, b""" & vbCrLf
        ' Reports are named by the day and a four-digit counter that keeps rising across calls,
        ' 0001 and then 0002.
        Assert.Equal(expected, File.ReadAllText(Today & "-0001.csv"))
        HandOff(Sub() report.showReport(System.Text.Encoding.Unicode))
        Assert.Equal(expected, File.ReadAllText(Today & "-0002.csv", System.Text.Encoding.Unicode))
        report.clearReport()
        Assert.False(report.errorsExists)
        ' Once the report is cleared, showReport writes no file and never reaches the hand-off, so
        ' no HandOff wrapper is needed.
        report.showReport()
        Assert.False(File.Exists(Today & "-0003.csv"))
    End Sub

End Class
