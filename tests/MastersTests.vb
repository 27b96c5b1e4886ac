Imports System.IO
Imports System.Net
Imports Cylaza.Sysatro.TallySDK
Imports Xunit

' Connect, companies, groups, ledgers, filters, cost centres and the debug log against the stand-in.
Public Class MastersTests
    Inherits ServerTest

    ''' <summary>
    ''' Each argument is "name|group" split on the bar, so "City Bank|Bank Accounts" gives a ledger
    ''' City Bank under Bank Accounts; an argument with no bar throws IndexOutOfRangeException.
    ''' </summary>
    Private Function CreateLedgers(tally As TallyInterface, ParamArray nameAndGroup As String()) As VoucherResponse
        Return tally.CreateLedger(nameAndGroup.Select(Function(s) New Ledger With {.LedgerName = s.Split("|"c)(0), .GroupName = s.Split("|"c)(1)}).ToList())
    End Function

    <Fact>
    Public Sub Connect_reaches_the_server()
        Assert.True(NewTally().Connect())
    End Sub

    <Fact>
    Public Sub Connect_fails_without_a_server_and_throws_without_settings()
        Dim tally = NewTally()
        ' Stopping the server closes its listener, so Connect reports False instead of throwing,
        ' while the two checks below show that missing settings throw with these messages.
        Server.Stop()
        Assert.False(tally.Connect())
        Assert.Equal("Web Service url not specified.", Assert.ThrowsAny(Of Exception)(Function() New TallyInterface With {.CompanyName = Company}.Connect()).Message)
        ' NewTally with an empty name still sets the URL, so only the missing company is reported.
        Assert.Equal("Company Not Specified.", Assert.ThrowsAny(Of Exception)(Function() NewTally("").Connect()).Message)
    End Sub

    <Fact>
    Public Sub GetAllCompanies_lists_every_open_company()
        ' The server was given these two companies in this order by ServerTest and lists them from
        ' its company keys.
        Assert.Equal({"Demo & Co", "Second Co"}, NewTally().GetAllCompanies())
    End Sub

    <Fact>
    Public Sub CreateGroups_then_GetAllGroups_lists_them_with_their_parents()
        Dim tally = NewTally()
        Dim status = tally.CreateGroups(New List(Of LedgerGroup) From {
            New LedgerGroup With {.GroupName = "Regions & Areas"},
            New LedgerGroup With {.GroupName = "Local Debtors", .ParentGroupName = "Sundry Debtors"}})

        Assert.Equal(2, status.Created)
        Assert.Empty(status.LineErrors)
        Dim groups = tally.GetAllGroups().Select(Function(g) g.GroupName & "|" & g.ParentGroupName)
        ' A group with no parent comes back with an empty ParentGroupName, so its joined text ends
        ' at the bar.
        Assert.Contains("Regions & Areas|", groups)
        Assert.Contains("Local Debtors|Sundry Debtors", groups)
    End Sub

    <Fact>
    Public Sub CreateGroups_reports_a_missing_parent_as_a_line_error()
        ' The server checks each master's PARENT against the groups it holds and adds a line error
        ' in place of creating one whose parent is unknown.
        Dim status = NewTally().CreateGroups(New List(Of LedgerGroup) From {New LedgerGroup With {.GroupName = "Orphans", .ParentGroupName = "No Such Group"}})

        Assert.Equal(0, status.Created)
        Assert.Contains("No Such Group", Assert.Single(status.LineErrors))
    End Sub

    <Fact>
    Public Sub CreateLedger_then_GetAllLedgers_lists_them_with_their_groups()
        Dim tally = NewTally()
        Dim response = CreateLedgers(tally, "Acme & Sons|Sundry Debtors", "City Bank|Bank Accounts")

        Assert.True(response.Status)
        Assert.Equal(2, response.Created)
        ' Cash comes first because each server company starts with that ledger under Cash-in-Hand,
        ' and the new ledgers follow in the order they were sent.
        Assert.Equal({"Cash|Cash-in-Hand", "Acme & Sons|Sundry Debtors", "City Bank|Bank Accounts"}, tally.GetAllLedgers().Select(Function(l) l.LedgerName & "|" & l.GroupName))
    End Sub

    <Fact>
    Public Sub CreateLedger_for_a_company_not_open_gives_a_friendly_error()
        ' Closed Co is not among the server's companies, so the server answers with its
        ' SVCurrentCompany line error, and this is the text the library makes of it.
        Dim response = CreateLedgers(NewTally("Closed Co"), "City Bank|Bank Accounts")

        Assert.False(response.Status)
        Assert.Equal("Company [Closed Co] is not logged in Tally.", response.FriendlyErrorMessage)
    End Sub

    <Fact>
    Public Sub GetAllLedgers_with_a_filter_returns_the_ledgers_of_its_groups()
        Dim tally = NewTally()
        ' Local Debtors sits under Sundry Debtors, so the Debtors filter finds Acme & Sons only by
        ' walking the parent chain in IsUnder.
        tally.CreateGroups(New List(Of LedgerGroup) From {New LedgerGroup With {.GroupName = "Local Debtors", .ParentGroupName = "Sundry Debtors"}})
        ' Freight and Interest sit under the Direct groups and are still caught by the expense and
        ' income filters, while Goods Sold under Sales Accounts matches no filter but All.
        Assert.True(CreateLedgers(tally, "Acme & Sons|Local Debtors", "Supplier Ltd|Sundry Creditors", "City Bank|Bank Accounts", "Overdraft|Bank OD A/c",
                                  "Rent|Indirect Expenses", "Freight|Direct Expenses", "Commission|Indirect Incomes", "Interest|Direct Incomes", "Goods Sold|Sales Accounts").Status)
        Dim expected As New Dictionary(Of LedgerFilterTypes, String) From {
            {LedgerFilterTypes.Cash, "Cash"}, {LedgerFilterTypes.Bank, "City Bank,Overdraft"}, {LedgerFilterTypes.CashBank, "Cash,City Bank,Overdraft"},
            {LedgerFilterTypes.Debtors, "Acme & Sons"}, {LedgerFilterTypes.Creditors, "Supplier Ltd"}, {LedgerFilterTypes.Expense, "Rent,Freight"},
            {LedgerFilterTypes.Income, "Commission,Interest"},
            {LedgerFilterTypes.All, "Cash,Acme & Sons,Supplier Ltd,City Bank,Overdraft,Rent,Freight,Commission,Interest,Goods Sold"}}

        ' This check fails if a LedgerFilterTypes member is added, removed or reordered without
        ' updating the table, so every filter stays covered.
        Assert.Equal([Enum].GetNames(GetType(LedgerFilterTypes)), expected.Keys.Select(Function(k) k.ToString()))
        For Each pair In expected
            ' Key and names go into one string so that a failure shows which filter gave which
            ' list; names come in the server's ledger order, Cash first.
            Assert.Equal(pair.Key & ": " & pair.Value, pair.Key & ": " & String.Join(",", tally.GetAllLedgers(pair.Key).Select(Function(l) l.LedgerName)))
        Next
    End Sub

    <Fact>
    Public Sub GetAllCostCentres_lists_the_cost_centres_with_their_categories()
        ' The library creates no cost centres, so they are imported as Tally's own screens would.
        Using client As New WebClient()
            ' The ampersand is escaped as &amp; in the raw XML, and the parsed name Works & Yard
            ' is what the server stores and returns.
            client.UploadString(Url, "<ENVELOPE><HEADER><TALLYREQUEST>Import Data</TALLYREQUEST></HEADER><BODY><IMPORTDATA><REQUESTDESC><REPORTNAME>All Masters</REPORTNAME></REQUESTDESC>" &
                                "<REQUESTDATA><TALLYMESSAGE><COSTCENTRE NAME=""Head Office""><CATEGORY>Primary Cost Category</CATEGORY></COSTCENTRE>" &
                                "<COSTCENTRE NAME=""Works &amp; Yard""><CATEGORY>Sites</CATEGORY></COSTCENTRE></TALLYMESSAGE></REQUESTDATA></IMPORTDATA></BODY></ENVELOPE>")
        End Using

        ' Cost centres come back in the order they were imported.
        Assert.Equal({"Head Office|Primary Cost Category", "Works & Yard|Sites"}, NewTally().GetAllCostCentres().Select(Function(c) c.CostCentreName & "|" & c.CostCentreCategory))
    End Sub

    <Fact>
    Public Sub Debug_logs_each_request_and_response()
        ' A fresh folder under the temp path keeps this run's log apart, and the trailing
        ' separator is needed because the test appends Logs.txt to it directly.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Dim tally = NewTally()
        tally.LogPath = folder
        tally.Debug = True

        tally.GetAllLedgers()

        Dim log = File.ReadAllText(folder & "Logs.txt")
        ' The folder is removed before any assert runs, so a failed assert leaves no files behind.
        Directory.Delete(folder, True)
        Assert.Contains("Request : ", log)
        Assert.Contains("<REPORTNAME>List of Accounts</REPORTNAME>", log)
        Assert.Contains("Response : ", log)
        ' This text comes from the server's answer, since its Cash ledger has Cash-in-Hand as
        ' PARENT, so it shows that the response was logged and not only the request.
        Assert.Contains("<PARENT>Cash-in-Hand</PARENT>", log)
    End Sub

End Class
