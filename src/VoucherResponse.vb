''' <summary>
''' Reports an outcome: Status, two error texts, counts of created, altered, cancelled, failed and
''' ignored vouchers, the last voucher number and an XML string; counts start at zero.
''' </summary>
Public Class VoucherResponse

    Public Property Status As Boolean
    Public Property ErrorMessage As String = ""
    Public Property FriendlyErrorMessage As String = ""
    Public Property Created As Integer
    Public Property Altered As Integer
    Public Property Cancelled As Integer
    Public Property Failed As Integer
    Public Property LastVoucherNo As String = ""
    Public Property Ignored As Integer
    Public Property TallyXMLstring As String = ""

End Class
