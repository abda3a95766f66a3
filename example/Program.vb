' Prints a query on a SQL Server database as a CSV report, or with --html as an HTML table.
Module Program
    Sub Main(ByVal args As String())
        If args.Length < 5 Then
            Console.WriteLine("Usage: Example.exe SERVER DATABASE USER PASSWORD QUERY [--html]")
            Return
        End If
        Dim report As New IXLAREN.Reporter(args(0), args(1), False, args(2), args(3))
        If args.Length > 5 AndAlso args(5) = "--html" Then
            Console.WriteLine(report.Get_Query_As_HTML(args(4)))
        Else
            Console.WriteLine(report.Get_Query_As_CSV(args(4)))
        End If
    End Sub
End Module
