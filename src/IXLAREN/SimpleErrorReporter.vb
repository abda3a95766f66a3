Namespace IXLAREN
Public Class SimpleErrorReporter

#Region "Variables"

    Private _Strings As New ArrayList()
    Private _Columns As New ArrayList()
    Private _defaultEncoding As System.Text.Encoding = System.Text.Encoding.Default

#End Region

#Region "Properties"

    Public ReadOnly Property errorsExists() As Boolean
        Get
            Return _Strings.Count > 0
        End Get
    End Property

#End Region

#Region "Create/Destroy"

    Public Sub New(Optional ByVal ColumnNames() As [String] = Nothing)
        If ColumnNames Is Nothing Then
            AddColumn(My.Resources.Resources.sError)
            AddColumn(My.Resources.Resources.sMoreInfo)
        Else
            For Each Value As [String] In ColumnNames
                AddColumn(Value)
            Next
        End If
    End Sub

#End Region

#Region "Functions"

    Sub AddColumn(ByVal ColumnName As [String])
        _Columns.Add(ColumnName)
    End Sub

    Sub AddColumns(ByRef ColumnNames As ArrayList)
        _Columns.AddRange(ColumnNames)
    End Sub

    Sub AddColumns(ByRef ColumnNames As [String]())
        _Columns.AddRange(ColumnNames)
    End Sub

    Sub removeAllColumns()
        _Columns.Clear()
    End Sub

    Sub clearReport()
        _Strings.Clear()
    End Sub

    Sub showReport(Optional ByVal encoding As System.Text.Encoding = Nothing)
        If Not errorsExists Then Exit Sub

        If Not (encoding Is Nothing) Then _defaultEncoding = encoding

        Dim Temp As [String] = Nothing
        Dim f As Integer = 0

        Do
            f = f + 1
            Temp = String.Format("{0}\{1:yyyy-MM-dd}-{2:0000}.csv", System.Environment.CurrentDirectory, Now, f)
        Loop Until Not System.IO.File.Exists(Temp)

        For Each C As [String] In _Columns
            System.IO.File.AppendAllText(Temp, C, _defaultEncoding)
            System.IO.File.AppendAllText(Temp, ",", _defaultEncoding)
        Next
        System.IO.File.AppendAllText(Temp, vbNewLine, _defaultEncoding)

        For Each R As [String] In _Strings
            System.IO.File.AppendAllText(Temp, R, _defaultEncoding)
            System.IO.File.AppendAllText(Temp, vbNewLine, _defaultEncoding)
        Next

        'Open the error report
        Main.Open_File(Temp)

    End Sub

    Public Sub AddReportLine(ByVal ParamArray rowData() As Object)
        Dim TempReport As [String] = Nothing
        Dim r As String
        Dim i As Integer

        For i = 0 To Microsoft.VisualBasic.UBound(rowData)
            If TempReport IsNot Nothing Then
                TempReport &= ","
            End If
            r = ""
            If Not (rowData(i) Is Nothing) Then
                r = rowData(i).ToString
            End If
            TempReport &= """" & Replace(r, """", """""") & """"
        Next
        _Strings.Add(TempReport)
    End Sub

    Public Sub AddReportLine(ByVal Data As [String]())
        Dim CurrentLine As [String] = Nothing
        For Each value As [String] In Data
            CurrentLine &= String.Format("""{0}"",", Replace(value, """", """"""))
        Next value
        If CurrentLine IsNot Nothing Then CurrentLine = CurrentLine.Remove(CurrentLine.Length - 1, 1)
        _Strings.Add(CurrentLine)
    End Sub

#End Region

End Class
End Namespace
