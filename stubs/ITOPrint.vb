' Stand-in for the host's library: the print-format interface that the host calls.
Namespace Global.Fennoren.Shopaid.Interfaces
    Public Interface ITOPrint
        Property FilePath() As String
        Property ImagePath() As String
        Property Mode() As String
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property ToStoreCode() As Integer
        Property TransactionDate() As Date
        Property TransactionNumber() As Integer
        Property TransactionSeries() As String
        Property Type() As String
        Function CreatePrint() As Object
    End Interface
End Namespace
