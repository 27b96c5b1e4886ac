Imports System.Xml
Imports System.Xml.Linq
Imports Cylaza.Sysatro.TallySDK
Imports Xunit

' The jobs that need no server, and the licence check in front of the others.
Public Class OfflineTests

    <Fact>
    Public Sub GetAllLedgersFromXml_reads_each_ledger_and_its_group()
        Dim export = "<ENVELOPE><BODY><IMPORTDATA><REQUESTDATA>" &
                     "<TALLYMESSAGE><LEDGER NAME=""Acme &amp; Sons""><PARENT>Sundry Debtors</PARENT></LEDGER></TALLYMESSAGE>" &
                     "<TALLYMESSAGE><LEDGER NAME=""City Bank""><PARENT>Bank Accounts</PARENT></LEDGER></TALLYMESSAGE>" &
                     "</REQUESTDATA></IMPORTDATA></BODY></ENVELOPE>"
        ' No URL is set and the instance is not passed through Licensed, so reading ledgers from
        ' given XML needs neither a server nor the licence check.
        Dim ledgers = New TallyInterface().GetAllLedgersFromXml(export)

        Assert.Equal({"Acme & Sons|Sundry Debtors", "City Bank|Bank Accounts"}, ledgers.Select(Function(l) l.LedgerName & "|" & l.GroupName))
        ' Text that is not XML ends in an XmlException or a subclass of it, which is what
        ' ThrowsAny allows.
        Assert.ThrowsAny(Of XmlException)(Function() New TallyInterface().GetAllLedgersFromXml("not xml"))
    End Sub

    <Fact>
    Public Sub CreateVoucher_in_xml_only_mode_returns_the_request()
        ' With the type set to Other, the request carries the given VoucherTypeName, Bank Receipt,
        ' where a predefined name would go, as the VOUCHERTYPENAME assert shows.
        Dim other = Receipt("V2", #4/2/2026#, "Supplier Ltd", "Cash", 75.5)
        other.VoucherType = VoucherTypes.Other
        other.VoucherTypeName = "Bank Receipt"
        ' With GenerateXMlonly set, no WebServiceUrl is given, and CreateVoucher returns the XML
        ' it would post in TallyXMLstring.
        Dim tally = Licensed(New TallyInterface With {.CompanyName = "Demo & Co", .GenerateXMlonly = True})

        Dim response = tally.CreateVoucher(New List(Of Voucher) From {Receipt("V1", #4/1/2026#, "Acme & Sons", "City Bank", 500), other})

        Assert.True(response.Status)
        ' A newline and two spaces before HEADER show that the returned XML is indented and not
        ' written on one line.
        Assert.Contains(vbLf & "  <HEADER>", response.TallyXMLstring)
        Dim vouchers = XDocument.Parse(response.TallyXMLstring)...<VOUCHER>.ToList()
        Assert.Equal({"Receipt", "Bank Receipt"}, vouchers.Select(Function(v) v.<VOUCHERTYPENAME>.Value))
        Dim entries = vouchers.SelectMany(Function(v) v.<LEDGERENTRIES.LIST>).ToList()
        ' Credit lines come out with ISDEEMEDPOSITIVE No and a positive amount, and debit lines
        ' with Yes and the amount negated, so each voucher sums to 0: 500 with -500, and 75.5 with
        ' -75.5.
        Assert.Equal({"Acme & Sons|No|500", "City Bank|Yes|-500", "Supplier Ltd|No|75.5", "Cash|Yes|-75.5"},
                     entries.Select(Function(e) e.<LEDGERNAME>.Value & "|" & e.<ISDEEMEDPOSITIVE>.Value & "|" & e.<AMOUNT>.Value))
        Assert.All(entries, Sub(e) Assert.Equal("Head Office", e...<COSTCENTREALLOCATIONS.LIST>.<NAME>.Value))
        Assert.Equal({"INV-V1", "INV-V2"}, entries...<BILLALLOCATIONS.LIST>.<NAME>.Select(Function(n) n.Value))
        ' Only the bank lines carry a bank allocation, and each holds that line's negated amount.
        Assert.Equal({"-500", "-75.5"}, entries...<BANKALLOCATIONS.LIST>.<AMOUNT>.Select(Function(n) n.Value))

        ' A voucher with a remote id but no type, date or items makes CreateVoucher fail with
        ' Status False and this message, not throw.
        Dim empty = tally.CreateVoucher(New List(Of Voucher) From {New Voucher With {.RemoteId = "V3"}})
        Assert.False(empty.Status)
        Assert.StartsWith("Error occured while retrive data from Tally.", empty.ErrorMessage)
    End Sub

    <Fact>
    Public Sub Licensed_jobs_refuse_a_wrong_authentication_id()
        ' Unlike NewTally, this instance is not passed through Licensed, so the licence check runs
        ' on the given ID.
        Dim tally As New TallyInterface With {.WebServiceUrl = "http://localhost:1", .CompanyName = "Demo & Co", .AuthenticationID = New String("0"c, 32)}

        ' GetAllLedgers throws on the rejected ID while CreateVoucher reports it in a failed
        ' response, and the message shows that the check, not the connection to port 1, caused the
        ' failure.
        Assert.Equal("Invalid Authentication ID", Assert.ThrowsAny(Of Exception)(Function() tally.GetAllLedgers()).Message)
        Dim response = tally.CreateVoucher(New List(Of Voucher) From {Receipt("V1", #4/1/2026#, "Acme & Sons", "City Bank", 500)})
        Assert.False(response.Status)
        Assert.Contains("Invalid Authentication ID", response.ErrorMessage)
    End Sub

End Class
