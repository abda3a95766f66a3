Namespace IXLAREN
Public Class SimpleErrorReporter

#Region "Variables"

    ''' <summary>
    ''' Each entry is one finished CSV row from an AddReportLine overload; showReport writes them in
    ''' insertion order but does not clear them.
    ''' </summary>
    Private _reportLines As New ArrayList()
    Private _Columns As New ArrayList()
    ''' <summary>
    ''' Replaced by any encoding passed to showReport and kept for later reports.
    ''' </summary>
    Private _defaultEncoding As System.Text.Encoding = System.Text.Encoding.Default

#End Region

#Region "Properties"

    Public ReadOnly Property errorsExists() As Boolean
        Get
            Return _reportLines.Count > 0
        End Get
    End Property

#End Region

#Region "Create/Destroy"

    ''' <summary>
    ''' Without names the header gets two resource-defined columns; a given array replaces them.
    ''' </summary>
    Public Sub New(Optional ByVal ColumnNames() As String = Nothing)
        If ColumnNames Is Nothing Then
            AddColumn(My.Resources.Resources.sError)
            AddColumn(My.Resources.Resources.sMoreInfo)
        Else
            For Each Value As String In ColumnNames
                AddColumn(Value)
            Next
        End If
    End Sub

#End Region

#Region "Functions"

    Sub AddColumn(ByVal ColumnName As String)
        _Columns.Add(ColumnName)
    End Sub

    Sub AddColumns(ByRef ColumnNames As ArrayList)
        _Columns.AddRange(ColumnNames)
    End Sub

    Sub AddColumns(ByRef ColumnNames As String())
        _Columns.AddRange(ColumnNames)
    End Sub

    Sub removeAllColumns()
        _Columns.Clear()
    End Sub

    Sub clearReport()
        _reportLines.Clear()
    End Sub

    ''' <summary>
    ''' Does nothing when no rows exist; otherwise writes to the first free name in the current
    ''' directory, counting up from 0001, so the second report of a day ends in -0002.csv.
    ''' </summary>
    Sub showReport(Optional ByVal encoding As System.Text.Encoding = Nothing)
        If Not errorsExists Then Exit Sub

        If Not (encoding Is Nothing) Then _defaultEncoding = encoding

        Dim reportFileName As String = Nothing
        Dim counter As Integer = 0

        Do
            counter = counter + 1
            reportFileName = String.Format("{0}\{1:yyyy-MM-dd}-{2:0000}.csv", System.Environment.CurrentDirectory, Now, counter)
        Loop Until Not System.IO.File.Exists(reportFileName)

        ' Names are written unquoted, each followed by a comma, so columns A and B give the header
        ' "A,B,".
        For Each column As String In _Columns
            System.IO.File.AppendAllText(reportFileName, column, _defaultEncoding)
            System.IO.File.AppendAllText(reportFileName, ",", _defaultEncoding)
        Next
        System.IO.File.AppendAllText(reportFileName, vbNewLine, _defaultEncoding)

        For Each line As String In _reportLines
            System.IO.File.AppendAllText(reportFileName, line, _defaultEncoding)
            System.IO.File.AppendAllText(reportFileName, vbNewLine, _defaultEncoding)
        Next

        'Open the error report
        Main.Open_File(reportFileName)

    End Sub

    ''' <summary>
    ''' Quotes every value and doubles inner quotes, e.g. He said "hi" becomes "He said ""hi""";
    ''' Nothing becomes "", and no arguments add a Nothing row.
    ''' </summary>
    Public Sub AddReportLine(ByVal ParamArray rowData() As Object)
        Dim line As String = Nothing
        Dim value As String
        Dim i As Integer

        For i = 0 To UBound(rowData)
            If line IsNot Nothing Then
                line &= ","
            End If
            value = ""
            If Not (rowData(i) Is Nothing) Then
                value = rowData(i).ToString
            End If
            line &= """" & Replace(value, """", """""") & """"
        Next
        _reportLines.Add(line)
    End Sub

    ''' <summary>
    ''' A String array argument binds to this overload; it appends a comma after each quoted value,
    ''' then drops the last one, and an empty array adds a Nothing row.
    ''' </summary>
    Public Sub AddReportLine(ByVal Data As String())
        Dim CurrentLine As String = Nothing
        For Each value As String In Data
            CurrentLine &= String.Format("""{0}"",", Replace(value, """", """"""))
        Next value
        If CurrentLine IsNot Nothing Then CurrentLine = CurrentLine.Remove(CurrentLine.Length - 1, 1)
        _reportLines.Add(CurrentLine)
    End Sub

#End Region

End Class
End Namespace
