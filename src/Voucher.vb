''' <summary>
''' Holds a voucher header and its line items; strings start empty rather than Nothing, VoucherItems
''' starts as an empty list, and an unset VoucherType is Contra, the zero member.
''' </summary>
Public Class Voucher

    Public Property RemoteId As String = ""
    Public Property VoucherType As VoucherTypes
    Public Property VoucherTypeName As String = ""
    Public Property VoucherNumber As String = ""
    Public Property Narration As String = ""
    Public Property PartyName As String = ""
    Public Property ReferenceNumber As String = ""
    Public Property VoucherDate As Date
    Public Property EnteredBy As String = ""
    Public Property IsCancelled As Boolean
    Public Property GUID As String = ""
    Public Property VoucherItems As New List(Of VoucherItem)

End Class
