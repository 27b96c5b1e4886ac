''' <summary>
''' One ledger line with its amount and debit or credit side; the cost-centre, bill-reference and
''' bank-allocation lists are each created empty, so items can be added at once.
''' </summary>
Public Class VoucherItem

    Public Property LedgerName As String = ""
    Public Property Amount As Double
    Public Property AmountType As AmountType
    Public Property IsDeemedPositive As Boolean
    Public Property IsPartyLedger As Boolean
    Public Property Narration As String = ""
    Public Property CostCentreList As New List(Of VoucherConstCentre)
    Public Property BillReferenceList As New List(Of VoucherBillReference)
    Public Property BankAllocationList As New List(Of VoucherBankAllocation)

End Class
