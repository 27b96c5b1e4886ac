Imports Cylaza.Sysatro.TallySDK
Imports Xunit

' Create, search, cancel and delete vouchers against the stand-in.
Public Class VoucherTests
    Inherits ServerTest

    ''' <summary>
    ''' VB runs field initialisers after the base constructor, so ServerTest has already started the
    ''' server and set Url when this tally is made.
    ''' </summary>
    Private ReadOnly Tally As TallyInterface = NewTally()

    Public Sub New()
        ' Each test starts with these two ledgers beside the server's own Cash; Receipt vouchers
        ' name them, and a voucher naming any ledger not held is rejected.
        Tally.CreateLedger(New List(Of Ledger) From {
            New Ledger With {.LedgerName = "Acme & Sons", .GroupName = "Sundry Debtors"},
            New Ledger With {.LedgerName = "City Bank", .GroupName = "Bank Accounts"}})
    End Sub

    Private Function CreateTwo() As VoucherResponse
        ' V1 and V2 both fall inside the range Search uses, and V2 is paid into Cash.
        Return Tally.CreateVoucher(New List(Of Voucher) From {Receipt("V1", #4/1/2026#, "Acme & Sons", "City Bank", 500), Receipt("V2", #4/20/2026#, "Acme & Sons", "Cash", 75.5)})
    End Function

    Private Function Search(Optional details As Boolean = False) As List(Of Voucher)
        ' Both ends of the range are inclusive on the server, and with details False the vouchers
        ' come back without items.
        Return Tally.SearchVoucher(#4/1/2026#, #4/30/2026#, details)
    End Function

    <Fact>
    Public Sub CreateVoucher_creates_then_alters_by_remote_id()
        Dim created = CreateTwo()
        Assert.True(created.Status, created.ErrorMessage)
        Assert.Equal(2, created.Created)

        ' Sending V1 again with a new date and amount matches the held voucher by its remote id,
        ' so it counts as altered and nothing is created.
        Dim altered = Tally.CreateVoucher(New List(Of Voucher) From {Receipt("V1", #4/2/2026#, "Acme & Sons", "City Bank", 600)})
        Assert.True(altered.Status)
        Assert.Equal({0, 1}, {altered.Created, altered.Altered})

        Dim creditNote = Receipt("V3", #4/3/2026#, "Acme & Sons", "City Bank", 20)
        ' Credit Note is one of the server's predefined voucher types, so this voucher is accepted
        ' like a receipt.
        creditNote.VoucherType = VoucherTypes.CreditNote
        Dim noted = Tally.CreateVoucher(New List(Of Voucher) From {creditNote})
        Assert.True(noted.Status, noted.ErrorMessage)
    End Sub

    <Fact>
    Public Sub CreateVoucher_reports_an_unknown_ledger_or_unbalanced_items()
        ' Nobody is not a held ledger, and the server's line error becomes the error message word
        ' for word.
        Dim unknown = Tally.CreateVoucher(New List(Of Voucher) From {Receipt("V1", #4/1/2026#, "Nobody", "City Bank", 500)})
        Assert.False(unknown.Status)
        Assert.Equal("Ledger 'Nobody' does not exist!", unknown.ErrorMessage)

        Dim unbalanced = Receipt("V2", #4/1/2026#, "Acme & Sons", "City Bank", 500)
        ' The bank debit drops to 400 while the credit stays 500, so the entries sum to 100 and
        ' the server rejects the voucher.
        unbalanced.VoucherItems(1).Amount = 400
        Dim response = Tally.CreateVoucher(New List(Of Voucher) From {unbalanced})
        Assert.False(response.Status)
        Assert.StartsWith("Voucher totals do not match!", response.ErrorMessage)
    End Sub

    <Fact>
    Public Sub SearchVoucher_returns_the_vouchers_dated_within_the_range()
        CreateTwo()
        ' V3 falls in the following month, outside the searched range, so only V1 and V2 are
        ' expected.
        Tally.CreateVoucher(New List(Of Voucher) From {Receipt("V3", #5/1/2026#, "Acme & Sons", "City Bank", 10)})

        Dim found = Search()

        ' Each GUID equals its remote id here, as the server takes REMOTEID for GUID when a
        ' created voucher carries no GUID.
        Assert.Equal({"V1|2026-04-01|R-V1|Ref V1|Received from Acme & Sons|V1|False", "V2|2026-04-20|R-V2|Ref V2|Received from Acme & Sons|V2|False"},
                     found.Select(Function(v) String.Join("|", v.RemoteId, v.VoucherDate.ToString("yyyy-MM-dd"), v.VoucherNumber, v.ReferenceNumber, v.Narration, v.GUID, v.IsCancelled)))
        ' Without details, no items are read, so each VoucherItems list is empty.
        Assert.All(found, Sub(v) Assert.Empty(v.VoucherItems))

        ' With the server stopped, SearchVoucher throws instead of returning an empty list.
        Server.Stop()
        Assert.ThrowsAny(Of Exception)(Function() Search())
    End Sub

    <Fact>
    Public Sub SearchVoucher_with_details_reads_back_what_CreateVoucher_wrote()
        Dim sent = Receipt("V1", #4/1/2026#, "Acme & Sons", "City Bank", 500)
        Tally.CreateVoucher(New List(Of Voucher) From {sent})

        Dim found = Assert.Single(Search(True))

        Assert.Equal("Receipt|Acme & Sons", found.VoucherTypeName & "|" & found.PartyName)
        Dim describe = Function(i As VoucherItem) String.Join("|", i.LedgerName, i.Amount, i.AmountType, i.IsPartyLedger, i.Narration)
        ' The same five fields of the sent and found items are compared in order, showing that the
        ' round trip keeps them.
        Assert.Equal(sent.VoucherItems.Select(describe), found.VoucherItems.Select(describe))
        ' Receipt never sets IsDeemedPositive, yet it reads back False for the credit party line
        ' and True for the debit bank line.
        Assert.Equal({False, True}, found.VoucherItems.Select(Function(i) i.IsDeemedPositive))
    End Sub

    <Fact>
    Public Sub CancelVoucher_cancels_or_deletes_a_found_voucher()
        CreateTwo()
        Dim found = Search()

        ' Passing True cancels instead of deleting, so the voucher stays in the register marked as
        ' cancelled.
        Dim cancelled = Tally.CancelVoucher(New List(Of Voucher) From {found(0)}, True)
        Assert.True(cancelled.Status, cancelled.ErrorMessage)
        Assert.Equal(1, cancelled.Cancelled)
        Assert.Equal({True, False}, Search().Select(Function(v) v.IsCancelled))

        ' Without the flag the voucher is deleted, so only V1 is left in the range.
        Assert.True(Tally.CancelVoucher(New List(Of Voucher) From {found(1)}).Status)
        Assert.Equal({"V1"}, Search().Select(Function(v) v.RemoteId))
    End Sub

    <Fact>
    Public Sub CancelVoucher_of_a_voucher_not_held_fails()
        ' Both ids are Missing, so the server's error, which quotes the remote id when there is
        ' one, reads the same either way.
        Dim response = Tally.CancelVoucher(New List(Of Voucher) From {New Voucher With {.RemoteId = "Missing", .GUID = "Missing"}})

        Assert.False(response.Status)
        Assert.Equal("Voucher 'Missing' does not exist!", response.ErrorMessage)
    End Sub

End Class
