Imports System.Data.SqlClient
Imports System.Globalization

Public Class ReporterTests
    ''' <summary>
    ''' Column indexes used below follow this list: 0 region, 1 city, 2 qty, 3 price, 4 amount, 5
    ''' sold.
    ''' </summary>
    Private Const Sales As String = "select region, city, qty, price, amount, sold from sales order by region, city"

    Public Sub New()
        Dim sql As SQL = SqlTests.Connect("reports")
        ' Each test gets a new instance, so the table is dropped and refilled with the same four
        ' rows every time; one row has a null amount and text that needs escaping.
        sql.table("sales").drop()
        sql.ExecuteNonQuery("create table sales (region nvarchar(20), city nvarchar(20), qty int, price float, amount money, sold datetime)" & vbCrLf & "GO" & vbCrLf &
            "insert into sales values ('North', 'Haifa', 2, 1.5, 3, '2010-04-15'), ('North', 'Haifa', 4, 2.25, 9, '2010-04-16'), ('North', 'Acre', 1, 10, 10, '2010-05-01'), ('South, ""Negev""', 'Eilat<', 3, 0.5, null, '2010-06-30 13:45:00')")
        sql.Disconnect()
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    Private Shared Function NewReporter(Optional ByVal culture As CultureInfo = Nothing) As Reporter
        Return New Reporter(SqlTests.Server, "reports", False, SqlTests.User, SqlTests.Password, culture)
    End Function

    <Fact>
    Public Sub WritesAQueryAsHtml()
        ' HTML shows numbers with two decimals and dates day first, leaves a null as an empty
        ' cell, and escapes < as &lt;.
        Assert.Equal("<table class='data' cellspacing='0' cellpadding='0'><thead><tr><th>city</th><th>qty</th><th>price</th><th>amount</th><th>sold</th></tr></thead><tbody>" &
                     "<tr><td>Acre</td><td>1</td><td>10.00</td><td>10.00</td><td>01/05/2010</td></tr>" &
                     "<tr><td>Eilat&lt;</td><td>3</td><td>0.50</td><td></td><td>30/06/2010</td></tr>" &
                     "<tr><td>Haifa</td><td>2</td><td>1.50</td><td>3.00</td><td>15/04/2010</td></tr>" &
                     "<tr><td>Haifa</td><td>4</td><td>2.25</td><td>9.00</td><td>16/04/2010</td></tr></tbody></table>",
                     NewReporter().Get_Query_As_HTML("select city, qty, price, amount, sold from sales order by city, qty"))
    End Sub

    <Fact>
    Public Sub WritesAQueryAsCsv()
        ' CSV quotes every field and ends each line with a comma; money keeps four decimals,
        ' datetimes print month first with the time, and a null becomes an empty quoted field.
        Assert.Equal("""city"",""qty"",""amount"",""sold""," & vbCrLf &
                     """Acre"",""1"",""10.0000"",""05/01/2010 00:00:00""," & vbCrLf &
                     """Eilat<"",""3"","""",""06/30/2010 13:45:00""," & vbCrLf,
                     NewReporter().Get_Query_As_CSV("select city, qty, amount, sold from sales where qty in (1, 3) order by city"))
    End Sub

    <Fact>
    Public Sub GroupsTwoLevelsWithSubtotalsAndGrandTotalsSkippingNulls()
        Dim report As Reporter = NewReporter()
        report.GroupingLevel = 2
        ' Sums run per city, then per region, then overall: Haifa qty 2 + 4 = 6 and amount 3 + 9 =
        ' 12, North 7 and 22, everything 10 and 22. The null amount counts as 0, and the sums lose
        ' the money's decimals.
        report.GroupingSubtotalColumns = {2, 4}
        report.grandTotalColumns = {2, 4}
        ' The first two columns become group heading lines and leave the rows; the total lines
        ' carry no label here, since the first shown column is itself a total.
        Assert.Equal("""qty"",""price"",""amount"",""sold""," & vbCrLf &
                     """North""" & vbCrLf & """Acre""" & vbCrLf &
                     """1"",""10"",""10.0000"",""05/01/2010 00:00:00""," & vbCrLf &
                     """1"","""",""10"",""""," & vbCrLf & vbCrLf &
                     """Haifa""" & vbCrLf &
                     """2"",""1.5"",""3.0000"",""04/15/2010 00:00:00""," & vbCrLf &
                     """4"",""2.25"",""9.0000"",""04/16/2010 00:00:00""," & vbCrLf &
                     """6"","""",""12"",""""," & vbCrLf & vbCrLf &
                     """7"","""",""22"",""""," & vbCrLf & vbCrLf &
                     """South, """"Negev""""""" & vbCrLf & """Eilat<""" & vbCrLf &
                     """3"",""0.5"","""",""06/30/2010 13:45:00""," & vbCrLf &
                     """3"","""",""0"",""""," & vbCrLf & vbCrLf &
                     """3"","""",""0"",""""," & vbCrLf & vbCrLf &
                     """10"","""",""22"",""""," & vbCrLf & vbCrLf,
                     report.Get_Query_As_CSV(Sales))
    End Sub

    <Fact>
    Public Sub SumsASubtotalColumnWithAPercentage()
        Dim report As Reporter = NewReporter()
        ' City and sold are hidden, and key 0 makes each change of region close a group that sums
        ' qty and amount.
        report.HiddenColumns = {1, 5}
        report.subtotalColumns.Add(0, {2, 4})
        ' The summary's amount cell becomes amount over qty as a percentage: 22 / 7 × 100 =
        ' 314.285714285714 for North; with South's null amount, it stays empty.
        report.addPercentageColumn(4, 4, 2)
        Assert.Equal("""region"",""qty"",""price"",""amount""," & vbCrLf &
                     """North"",""1"",""10"",""10.0000""," & vbCrLf &
                     """North"",""2"",""1.5"",""3.0000""," & vbCrLf &
                     """North"",""4"",""2.25"",""9.0000""," & vbCrLf &
                     """Summary for North"",""7"","""",""314.285714285714""," & vbCrLf & vbCrLf &
                     """South, """"Negev"""""",""3"",""0.5"",""""," & vbCrLf &
                     """Summary for South, """"Negev"""""",""3"","""",""""," & vbCrLf & vbCrLf,
                     report.Get_Query_As_CSV(Sales))
        Dim skipping As Reporter = NewReporter()
        skipping.HiddenColumns = {1, 3, 4, 5}
        skipping.subtotalColumns.Add(0, {2})
        ' Rows that IncludeRow rejects leave both the output and the sums, so the report ends with
        ' the North summary.
        skipping.IncludeRow = Function(ByRef reader As SqlDataReader) CStr(reader("region")) = "North"
        Assert.EndsWith("""Summary for North"",""7""," & vbCrLf & vbCrLf, skipping.Get_Query_As_CSV(Sales))
        ' An integer percentage of a zero total is left empty.
        Dim zero As Reporter = NewReporter()
        zero.grandTotalColumns = {1, 2}
        zero.addPercentageColumn(1, 1, 2)
        ' The Grand total label takes the first column, and the qty cell holding the empty
        ' percentage is written with no quotes.
        Assert.Equal("""city"",""qty"",""none""," & vbCrLf & """Acre"",""1"",""0""," & vbCrLf & """Grand total"",,""0""," & vbCrLf & vbCrLf,
                     zero.Get_Query_As_CSV("select city, qty, 0 * qty as none from sales where qty = 1"))
    End Sub

    <Fact>
    Public Sub StartsAnInnerGroupUnderEachOuterGroupAndEachReportAfresh()
        Dim report As Reporter = NewReporter()
        report.GroupingLevel = 2
        ' The constant Shop column still opens a fresh inner group under each region, with its own
        ' Total line before the region's.
        report.GroupingSubtotalColumns = {3}
        report.grandTotalColumns = {3}
        Dim south As String = """South, """"Negev""""""" & vbCrLf & """Shop""" & vbCrLf & """Eilat<"",""3""," & vbCrLf &
                              """Total Shop"",""3""," & vbCrLf & vbCrLf & """Total South, """"Negev"""""",""3""," & vbCrLf & vbCrLf
        Assert.Equal("""city"",""qty""," & vbCrLf & """North""" & vbCrLf & """Shop""" & vbCrLf &
                     """Acre"",""1""," & vbCrLf & """Haifa"",""2""," & vbCrLf & """Haifa"",""4""," & vbCrLf &
                     """Total Shop"",""7""," & vbCrLf & vbCrLf & """Total North"",""7""," & vbCrLf & vbCrLf &
                     south & """Grand total"",""10""," & vbCrLf & vbCrLf,
                     report.Get_Query_As_CSV("select region, 'Shop', city, qty from sales order by region, qty"))
        ' The same Reporter run again starts its totals anew, so the grand total is 3, not 13.
        Assert.Equal("""city"",""qty""," & vbCrLf & south & """Grand total"",""3""," & vbCrLf & vbCrLf,
                     report.Get_Query_As_CSV("select region, 'Shop', city, qty from sales where qty = 3"))
    End Sub

    <Fact>
    Public Sub FormatsHidesAndSkipsRowsInHtml()
        Dim report As Reporter = NewReporter()
        report.HiddenColumns = {0, 3, 4, 5}
        ' The default property sets a format string for column 2, and that format applies to the
        ' total as well.
        report(2) = "{0} pcs"
        report.grandTotalColumns = {2}
        report.IncludeRow = Function(ByRef reader As SqlDataReader) CStr(reader("city")) <> "Haifa"
        ' IncludeRow drops the Haifa rows, so the total is 1 + 3 = 4; the label cell spans the one
        ' shown column before the total.
        Assert.Equal("<table class='data' cellspacing='0' cellpadding='0'><thead><tr><th>city</th><th>qty</th></tr></thead><tbody>" &
                     "<tr><td>Acre</td><td>1 pcs</td></tr><tr><td>Eilat&lt;</td><td>3 pcs</td></tr>" &
                     "<tr class='sumrow'><td colspan='1'>Grand total</td><td>4 pcs</td></tr></tbody></table>",
                     report.Get_Query_As_HTML(Sales))
    End Sub

    <Fact>
    Public Sub KeepsRowsOutOfTotalsAndRepeatsTitles()
        Dim report As Reporter = NewReporter()
        report.HiddenColumns = {0, 3, 4, 5}
        report.grandTotalColumns = {2}
        report.repeatTitleBeforeSummation = True
        ' IncludeRowInTotal keeps Haifa's 4 on show but out of the sum, which is 1 + 2 + 3 = 6,
        ' and the title line is repeated before the total.
        report.IncludeRowInTotal = Function(ByRef reader As SqlDataReader) CInt(reader("qty")) < 4
        Assert.Equal("""city"",""qty""," & vbCrLf &
                     """Acre"",""1""," & vbCrLf & """Haifa"",""2""," & vbCrLf & """Haifa"",""4""," & vbCrLf & """Eilat<"",""3""," & vbCrLf &
                     """city"",""qty""," & vbCrLf & """Grand total"",""6""," & vbCrLf & vbCrLf,
                     report.Get_Query_As_CSV(Sales))
    End Sub

    <Fact>
    Public Sub LabelsTotalsInTheCultureGiven()
        Try
            ' The culture given here names the total in Hebrew, whose double quote is doubled in
            ' the CSV; Finally resets the shared culture for later tests.
            Dim report As Reporter = NewReporter(New CultureInfo("he"))
            report.HiddenColumns = {0, 3, 4, 5}
            report.grandTotalColumns = {2}
            Assert.EndsWith("""סה""""כ כללי"",""10""," & vbCrLf & vbCrLf, report.Get_Query_As_CSV(Sales))
        Finally
            Main.setCulture(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub GivesNothingForNoRowsAndTheServersErrorForABadQuery()
        ' A query that returns no rows gives Nothing, not a header on its own.
        Assert.Null(NewReporter().Get_Query_As_CSV("select city from sales where qty > 100"))
        Dim ex = Assert.Throws(Of Exception)(Function() NewReporter().Get_Query_As_HTML("select missing from sales"))
        ' The server's error text comes through behind a SQL Error prefix.
        Assert.StartsWith("SQL Error: no such column: missing", ex.Message)
    End Sub

End Class
