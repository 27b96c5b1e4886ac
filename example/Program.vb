' Uses the library against a Tally XML server: Program <WebServiceUrl> <CompanyName> <AuthenticationID>
Imports Cylaza.Sysatro.TallySDK

Module Program

    Sub Main(args As String())
        ' Three positional arguments are required; with fewer, the program prints its usage and
        ' exits with code 2 before it makes any request.
        If args.Length < 3 Then
            Console.WriteLine("usage: Example <WebServiceUrl> <CompanyName> <AuthenticationID>")
            Environment.Exit(2)
        End If
        Dim tally As New TallyInterface With {.WebServiceUrl = args(0), .CompanyName = args(1), .AuthenticationID = args(2)}
        Try
            Console.WriteLine("Connect: " & tally.Connect())

            ' The second ledger carries an opening balance of 1000, while the first keeps the
            ' Double default of 0.
            Dim ledgers As New List(Of Ledger) From {
                New Ledger With {.LedgerName = "Acme & Sons", .GroupName = "Sundry Debtors"},
                New Ledger With {.LedgerName = "City Bank", .GroupName = "Bank Accounts", .OpeningBalance = 1000}}
            Dim created = tally.CreateLedger(ledgers)
            ' Status picks the line: on success it shows the created and altered counts, and
            ' otherwise the error text from the response.
            Console.WriteLine("CreateLedger: " & If(created.Status, "created " & created.Created & ", altered " & created.Altered, created.ErrorMessage))

            Console.WriteLine("GetAllCompanies: " & String.Join(", ", tally.GetAllCompanies()))

            Console.WriteLine("GetAllLedgers:")
            For Each ledger In tally.GetAllLedgers()
                Console.WriteLine("  " & ledger.LedgerName & " (" & ledger.GroupName & ")")
            Next
        Catch ex As Exception
            ' An exception from any call above skips the remaining steps, and only its message is
            ' printed.
            Console.WriteLine(ex.Message)
        End Try
    End Sub

End Module
