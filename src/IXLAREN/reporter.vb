Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Globalization
Imports IXLAREN.code, IXLAREN.DB
Namespace IXLAREN
''' <summary>
''' The reporter object enables running SQL based reports and exporting them into
''' excel friendly formats
''' </summary>
Public Class Reporter
    Public TotalQueryColumns As Integer = 0
    Public ShownColumns As New ArrayList
    Public HiddenColumns() As Integer = {}
    Private columnFormats As New Dictionary(Of Integer, String)

    Public Property repeatTitleBeforeSummation As Boolean = False

    Private _GroupingLevel As Integer = 0
    ''' <summary>
    ''' These columns are summed per grouping level and only take effect when GroupingLevel is above
    ''' zero.
    ''' </summary>
    Public GroupingSubtotalColumns() As Integer = {}
    Private _groupingSubtotals As Dictionary(Of Integer, Dictionary(Of Integer, Double))

    Public subtotalColumns As New Dictionary(Of Integer, Integer())
    Private _subtotals As New Dictionary(Of Integer, Dictionary(Of Integer, Double))

    ''' <summary>
    ''' This delegate, if defined, is called from getReportBody, for each row of the
    ''' query. If the function returns true, the row is displayed and used for
    ''' calculations. If the function returns false, the row is ommited altogether.
    ''' </summary>
    ''' <param name="Reader">A reference to the reader object used for loading the
    ''' report data. Can be used to examine values of the query</param>
    ''' <returns>Boolean value, to determine if row should be displayed</returns>
    Public Delegate Function DelegateIncludeRow(ByRef Reader As SqlDataReader) As Boolean
    Public IncludeRow As DelegateIncludeRow = Nothing

    ''' <summary>
    ''' This delegate, if defined, enables rows of the report to be filtered out of
    ''' the totals/sumations (can be used to filter out totals of records beyond
    ''' sestion quota)
    ''' </summary>
    ''' <param name="Reader">A reference to the reader object used for loading the
    ''' report data. Can be used to examine values of the query</param>
    ''' <returns>Boolean value, to determine if row (value) should be included in
    ''' total calculation</returns>
    Public Delegate Function DelegateIncludeRowInTotal(ByRef Reader As SqlDataReader) As Boolean
    Public IncludeRowInTotal As DelegateIncludeRowInTotal = Nothing

    Public grandTotalColumns() As Integer = {}
    Private _percentageColumns As New Dictionary(Of Integer, percentageColumn)
    Private _grandTotals As New Dictionary(Of Integer, Double)

    ''' <summary>
    ''' Three sections: positive, negative with a trailing minus, and zero shown as 0. Example:
    ''' -1234.5 shows as 1,234.50-.
    ''' </summary>
    Private _fmtFloat As String = "{0:#,###,###,##0.00;#,###,###,##0.00-;0}"
    Private _fmtNumeric As String = "{0:#,###,###,##0;#,###,###,##0-;0}"
    Private _fmtDate As String = "{0:" & Main.IsraeliDateFormat & "}"

    ''' <summary>
    ''' This stays empty until the first shown row of each report, and the group checks treat an empty
    ''' store as the start of the report.
    ''' </summary>
    Private _previousRow As New MyHash

    Public SQLCommandTimeout As Integer = 120

    Private _sqlConnection As SqlConnection = Nothing
    Private _sqlReader As SqlDataReader = Nothing
    ''' <summary>
    ''' Set once Read returns false; the summary handlers then print every pending total.
    ''' </summary>
    Private _sqlReaderEof As Boolean = False

    Private _oldCI As System.Globalization.CultureInfo

    Private Class percentageColumn
        Public columnId As Integer
        Public nominatorId As Integer
        Public denominatorId As Integer
        Public Sub New(ByVal columnId As Integer, ByVal nominatorId As Integer, ByVal denominatorId As Integer)
            Me.columnId = columnId
            Me.nominatorId = nominatorId
            Me.denominatorId = denominatorId
        End Sub
    End Class
    ''' <summary>
    ''' The getter throws when no format is set for the column; the setter adds or replaces one. A
    ''' format set here overrides the type-based one in both data rows and summary lines.
    ''' </summary>
    Default Property columnFormat(ByVal column As Integer) As String
        Get
            If Not columnFormats.ContainsKey(column) Then
                Throw New Exception(String.Format("There is no format defined for column {0}", column))
            End If
            Return columnFormats.Item(column)
        End Get
        Set(ByVal Value As String)
            columnFormats.Item(column) = Value
        End Set
    End Property

    Public Property GroupingLevel As Integer
        Get
            Return _GroupingLevel
        End Get
        Set(ByVal value As Integer)
            ' Setting the level discards any accumulated grouping totals and creates one empty
            ' bucket per level, from 0 to value - 1.
            If Not _groupingSubtotals Is Nothing Then
                _groupingSubtotals.Clear()
            Else
                _groupingSubtotals = New Dictionary(Of Integer, Dictionary(Of Integer, Double))
            End If
            _GroupingLevel = value
            For j As Integer = 0 To _GroupingLevel - 1
                _groupingSubtotals.Add(j, New Dictionary(Of Integer, Double))
            Next
        End Set
    End Property

    Public Sub addPercentageColumn(ByVal columnId As Integer, ByVal nominatorId As Integer, ByVal denominatorId As Integer)
        ' Add throws if the column already has a percentage definition.
        Me._percentageColumns.Add(columnId, New percentageColumn(columnId, nominatorId, denominatorId))
    End Sub

    ''' <summary>
    ''' Constructor of the reporter, preparing it to connect to the database
    ''' and get a report.
    ''' </summary>
    ''' <param name="severUNC">The UNC to the SQL server</param>
    ''' <param name="dataBaseName">The name of the database</param>
    ''' <param name="useTrustedConnection">Boolean value, to determine if to use
    ''' Windows Authentication or SQL Login</param>
    ''' <param name="SQLuser">The user name to be used</param>
    ''' <param name="SQLpassword">The password for the specified user</param>
    ''' <remarks>Must supply either a trusted connection or a login and password</remarks>
    Public Sub New(ByVal severUNC As String, ByVal dataBaseName As String,
                   Optional ByVal useTrustedConnection As Boolean = True,
                   Optional ByVal SQLuser As String = "sa", Optional ByVal SQLpassword As String = Nothing,
                   Optional ByVal Culture As CultureInfo = Nothing)
        ' The resource culture is saved here and restored in Finalize. Summary labels are read
        ' from resources under the chosen culture.
        _oldCI = My.Resources.Culture
        If Not Culture Is Nothing Then
            My.Resources.Culture = Culture
        End If

        Dim connectionString As String = Nothing

        ' A trusted connection ignores SQLuser and SQLpassword.
        If useTrustedConnection Then
            connectionString = String.Format("server={0};trusted_connection=true;database={1}", _
                                              severUNC, dataBaseName)
        Else
            ' Only Nothing is rejected; an empty password is passed on.
            If SQLpassword Is Nothing Then
                Throw New Exception(String.Format("SQL login password must be defined for user {0}, when not using trusted connection", SQLuser))
            End If
            connectionString = String.Format("server={0};uid={1};pwd={2};database={3}", _
                                              severUNC, SQLuser, SQLpassword, dataBaseName)
        End If
        _sqlConnection = New SqlConnection(connectionString)
        ' The connection stays open for the object's lifetime and is closed only in Finalize;
        ' every query reuses it.
        _sqlConnection.Open()
    End Sub

    ''' <summary>
    ''' This runs only when the garbage collector reclaims the object, so the culture and connection
    ''' stay as they are until then.
    ''' </summary>
    Private Sub Finalize()
        My.Resources.Culture = _oldCI
        _sqlConnection.Close()
    End Sub

    ''' <summary>
    ''' This function will return the resulting report of the specified SQL query.
    ''' </summary>
    ''' <param name="Query">A SQL Query, usually a SELECT command, to be used to
    ''' generate the report data.</param>
    ''' <returns>A string, containing the results of the query, as a table in
    ''' HTML syntax</returns>
    Function Get_Query_As_HTML(ByVal Query As String) As String
        Return getQueryResult(Query, outputTypes.html)
    End Function

    ''' <summary>
    ''' This function will return the resulting report of the specified SQL query.
    ''' NOTE: this is NOT re-entrant
    ''' </summary>
    ''' <param name="Query">A SQL Query, usually a SELECT command, to be used to
    ''' generate the report data.</param>
    ''' <returns>A string, containing the results of the query, as a comma separated
    ''' lines suitable for excel fiels in CSV syntax</returns>
    Function Get_Query_As_CSV(ByVal Query As String) As String
        Return getQueryResult(Query, outputTypes.csv)
    End Function

    Private Enum outputTypes
        html
        csv
    End Enum

    ''' <summary>
    ''' Entry point for getting the report as string (so its adapted for downloading
    ''' or showing directly on http output window)
    ''' </summary>
    Private Function getQueryResult(ByVal query As String, ByVal outputType As outputTypes) As String
        Dim sqlCommand As SqlCommand = Nothing
        Try
            sqlCommand = New SqlCommand(query, _sqlConnection)
            sqlCommand.CommandTimeout = SQLCommandTimeout
            Try
                _sqlReader = sqlCommand.ExecuteReader
            Catch ex As Exception
                Throw New Exception("SQL Error: " & ex.Message)
            End Try
            ' No rows gives Nothing rather than a header-only table; the reader is still closed in
            ' Finally.
            If Not _sqlReader.HasRows Then
                Return Nothing
            End If
            ' This needs the open reader for FieldCount, so it runs after ExecuteReader.
            Fill_Report_Parameters()

            Dim reportBody As String = getReportBody(outputType)
            ' Only column names are needed here, so the header can be built after all rows are
            ' read, as long as the reader is still open.
            Dim reportHeader As String = _getReportHeader(outputType)
            Return _combineHeaderAndBody(reportBody, reportHeader, outputType)
        Finally
            ' Closing the reader frees the shared connection for the next query.
            If Not _sqlReader Is Nothing Then _sqlReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Keeps count of the total columns of the query, and defines which columns
    ''' are shown in the output report (neither hidden nor grouping columns).
    ''' </summary>
    Private Sub Fill_Report_Parameters()
        TotalQueryColumns = _sqlReader.FieldCount
        ShownColumns.Clear()
        For fi As Integer = 0 To TotalQueryColumns - 1
            ' Hidden columns and the first GroupingLevel columns are left out; the latter appear
            ' as group headers instead. Example: with GroupingLevel 2, columns 0 and 1 never
            ' become cells.
            If Array.IndexOf(HiddenColumns, fi) > -1 Then
                Continue For
            End If
            If GroupingLevel > 0 AndAlso (fi + 1) <= GroupingLevel Then
                Continue For
            End If
            ShownColumns.Add(fi)
        Next
    End Sub

    '###########################################################################
    '###################### RELATED TO REPORT BODY #############################
    '###########################################################################

    ''' <summary>
    ''' Load the report data rows into the output report format (string based)
    ''' </summary>
    ''' <returns>A string, containing all rows of the report</returns>
    Private Function getReportBody(ByVal outputType As outputTypes) As String
        Dim reportBody As String = Nothing
        ' Each report starts with no previous row and no grand totals.
        _previousRow.Clear()
        _grandTotals.Clear()
        ' HasRows guaranteed at least one row, so the first pass always has data.
        _sqlReaderEof = Not _sqlReader.Read()
        While True
            ' A rejected row is not shown, totalled or saved as the previous row, but the summary
            ' checks after the next read still run.
            If Not IncludeRow Is Nothing Then
                If Not IncludeRow(_sqlReader) Then
                    GoTo skipNextDo
                End If
            End If
            reportBody += Handle_Grouped_Column(outputType)
            reportBody += _getReportLine(outputType)
            ' This must follow Handle_Grouped_Column, which compares the current row with the
            ' previous one to decide whether a group header is due.
            Save_Previous_Row()
            calculateTotals()
skipNextDo:
            ' The next row is read before the summary handlers run, so they compare the upcoming
            ' row with the last shown row to detect a group end. At end of data they flush every
            ' pending total.
            _sqlReaderEof = Not _sqlReader.Read()
            reportBody += Handle_Grouped_Column_Summary(outputType)
            reportBody += Handle_Subtotals_Summary(outputType)

            If _sqlReaderEof Then
                Exit While
            End If
        End While

        ' Grand totals are appended once, after the last row.
        reportBody += Handle_GrandTotal_Column_Summary(outputType)

        Return reportBody
    End Function

    ''' <summary>
    ''' Based on the defined headers, will return a string representing the report
    ''' header in the format of html or csv
    ''' </summary>
    ''' <returns>String that can be used as a header of a report</returns>
    Private Function _getReportHeader(ByVal outputType As outputTypes) As String
        Dim rowData As String = ""
        If outputType = outputTypes.html Then rowData += "<tr>"
        Dim fi As Integer

        For Each fi In ShownColumns
            Select Case outputType
                Case outputTypes.html : rowData += String.Format("<th>{0}</th>", _
                                                                 System.Net.WebUtility.HtmlEncode(_sqlReader.GetName(fi)))
                ' CSV headers are quoted, with inner quotes doubled and a comma after every cell.
                Case outputTypes.csv : rowData += String.Format("""{0}"",", _
                                                                _sqlReader.GetName(fi).Replace("""", """"""))
            End Select
        Next
        If outputType = outputTypes.html Then rowData += "</tr>"
        Return rowData
    End Function

    ''' <summary>
    ''' Combines rows of a report (duh..)
    ''' </summary>
    ''' <param name="reportBody">The 'body' (anything but header) of a report</param>
    ''' <param name="reportHeader">The header, defined by the _getReportHeader function</param>
    Private Function _combineHeaderAndBody(ByRef reportBody As String, ByRef reportHeader As String, ByVal outputType As outputTypes) As String
        Dim rowData As String = ""
        Select Case outputType
            Case outputTypes.html
                rowData = "<table class='data' cellspacing='0' cellpadding='0'><thead>" _
                          & reportHeader & "</thead><tbody>" & reportBody & "</tbody></table>"
            Case outputTypes.csv
                ' The CSV header carries no line break of its own, so one is added here.
                rowData = reportHeader & vbNewLine & reportBody
        End Select
        Return rowData
    End Function

    '###########################################################################
    '###################### RELATED TO SUMMATION LINE ##########################
    '###########################################################################

    ''' <summary>
    ''' Returns a single line summary of the report
    ''' </summary>
    ''' <param name="outputType">The type of output to produce (html or csv)</param>
    ''' <param name="summaryText">An optional text for the summary</param>
    ''' <returns>A string, containing a single line format of the summary</returns>
    Private Function _getSummaryLine(ByRef summaryHash As Dictionary(Of Integer, Double), ByVal outputType As outputTypes, _
                                     Optional ByVal summaryText As String = Nothing) As String
        If summaryHash Is Nothing Then Return Nothing

        Dim rowData As String = ""
        ' When enabled, the column header row is repeated before each summary line. A CSV header
        ' has no line break of its own, so one is added here, as in _combineHeaderAndBody.
        If _repeatTitleBeforeSummation Then
            rowData = _getReportHeader(outputType)
            If outputType = outputTypes.csv Then rowData += vbNewLine
        End If
        If outputType = outputTypes.csv AndAlso (Not summaryText Is Nothing) Then _
            summaryText = summaryText.Replace("""", """""")
        If outputType = outputTypes.html AndAlso (Not summaryText Is Nothing) Then _
            summaryText = System.Net.WebUtility.HtmlEncode(summaryText)

        If outputType = outputTypes.html Then rowData += "<tr class='sumrow'>"

        ' Counts the leading cells that have no summary value. At the first cell with a value, the
        ' label is written once across them and the counter becomes -1. Example: with shown
        ' columns name, city and amount, and only amount summed, the label spans two cells and the
        ' amount follows. The label is dropped if the first shown cell already has a value.
        Dim tdWidth As Integer = 0
        For Each fi As Integer In ShownColumns
            Dim cellData As Object = Nothing
            Dim cellFormat As String = Nothing

            If summaryHash.ContainsKey(fi) Then
                Dim columnDataType As String = _sqlReader.GetDataTypeName(fi)

                ' Only these SQL types produce a total; any other type leaves the cell empty.
                If columnDataType = "int" OrElse columnDataType = "smallint" Then
                    cellFormat = _fmtNumeric
                    If _percentageColumns.ContainsKey(fi) Then
                        ' Percentage cells are computed from the summed nominator and denominator,
                        ' not summed themselves. Both ids must be keys of this hash or Item
                        ' throws. Example: totals 1 and 3 give 33.33, shown as 33 after CLng.
                        Dim p As percentageColumn = _percentageColumns.Item(fi)

                        ' here we need to round, because an error of _fmtFloat
                        ' that actually shows the round of the figure was discovered. A zero
                        ' denominator total leaves the cell empty.
                        If summaryHash.Item(p.denominatorId) <> 0 Then cellData = CLng( _
                                              summaryHash.Item(p.nominatorId) / _
                                              summaryHash.Item(p.denominatorId) * 100)
                    Else
                        cellData = CLng(summaryHash.Item(fi))
                    End If
                ElseIf columnDataType = "float" OrElse columnDataType = "money" OrElse columnDataType = "decimal" Then
                    cellFormat = _fmtFloat
                    If _percentageColumns.ContainsKey(fi) Then
                        Dim p As percentageColumn = _percentageColumns.Item(fi)
                        ' Float percentages keep their fraction. A zero denominator total gives
                        ' infinity or NaN in this Double division.
                        cellData = summaryHash.Item(p.nominatorId) / _
                                   summaryHash.Item(p.denominatorId) * 100
                    Else
                        cellData = summaryHash.Item(fi)
                    End If
                End If
            End If

            ' ovveride the formatting
            If columnFormats.ContainsKey(fi) Then cellFormat = columnFormats(fi)
            ' this is safe also for csv output, since each element will be sperated by comma anyway
            If cellFormat Is Nothing Then cellFormat = "{0}"

            Dim cellTemplate As String = ""
            Select Case outputType
                Case outputTypes.html : cellTemplate = "<td>" & cellFormat & "</td>"
                Case outputTypes.csv : cellTemplate = """" & cellFormat & ""","
            End Select

            ' Empty cells before the label are not written, since the label's span covers them.
            ' Empty cells after it become blank cells.
            If cellData Is Nothing Then
                Select Case outputType
                    Case outputTypes.html : cellData = "&nbsp;"
                    Case outputTypes.csv : cellData = ""
                End Select
                If tdWidth > -1 Then tdWidth += 1 : cellTemplate = Nothing
            Else
                If tdWidth > 0 Then
                    Select Case outputType
                        Case outputTypes.html : rowData += String.Format( _
                                                                         "<td colspan='{0}'>{1}</td>", tdWidth, summaryText)
                        Case outputTypes.csv : rowData += String.Format( _
                                                                        """{0}""{1}", summaryText, Repeat(",", tdWidth))
                    End Select
                End If
                tdWidth = -1
            End If
            If Not cellTemplate Is Nothing Then
                Select Case outputType
                    Case outputTypes.html : rowData += String.Format(cellTemplate, cellData)
                    Case outputTypes.csv : rowData += String.Format(cellTemplate, cellData.ToString.Replace("""", """"""))
                End Select
            End If
        Next
        Select Case outputType
            Case outputTypes.html : rowData += "</tr>"
            ' Each CSV summary line is followed by a blank line.
            Case outputTypes.csv : rowData += vbNewLine & vbNewLine
        End Select

        Return rowData
    End Function

    ''' <summary>
    ''' Form a report line, based on the current row
    ''' </summary>
    ''' <returns>A string that contain a report line, base on the shown columns, and
    ''' the output type</returns>
    Private Function _getReportLine(ByVal outputType As outputTypes) As String
        Dim rowData As String = ""
        If outputType = outputTypes.html Then rowData = "<tr>"

        Dim fi As Integer
        For Each fi In ShownColumns
            ' DBNull renders as empty text in both formats.
            Dim cellData As Object = _sqlReader.Item(fi)
            Dim cellTemplate As String = "{0}"
            Dim dataType As String = _sqlReader.GetDataTypeName(fi)
            Select Case dataType
                Case "int", "smallint", "bigint" : cellTemplate = _fmtNumeric
                Case "float", "money", "decimal" : cellTemplate = _fmtFloat
                Case "datetime" : cellTemplate = _fmtDate
            End Select
            If columnFormats.ContainsKey(fi) Then cellTemplate = columnFormats(fi)
            Select Case outputType
                Case outputTypes.html : rowData += String.Format("<td>" & cellTemplate & "</td>", _htmlValue(cellData))
                ' The value is passed as text, so numeric and date patterns have no effect in CSV
                ' rows; only literal text in the template is kept. Each cell is quoted, inner
                ' quotes are doubled, and a comma follows.
                Case outputTypes.csv : rowData += String.Format("""" & cellTemplate & """,", cellData.ToString.Replace("""", """"""))
            End Select
        Next

        Select Case outputType
            Case outputTypes.html : rowData += "</tr>"
            Case outputTypes.csv : rowData += vbNewLine
        End Select
        Return rowData
    End Function

    ''' <summary>
    ''' Adds the values of the current row to the grouping subtotals, the grand
    ''' totals and the column subtotals, for later summation lines.
    ''' </summary>
    Private Sub calculateTotals(Optional ByVal Zero As Boolean = False)
        ' Rows rejected here are still displayed; they are only kept out of every total.
        If Not IncludeRowInTotal Is Nothing AndAlso Not IncludeRowInTotal(_sqlReader) Then
            Return
        End If

        If GroupingSubtotalColumns.Length > 0 Then
            For gi As Integer = 0 To GroupingLevel - 1
                Dim summaryHash As Dictionary(Of Integer, Double) = _groupingSubtotals(gi)
                ' An empty bucket is seeded by the first counted row after a reset. Nulls are
                ' stored as 0 so every configured column gets a key; later nulls are skipped.
                ' Every level receives the same row values and is cleared on its own.
                If summaryHash.Count = 0 Then
                    For Each i As Integer In GroupingSubtotalColumns
                        If _sqlReader.IsDBNull(i) Then
                            summaryHash(i) = 0
                        Else
                            summaryHash(i) = CDbl(_sqlReader(i))
                        End If
                    Next
                Else
                    For Each i As Integer In GroupingSubtotalColumns
                        If _sqlReader.IsDBNull(i) Then Continue For
                        summaryHash(i) += CDbl(_sqlReader(i))
                    Next
                End If
            Next
        End If

        ' A column that is null in every counted row gets no key, so its total cell stays empty.
        If grandTotalColumns.Length > 0 Then
            For Each i As Integer In grandTotalColumns
                If _sqlReader.IsDBNull(i) Then Continue For
                Dim value As Double = CDbl(_sqlReader(i))
                If _grandTotals.ContainsKey(i) Then
                    _grandTotals(i) += value
                Else
                    _grandTotals(i) = value
                End If
            Next
        End If

        ' Each key is a column whose value change ends a subtotal; its array lists the columns
        ' summed.
        For Each index As Integer In subtotalColumns.Keys
            If Not _subtotals.ContainsKey(index) Then _
                _subtotals(index) = New Dictionary(Of Integer, Double)
            Dim subtotal As Dictionary(Of Integer, Double) = _subtotals(index)
            Dim columns() As Integer = subtotalColumns(index)
            For Each i As Integer In columns
                If _sqlReader.IsDBNull(i) Then Continue For
                If subtotal.ContainsKey(i) Then
                    subtotal(i) += CDbl(_sqlReader(i))
                Else
                    subtotal(i) = CDbl(_sqlReader(i))
                End If
            Next
        Next
    End Sub

    Private Shared Function _htmlValue(ByVal value As Object) As Object
        If TypeOf value Is String Then Return System.Net.WebUtility.HtmlEncode(CStr(value))
        Return value
    End Function

    Private Sub Save_Previous_Row()
        For i As Integer = 0 To TotalQueryColumns - 1
            ' All query columns are recorded by index, including hidden and grouping ones, because
            ' the group and subtotal checks read them.
            _previousRow.Update(i, _sqlReader(i))
        Next
    End Sub

    Private Function Handle_Grouped_Column(ByVal outputType As outputTypes) As String
        If _GroupingLevel = 0 Then Return Nothing
        Dim reportBody As String = Nothing
        For j As Integer = 0 To GroupingLevel - 1
            ' A header for level j is written on the first shown row, or when its value or an
            ' enclosing level's value, compared as text, differs from the previous shown row. Each
            ' level is indented by two more non-breaking spaces.
            If _previousRow.Count <> 0 AndAlso Not groupChanged(j) Then
                Continue For
            End If
            Select Case outputType
                Case outputTypes.html : reportBody += String.Format("<tr class='groupheader'><td colspan='{0}'>{1}{2}</td></tr>", _
                                                                           ShownColumns.Count, Repeat("&nbsp;", 2 * j), System.Net.WebUtility.HtmlEncode(_sqlReader.Item(j).ToString))
                Case outputTypes.csv : reportBody += String.Format("""{0}""" & vbNewLine, _sqlReader.Item(j).ToString.Replace("""", """"""))
            End Select
        Next
        Return reportBody
    End Function

    ''' <summary>
    ''' True when the current row's value at grouping level j, or at a level enclosing it, differs as
    ''' text from the previous shown row's.
    ''' </summary>
    Private Function groupChanged(ByVal j As Integer) As Boolean
        For k As Integer = 0 To j
            If _sqlReader.Item(k).ToString <> _previousRow.Item(k).ToString Then Return True
        Next
        Return False
    End Function

    Private Function Handle_Subtotals_Summary(ByVal outputType As outputTypes) As String
        If subtotalColumns.Count = 0 Then Return Nothing
        Dim summary As String = Nothing
        For Each key As Integer In subtotalColumns.Keys
            Dim print As Boolean = False
            ' At end of data every subtotal is printed, labelled with the key column's value from
            ' the last shown row. A subtotal with no counted row since its reset gets no line.
            If _sqlReaderEof Then
                print = True
            ElseIf _previousRow.Contains(key) AndAlso _
                Not _sqlReader.Item(key).ToString = _previousRow.Item(key).ToString Then
                print = True
            End If
            If Not print OrElse Not _subtotals.ContainsKey(key) Then Continue For

            summary += _getSummaryLine(_subtotals(key), outputType, _
                                       String.Format(My.Resources.sSummaryForColumn, _previousRow.Item(key).ToString))
            ' Removing the bucket resets it; calculateTotals recreates it on the next counted row.
            _subtotals.Remove(key)
        Next
        Return summary
    End Function

    Private Function Handle_Grouped_Column_Summary(ByVal outputType As outputTypes) As String
        If GroupingLevel = 0 OrElse GroupingSubtotalColumns.Length = 0 Then Return Nothing
        Dim summary As String = Nothing
        ' The innermost level goes first, so inner totals come before the outer totals that
        ' enclose them.
        For j As Integer = GroupingLevel - 1 To 0 Step -1
            Dim print As Boolean

            If _previousRow.Count = 0 OrElse _sqlReaderEof _
                OrElse groupChanged(j) _
                Then print = True Else print = False
            If Not print Then Continue For

            Dim summaryHash As Dictionary(Of Integer, Double) = _groupingSubtotals(j)
            ' If no row was counted since the last reset, this level gets no total line.
            If summaryHash.Count = 0 Then Continue For

            Dim label As String = My.Resources.sTotal & " " & _previousRow.Item(j).ToString
            summary += _getSummaryLine(summaryHash, outputType, label)
            ' Clearing lets calculateTotals seed the bucket from the next counted row.
            summaryHash.Clear()
        Next
        Return summary
    End Function

    Private Function Handle_GrandTotal_Column_Summary(ByVal outputType As outputTypes) As String
        ' Nothing is printed when no grand total column had a non-null value.
        If _grandTotals.Count = 0 Then Return Nothing
        Dim label As String = My.Resources.sGrandTotal
        Return _getSummaryLine(_grandTotals, outputType, label)
    End Function
End Class
End Namespace
