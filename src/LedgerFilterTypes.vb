''' <summary>
''' Names eight ledger groups to filter by; CashBank is its own member, and Cash is the default.
''' </summary>
Public Enum LedgerFilterTypes
    Cash
    Bank
    CashBank
    Debtors
    Creditors
    Expense
    Income
    All
End Enum
