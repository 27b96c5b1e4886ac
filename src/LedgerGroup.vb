Public Class LedgerGroup

    ''' <summary>
    ''' An empty ParentGroupName makes a primary group.
    ''' </summary>
    Public Property GroupName As String = ""
    Public Property ParentGroupName As String = ""

End Class
