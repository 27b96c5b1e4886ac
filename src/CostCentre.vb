''' <summary>
''' Holds a cost centre's name and category, both empty by default.
''' </summary>
Public Class CostCentre

    Public Property CostCentreName As String = ""
    Public Property CostCentreCategory As String = ""

End Class
