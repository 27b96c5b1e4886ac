Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Cylaza.Sysatro.TallySDK
Imports TallyServer

' Each test class that needs a server gets its own stand-in on a free port, stopped after each test.
Public MustInherit Class ServerTest
    Implements IDisposable

    Protected Const Company As String = "Demo & Co"
    ''' <summary>
    ''' Demo &amp; Co, the first name, becomes the server's active company; xUnit makes a new
    ''' instance for each test, so each test gets its own server and no data carries over.
    ''' </summary>
    Protected ReadOnly Server As New TallyXmlServer({Company, "Second Co"})
    Protected ReadOnly Url As String

    Protected Sub New()
        ' Binding to port 0 lets the system pick a free port, which is read and then released for
        ' the server to take.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server.Start(port)
        ' Url is what NewTally sets as WebServiceUrl and what raw requests in the tests post to.
        Url = "http://localhost:" & port
    End Sub

    Protected Function NewTally(Optional companyName As String = Company) As TallyInterface
        ' Every tally made here skips the licence check through Licensed, so the tests need no
        ' authentication ID.
        Return Licensed(New TallyInterface With {.WebServiceUrl = Url, .CompanyName = companyName})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls Dispose after each test, which closes that test's listener.
        Server.Stop()
    End Sub

End Class

Public Module TestHelper

    ' Tests begin behind the licence check: no key is made, the private flag is set instead.
    Public Function Licensed(tally As TallyInterface) As TallyInterface
        ' The private field _AuthIdValidated is set to True by reflection; if the field is
        ' renamed, GetField returns Nothing and the SetValue call throws a NullReferenceException.
        GetType(TallyInterface).GetField("_AuthIdValidated", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(tally, True)
        Return tally
    End Function

End Module

Public Module Vouchers

    ' A receipt: the party credited against a bill, the bank debited, each with a cost centre.
    Public Function Receipt(remoteId As String, voucherDate As Date, party As String, bank As String, amount As Double) As Voucher
        ' Every text value derives from remoteId, so V1 gives number R-V1, reference Ref V1, bill
        ' INV-V1 and cheque CHQ-V1, which lets tests match what they read back.
        Dim voucher As New Voucher With {.RemoteId = remoteId, .VoucherType = VoucherTypes.Receipt, .VoucherNumber = "R-" & remoteId,
            .ReferenceNumber = "Ref " & remoteId, .Narration = "Received from " & party, .VoucherDate = voucherDate}
        ' The party line is a credit and the bank line a debit of the same amount, so the voucher
        ' balances.
        Dim partyItem As New VoucherItem With {.LedgerName = party, .Amount = amount, .AmountType = AmountType.Credit, .IsPartyLedger = True, .Narration = "against bill"}
        partyItem.BillReferenceList.Add(New VoucherBillReference With {.BillReference = "INV-" & remoteId, .ReferenceType = BillReferenceType.AgstRef, .Amount = amount})
        partyItem.CostCentreList.Add(New VoucherConstCentre With {.CostCentreName = "Head Office", .Amount = amount})
        Dim bankItem As New VoucherItem With {.LedgerName = bank, .Amount = amount, .AmountType = AmountType.Debit, .Narration = "cheque"}
        ' The allocation names the party, and its BankName is always City Bank, whichever bank
        ' ledger is passed.
        bankItem.BankAllocationList.Add(New VoucherBankAllocation With {.BankAllocationName = party, .InstrumentDate = voucherDate, .InstrumentNo = "CHQ-" & remoteId,
            .BankName = "City Bank", .BankBranchName = "Main", .TransactionType = "Cheque", .Amount = amount})
        bankItem.CostCentreList.Add(New VoucherConstCentre With {.CostCentreName = "Head Office", .Amount = amount})
        ' Items go party first, then bank, and tests read them back in this order.
        voucher.VoucherItems.AddRange({partyItem, bankItem})
        Return voucher
    End Function

End Module
