''' <summary>
''' Holds a ledger's name and group, both empty by default, and an opening balance.
''' </summary>
Public Class Ledger

    Public Property LedgerName As String = ""
    Public Property GroupName As String = ""
    Public Property OpeningBalance As Double

End Class
