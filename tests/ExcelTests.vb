Imports IXLAREN.excel

Public Class ExcelTests
    Inherits FolderTest

    <Fact>
    Public Sub ReadsASheetsCells()
        ' Row 2 has only two fields, and row 3 quotes a field that holds a comma.
        File.WriteAllText("book.csv", "name,qty,note" & vbCrLf & "pen,2" & vbCrLf & """Cohen, Dana"",3.5,x" & vbCrLf)
        Dim sheet = New reader(Path.Combine(Folder, "book.csv")).getSheet(1)
        Assert.Equal({1, 2, 3}, sheet.Keys)
        Assert.Equal({"name", "qty", "note"}, sheet(1).Values)
        ' Numbers come back as Double (2 reads as 2.0), and a field missing from a short row comes
        ' back as Nothing.
        Assert.Equal(New Object() {"pen", 2.0, Nothing}, sheet(2).Values)
        Assert.Equal(New Object() {"Cohen, Dana", 3.5, "x"}, sheet(3).Values)
    End Sub

    <Fact>
    Public Sub ReadsOnlyTheRowsAskedForAndFailsOnAMissingFile()
        File.WriteAllText("book.csv", "a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf)
        Dim book As New reader(Path.Combine(Folder, "book.csv"))
        ' The second argument is the first row to read, and lastRow given alone caps a read that
        ' starts at row 1.
        Assert.Equal({2, 3}, book.getSheet(1, 2).Keys)
        Assert.Equal({1, 2}, book.getSheet(1, lastRow:=2).Keys)
        ' A row past the end of the file still appears, holding a single Nothing.
        Assert.Equal(New Object() {Nothing}, book.getSheet(1, 4, 4)(4).Values)
        ' A first row after the last row gives an empty sheet.
        Assert.Empty(book.getSheet(1, 3, 2))
        Assert.Throws(Of FileNotFoundException)(Function() New reader(Path.Combine(Folder, "missing.csv")).getSheet(1))
    End Sub

End Class
