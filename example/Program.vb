Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.TO.Transaction

''' <summary>
''' Does the host's part: Example.exe FilePath StoreCode ToStoreCode TransactionDate TransactionSeries TransactionNumber
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim Print As ITOPrint = New Velrelio()
        Print.FilePath = args(0)
        Print.StoreCode = args(1)
        Print.ToStoreCode = args(2)
        Print.TransactionDate = args(3)
        Print.TransactionSeries = args(4)
        Print.TransactionNumber = args(5)
        Console.WriteLine(Print.CreatePrint())
    End Sub
End Module
