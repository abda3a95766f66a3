' Part of the SQL Server stand-in: a statement's result set as TDS COLMETADATA and ROW tokens.
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>A column; its SQL Server type comes from the declared type, or else from the values.</summary>
Class Column
    Public Name As String
    Public Type As String
    Public Scale As Integer = 0

    Sub New(ByVal name As String, ByVal declared As String)
        Me.Name = name
        Dim m As Match = Regex.Match(If(declared, "").ToLowerInvariant(), "^\s*(\w+)(?:\s*\(\s*\d+\s*(?:,\s*(\d+))?)?")
        Select Case m.Groups(1).Value
            Case "int", "integer" : Type = "int"
            Case "smallint", "bigint", "float", "money", "datetime" : Type = m.Groups(1).Value
            ' real goes out as an 8-byte float in this stub, while SQL Server's real is a 4-byte
            ' float.
            Case "real", "double" : Type = "float"
            Case "decimal", "numeric"
                Type = "decimal"
                If m.Groups(2).Success Then Scale = Integer.Parse(m.Groups(2).Value)
            ' A date column is described and sent as datetime here, time part and all, while SQL
            ' Server has a separate date type with no time.
            Case "date" : Type = "datetime"
            ' char, varchar and text come back as Unicode nvarchar in this stub, while SQL Server
            ' keeps them non-Unicode and treats text and ntext as types of their own.
            Case "nvarchar", "varchar", "nchar", "char", "text", "ntext" : Type = "nvarchar"
        End Select
    End Sub

    ''' <summary>Types a column with no declared type from its values.</summary>
    Sub TypeFromValues(ByVal rows As List(Of Object()), ByVal index As Integer)
        If Type IsNot Nothing Then Return
        Dim values = rows.Select(Function(r) r(index)).Where(Function(v) v IsNot Nothing).ToList()
        If values.Count = 0 OrElse values.Any(Function(v) TypeOf v Is String) Then
            Type = "nvarchar"
        ElseIf values.Any(Function(v) TypeOf v Is Double) Then
            Type = "float"
        ElseIf values.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue) Then
            Type = "int"
        Else
            Type = "bigint"
        End If
    End Sub

    Sub WriteMetadata(ByVal w As BinaryWriter)
        w.Write(0)
        w.Write(CUShort(1))
        Select Case Type
            Case "int" : w.Write(New Byte() {&H26, 4})
            Case "smallint" : w.Write(New Byte() {&H26, 2})
            Case "bigint" : w.Write(New Byte() {&H26, 8})
            Case "float" : w.Write(New Byte() {&H6D, 8})
            Case "money" : w.Write(New Byte() {&H6E, 8})
            Case "datetime" : w.Write(New Byte() {&H6F, 8})
            ' Precision is always sent as 38 here, whatever was declared, while SQL Server reports
            ' the column's declared precision.
            Case "decimal" : w.Write(New Byte() {&H6A, 17, 38, CByte(Scale)})
            Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF, &H9, &H4, &HD0, &H0, &H34})
        End Select
        w.Write(CByte(Name.Length))
        w.Write(Encoding.Unicode.GetBytes(Name))
    End Sub

    Sub WriteValue(ByVal w As BinaryWriter, ByVal value As Object)
        If value Is Nothing Then
            If Type = "nvarchar" Then w.Write(ULong.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case Type
            Case "int" : w.Write(CByte(4)) : w.Write(CInt(Number(value)))
            Case "smallint" : w.Write(CByte(2)) : w.Write(CShort(Number(value)))
            Case "bigint" : w.Write(CByte(8)) : w.Write(CLng(Number(value)))
            Case "float" : w.Write(CByte(8)) : w.Write(CDbl(Number(value)))
            Case "money"
                Dim units As Long = CLng(Math.Round(CDec(Number(value)) * 10000D))
                w.Write(CByte(8)) : w.Write(CInt(units >> 32)) : w.Write(CUInt(units And &HFFFFFFFFL))
            Case "decimal"
                Dim amount As Decimal = Math.Round(CDec(Number(value)), Scale, MidpointRounding.AwayFromZero)
                Dim magnitude As Byte() = New BigInteger(Math.Abs(amount) * CDec(Math.Pow(10, Scale))).ToByteArray()
                w.Write(CByte(17)) : w.Write(CByte(If(amount < 0, 0, 1)))
                Dim digits(15) As Byte
                Array.Copy(magnitude, digits, Math.Min(16, magnitude.Length))
                w.Write(digits)
            Case "datetime"
                Dim time As DateTime = If(TypeOf value Is String, DateTime.Parse(CStr(value), CultureInfo.InvariantCulture), DateTime.FromOADate(CDbl(value)))
                w.Write(CByte(8))
                w.Write(CInt((time.Date - New DateTime(1900, 1, 1)).TotalDays))
                w.Write(CUInt(Math.Round(time.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Else
                Dim text As Byte() = Encoding.Unicode.GetBytes(If(TypeOf value Is Double, CDbl(value).ToString("R", CultureInfo.InvariantCulture), value.ToString()))
                w.Write(CULng(text.Length))
                If text.Length > 0 Then w.Write(text.Length) : w.Write(text)
                w.Write(0)
        End Select
    End Sub

    ''' <summary>A value as a number; text that is no number fails, as SQL Server's conversion does.</summary>
    Private Function Number(ByVal value As Object) As Object
        If Not TypeOf value Is String Then Return value
        Dim parsed As Decimal
        If Decimal.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, parsed) Then Return parsed
        Throw New Exception(String.Format("Conversion failed when converting the value '{0}' to data type {1}.", value, Type))
    End Function
End Class

''' <summary>The rows of one statement, or only its row count when it returns no columns.</summary>
Class ResultSet
    Public Columns As List(Of Column)
    Public Rows As New List(Of Object())
    Public Count As Long? = Nothing

    ''' <summary>Writes COLMETADATA and a ROW token per row; a value that does not convert throws first.</summary>
    Sub Write(ByVal w As BinaryWriter)
        Dim tokens As New MemoryStream()
        Dim t As New BinaryWriter(tokens)
        t.Write(CByte(&H81))
        t.Write(CUShort(Columns.Count))
        For i As Integer = 0 To Columns.Count - 1
            Columns(i).TypeFromValues(Rows, i)
            Columns(i).WriteMetadata(t)
        Next
        For Each row As Object() In Rows
            t.Write(CByte(&HD1))
            For i As Integer = 0 To Columns.Count - 1
                Columns(i).WriteValue(t, row(i))
            Next
        Next
        w.Write(tokens.ToArray())
    End Sub
End Class
