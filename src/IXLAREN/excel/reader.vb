' Reads one worksheet of an Excel workbook into a dictionary keyed by row number, each row mapping
' column numbers to cell values. Each call starts its own Excel instance, opens the file
' read-only, reads the rows, then closes the workbook and quits Excel.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel.XlDeleteShiftDirection
Namespace IXLAREN.excel
Public Class reader
    Private _fileName As String = Nothing

    Sub New(ByVal fileName As String)
        _fileName = fileName
    End Sub

    ''' <summary>
    ''' If firstRow is greater than lastRow, the loop never runs and the result is empty.
    ''' </summary>
    Public Function getSheet(ByVal sheet As Integer, Optional ByVal firstRow As Integer = 1, _
                             Optional ByVal lastRow As Integer = -1) As Dictionary(Of Integer, Dictionary(Of Integer, Object))

        Dim excelApp As Microsoft.Office.Interop.Excel.Application
        Dim WBook As Microsoft.Office.Interop.Excel.Workbook
        Dim WSheet As Microsoft.Office.Interop.Excel.Worksheet

        Dim sheetRows As Dictionary(Of Integer, Dictionary(Of Integer, Object)) = _
                New Dictionary(Of Integer, Dictionary(Of Integer, Object))

        excelApp = CreateObject("Excel.Application")
        ' The third argument of Open is ReadOnly, so the file is never written.
        WBook = excelApp.Workbooks.Open(_fileName, , True)
        WSheet = WBook.Sheets(sheet)

        ' A lastRow of -1 takes the used range's last row: its row count counts from its first row.
        If lastRow = -1 Then lastRow = WSheet.UsedRange.Row + WSheet.UsedRange.Rows.Count - 1

        ' Each row maps column numbers, over the used columns, to the cells' values.
        Dim lastColumn As Integer = WSheet.UsedRange.Columns.Count
        For row As Integer = firstRow To lastRow
            Dim cells As New Dictionary(Of Integer, Object)
            ' Columns run from 1 to the used range's column count, wherever that range starts.
            For column As Integer = 1 To lastColumn
                cells(column) = WSheet.Cells(row, column).Value
            Next
            sheetRows(row) = cells
        Next
        ' The workbook is closed before Quit so that Excel has no open workbook when it exits.
        WBook.Close()
        excelApp.Quit()

        Return sheetRows
    End Function
End Class
End Namespace
