' A stand-in for Tally's XML server, not Tally itself. It answers the XML envelopes that
' TallyInterface posts, on localhost only, and keeps each company's groups, ledgers, cost
' centres and vouchers in memory: every answer is computed from what it holds.
Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Public Class TallyXmlServer

    ' Tally's predefined groups, each with its parent ("" for a primary group).
    Private Shared ReadOnly PredefinedGroups As String(,) = {
        {"Branch / Divisions", ""}, {"Capital Account", ""}, {"Current Assets", ""}, {"Current Liabilities", ""},
        {"Direct Expenses", ""}, {"Direct Incomes", ""}, {"Fixed Assets", ""}, {"Indirect Expenses", ""},
        {"Indirect Incomes", ""}, {"Investments", ""}, {"Loans (Liability)", ""}, {"Misc. Expenses (ASSET)", ""},
        {"Purchase Accounts", ""}, {"Sales Accounts", ""}, {"Suspense A/c", ""},
        {"Bank Accounts", "Current Assets"}, {"Bank OD A/c", "Loans (Liability)"}, {"Cash-in-Hand", "Current Assets"},
        {"Deposits (Asset)", "Current Assets"}, {"Duties & Taxes", "Current Liabilities"},
        {"Loans & Advances (Asset)", "Current Assets"}, {"Provisions", "Current Liabilities"},
        {"Reserves & Surplus", "Capital Account"}, {"Secured Loans", "Loans (Liability)"},
        {"Stock-in-Hand", "Current Assets"}, {"Sundry Creditors", "Current Liabilities"},
        {"Sundry Debtors", "Current Assets"}, {"Unsecured Loans", "Loans (Liability)"}}

    ' Tally's predefined voucher types.
    Private Shared ReadOnly PredefinedVoucherTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "Contra", "Credit Note", "Debit Note", "Delivery Note", "Journal", "Memorandum", "Payment", "Physical Stock",
        "Purchase", "Purchase Order", "Receipt", "Receipt Note", "Rejections In", "Rejections Out",
        "Reversing Journal", "Sales", "Sales Order", "Stock Journal"}

    ' The groups that a filter formula names as $$GroupX.
    Private Shared ReadOnly FormulaGroups As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Cash", "Cash-in-Hand"}, {"Bank", "Bank Accounts"}, {"BankOD", "Bank OD A/c"},
        {"SundryDebtors", "Sundry Debtors"}, {"SundryCreditors", "Sundry Creditors"},
        {"DirectExpenses", "Direct Expenses"}, {"IndirectExpenses", "Indirect Expenses"},
        {"DirectIncomes", "Direct Incomes"}, {"IndirectIncomes", "Indirect Incomes"}}

    Private Class Company
        ' Masters are kept as the elements they were imported as, by name.
        Public Groups As New Dictionary(Of String, XElement)(StringComparer.OrdinalIgnoreCase)
        Public Ledgers As New Dictionary(Of String, XElement)(StringComparer.OrdinalIgnoreCase)
        Public CostCentres As New Dictionary(Of String, XElement)(StringComparer.OrdinalIgnoreCase)
        Public Vouchers As New List(Of XElement)
        Public LastId As Integer

        Public Sub New()
            For i = 0 To PredefinedGroups.GetUpperBound(0)
                Groups(PredefinedGroups(i, 0)) = <GROUP NAME=<%= PredefinedGroups(i, 0) %>><PARENT><%= PredefinedGroups(i, 1) %></PARENT></GROUP>
            Next
            ' Only Cash is added here, while a new Tally company also starts with a Profit & Loss
            ' A/c ledger, so this stub never lists that ledger.
            Ledgers("Cash") = <LEDGER NAME="Cash"><PARENT>Cash-in-Hand</PARENT><OPENINGBALANCE>0</OPENINGBALANCE></LEDGER>
        End Sub

        ' True when the group is the target or lies below it.
        Public Function IsUnder(group As String, target As String) As Boolean
            For i = 0 To Groups.Count
                If String.Equals(group, target, StringComparison.OrdinalIgnoreCase) Then Return True
                If Not Groups.ContainsKey(group) Then Return False
                group = Groups(group).<PARENT>.Value
            Next
            Return False
        End Function
    End Class

    Private Class ImportResult
        Public Errors As New List(Of String)
        Public Created, Altered, Deleted, Cancelled, LastVchId, LastMid As Integer

        Public Function ToResponse() As XElement
            Return <RESPONSE>
                       <%= Errors.Select(Function(e) <LINEERROR><%= e %></LINEERROR>) %>
                       <CREATED><%= Created %></CREATED>
                       <ALTERED><%= Altered %></ALTERED>
                       <DELETED><%= Deleted %></DELETED>
                       <LASTVCHID><%= LastVchId %></LASTVCHID>
                       <LASTMID><%= LastMid %></LASTMID>
                       <COMBINED>0</COMBINED>
                       <IGNORED>0</IGNORED>
                       <ERRORS><%= Errors.Count %></ERRORS>
                       <CANCELLED><%= Cancelled %></CANCELLED>
                   </RESPONSE>
        End Function
    End Class

    Private ReadOnly Companies As New Dictionary(Of String, Company)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly ActiveCompany As String
    Private ReadOnly Listener As New HttpListener()

    ''' <summary>
    ''' The companies that are open, the first being the active one.
    ''' </summary>
    Public Sub New(companyNames As IEnumerable(Of String))
        For Each name In companyNames
            Companies(name) = New Company()
        Next
        ActiveCompany = companyNames.First()
    End Sub

    Public Sub Start(port As Integer)
        Listener.Prefixes.Add("http://localhost:" & port & "/")
        Listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    ' Answers one request at a time, so the data needs no locking.
    Private Sub Serve()
        While Listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim answer As XElement
            Try
                Using reader As New IO.StreamReader(context.Request.InputStream, Text.Encoding.UTF8)
                    answer = Handle(reader.ReadToEnd())
                End Using
            Catch ex As Exception
                answer = LineError(ex.Message)
            End Try
            Dim bytes = Text.Encoding.UTF8.GetBytes(answer.ToString())
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Handle(body As String) As XElement
        If body.Trim() = "" Then Return <RESPONSE>Tally XML server stand-in is running</RESPONSE>
        Dim doc = XDocument.Parse(body)
        Dim request = If(doc...<TALLYREQUEST>.Value, "").Trim().ToUpperInvariant().Split(" "c)(0)
        Dim name = If(If(doc...<ID>.Value, doc...<REPORTNAME>.Value), "").Trim()
        Dim companyName = If(doc...<SVCURRENTCOMPANY>.Value, ActiveCompany).Trim()
        Dim c As Company = Nothing
        If Not Companies.TryGetValue(companyName, c) Then Return LineError("Could not set 'SVCurrentCompany' to '" & companyName & "'")

        Select Case request & ":" & name
            Case "EXPORT:List of Companies"
                Return <ENVELOPE><COMPANYNAME.LIST><%= Companies.Keys.Select(Function(n) <COMPANYNAME><%= n %></COMPANYNAME>) %></COMPANYNAME.LIST></ENVELOPE>
            Case "IMPORT:All Masters"
                Return ImportMasters(doc, c)
            Case "IMPORT:Vouchers"
                Return ImportVouchers(doc, c)
            Case "EXPORT:List of Accounts"
                Return <ENVELOPE><BODY><IMPORTDATA><REQUESTDATA>
                           <%= c.Groups.Values.Concat(c.Ledgers.Values).Select(Function(m) <TALLYMESSAGE><%= New XElement(m) %></TALLYMESSAGE>) %>
                       </REQUESTDATA></IMPORTDATA></BODY></ENVELOPE>
            Case "EXPORT:FilteredLedgers"
                Return FilteredLedgers(doc, c)
            Case "EXPORT:Cost Centre VchSRC"
                Return <ENVELOPE><BODY><DATA><COLLECTION><%= c.CostCentres.Values.Select(Function(m) New XElement(m)) %></COLLECTION></DATA></BODY></ENVELOPE>
            Case "EXPORT:Voucher Register"
                Dim fromDate = Date.ParseExact(doc...<SVFROMDATE>.Value.Trim(), "dd-MMM-yyyy", CultureInfo.InvariantCulture)
                Dim toDate = Date.ParseExact(doc...<SVTODATE>.Value.Trim(), "dd-MMM-yyyy", CultureInfo.InvariantCulture)
                Return <ENVELOPE><BODY><DATA>
                           <%= c.Vouchers.Where(Function(v) DateOf(v) >= fromDate AndAlso DateOf(v) <= toDate).Select(Function(v) <TALLYMESSAGE><%= New XElement(v) %></TALLYMESSAGE>) %>
                       </DATA></BODY></ENVELOPE>
            ' Any other request gets this line error here, while Tally answers many more reports
            ' and collections.
            Case Else
                Return LineError("Unknown request: " & request & " '" & name & "'")
        End Select
    End Function

    ' GROUP, LEDGER and COSTCENTRE: one of a name already held is altered, else created.
    Private Function ImportMasters(doc As XDocument, c As Company) As XElement
        Dim r As New ImportResult
        For Each master In doc...<TALLYMESSAGE>.Elements()
            Dim held As Dictionary(Of String, XElement)
            Select Case master.Name.LocalName
                Case "GROUP" : held = c.Groups
                Case "LEDGER" : held = c.Ledgers
                Case "COSTCENTRE" : held = c.CostCentres
                Case Else
                    r.Errors.Add("Unknown master '" & master.Name.LocalName & "'")
                    Continue For
            End Select
            Dim parent = master.<PARENT>.Value
            If held IsNot c.CostCentres AndAlso Not (held Is c.Groups AndAlso parent = "") AndAlso Not c.Groups.ContainsKey(parent) Then
                r.Errors.Add("Group '" & parent & "' does not exist!")
                Continue For
            End If
            If held.ContainsKey(master.@NAME) Then r.Altered += 1 Else r.Created += 1
            held(master.@NAME) = New XElement(master)
            c.LastId += 1
            r.LastMid = c.LastId
        Next
        Return r.ToResponse()
    End Function

    ' Ledgers passing the FILTER: the SYSTEM formula of that name, its $$IsLedOfGrp terms joined by OR.
    Private Function FilteredLedgers(doc As XDocument, c As Company) As XElement
        Dim filter = doc...<FILTER>.Value.Trim()
        Dim groups As New List(Of String)
        If filter <> "" Then
            Dim formula = doc...<SYSTEM>.FirstOrDefault(Function(s) s.@TYPE = "Formulae" AndAlso s.@NAME = filter)
            If formula Is Nothing Then Return LineError("Formula '" & filter & "' does not exist!")
            ' Only $$IsLedOfGrp terms whose group appears in FormulaGroups are read, and the rest
            ' of the formula is ignored, while Tally evaluates the whole TDL formula; an unlisted
            ' group name throws here and comes back as a line error.
            For Each term As Match In Regex.Matches(formula.Value, "\$\$IsLedOfGrp:\$Name:\$\$Group(\w+)", RegexOptions.IgnoreCase)
                groups.Add(FormulaGroups(term.Groups(1).Value))
            Next
        End If
        Dim passing = c.Ledgers.Values.Where(Function(l) filter = "" OrElse groups.Any(Function(g) c.IsUnder(l.<PARENT>.Value, g)))
        Return <ENVELOPE><BODY><DATA><COLLECTION><%= passing.Select(Function(l) New XElement(l)) %></COLLECTION></DATA></BODY></ENVELOPE>
    End Function

    ' A VCHTYPE must be a predefined type. ACTION Create adds or alters a voucher; Cancel and Delete
    ' find it by REMOTEID or else GUID.
    Private Function ImportVouchers(doc As XDocument, c As Company) As XElement
        Dim r As New ImportResult
        For Each voucher In doc...<VOUCHER>
            Dim action = If(voucher.@ACTION, "").ToUpperInvariant()
            Dim remoteId = If(voucher.@REMOTEID, "")
            Dim vchGuid = If(voucher.<GUID>.Value, "").Trim()
            Dim held = c.Vouchers.FirstOrDefault(Function(v) remoteId <> "" AndAlso v.@REMOTEID = remoteId)
            If held Is Nothing Then held = c.Vouchers.FirstOrDefault(Function(v) vchGuid <> "" AndAlso v.<GUID>.Value = vchGuid)
            ' Only predefined voucher types are accepted here, while Tally also imports vouchers
            ' of user-defined types.
            If Not PredefinedVoucherTypes.Contains(If(voucher.@VCHTYPE, "")) Then
                r.Errors.Add("Voucher type '" & voucher.@VCHTYPE & "' does not exist!")
            ElseIf action = "CREATE" Then
                Dim unknown = voucher.<LEDGERENTRIES.LIST>.<LEDGERNAME>.Select(Function(n) n.Value).FirstOrDefault(Function(n) Not c.Ledgers.ContainsKey(n))
                Dim total = voucher.<LEDGERENTRIES.LIST>.<AMOUNT>.Sum(Function(a) Val(a.Value))
                If unknown IsNot Nothing Then
                    r.Errors.Add("Ledger '" & unknown & "' does not exist!")
                ElseIf Math.Round(total, 2) <> 0 Then
                    r.Errors.Add("Voucher totals do not match! Difference: " & total.ToString(CultureInfo.InvariantCulture))
                Else
                    DateOf(voucher)
                    Dim stored As New XElement(voucher)
                    If held Is Nothing Then
                        c.LastId += 1
                        r.Created += 1
                        stored.SetElementValue("MASTERID", c.LastId)
                        If vchGuid = "" Then vchGuid = If(remoteId <> "", remoteId, Guid.NewGuid().ToString())
                        c.Vouchers.Add(stored)
                    Else
                        r.Altered += 1
                        stored.SetElementValue("MASTERID", held.<MASTERID>.Value)
                        vchGuid = held.<GUID>.Value
                        c.Vouchers(c.Vouchers.IndexOf(held)) = stored
                    End If
                    stored.SetAttributeValue("REMOTEID", If(remoteId <> "", remoteId, vchGuid))
                    stored.SetElementValue("GUID", vchGuid)
                    stored.SetElementValue("ISCANCELLED", "No")
                    r.LastVchId = CInt(stored.<MASTERID>.Value)
                End If
            ElseIf action <> "CANCEL" AndAlso action <> "DELETE" Then
                r.Errors.Add("Unknown voucher action '" & action & "'")
            ElseIf held Is Nothing Then
                r.Errors.Add("Voucher '" & If(remoteId <> "", remoteId, vchGuid) & "' does not exist!")
            ElseIf action = "CANCEL" Then
                held.SetElementValue("ISCANCELLED", "Yes")
                r.Cancelled += 1
            Else
                c.Vouchers.Remove(held)
                r.Deleted += 1
            End If
        Next
        Return r.ToResponse()
    End Function

    Private Shared Function DateOf(voucher As XElement) As Date
        Return Date.ParseExact(voucher.<DATE>.Value.Trim(), "yyyyMMdd", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function LineError(message As String) As XElement
        Return <RESPONSE><LINEERROR><%= message %></LINEERROR></RESPONSE>
    End Function

End Class
