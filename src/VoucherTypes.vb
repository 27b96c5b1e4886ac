''' <summary>
''' Ten voucher kinds with Other last; Contra is zero, so it is the default.
''' </summary>
Public Enum VoucherTypes
    Contra
    CreditNote
    DebitNote
    DeliveryNote
    Journal
    Payment
    Purchase
    Receipt
    Sales
    Other
End Enum
