''' <summary>
''' Kind held in VoucherBillReference.ReferenceType; an unset reference is Advance, the zero member.
''' </summary>
Public Enum BillReferenceType
    Advance
    AgstRef
    NewRef
    OnAccount
End Enum
