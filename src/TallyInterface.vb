' Wraps Tally's HTTP XML interface. Each public method builds an XML envelope by string
' concatenation, posts it through SendDataToTally and SendRequest, and reads the reply with
' XmlDocument XPath queries into lists, an ImportStatus or a VoucherResponse. Shared state set by
' the caller drives every call. WebServiceUrl is the POST target, CompanyName goes into
' SVCURRENTCOMPANY for most requests, and the flag set by AuthenticationID must be true before
' most query and import methods will build a request. Debug and LogPath add request, response and
' error entries to Logs.txt, and GenerateXMlonly makes CreateVoucher return its request XML
' without sending it. Set the URL, company and authentication ID before calling anything else.
Imports System.Xml
Imports System.IO
Imports System.Text

Public Class TallyInterface

    ''' <summary>
    ''' Web service URL of tally. Ex.: http://localhost:9010
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property WebServiceUrl() As String = ""
    ''' <summary>
    ''' Name Of the company in Tally. ex.: Demo xyz
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property CompanyName() As String = ""
    ''' <summary>
    ''' Backing field for Debug. SendDataToTally reads it directly, while SendRequest reads the
    ''' Debug property; both see the same value.
    ''' </summary>
    Private _debug As Boolean
    ''' <summary>
    ''' Set debug mode to true if you want to log communications occuring between TallyInterface and Tally.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    Public Property Debug() As Boolean
        Get
            Return _debug
        End Get
        Set(ByVal value As Boolean)
            _debug = value
            ' Turning Debug on fills LogPath only when it is empty, so a path set before or after
            ' this keeps the caller's own value. Turning Debug off leaves LogPath unchanged.
            If (_debug) Then
                If (String.IsNullOrEmpty(Me.LogPath)) Then
                    ' The default folder is the application directory plus "\Logs\". LogPath is
                    ' joined straight to "Logs.txt", so a custom path needs a trailing separator
                    ' just like this default.
                    Me.LogPath = My.Application.Info.DirectoryPath & "\Logs\"
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Path where log file will be stored.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LogPath() As String

    ''' <summary>
    ''' Set this to true to get Generated Tally XML for the requested operations. (Only available with some methods)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GenerateXMlonly() As Boolean = False

    ''' <summary>
    ''' Starts False, so every checked method throws "Invalid Authentication ID" until
    ''' AuthenticationID is given a value that ValidateAuthId accepts. A later rejected value sets
    ''' it back to False.
    ''' </summary>
    Private _AuthIdValidated As Boolean
    ''' <summary>
    ''' Holds the last value assigned, whether or not it was accepted; only _AuthIdValidated decides
    ''' access.
    ''' </summary>
    Private _AuthId As String
    ''' <summary>
    ''' Authentication Id provided by the vendor.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Property AuthenticationID() As String
        Get
            Return _AuthId
        End Get
        Set(ByVal value As String)
            ' Validation runs before anything is stored. A Nothing value makes ValidateAuthId
            ' throw on .Length, so the setter exits and leaves both fields as they were.
            _AuthIdValidated = ValidateAuthId(value)
            _AuthId = value
        End Set
    End Property

    ''' <summary>
    ''' Use to check connectivities with tally. Use before calling any other method. This method should be called only once in application.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Connect() As Boolean
        ' Connect needs no authentication ID. A Nothing URL or company throws a
        ' NullReferenceException on .Length, which is rethrown like the two explicit exceptions.
        Try
            Dim sRequestData As String = ""
            Dim sResponse As String = ""

            ' Only emptiness is checked here; a malformed URL surfaces later inside SendRequest as
            ' a False result.
            If WebServiceUrl.Length = 0 Then
                Throw New Exception("Web Service url not specified.")
            End If
            If CompanyName.Length = 0 Then
                Throw New Exception("Company Not Specified.")
            End If
            ' Posts an empty body straight to SendRequest, skipping SendDataToTally, so no request
            ' entry is logged; a response entry still is when Debug is on. True means the HTTP
            ' exchange completed, whatever the reply says. CompanyName is not sent, so this does
            ' not show whether the company is open in Tally.
            If (SendRequest(WebServiceUrl, sRequestData, "POST", sResponse)) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception with its original stack trace;
            ' the same pattern is used in the other rethrowing methods.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns all companies Loaded in to the tally.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllCompanies() As List(Of String)
        ' Created before the Try so that the empty-response branch can return it empty.
        Dim lstCompanies As New List(Of String)
        Try
            Dim sRequestData As New StringBuilder
            Dim sResponse As String = ""
            Dim xmlDoc As New XmlDocument

            If Not _AuthIdValidated Then Throw New Exception("Invalid Authentication ID")

            ' The company list request has no SVCURRENTCOMPANY, so the result does not depend on
            ' CompanyName.
            sRequestData.Append("<ENVELOPE>" & _
                                "  <HEADER>" & _
                                "    <TALLYREQUEST>Export Data</TALLYREQUEST>" & _
                                "  </HEADER>" & _
                                "  <BODY>" & _
                                "    <EXPORTDATA>" & _
                                "      <REQUESTDESC>" & _
                                "        <REPORTNAME>List of Companies</REPORTNAME>" & _
                                "        <STATICVARIABLES>" & _
                                "          <SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT>" & _
                                "        </STATICVARIABLES>" & _
                                "    </REQUESTDESC>" & _
                                "    </EXPORTDATA>" & _
                                "  </BODY>" & _
                                "</ENVELOPE>")


            If SendDataToTally(sRequestData.ToString(), sResponse) Then
                ' An empty body returns an empty list instead of letting LoadXml throw on it.
                If (sResponse = "") Then
                    Return lstCompanies
                End If
                xmlDoc.LoadXml(sResponse)
                ' Each COMPANYNAME under ENVELOPE/COMPANYNAME.LIST is added in document order,
                ' with duplicates kept. InnerText gives the text already entity-decoded by the
                ' parser.
                For Each NodeCompany As XmlNode In xmlDoc.SelectNodes("ENVELOPE/COMPANYNAME.LIST/COMPANYNAME")
                    lstCompanies.Add(NodeCompany.InnerText)
                Next
                Return lstCompanies
            End If
            ' Reached only when SendDataToTally returned False, meaning the HTTP exchange failed
            ' or a status error was raised.
            Throw New Exception("Failed to retieve data from webservice.")
        Catch ex As Exception
            ' Every failure, including an unreachable server, parse errors and an invalid licence,
            ' is rethrown to the caller.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Used to create ledger Groups in tally
    ''' </summary>
    ''' <param name="GroupsList">A List(Of LedgerGroup) object which contains List of ledger groups to be created in Tally</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateGroups(ByVal GroupsList As List(Of LedgerGroup)) As ImportStatus
        Try
            Dim sRequestData As New StringBuilder
            Dim sResponse As String = ""

            ' Checked before any XML is built, so an unvalidated instance never contacts Tally.
            If Not _AuthIdValidated Then Throw New Exception("Invalid Authentication ID")

            ' Imports through the "All Masters" report into the company named by CompanyName. A
            ' Nothing CompanyName throws on Replace, and the exception is rethrown.
            sRequestData.Append("<ENVELOPE>                                                                                       " & _
                          "  <HEADER>                                                                                         " & _
                          "    <TALLYREQUEST>Import Data</TALLYREQUEST>                                                 " & _
                          "  </HEADER>                                                                                    " & _
                          "  <BODY>                                                                                           " & _
                          "    <IMPORTDATA>                                                                                     " & _
                          "    <REQUESTDESC>                                                                                    " & _
                          "    <REPORTNAME>All Masters</REPORTNAME>                                                          " & _
                          "      <STATICVARIABLES>                                                                                " & _
                          "        <SVCURRENTCOMPANY>" & Me.CompanyName.Replace("&", "&amp;") & "</SVCURRENTCOMPANY>                                     " & _
                          "      </STATICVARIABLES>                                                                       " & _
                          "    </REQUESTDESC>                                                                               " & _
                          "   <REQUESTDATA>                                                                    ")
            ' Each group gets its own TALLYMESSAGE. An empty list still sends an envelope with no
            ' messages, and a Nothing list throws and is rethrown.
            For Each GroupDetail As LedgerGroup In GroupsList
                sRequestData.Append("                <TALLYMESSAGE xmlns:UDF=""TallyUDF"">                                          ")
                ' "&" must become "&amp;" or the envelope is not well-formed XML. The same
                ' replacement is applied to every user-supplied name in these requests.
                sRequestData.Append("                    <GROUP NAME=""" & GroupDetail.GroupName.Replace("&", "&amp;") & """ RESERVEDNAME=""" & GroupDetail.GroupName.Replace("&", "&amp;") & """>      ")
                ' An empty parent name is written as <PARENT/>. IIf evaluates both branches before
                ' choosing, so ParentGroupName.Replace runs even then, and the name must be a
                ' string rather than Nothing.
                sRequestData.Append("                       " & IIf(GroupDetail.ParentGroupName = "", "<PARENT/>", "<PARENT>" & GroupDetail.ParentGroupName.Replace("&", "&amp;") & "</PARENT>"))
                sRequestData.Append("                        <LANGUAGENAME.LIST>                                                  ")
                sRequestData.Append("                            <NAME.LIST TYPE=""String"">                                        ")
                sRequestData.Append("                                <NAME>" & GroupDetail.GroupName.Replace("&", "&amp;") & "</NAME>                              ")
                sRequestData.Append("                            </NAME.LIST>                                                     ")
                sRequestData.Append("                            <LANGUAGEID> 1033</LANGUAGEID>                                   ")
                sRequestData.Append("                        </LANGUAGENAME.LIST>                                                 ")
                sRequestData.Append("                    </GROUP>                                                                 ")
                sRequestData.Append("                </TALLYMESSAGE>                                                              ")
            Next
            sRequestData.Append("            </REQUESTDATA>                                                                           " & _
                          "    </IMPORTDATA>                                                                            " & _
                          "    </BODY>                                                                                  " & _
                          "  </ENVELOPE>                                                                                 ")

            ' Returned on both the success and the transport-failure paths; only exceptions skip
            ' it.
            Dim Status As New ImportStatus()
            If SendDataToTally(sRequestData.ToString(), sResponse) Then
                Dim xmlDoc As New XmlDocument
                ' This method has no empty-reply check, so an empty body makes LoadXml throw, and
                ' that exception reaches the caller.
                xmlDoc.LoadXml(sResponse)
                Dim RespNodes As XmlNodeList
                ' Every LINEERROR node is collected, in document order. The voucher and ledger
                ' methods keep only the first one.
                RespNodes = xmlDoc.SelectNodes("/RESPONSE/LINEERROR")
                If (RespNodes.Count > 0) Then
                    For Each node As XmlNode In RespNodes
                        Status.LineErrors.Add(node.InnerText)
                    Next
                End If
                ' Each count comes from the first matching node through Val, so "3" gives 3 and
                ' text that is not a number gives 0. When a node is absent, the ImportStatus keeps
                ' its initial value.
                RespNodes = xmlDoc.SelectNodes("/RESPONSE/CREATED")
                If (RespNodes.Count > 0) Then
                    Status.Created = Val(RespNodes(0).InnerText)
                End If
                RespNodes = xmlDoc.SelectNodes("/RESPONSE/ALTERED")
                If (RespNodes.Count > 0) Then
                    Status.Altered = Val(RespNodes(0).InnerText)
                End If
                RespNodes = xmlDoc.SelectNodes("/RESPONSE/LASTVCHID")
                If (RespNodes.Count > 0) Then
                    Status.LastVoucherID = Val(RespNodes(0).InnerText)
                End If
                RespNodes = xmlDoc.SelectNodes("/RESPONSE/LASTMID")
                If (RespNodes.Count > 0) Then
                    Status.LastMID = Val(RespNodes(0).InnerText)
                End If
                RespNodes = xmlDoc.SelectNodes("/RESPONSE/COMBINED")
                If (RespNodes.Count > 0) Then
                    Status.Combined = Val(RespNodes(0).InnerText)
                End If
                RespNodes = xmlDoc.SelectNodes("/RESPONSE/IGNORED")
                If (RespNodes.Count > 0) Then
                    Status.Ignored = Val(RespNodes(0).InnerText)
                End If
                RespNodes = xmlDoc.SelectNodes("/RESPONSE/ERRORS")
                If (RespNodes.Count > 0) Then
                    Status.Errors = Val(RespNodes(0).InnerText)
                End If
                RespNodes = xmlDoc.SelectNodes("/RESPONSE/CANCELLED")
                If (RespNodes.Count > 0) Then
                    Status.Cancelled = Val(RespNodes(0).InnerText)
                End If

                Return Status
            Else
                ' A transport failure is reported inside the returned status, not thrown, unlike
                ' the GetAll methods.
                Status.LineErrors.Add("Failed to retieve data from webservice.")
                Return Status
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Retrieve ledger groups
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllGroups() As List(Of LedgerGroup)
        Try
            Dim sResponse As String = ""
            Dim xmlDoc As New XmlDocument
            Dim result As New List(Of LedgerGroup)
            Dim sRequest As String
            ' Same authentication gate as the other query methods; the exception is rethrown to
            ' the caller.
            If Not _AuthIdValidated Then Throw New Exception("Invalid Authentication ID")

            ' Exports the "List of Accounts" report for CompanyName as XML.
            sRequest = " <ENVELOPE> "
            sRequest += "<HEADER> "
            sRequest += "<TALLYREQUEST>Export Data</TALLYREQUEST> "
            sRequest += "</HEADER> "
            sRequest += "<BODY> "
            sRequest += "<EXPORTDATA> "
            sRequest += "<REQUESTDESC> "
            sRequest += "<REPORTNAME>List of Accounts</REPORTNAME> "
            sRequest += "<STATICVARIABLES><SVCURRENTCOMPANY>" & Me.CompanyName.Replace("&", "&amp;") & "</SVCURRENTCOMPANY><SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT ><ACCOUNTTYPE>Ledgers</ACCOUNTTYPE></STATICVARIABLES>"
            sRequest += "</REQUESTDESC> "
            sRequest += "</EXPORTDATA> "
            sRequest += "</BODY> "
            sRequest += "</ENVELOPE> "

            If SendDataToTally(sRequest, sResponse) Then
                xmlDoc.LoadXml(sResponse)
                ' Each GROUP needs a NAME attribute and a PARENT child element. If either is
                ' missing, a NullReferenceException is rethrown and no partial list is returned.
                ' Names are taken as the parser decodes them, without ReplaceSpecialChars.
                For Each GroupNode As XmlNode In xmlDoc.SelectNodes("ENVELOPE/BODY/IMPORTDATA/REQUESTDATA/TALLYMESSAGE/GROUP")
                    Dim Group As New LedgerGroup
                    Group.GroupName = GroupNode.Attributes("NAME").InnerText
                    Group.ParentGroupName = GroupNode.SelectSingleNode("PARENT").InnerText
                    result.Add(Group)
                Next
                Return result
            Else
                ' A failed send throws here, whereas CreateGroups reports it in its status.
                Throw New Exception("Failed to retieve data from webservice.")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Used to create ledger in Tally
    ''' </summary>
    ''' <param name="LedgerList">A List(Of Ledger) object which contains List of ledgers to be created in Tally</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateLedger(ByVal LedgerList As List(Of Ledger)) As VoucherResponse
        ' Declared outside the Try so that the Catch can fill it in and return it; no exception
        ' leaves this method.
        Dim VoucherResponse As New VoucherResponse
        Try

            Dim sRequestData As New StringBuilder
            Dim sResponse As String = ""
            Dim xmlDoc As New XmlDocument
            ' All ledgers share a single TALLYMESSAGE, whereas CreateGroups wraps each group in
            ' its own.
            sRequestData.Append("<ENVELOPE>                                               " & _
                            "  <HEADER>                                                 " & _
                            "    <TALLYREQUEST>Import Data</TALLYREQUEST>               " & _
                            "  </HEADER>                                                " & _
                            "  <BODY>                                                   " & _
                            "    <IMPORTDATA>                                             " & _
                            "    <REQUESTDESC>                                            " & _
                            "    <REPORTNAME>All Masters</REPORTNAME>                    " & _
                            "      <STATICVARIABLES>                                        " & _
                            "        <SVCURRENTCOMPANY>" & Me.CompanyName.Replace("&", "&amp;") & "</SVCURRENTCOMPANY>          " & _
                            "      </STATICVARIABLES>                                     " & _
                            "    </REQUESTDESC>                                          " & _
                            "   <REQUESTDATA>                                        " & _
                            "        <TALLYMESSAGE xmlns:UDF='TallyUDF'> ")
            For Each Ledger As Ledger In LedgerList
                With Ledger
                    ' Each ledger is sent with Action 'Create'. LedgerName and GroupName must not
                    ' be Nothing because Replace runs on them. OpeningBalance is turned into text
                    ' by the concatenation, with no sign change.
                    sRequestData.Append(" <LEDGER NAME='" & .LedgerName.Replace("&", "&amp;") & "' Action = 'Create'>" & _
                        "                           <NAME>" & .LedgerName.Replace("&", "&amp;") & "</NAME>" & _
                        "                                      <PARENT>" & .GroupName.Replace("&", "&amp;") & "</PARENT>" & _
                        "                          <OPENINGBALANCE>" & .OpeningBalance & "</OPENINGBALANCE>" & _
                        "       </LEDGER> ")
                End With
            Next
            sRequestData.Append(" </TALLYMESSAGE></REQUESTDATA></IMPORTDATA></BODY></ENVELOPE>")

            If SendDataToTally(sRequestData.ToString(), sResponse) Then
                ' An empty reply counts as failure, with a fixed message that is passed through
                ' MakeFriendlyErrorMessage.
                If (sResponse = "") Then
                    VoucherResponse.Status = False
                    VoucherResponse.ErrorMessage = "There is no response message from Tally."
                    VoucherResponse.FriendlyErrorMessage = MakeFriendlyErrorMessage(VoucherResponse.ErrorMessage)
                Else

                    xmlDoc.LoadXml(sResponse)
                    ' Only the first LINEERROR is kept. The counts below are still read, so a
                    ' batch that was partly applied reports both its error and its counts.
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/LINEERROR")) Then
                        VoucherResponse.ErrorMessage = xmlDoc.SelectSingleNode("RESPONSE/LINEERROR").InnerText
                        VoucherResponse.FriendlyErrorMessage = MakeFriendlyErrorMessage(VoucherResponse.ErrorMessage)
                        VoucherResponse.Status = False
                    Else
                        VoucherResponse.Status = True
                    End If

                    ' Counts come from Val: "2" gives 2 and missing or non-numeric text gives 0.
                    ' ERRORS maps to Failed and LASTVCHID to LastVoucherNo.
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/CREATED")) Then VoucherResponse.Created = Val(xmlDoc.SelectSingleNode("RESPONSE/CREATED").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/ALTERED")) Then VoucherResponse.Altered = Val(xmlDoc.SelectSingleNode("RESPONSE/ALTERED").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/IGNORED")) Then VoucherResponse.Ignored = Val(xmlDoc.SelectSingleNode("RESPONSE/IGNORED").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/ERRORS")) Then VoucherResponse.Failed = Val(xmlDoc.SelectSingleNode("RESPONSE/ERRORS").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/LASTVCHID")) Then VoucherResponse.LastVoucherNo = Val(xmlDoc.SelectSingleNode("RESPONSE/LASTVCHID").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/CANCELLED")) Then VoucherResponse.Cancelled = Val(xmlDoc.SelectSingleNode("RESPONSE/CANCELLED").InnerText)
                End If
                Return VoucherResponse
            Else
                ' A transport failure gives Status False with a fixed message; no exception is
                ' raised.
                VoucherResponse.Status = False
                VoucherResponse.ErrorMessage = "Error occured while retrive data from Tally."
                VoucherResponse.FriendlyErrorMessage = MakeFriendlyErrorMessage(VoucherResponse.ErrorMessage)
                Return VoucherResponse
            End If
        Catch ex As Exception
            ' Any exception ends here, including malformed reply XML or a Nothing field.
            ' ErrorMessage gets ex.Message appended directly after the fixed text, while
            ' FriendlyErrorMessage stays fixed.
            VoucherResponse.Status = False
            VoucherResponse.ErrorMessage = "Error occured while retrive data from Tally." & ex.Message
            VoucherResponse.FriendlyErrorMessage = "Error occured while retrive data from Tally."
            Return VoucherResponse
        End Try
    End Function


    ''' <summary>
    ''' Retrieve all ledgers.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllLedgers() As List(Of Ledger)
        Try
            Dim sResponse As String = ""
            Dim xmlDoc As New XmlDocument
            Dim result As New List(Of Ledger)
            Dim sRequest As String
            If Not _AuthIdValidated Then Throw New Exception("Invalid Authentication ID")

            ' Requests the "List of Accounts" report with ACCOUNTTYPE Ledgers for CompanyName.
            sRequest = " <ENVELOPE> "
            sRequest += "<HEADER> "
            sRequest += "<TALLYREQUEST>Export Data</TALLYREQUEST> "
            sRequest += "</HEADER> "
            sRequest += "<BODY> "
            sRequest += "<EXPORTDATA> "
            sRequest += "<REQUESTDESC> "
            sRequest += "<REPORTNAME>List of Accounts</REPORTNAME> "
            sRequest += "<STATICVARIABLES><SVCURRENTCOMPANY>" & Me.CompanyName.Replace("&", "&amp;") & "</SVCURRENTCOMPANY><SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT ><ACCOUNTTYPE>Ledgers</ACCOUNTTYPE></STATICVARIABLES>"
            sRequest += "</REQUESTDESC> "
            sRequest += "</EXPORTDATA> "
            sRequest += "</BODY> "
            sRequest += "</ENVELOPE> "

            If SendDataToTally(sRequest, sResponse) Then
                xmlDoc.LoadXml(sResponse)
                ' Each LEDGER needs a NAME attribute and a PARENT child. A missing one throws a
                ' NullReferenceException, which is rethrown, so the whole call fails rather than
                ' skipping that node.
                For Each LedgerNode As XmlNode In xmlDoc.SelectNodes("ENVELOPE/BODY/IMPORTDATA/REQUESTDATA/TALLYMESSAGE/LEDGER")
                    Dim Ledger As New Ledger
                    Ledger.LedgerName = LedgerNode.Attributes("NAME").InnerText
                    Ledger.GroupName = LedgerNode.SelectSingleNode("PARENT").InnerText
                    result.Add(Ledger)
                Next
                Return result
            Else
                Throw New Exception("Failed to retieve data from webservice.")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' To Get ledgers from a tally XML data. (This is used to get ledgers from Tally export XML)
    ''' </summary>
    ''' <param name="tallyXml">XML string exported from Tally</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllLedgersFromXml(ByVal tallyXml As String) As List(Of Ledger)
        ' Works offline on XML supplied by the caller, with no authentication check and no request
        ' to Tally. Text that is not well-formed XML makes LoadXml throw an XmlException, which is
        ' rethrown.
        Try
            Dim xmlDoc As New XmlDocument
            Dim ListLedgers As New List(Of Ledger)

            xmlDoc.LoadXml(tallyXml)

            ' Uses the same node path as GetAllLedgers(), so export text saved from that reply
            ' parses the same way.
            For Each LedgerNode As XmlNode In xmlDoc.SelectNodes("ENVELOPE/BODY/IMPORTDATA/REQUESTDATA/TALLYMESSAGE/LEDGER")
                Dim Ledger As New Ledger
                ' ReplaceSpecialChars runs on text the parser has already decoded once, so it
                ' turns entity references that are still present into plain characters, for
                ' example "A &amp;amp; B" read as "A &amp; B" becomes "A & B".
                Ledger.LedgerName = ReplaceSpecialChars(LedgerNode.Attributes("NAME").InnerText)
                Ledger.GroupName = ReplaceSpecialChars(LedgerNode.SelectSingleNode("PARENT").InnerText)
                ListLedgers.Add(Ledger)
            Next
            Return ListLedgers
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' To Get Ledgers fromTally with filters.
    ''' </summary>
    ''' <param name="Filter">Filter you want to apply</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllLedgers(ByVal Filter As LedgerFilterTypes) As List(Of Ledger)
        Try
            Dim sResponse As String = ""
            Dim xmlDoc As New XmlDocument
            Dim result As New List(Of Ledger)
            Dim sRequest As String
            Dim TallyFilter As String = ""

            ' Same authentication gate; nothing is sent when it fails.
            If Not _AuthIdValidated Then Throw New Exception("Invalid Authentication ID")

            ' Maps the enum to the name of a formula defined inside the request itself. Both all
            ' and any value without a case give an empty FILTER, so the collection is not
            ' filtered.
            Select Case Filter
                Case LedgerFilterTypes.Cash
                    TallyFilter = "CashFilter"

                Case LedgerFilterTypes.Bank
                    TallyFilter = "BankFilter"

                Case LedgerFilterTypes.CashBank
                    TallyFilter = "CashBankFilter"

                Case LedgerFilterTypes.Debtors
                    TallyFilter = "DebtorFilter"

                Case LedgerFilterTypes.Creditors
                    TallyFilter = "CreditorFilter"

                Case LedgerFilterTypes.Expense
                    TallyFilter = "ExpenseFilter"

                Case LedgerFilterTypes.Income
                    TallyFilter = "IncomeFilter"

                Case LedgerFilterTypes.all
                    TallyFilter = ""

                Case Else
                    TallyFilter = ""

            End Select
            ' SVCURRENTCOMPANY PARAMETER IS NOT WORKING
            sRequest = "<ENVELOPE><HEADER><VERSION>l</VERSION><TALLYREQUEST>Export</TALLYREQUEST><TYPE>Collection</TYPE><ID>FilteredLedgers</ID><STATICVARIABLES><SVCURRENTCOMPANY>" & Me.CompanyName.Replace("&", "&amp;") & "</SVCURRENTCOMPANY></STATICVARIABLES></HEADER><BODY><DESC><TDL><TDLMESSAGE><COLLECTION NAME='FilteredLedgers' ISMODIFY='No'><SOURCECOLLECTION>Ledger</SOURCECOLLECTION><FETCH>Name</FETCH><FETCH>Parent</FETCH><FILTER>" & TallyFilter & "</FILTER></COLLECTION><SYSTEM TYPE='Formulae' NAME='ExpenseFilter' ISMODIFY='No'>$$IsLedOfGrp:$Name:$$GroupIndirectExpenses OR $$IsLedOfGrp:$Name:$$GroupDirectExpenses</SYSTEM><SYSTEM TYPE='Formulae' NAME='IncomeFilter' ISMODIFY='No'>$$IsLedOfGrp:$Name:$$GroupIndirectIncomes OR $$IsLedOfGrp:$Name:$$GroupDirectIncomes</SYSTEM><SYSTEM TYPE='Formulae' NAME='PartyExpenseFilter' ISMODIFY='No'>$$IsLedOfGrp:$Name:$$GroupSundryCreditors OR $$IsLedOfGrp:$Name:$$GroupIndirectExpenses OR $$IsLedOfGrp:$Name:$$GroupDirectExpenses</SYSTEM><SYSTEM TYPE='Formulae' NAME='CashFilter' ISMODIFY='No'>$$IsLedOfGrp:$Name:$$GroupCash</SYSTEM><SYSTEM TYPE='Formulae' NAME='BankFilter' ISMODIFY='No'>$$IsLedOfGrp:$Name:$$GroupBank OR $$IsLedOfGrp:$Name:$$GroupBankOD</SYSTEM><SYSTEM TYPE='Formulae' NAME='CashBankFilter' ISMODIFY='No'>$$IsLedOfGrp:$Name:$$GroupBank OR $$IsLedOfGrp:$Name:$$GroupBankOD OR $$IsLedOfGrp:$Name:$$GroupCash</SYSTEM><SYSTEM TYPE='Formulae' NAME='DebtorFilter' ISMODIFY='No'>$$IsLedOfGrp:$Name:$$GroupSundryDebtors</SYSTEM><SYSTEM TYPE='Formulae' NAME='CreditorFilter' ISMODIFY='No'>$$IsLedOfGrp:$Name:$$GroupSundryCreditors</SYSTEM></TDLMESSAGE></TDL></DESC></BODY></ENVELOPE>"

            ' The request defines an inline collection, FilteredLedgers, over Ledger that fetches
            ' Name and Parent, together with named formula definitions. FILTER picks one of those
            ' formulas by name. For example, Bank keeps ledgers under either the bank or the bank
            ' overdraft group, and CashBank also adds cash.
            If SendDataToTally(sRequest, sResponse) Then
                xmlDoc.LoadXml(sResponse)
                ' The collection reply sits under DATA/COLLECTION, not the report path used by
                ' GetAllLedgers(). Each LEDGER still needs a NAME attribute and a PARENT child.
                For Each LedgerNode As XmlNode In xmlDoc.SelectNodes("ENVELOPE/BODY/DATA/COLLECTION/LEDGER")
                    Dim Ledger As New Ledger
                    Ledger.LedgerName = LedgerNode.Attributes("NAME").InnerText
                    Ledger.GroupName = LedgerNode.SelectSingleNode("PARENT").InnerText
                    result.Add(Ledger)
                Next
                Return result
            Else
                Throw New Exception("Failed to retieve data from webservice.")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The replacements run in a fixed order: &amp;apos;, then &amp;amp;, then &amp;quot;. For
    ''' example, "Tom&amp;apos;s &amp;amp; Co" becomes "Tom's &amp; Co". A Nothing argument throws
    ''' on the first Replace.
    ''' </summary>
    Public Function ReplaceSpecialChars(ByVal Data As String) As String
        Data = Data.Replace("&apos;", "'")
        Data = Data.Replace("&amp;", "&")
        Data = Data.Replace("&quot;", """")
        Return Data
    End Function


    ''' <summary>
    ''' Exports the "Cost Centre VchSRC" collection with EXPLODEFLAG set. No SVCURRENTCOMPANY is
    ''' sent, so CompanyName does not affect this request.
    ''' </summary>
    Public Function GetAllCostCentres() As List(Of CostCentre)
        Try
            Dim sResponse As String = ""
            Dim xmlDoc As New XmlDocument
            Dim result As New List(Of CostCentre)
            Dim sRequest As String
            If Not _AuthIdValidated Then Throw New Exception("Invalid Authentication ID")

            sRequest = " <ENVELOPE> "
            sRequest += "     <HEADER> "
            sRequest += "            <VERSION>1</VERSION> "
            sRequest += "            <TALLYREQUEST>Export</TALLYREQUEST> "
            sRequest += "            <TYPE>Collection</TYPE> "
            sRequest += "            <ID>Cost Centre VchSRC</ID> "
            sRequest += "     </HEADER> "
            sRequest += "<BODY> "
            sRequest += "<DESC> "
            sRequest += "<STATICVARIABLES> "
            sRequest += "                           <EXPLODEFLAG>Yes</EXPLODEFLAG> "
            sRequest += "                           <SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT> "
            sRequest += "                 </STATICVARIABLES> "
            sRequest += "</DESC> "
            sRequest += "</BODY> "
            sRequest += "</ENVELOPE> "
            If SendDataToTally(sRequest, sResponse) Then
                xmlDoc.LoadXml(sResponse)
                ' Each COSTCENTRE needs a NAME attribute and a CATEGORY child. A missing one
                ' throws, and the exception is rethrown with no partial list.
                For Each CostCentreNode As XmlNode In xmlDoc.SelectNodes("ENVELOPE/BODY/DATA/COLLECTION/COSTCENTRE")
                    Dim CostCentre As New CostCentre
                    CostCentre.CostCentreName = CostCentreNode.Attributes("NAME").InnerText
                    CostCentre.CostCentreCategory = CostCentreNode.SelectSingleNode("CATEGORY").InnerText
                    result.Add(CostCentre)
                Next
                Return result
            Else
                Throw New Exception("Failed to retieve data from webservice.")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Used to create vouchers in Tally
    ''' </summary>
    ''' <param name="VoucherList">A List(Of Voucher) objects which contains list of Vouchers to be created in Tally</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateVoucher(ByVal VoucherList As List(Of Voucher)) As VoucherResponse
        ' Declared outside the Try so the Catch can return it; every failure, including a failed
        ' authentication check, comes back as Status False rather than an exception.
        Dim VoucherResponse As New VoucherResponse
        Try
            Dim sRequestData As New StringBuilder
            Dim sResponse As String = ""
            Dim xmlDoc As New XmlDocument

            If Not _AuthIdValidated Then Throw New Exception("Invalid Authentication ID")

            ' Imports through the "Vouchers" report into CompanyName; all vouchers share one
            ' TALLYMESSAGE.
            sRequestData.Append(" <ENVELOPE> " & _
                                " <HEADER> " & _
                                "  <TALLYREQUEST>Import Data</TALLYREQUEST> " & _
                                " </HEADER> " & _
                                " <BODY> " & _
                                "  <IMPORTDATA> " & _
                                "   <REQUESTDESC> " & _
                                "    <REPORTNAME>Vouchers</REPORTNAME> " & _
                                "    <STATICVARIABLES> " & _
                                "     <SVCURRENTCOMPANY>" & Me.CompanyName.Replace("&", "&amp;") & "</SVCURRENTCOMPANY> " & _
                                "    </STATICVARIABLES> " & _
                                "   </REQUESTDESC> " & _
                                "   <REQUESTDATA> " & _
                                "    <TALLYMESSAGE xmlns:UDF='TallyUDF'> ")
            ' A Nothing list throws here, and the Catch turns that into a failed response.
            For Each Voucher As Voucher In VoucherList
                With Voucher

                    ' GetVoucherTypeName returns "" only for Other, so only that type falls
                    ' back to the caller's VoucherTypeName text. Unknown enum values come back as
                    ' "Sales" and never reach the fallback.
                    Dim VoucherTypeName As String = GetVoucherTypeName(.VoucherType)
                    If VoucherTypeName = "" Then VoucherTypeName = .VoucherTypeName

                    ' In XML-only mode the REMOTEID attribute and GUID element are left out;
                    ' otherwise both carry RemoteId. IIf evaluates both branches, so RemoteId must
                    ' not be Nothing in either mode. PARTYNAME and PARTYLEDGERNAME come from
                    ' VoucherItems(0), so a voucher with no items throws and the whole call
                    ' returns Status False. DATE uses yyyyMMdd with the invariant culture.
                    ' Narration, ReferenceNumber and VoucherNumber must not be Nothing.
                    sRequestData.Append(" <VOUCHER " & IIf(GenerateXMlonly, "", "REMOTEID='" & .RemoteId.Replace("&", "&amp;") & "'") & _
                                                " VCHTYPE='" & VoucherTypeName.Replace("&", "&amp;") & "' ACTION='Create'  OBJVIEW='Accounting Voucher View'> " & _
                                                "" & IIf(GenerateXMlonly, "", "<GUID>" & .RemoteId.Replace("&", "&amp;") & "</GUID>") & _
                                                "  <DATE>" & .VoucherDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "</DATE> " & _
                                                "  <NARRATION>" & .Narration.Replace("&", "&amp;") & "</NARRATION> " & _
                                                "  <PARTYNAME>" & Voucher.VoucherItems(0).LedgerName.Replace("&", "&amp;") & "</PARTYNAME> " & _
                                                "  <PARTYLEDGERNAME>" & Voucher.VoucherItems(0).LedgerName.Replace("&", "&amp;") & "</PARTYLEDGERNAME> " & _
                                                "  <VOUCHERTYPENAME>" & VoucherTypeName.Replace("&", "&amp;") & "</VOUCHERTYPENAME> " & _
                                                "  <REFERENCE>" & .ReferenceNumber.Replace("&", "&amp;") & "</REFERENCE> " & _
                                                " <VOUCHERNUMBER>" & .VoucherNumber.Replace("&", "&amp;") & "</VOUCHERNUMBER> " & _
                                                "<PERSISTEDVIEW>Accounting Voucher View</PERSISTEDVIEW>")
                    ' Each item becomes one LEDGERENTRIES.LIST, written in list order.
                    For Each VoucherItem As VoucherItem In Voucher.VoucherItems
                        With VoucherItem
                            ' Sign rule: a debit of 1500 is written as ISDEEMEDPOSITIVE Yes with
                            ' AMOUNT -1500, and a credit of 1500 as No with 1500. SearchVoucher
                            ' reverses this mapping when it reads vouchers back.
                            sRequestData.Append("<LEDGERENTRIES.LIST>" & _
                                               " <LEDGERNAME>" & .LedgerName.Replace("&", "&amp;") & "</LEDGERNAME>" & _
                                               " <ISDEEMEDPOSITIVE>" & IIf(.AmountType = AmountType.Debit, "Yes", "No") & "</ISDEEMEDPOSITIVE>" & _
                                               " <ISPARTYLEDGER>" & IIf(.IsPartyLedger, "Yes", "No") & "</ISPARTYLEDGER>" & _
                                               " <AMOUNT>" & IIf(.AmountType = AmountType.Debit, .Amount * -1, .Amount) & "</AMOUNT>" & _
                                               " <NARRATION>" & .Narration.Replace("&", "&amp;") & "</NARRATION>")
                            ' Cost centres go in one block under the fixed category "Primary Cost
                            ' Category". Each allocation takes the sign of its parent entry, so a
                            ' debit entry split 1000 and 500 is written as -1000 and -500. Nothing
                            ' checks that the splits add up to the entry amount.
                            If .CostCentreList.Count > 0 Then
                                sRequestData.Append("<CATEGORYALLOCATIONS.LIST>")
                                sRequestData.Append("<CATEGORY>Primary Cost Category</CATEGORY>")
                                sRequestData.Append("<ISDEEMEDPOSITIVE>" & IIf(.AmountType = AmountType.Debit, "Yes", "No") & "</ISDEEMEDPOSITIVE>")
                                For Each CostCentre As VoucherConstCentre In .CostCentreList
                                    sRequestData.Append("<COSTCENTREALLOCATIONS.LIST>")
                                    sRequestData.Append("<NAME>" & CostCentre.CostCentreName.Replace("&", "&amp;") & "</NAME>")
                                    sRequestData.Append("<AMOUNT>" & IIf(.AmountType = AmountType.Debit, CostCentre.Amount * -1, CostCentre.Amount) & "</AMOUNT>")
                                    sRequestData.Append("</COSTCENTREALLOCATIONS.LIST>")
                                Next
                                sRequestData.Append("</CATEGORYALLOCATIONS.LIST>")
                            End If
                            ' Each bill reference gets its own BILLALLOCATIONS.LIST. Its type text
                            ' comes from GetBillRefTypeName, and its amount takes the entry's
                            ' sign.
                            If .BillReferenceList.Count > 0 Then
                                For Each BillReference As VoucherBillReference In .BillReferenceList

                                    sRequestData.Append("<BILLALLOCATIONS.LIST>")
                                    sRequestData.Append("<NAME>" & BillReference.BillReference.Replace("&", "&amp;") & "</NAME>")
                                    sRequestData.Append("<BILLTYPE>" & GetBillRefTypeName(BillReference.ReferenceType) & "</BILLTYPE>")
                                    sRequestData.Append("<AMOUNT>" & IIf(.AmountType = AmountType.Debit, BillReference.Amount * -1, BillReference.Amount) & "</AMOUNT>")
                                    sRequestData.Append("<TDSDEDUCTEEISSPECIALRATE>No</TDSDEDUCTEEISSPECIALRATE>")
                                    sRequestData.Append("<INTERESTCOLLECTION.LIST>No</INTERESTCOLLECTION.LIST>")
                                    sRequestData.Append("</BILLALLOCATIONS.LIST>")
                                Next
                            End If
                            ' Each bank allocation uses the voucher's date for DATE and its own
                            ' InstrumentDate for INSTRUMENTDATE. PAYMENTMODE is always
                            ' "Transacted", and the amount takes the entry's sign.
                            If .BankAllocationList.Count > 0 Then
                                For Each BankAlloc As VoucherBankAllocation In .BankAllocationList
                                    sRequestData.Append("<BANKALLOCATIONS.LIST>")
                                    sRequestData.Append("<DATE>" & Voucher.VoucherDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "</DATE>")
                                    sRequestData.Append("<INSTRUMENTDATE>" & BankAlloc.InstrumentDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "</INSTRUMENTDATE>")
                                    sRequestData.Append("<NAME>" & BankAlloc.BankAllocationName.Replace("&", "&amp;") & "</NAME>")
                                    sRequestData.Append("<TRANSACTIONTYPE>" & BankAlloc.TransactionType.Replace("&", "&amp;") & "</TRANSACTIONTYPE>")
                                    sRequestData.Append("<BANKNAME>" & BankAlloc.BankName.Replace("&", "&amp;") & "</BANKNAME>")
                                    sRequestData.Append("<BANKBRANCHNAME>" & BankAlloc.BankBranchName.Replace("&", "&amp;") & "</BANKBRANCHNAME>")
                                    sRequestData.Append("<PAYMENTMODE>Transacted</PAYMENTMODE>")
                                    sRequestData.Append("<INSTRUMENTNUMBER>" & BankAlloc.InstrumentNo.Replace("&", "&amp;") & "</INSTRUMENTNUMBER>")
                                    sRequestData.Append("<AMOUNT>" & IIf(.AmountType = AmountType.Debit, BankAlloc.Amount * -1, BankAlloc.Amount) & "</AMOUNT>")
                                    sRequestData.Append(" </BANKALLOCATIONS.LIST>")
                                Next
                            End If
                            sRequestData.Append("</LEDGERENTRIES.LIST>")
                        End With
                    Next
                    ' Closes the voucher only after all of its entries and their nested lists have
                    ' been appended.
                    sRequestData.Append("</VOUCHER>")
                End With
            Next
            sRequestData.Append(" </TALLYMESSAGE></REQUESTDATA></IMPORTDATA></BODY></ENVELOPE>")

            ' XML-only mode returns before anything is sent. The authentication check above still
            ' applies. If FormatXML cannot parse the built text, for example because a name
            ' contains "<", TallyXMLstring is "" although Status is True.
            If (GenerateXMlonly) Then
                VoucherResponse.Status = True
                VoucherResponse.ErrorMessage = "Returning Tally Request XML."
                VoucherResponse.TallyXMLstring = FormatXML(sRequestData.ToString())
                Return VoucherResponse
            End If

            ' Response handling from here on matches CreateLedger: empty reply, first LINEERROR,
            ' then the counts.
            If SendDataToTally(sRequestData.ToString(), sResponse) Then
                If (sResponse = "") Then
                    VoucherResponse.Status = False
                    VoucherResponse.ErrorMessage = "There is no response message from Tally."
                    VoucherResponse.FriendlyErrorMessage = MakeFriendlyErrorMessage(VoucherResponse.ErrorMessage)
                Else

                    xmlDoc.LoadXml(sResponse)
                    ' Status stays True when no LINEERROR is present, even if ERRORS reports a
                    ' nonzero count; callers should check Failed as well.
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/LINEERROR")) Then
                        VoucherResponse.ErrorMessage = xmlDoc.SelectSingleNode("RESPONSE/LINEERROR").InnerText
                        VoucherResponse.FriendlyErrorMessage = MakeFriendlyErrorMessage(VoucherResponse.ErrorMessage)
                        VoucherResponse.Status = False
                    Else
                        VoucherResponse.Status = True
                    End If

                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/CREATED")) Then VoucherResponse.Created = Val(xmlDoc.SelectSingleNode("RESPONSE/CREATED").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/ALTERED")) Then VoucherResponse.Altered = Val(xmlDoc.SelectSingleNode("RESPONSE/ALTERED").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/IGNORED")) Then VoucherResponse.Ignored = Val(xmlDoc.SelectSingleNode("RESPONSE/IGNORED").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/ERRORS")) Then VoucherResponse.Failed = Val(xmlDoc.SelectSingleNode("RESPONSE/ERRORS").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/LASTVCHID")) Then VoucherResponse.LastVoucherNo = Val(xmlDoc.SelectSingleNode("RESPONSE/LASTVCHID").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/CANCELLED")) Then VoucherResponse.Cancelled = Val(xmlDoc.SelectSingleNode("RESPONSE/CANCELLED").InnerText)
                End If
                Return VoucherResponse
            Else
                VoucherResponse.Status = False
                VoucherResponse.ErrorMessage = "Error occured while retrive data from Tally."
                VoucherResponse.FriendlyErrorMessage = MakeFriendlyErrorMessage(VoucherResponse.ErrorMessage)
                Return VoucherResponse
            End If
        Catch ex As Exception
            ' Exceptions become Status False with ex.Message appended to the fixed ErrorMessage
            ' text.
            VoucherResponse.Status = False
            VoucherResponse.ErrorMessage = "Error occured while retrive data from Tally." & ex.Message
            VoucherResponse.FriendlyErrorMessage = "Error occured while retrive data from Tally."
            Return VoucherResponse
        End Try
    End Function

    ''' <summary>
    ''' Used to cancel or delete a voucher
    ''' </summary>
    ''' <param name="VoucherList">A List(Of Voucher) object which contains list of vouchers to be deleted or cancel</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CancelVoucher(ByVal VoucherList As List(Of Voucher), Optional ByVal CancelOnly As Boolean = False) As VoucherResponse
        ' Declared outside the Try; like CreateVoucher, every failure is returned, not thrown.
        Dim VoucherResponse As New VoucherResponse
        Try
            Dim sRequestData As New StringBuilder
            Dim sResponse As String = ""
            Dim xmlDoc As New XmlDocument

            If Not _AuthIdValidated Then Throw New Exception("Invalid Authentication ID")

            sRequestData.Append(" <ENVELOPE> " & _
                                " <HEADER> " & _
                                "  <TALLYREQUEST>Import Data</TALLYREQUEST> " & _
                                " </HEADER> " & _
                                " <BODY> " & _
                                "  <IMPORTDATA> " & _
                                "   <REQUESTDESC> " & _
                                "    <REPORTNAME>Vouchers</REPORTNAME> " & _
                                "    <STATICVARIABLES> " & _
                                "     <SVCURRENTCOMPANY>" & Me.CompanyName.Replace("&", "&amp;") & "</SVCURRENTCOMPANY> " & _
                                "    </STATICVARIABLES> " & _
                                "   </REQUESTDESC> " & _
                                "   <REQUESTDATA> " & _
                                "    <TALLYMESSAGE xmlns:UDF='TallyUDF'> ")
            ' Each voucher is identified by REMOTEID, GUID, type and date. ACTION is "Cancel" when
            ' CancelOnly is set and "Delete" otherwise, and no ledger entries are sent.
            ' GenerateXMlonly has no effect here, so the request is always sent.
            For Each Voucher As Voucher In VoucherList
                With Voucher

                    ' Same voucher type resolution as CreateVoucher, including the fallback to
                    ' VoucherTypeName for Other.
                    Dim VoucherTypeName As String = GetVoucherTypeName(.VoucherType)
                    If VoucherTypeName = "" Then VoucherTypeName = .VoucherTypeName

                    sRequestData.Append(" <VOUCHER REMOTEID='" & .RemoteId.Replace("&", "&amp;") & "'" & _
                                                " VCHTYPE='" & VoucherTypeName.Replace("&", "&amp;") & "' ACTION='" & IIf(CancelOnly, "Cancel", "Delete") & "'  OBJVIEW='Accounting Voucher View'> " & _
                                                "  <DATE>" & .VoucherDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "</DATE> " & _
                                                "  <NARRATION>" & .Narration.Replace("&", "&amp;") & "</NARRATION> " & _
                                                "  <VOUCHERTYPENAME>" & VoucherTypeName.Replace("&", "&amp;") & "</VOUCHERTYPENAME> " & _
                                                " <GUID>" & .GUID & "</GUID> ")
                End With
                ' Appended outside the With block but still once per voucher, closing the element
                ' opened above.
                sRequestData.Append("</VOUCHER>")
            Next
            sRequestData.Append(" </TALLYMESSAGE></REQUESTDATA></IMPORTDATA></BODY></ENVELOPE>")


            ' Response handling matches CreateVoucher; the CANCELLED count is also read.
            If SendDataToTally(sRequestData.ToString(), sResponse) Then
                If (sResponse = "") Then
                    VoucherResponse.Status = False
                    VoucherResponse.ErrorMessage = "There is no response message from Tally."
                    VoucherResponse.FriendlyErrorMessage = MakeFriendlyErrorMessage(VoucherResponse.ErrorMessage)
                Else

                    xmlDoc.LoadXml(sResponse)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/LINEERROR")) Then
                        VoucherResponse.ErrorMessage = xmlDoc.SelectSingleNode("RESPONSE/LINEERROR").InnerText
                        VoucherResponse.FriendlyErrorMessage = MakeFriendlyErrorMessage(VoucherResponse.ErrorMessage)
                        VoucherResponse.Status = False
                    Else
                        VoucherResponse.Status = True
                    End If

                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/CREATED")) Then VoucherResponse.Created = Val(xmlDoc.SelectSingleNode("RESPONSE/CREATED").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/ALTERED")) Then VoucherResponse.Altered = Val(xmlDoc.SelectSingleNode("RESPONSE/ALTERED").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/IGNORED")) Then VoucherResponse.Ignored = Val(xmlDoc.SelectSingleNode("RESPONSE/IGNORED").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/ERRORS")) Then VoucherResponse.Failed = Val(xmlDoc.SelectSingleNode("RESPONSE/ERRORS").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/LASTVCHID")) Then VoucherResponse.LastVoucherNo = Val(xmlDoc.SelectSingleNode("RESPONSE/LASTVCHID").InnerText)
                    If Not IsNothing(xmlDoc.SelectSingleNode("RESPONSE/CANCELLED")) Then VoucherResponse.Cancelled = Val(xmlDoc.SelectSingleNode("RESPONSE/CANCELLED").InnerText)
                End If
                Return VoucherResponse
            Else
                VoucherResponse.Status = False
                VoucherResponse.ErrorMessage = "Error occured while retrive data from Tally."
                VoucherResponse.FriendlyErrorMessage = MakeFriendlyErrorMessage(VoucherResponse.ErrorMessage)
                Return VoucherResponse
            End If
        Catch ex As Exception
            ' Any exception, including a Nothing list or field, gives Status False with its
            ' message appended.
            VoucherResponse.Status = False
            VoucherResponse.ErrorMessage = "Error occured while retrive data from Tally." & ex.Message
            VoucherResponse.FriendlyErrorMessage = "Error occured while retrive data from Tally."
            Return VoucherResponse
        End Try
    End Function

    ''' <summary>
    ''' To Search for any transaction in specific date range
    ''' </summary>
    ''' <param name="FromDate">Date after which transactions will b searched</param>
    ''' <param name="ToDate">Date till which transactions will b searched</param>
    ''' <param name="VoucherDetails">Set this true i you want to retrieve all voucher details</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SearchVoucher(ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal VoucherDetails As Boolean = False) As List(Of Voucher)
        ' Every failure is rethrown to the caller.
        Dim ResultVouchers As New List(Of Voucher)
        ' The list is created before the Try and returned filled only on success; failures leave
        ' through the rethrow.
        Try
            Dim sRequestData As New StringBuilder
            Dim sResponse As String = ""
            Dim xmlDoc As New XmlDocument

            If Not _AuthIdValidated Then Throw New Exception("Invalid Authentication ID")
            ' Exports the "Voucher Register" for CompanyName between the two dates. Both are
            ' written as dd-MMM-yyyy with the invariant culture, so the month is an English
            ' three-letter abbreviation whatever the machine locale.
            sRequestData.Append("<ENVELOPE>                                                                 " & _
                                "<HEADER>                                                                   " & _
                                "<VERSION>1</VERSION>                                                       " & _
                                "<TALLYREQUEST>EXPORT</TALLYREQUEST>                                        " & _
                                "<TYPE>DATA</TYPE>                                                          " & _
                                "<ID>Voucher Register</ID>                                                  " & _
                                "</HEADER>                                                                  " & _
                                "<BODY>                                                                     " & _
                                "<DESC>                                                                     " & _
                                "<STATICVARIABLES>                                                                        " & _
                                "<SVCURRENTCOMPANY>" & Me.CompanyName.Replace("&", "&amp;") & "</SVCURRENTCOMPANY>                    " & _
                                "<SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT>             " & _
                                "<SVFROMDATE TYPE='Date'>" & FromDate.ToString("dd-MMM-yyyy", Globalization.CultureInfo.InvariantCulture) & "</SVFROMDATE>                           " & _
                                "<SVTODATE TYPE='Date'>" & ToDate.ToString("dd-MMM-yyyy", Globalization.CultureInfo.InvariantCulture) & "</SVTODATE>                                               " & _
                                "</STATICVARIABLES>                                         " & _
                                "</DESC>                                                                    " & _
                                "</BODY>                                                                    " & _
                                "</ENVELOPE>                                                                ")


            If SendDataToTally(sRequestData.ToString(), sResponse) Then
                If (sResponse = "") Then
                    ' An empty reply is treated as an error, unlike GetAllCompanies, which returns
                    ' an empty list in that case.
                    Throw New Exception("There is no response message from Tally.")
                Else
                    xmlDoc.LoadXml(sResponse)
                    ' Each voucher needs a REMOTEID attribute and DATE, VOUCHERNUMBER, REFERENCE,
                    ' NARRATION, GUID and ISCANCELLED children, and with VoucherDetails also the
                    ' fields read below. If any is missing, the Catch below rethrows the error.
                    For Each VoucherNode As XmlNode In xmlDoc.SelectNodes("ENVELOPE/BODY/DATA/TALLYMESSAGE/VOUCHER")
                        Dim Voucher As New Voucher
                        Voucher.RemoteId = VoucherNode.Attributes("REMOTEID").InnerText
                        ' The Boolean result is ignored. A yyyyMMdd value has no separators, so
                        ' ConvertToDate skips its padding step and parses it directly. Because a
                        ' property is passed ByRef, Visual Basic writes the parsed value back into
                        ' VoucherDate after the call.
                        ConvertToDate(VoucherNode.SelectSingleNode("DATE").InnerText, Voucher.VoucherDate, "yyyyMMdd")
                        Voucher.VoucherNumber = VoucherNode.SelectSingleNode("VOUCHERNUMBER").InnerText
                        Voucher.ReferenceNumber = VoucherNode.SelectSingleNode("REFERENCE").InnerText
                        Voucher.Narration = VoucherNode.SelectSingleNode("NARRATION").InnerText
                        Voucher.GUID = VoucherNode.SelectSingleNode("GUID").InnerText
                        ' The comparison with "Yes" is exact, so any other text, including "yes",
                        ' gives False.
                        Voucher.IsCancelled = (VoucherNode.SelectSingleNode("ISCANCELLED").InnerText = "Yes")
                        If VoucherDetails Then
                            ' These reads run only with VoucherDetails, so each voucher then also
                            ' needs VOUCHERTYPENAME, PARTYLEDGERNAME and the entry fields.
                            Voucher.VoucherTypeName = VoucherNode.SelectSingleNode("VOUCHERTYPENAME").InnerText
                            Voucher.PartyName = VoucherNode.SelectSingleNode("PARTYLEDGERNAME").InnerText
                            ' CreateVoucher's sign rule read backwards: ISDEEMEDPOSITIVE Yes is a debit
                            ' sent as a negative AMOUNT, No a credit sent as a positive one.
                            For Each EntryNode As XmlNode In VoucherNode.SelectNodes("LEDGERENTRIES.LIST")
                                Dim VoucherItem As New VoucherItem
                                VoucherItem.LedgerName = EntryNode.SelectSingleNode("LEDGERNAME").InnerText
                                VoucherItem.IsDeemedPositive = (EntryNode.SelectSingleNode("ISDEEMEDPOSITIVE").InnerText = "Yes")
                                VoucherItem.AmountType = IIf(VoucherItem.IsDeemedPositive, AmountType.Debit, AmountType.Credit)
                                ' For example, AMOUNT "-1500" with Yes gives a debit of 1500, and
                                ' "1500" with No gives a credit of 1500. Val turns text that is
                                ' not a number into 0.
                                VoucherItem.Amount = Val(EntryNode.SelectSingleNode("AMOUNT").InnerText) * IIf(VoucherItem.IsDeemedPositive, -1, 1)
                                VoucherItem.IsPartyLedger = (EntryNode.SelectSingleNode("ISPARTYLEDGER").InnerText = "Yes")
                                VoucherItem.Narration = EntryNode.SelectSingleNode("NARRATION").InnerText
                                Voucher.VoucherItems.Add(VoucherItem)
                            Next
                        End If
                        ResultVouchers.Add(Voucher)
                    Next
                End If
                Return ResultVouchers
            Else
                ' Reached when SendDataToTally returned False; the fixed message is thrown and
                ' then rethrown to the caller.
                Throw New Exception("Error occured while retrive data from Tally.")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' To Get Bill reference name
    ''' </summary>
    ''' <param name="RefType">Type of reference</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBillRefTypeName(ByVal RefType As BillReferenceType) As String
        ' Unknown enum values fall back to "New Ref", the same text as NewRef. The result is
        ' written unescaped into BILLTYPE.
        Select Case RefType
            Case BillReferenceType.Advance
                Return "Advance"
            Case BillReferenceType.AgstRef
                Return "Agst Ref"
            Case BillReferenceType.NewRef
                Return "New Ref"
            Case BillReferenceType.OnAccount
                Return "On Account"
            Case Else
                Return "New Ref"
        End Select
    End Function

    ''' <summary>
    ''' To get name of voucher type
    ''' </summary>
    ''' <param name="VoucherType">TYpe of voucher</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetVoucherTypeName(ByVal VoucherType As VoucherTypes) As String
        ' The returned text is used for both VCHTYPE and VOUCHERTYPENAME; the "" for Other tells
        ' the callers to use the voucher's own VoucherTypeName.
        Select Case VoucherType
            Case VoucherTypes.Contra
                Return "Contra"
            Case VoucherTypes.CreditNote
                Return "Credit Note"
            Case VoucherTypes.DebitNote
                Return "Debit Note"
            Case VoucherTypes.DeliveryNote
                Return "Delivery Note"
            Case VoucherTypes.Journal
                Return "Journal"
            Case VoucherTypes.Payment
                Return "Payment"
            Case VoucherTypes.Purchase
                Return "Purchase"
            Case VoucherTypes.Receipt
                Return "Receipt"
            Case VoucherTypes.Sales
                Return "Sales"
            Case VoucherTypes.Other
                Return ""
            Case Else
                Return "Sales"
        End Select
    End Function

    ''' <summary>
    ''' Signle webserivice method call to handel all voucher operations.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <param name="sResponseData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SendDataToTally(ByVal Data As String, ByRef sResponseData As String) As Boolean
        ' The request is logged with an invariant-culture 12-hour timestamp and appended to
        ' Logs.txt. A logging failure, such as a missing folder, is swallowed so that it never
        ' blocks the request.
        If _debug Then
            Try
                My.Computer.FileSystem.WriteAllText(Me.LogPath & "Logs.txt", "Request : " & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & vbCrLf & Data & vbCrLf, True)
            Catch ex As Exception
            End Try
        End If
        ' Every request made by the data methods goes through here as a POST to WebServiceUrl;
        ' only Connect calls SendRequest directly.
        Return SendRequest(WebServiceUrl, Data, "POST", sResponseData)
    End Function

    ''' <summary>
    ''' Handels all webrequest.
    ''' </summary>
    ''' <param name="RequestUrl">Url of the webservice.</param>
    ''' <param name="Data">Data to be posted.</param>
    ''' <param name="Method">Method of webservice.</param>
    ''' <param name="sResponseData">Raw response data return by web service.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SendRequest(ByVal RequestUrl As String, ByVal Data As String, ByVal Method As String, ByRef sResponseData As String) As Boolean
        Try
            Dim wReq As System.Net.WebRequest
            Dim wResp As System.Net.WebResponse
            Dim reader As System.IO.StreamReader
            Dim strWriter As System.IO.StreamWriter
            ' A URL that is malformed or has an unsupported scheme throws here, and the Catch
            ' turns that into False.
            wReq = System.Net.WebRequest.Create(RequestUrl)
            ' 60000 milliseconds, so a call waits at most 60 seconds for the response before
            ' failing with False.
            wReq.Timeout = 60000
            wReq.Method = Method
            ' ContentLength has to equal the bytes actually written. StreamWriter's default
            ' encoding is UTF-8 without a byte-order mark, so the UTF-8 byte count matches,
            ' including for non-ASCII names. If the two differed, the write or close would throw.
            wReq.ContentLength = Encoding.UTF8.GetByteCount(Data)
            wReq.ContentType = "application/x-www-form-urlencoded"
            strWriter = New System.IO.StreamWriter(wReq.GetRequestStream)
            strWriter.Write(Data)
            ' Closing the writer closes the request stream, which has to happen before GetResponse
            ' sends the request.
            strWriter.Close()
            strWriter.Dispose()
            ' An HTTP error status raises a WebException here, so the caller gets False instead of
            ' the error body.
            wResp = wReq.GetResponse
            reader = New StreamReader(wResp.GetResponseStream())
            ' The whole reply is read as text (UTF-8 by default, honouring a byte-order mark) and
            ' handed back through the ByRef argument.
            sResponseData = reader.ReadToEnd()
            reader.Close()
            reader.Dispose()
            ' The response is logged only after a successful read; logging failures are swallowed.
            If (Debug) Then
                Try
                    My.Computer.FileSystem.WriteAllText(Me.LogPath & "Logs.txt", "Response : " & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & vbCrLf & sResponseData & vbCrLf, True)
                Catch ex As Exception
                End Try
            End If
            Return True
        Catch ex As Exception
            ' The error entry records ex.Message only; its timestamp uses the current culture,
            ' unlike the other two entries.
            If (Debug) Then
                Try
                    My.Computer.FileSystem.WriteAllText(Me.LogPath & "Logs.txt", "Error : " & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt") & vbCrLf & ex.Message, True)
                Catch e As Exception
                End Try
            End If

            ' Callers only see False and cannot tell a timeout from a refused connection or an
            ' HTTP error status.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' To change string to xml for better readablity. This should work with all messurment units.
    ''' </summary>
    ''' <param name="XML"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function FormatXML(ByVal XML As String) As String
        ' Used only for CreateVoucher's XML-only output; the result is "" when the text is not
        ' well-formed XML.
        Dim result As String = ""
        Dim mStream As New MemoryStream()
        ' The indented text is written as UTF-16 into a memory stream and then read back as a
        ' string.
        Dim writer As New XmlTextWriter(mStream, Encoding.Unicode)
        Dim document As New XmlDocument()

        Try
            document.LoadXml(XML)
            ' Indentation applies to what WriteContentTo writes next, so it has to be set before
            ' that call.
            writer.Formatting = Formatting.Indented
            document.WriteContentTo(writer)
            writer.Flush()
            mStream.Flush()

            ' The stream is rewound after flushing; without this, the reader would start at the
            ' end and return "".
            mStream.Position = 0

            Dim sReader As New StreamReader(mStream)
            result = sReader.ReadToEnd()
        Catch e As XmlException
        End Try
        mStream.Close()
        writer.Close()

        Return result
    End Function

    ''' <summary>
    ''' Generate shortn readable error message for response returned by tally.
    ''' </summary>
    ''' <param name="sMessage">Message of the response.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeFriendlyErrorMessage(ByVal sMessage As String) As String
        ' The match ignores case because both sides are upper-cased. For example, a reply
        ' containing "could not set 'svcurrentcompany'" with CompanyName "Demo" becomes "Company
        ' [Demo] is not logged in Tally."; any other message comes back unchanged.
        If (sMessage.ToUpper.Contains("Could not set 'SVCurrentCompany'".ToUpper)) Then
            Return "Company [" & CompanyName & "] is not logged in Tally."
        End If
        Return sMessage
    End Function
    ''' <summary>
    ''' Parses sDate with the given exact format and writes the result to dReturnDate, returning
    ''' True on success. Day and month parts are padded first so that single-digit values still
    ''' match the two-digit format.
    ''' </summary>
    Private Function ConvertToDate(ByVal sDate As String, ByRef dReturnDate As Date, Optional ByVal sDateFormat As String = "dd/MM/yyyy") As Boolean
        Try

            ' Dashes are normalised to slashes, and then day and month are padded to two digits.
            ' For example, "5-3-" followed by a year becomes "05/03/" followed by that year, which
            ' matches the default dd/MM/yyyy. Text without separators, such as yyyyMMdd, keeps one
            ' part and skips this step.
            sDate = sDate.Replace("-", "/")
            Dim DateParts As String() = sDate.Split("/")
            If (DateParts.Length > 1) Then
                If (DateParts(0).Length = 1) Then
                    sDate = "0" & DateParts(0) & "/"
                Else
                    sDate = DateParts(0) & "/"
                End If
                If (DateParts(1).Length = 1) Then
                    sDate &= "0" & DateParts(1) & "/"
                Else
                    sDate &= DateParts(1) & "/"
                End If
                ' Exactly two parts make this index read throw, and the Catch returns False. Parts
                ' after the third are dropped.
                sDate &= DateParts(2)
            End If

            ' Parsing is exact and uses the invariant culture, so the padded text must match
            ' sDateFormat character for character.
            If (Date.TryParseExact(sDate, sDateFormat, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal, dReturnDate)) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            ' Any exception gives False; dReturnDate then keeps whatever value it held before the
            ' call.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A Date with zero ticks is the default value and gives "". Any other date is formatted with
    ''' the invariant culture, dd/MM/yyyy unless sFormat says otherwise.
    ''' </summary>
    Private Function GetDateString(ByVal dDate As Date, Optional ByVal sFormat As String = "dd/MM/yyyy") As String
        If (dDate.Ticks > 0) Then
            Return dDate.ToString(sFormat, System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Validate Basic authentication id.
    ''' </summary>
    ''' <param name="AuthId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateAuthId(ByVal AuthId As String) As Boolean
        ' Requires at least 32 characters, which also keeps the Substring below in range. It then
        ' compares the 16 characters starting at index 9 with a fixed value, using Visual Basic
        ' string comparison.
        If (AuthId.Length < 32) Then Return False
        If (AuthId.Substring(9, 16) = "4124EFDD4D59FEB8") Then Return True
        Return False
    End Function


End Class
