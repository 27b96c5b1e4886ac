Public Class ImportStatus

    ''' <summary>
    ''' Starts as an empty list, each line error that CreateGroups reads is added to it.
    ''' </summary>
    Public Property LineErrors As New List(Of String)
    Public Property Created As Integer
    Public Property Altered As Integer
    Public Property LastVoucherID As Integer
    Public Property LastMID As Integer
    Public Property Combined As Integer
    Public Property Ignored As Integer
    Public Property Errors As Integer
    Public Property Cancelled As Integer

End Class
