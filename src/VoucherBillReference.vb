''' <summary>
''' Ties an amount to a bill; BillReference has no initializer, so it starts as Nothing.
''' </summary>
Public Class VoucherBillReference

    Public Property BillReference As String
    Public Property ReferenceType As BillReferenceType
    Public Property Amount As Double

End Class
