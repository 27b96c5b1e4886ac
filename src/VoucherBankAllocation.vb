''' <summary>
''' Bank instrument details for one line; TransactionType is free text rather than an enum, and an
''' unset InstrumentDate keeps the Date default.
''' </summary>
Public Class VoucherBankAllocation

    Public Property BankAllocationName As String = ""
    Public Property InstrumentDate As Date
    Public Property InstrumentNo As String = ""
    Public Property BankName As String = ""
    Public Property BankBranchName As String = ""
    Public Property TransactionType As String = ""
    Public Property Amount As Double

End Class
