Imports System.IO
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.TO.Transaction
Imports Xunit

''' <summary>
''' Runs against the stand-in database loaded by stubs/db.sh, under Mono with MONO_IOMAP=all.
''' </summary>
Public Class VelrelioTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test writes its slip under
    ''' a temp folder of its own.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    ''' <summary>The host's part, as example/ does it, for the sample transfer-out of stubs/schema.sql.</summary>
    Private Function SampleSlip(ByVal ToStoreCode As Integer) As ITOPrint
        Return New Velrelio() With {.FilePath = Folder, .StoreCode = 1, .ToStoreCode = ToStoreCode,
            .TransactionDate = #12/1/2026#, .TransactionSeries = "TO", .TransactionNumber = 15}
    End Function

    <Fact>
    Public Sub CreatePrintWritesTheSampleSlip()
        ' CreatePrint returns "1" once the slip is written; when a step fails it returns an error
        ' text instead, as the next test checks.
        Assert.Equal("1", SampleSlip(2).CreatePrint())
        ' Product names wrap every 28 characters, and the quantity and MRP total go right-aligned
        ' on the last piece. The Total row sums the lines: 3 + 1 + 2 = 6 and 105.00 + 879.50 +
        ' 250.00 = 1234.50, with two decimals on each amount.
        Dim Expected As String = String.Join(Environment.NewLine,
            "              Green Basket",
            "             12 Market Road,",
            "           Industrial Estate,",
            "             Near Bus Stand",
            "             Kochi - 682001",
            "      PH - 0484-2345678/9847012345",
            "           TIN NO-32071234567",
            "               CST-44556677",
            "",
            "TONumber: 15        TODate: 12/01/2026  ",
            "",
            "-----------------------------------------",
            "ProductName                 Qty MRPTotal",
            "-----------------------------------------",
            "Bath Soap 100 g               3   105.00",
            "Basmati Rice Premium Long Gr",
            "ain Aged Two Years 5 kg Bags  1   879.50",
            "Cold Pressed Groundnut Oil F",
            "amily Pack With Free Steel L",
            "adle                          2   250.00",
            "-----------------------------------------",
            "",
            "Total                         6  1234.50",
            "",
            "ToStoreName:Lake View Outlet",
            "4 Lake Street,",
            "TIN NO-32079876543",
            "", "", "", "", "", "")
        Assert.Equal(Expected, File.ReadAllText(Path.Combine(Folder, "TO15.Txt")))
    End Sub

    <Fact>
    Public Sub CreatePrintReturnsTheStepThatFailed()
        ' With ToStoreCode 99, the failure is reported as step 6, and the message names the
        ' store-details routine.
        Assert.EndsWith("-ssp_GetStoreDetails4PrintOut - Error In FirstStep Print : 6", SampleSlip(99).CreatePrint())

        ' Port 1 makes opening the connection fail, which the return reports as step 1.
        Environment.SetEnvironmentVariable("SHOPAID_DB", "Host=localhost;Port=1;Database=shopaid;Username=shopaid;Password=shopaid")
        Try
            Assert.EndsWith(" - Error In FirstStep Print : 1", SampleSlip(2).CreatePrint())
        Finally
            ' Clearing the variable in Finally puts later tests back on the default connection
            ' string, even when the assertion fails.
            Environment.SetEnvironmentVariable("SHOPAID_DB", Nothing)
        End Try
    End Sub
End Class
