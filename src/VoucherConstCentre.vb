''' <summary>
''' Assigns an amount to a named cost centre; CostCentreName starts as Nothing.
''' </summary>
Public Class VoucherConstCentre
    Public Property CostCentreName As String
    Public Property Amount As Double
End Class
