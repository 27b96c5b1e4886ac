''' <summary>
''' Lists four reference kinds in the same order as BillReferenceType; Advance is the default.
''' </summary>
Public Enum BankTransactionType
    Advance
    AgstRef
    NewRef
    OnAccount
End Enum
