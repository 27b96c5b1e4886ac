''' <summary>
''' Marks an amount as debit or credit; Debit, being zero, is the default.
''' </summary>
Public Enum AmountType
    Debit
    Credit
End Enum
