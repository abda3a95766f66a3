' Stand-in for Microsoft Excel and its interop assembly, for machines without Excel.
' CreateObject("Excel.Application") finds Application by its ProgId. It opens a .csv file as a
' one-sheet workbook, as Excel does, and reads its cells: numbers as Double, text as String and
' empty cells as Nothing. Only the members that IXLAREN.excel.reader calls are here.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlDeleteShiftDirection
        xlShiftToLeft = -4159
        xlShiftUp = -4162
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks()

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Workbook
            If Not IO.Path.GetExtension(Filename).Equals(".csv", StringComparison.OrdinalIgnoreCase) Then
                Throw New COMException(String.Format("The stand-in opens only .csv files: {0}", Filename))
            End If
            Dim cells As New List(Of String())
            Using parser As New FileIO.TextFieldParser(Filename)
                parser.SetDelimiters(",")
                While Not parser.EndOfData
                    cells.Add(parser.ReadFields())
                End While
            End Using
            Return New Workbook(New Worksheet(cells))
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly _sheet As Worksheet

        Friend Sub New(ByVal sheet As Worksheet)
            _sheet = sheet
        End Sub

        ''' <summary>A .csv workbook has one sheet; indexes count from 1.</summary>
        Public ReadOnly Property Sheets(ByVal index As Integer) As Worksheet
            Get
                If index <> 1 Then Throw New COMException(String.Format("Invalid sheet index {0}", index))
                Return _sheet
            End Get
        End Property

        Public Sub Close()
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly _cells As List(Of String())

        Friend Sub New(ByVal cells As List(Of String()))
            _cells = cells
        End Sub

        Public ReadOnly Property UsedRange As Range
            Get
                Dim columns As Integer = 0
                For Each row As String() In _cells
                    columns = Math.Max(columns, row.Length)
                Next
                Return New Range(_cells, 1, 1, _cells.Count, columns)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(_cells, 1, 1, Integer.MaxValue, Integer.MaxValue)
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly _cells As List(Of String())
        Private ReadOnly _row, _column, _rows, _columns As Integer

        Friend Sub New(ByVal cells As List(Of String()), ByVal row As Integer, ByVal column As Integer, ByVal rows As Integer, ByVal columns As Integer)
            _cells = cells
            _row = row
            _column = column
            _rows = rows
            _columns = columns
        End Sub

        ''' <summary>The range as a set of rows: its Count is the number of rows.</summary>
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(_cells, _row, _column, _rows, 1)
            End Get
        End Property

        ''' <summary>The range as a set of columns: its Count is the number of columns.</summary>
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(_cells, _row, _column, 1, _columns)
            End Get
        End Property

        ''' <summary>The number of the range's first row.</summary>
        Public ReadOnly Property Row As Integer
            Get
                Return _row
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _rows * _columns
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal column As Integer) As Range
            Get
                Return New Range(_cells, _row + row - 1, _column + column - 1, 1, 1)
            End Get
        End Property

        ''' <summary>The value of the range's first cell.</summary>
        Public ReadOnly Property Value As Object
            Get
                If _row > _cells.Count OrElse _column > _cells(_row - 1).Length Then Return Nothing
                Dim text As String = _cells(_row - 1)(_column - 1)
                If text = "" Then Return Nothing
                Dim number As Double
                If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return number
                Return text
            End Get
        End Property
    End Class

End Namespace
