' Writes a plain-text print copy of a stock transfer between two stores. Callers set the
' transfer's identity through the ITOPrint properties: the source store via StoreCode, plus the
' destination store, date, series, number and output folder. They then call CreatePrint, which
' fetches the transfer header, its detail rows and both stores' details as XML. It lays these out
' in a 40-column text file named from the series and number. The file holds a centred source-store
' letterhead, a number and date line, a product table with wrapped names, totals, and then the
' destination store's details. CreatePrint returns "1" on success, or an error text tagged with
' the last step it reached.
Imports Fennoren.Shopaid
Imports Fennoren.Shopaid.Data4Sql
Imports Fennoren.Shopaid.Interfaces
Imports System.IO
Imports Fennoren.Web.Help
Imports System.Text
Imports Fennoren.Web.eshopaidTransferoutFormats
Imports System.Xml


''' <summary>
''' Holds the transfer's identity in private string fields, and CreatePrint reads only those fields,
''' so every property it depends on must be set before CreatePrint is called.
''' </summary>
Public Class Velrelio
    Implements ITOPrint
    ''' <summary>
    ''' Backing fields for the properties. Integer and date values set through the properties are
    ''' kept here as text by implicit conversion and are concatenated straight into the store
    ''' filter, the file name and the printed lines.
    ''' </summary>
    Dim TOFilepath As String
    Dim TOMode As String
    ''' <summary>
    ''' Receiving store: it is sent as SCode to the XML helpers and is the second store looked up
    ''' for the block printed after the totals.
    ''' </summary>
    Dim TOToStoreCode As String
    ''' <summary>
    ''' Sending store, set through StoreCode: it selects the price precision and the centred
    ''' letterhead details, and goes to both XML helpers as FSCode.
    ''' </summary>
    Dim TOFromStoreCode As String
    Dim TODate As String
    Dim TOSeries As String
    Dim TONumber As String
    Dim TOType As String

    ''' <summary>
    ''' Folder that receives the text file; CreatePrint creates it when it does not exist.
    ''' </summary>
    Public Property FilePath() As String Implements Shopaid.Interfaces.ITOPrint.FilePath
        Get
            Return TOFilepath
        End Get
        Set(ByVal value As String)
            TOFilepath = value
        End Set
    End Property

    Public Property ImagePath() As String Implements Shopaid.Interfaces.ITOPrint.ImagePath
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property Mode() As String Implements Shopaid.Interfaces.ITOPrint.Mode
        Get
            Return TOMode
        End Get
        Set(ByVal value As String)
            TOMode = value
        End Set
    End Property

    ''' <summary>
    ''' StoreCode is the sending store, not the destination; the receiving store is set through
    ''' ToStoreCode.
    ''' </summary>
    Public Property StoreCode() As Integer Implements Shopaid.Interfaces.ITOPrint.StoreCode
        Get
            Return TOFromStoreCode
        End Get
        Set(ByVal value As Integer)
            TOFromStoreCode = value
        End Set
    End Property

    Public Property TerminalNumber() As Integer Implements Shopaid.Interfaces.ITOPrint.TerminalNumber
        Get

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Public Property ToStoreCode() As Integer Implements Shopaid.Interfaces.ITOPrint.ToStoreCode
        Get
            Return TOToStoreCode
        End Get
        Set(ByVal value As Integer)
            TOToStoreCode = value
        End Set
    End Property

    ''' <summary>
    ''' The date is kept as text and converted back on read, so it round-trips through its string
    ''' form; CreatePrint passes that text to the lookups and to the date formatter.
    ''' </summary>
    Public Property TransactionDate() As Date Implements Shopaid.Interfaces.ITOPrint.TransactionDate
        Get
            Return TODate
        End Get
        Set(ByVal value As Date)
            TODate = value
        End Set
    End Property

    ''' <summary>
    ''' The number is kept as text: CreatePrint joins it to the series for the file name and pads it
    ''' to 10 characters on the number line.
    ''' </summary>
    Public Property TransactionNumber() As Integer Implements Shopaid.Interfaces.ITOPrint.TransactionNumber
        Get
            Return TONumber
        End Get
        Set(ByVal value As Integer)
            TONumber = value
        End Set
    End Property

    ''' <summary>
    ''' The series is prefixed to the number to build the file name, e.g. series "TO" and number 15
    ''' give "TO15.Txt" in FilePath.
    ''' </summary>
    Public Property TransactionSeries() As String Implements Shopaid.Interfaces.ITOPrint.TransactionSeries
        Get
            Return TOSeries
        End Get
        Set(ByVal value As String)
            TOSeries = value
        End Set
    End Property

    Public Property Type() As String Implements Shopaid.Interfaces.ITOPrint.Type
        Get
            Return TOType
        End Get
        Set(ByVal value As String)
            TOType = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the whole print in one pass and reports failure through its return value instead of
    ''' throwing: any exception becomes the returned string, and the Finally block closes the
    ''' writer, the file stream and the connection on both paths.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Shopaid.Interfaces.ITOPrint.CreatePrint

        Dim XmlDoc4TransferOutHeader As Xml.XmlDocument

        Dim XmlDoc4TransferoutDetail As Xml.XmlDocument

        Dim XmlNodeTransferOutHeader As Xml.XmlNode

        Dim FileStrTransferoutCopy As FileStream = Nothing

        Dim StrWriterTransferoutCopy As StreamWriter = Nothing

        Dim Result As String = ""

        Dim XmlDocColumn As XmlDocument
        Dim XmlColumn As XmlNode
        Dim XmlDocToStoreColumn As XmlDocument = Nothing
        Dim XmlToStoreColumn As XmlNode = Nothing
        Dim XmlNodeDetail As XmlNodeList
        Dim XmlNodeDetail1 As XmlNode
        Dim StrLine As String
        Dim Position, Index, piececount, stringlength As Integer
        Dim ProductName As String
        Dim seperator As String

        Dim Precisionformat As String
        Dim Precisionqty As String



        Dim ResultDescr As StringBuilder
        ' Printable width: centred lines are padded to colwidth/2 + length/2, and the product
        ' table's 28 + 3 + 9 columns add up to this value.
        Dim colwidth As Integer = 40

        seperator = "-----------------------------------------"
        StrLine = ""

        Dim CallingFunction As String

        Dim TransferOutCopy4PrintFieldsTable As Hashtable

        Dim con As System.Data.Common.DbConnection

        ' The return value starts as "1", the success marker; only the Catch block replaces it.
        CreatePrint = "1"
        ' CallingFunction records the stage reached so that an error result names where it failed;
        ' it is reassigned as each stage begins.
        CallingFunction = "1"
        Try
            con = Fennoren.Web.Help.Helper.GetConnection()

            ' Open is called only when the connection is not already open, because opening an
            ' already open DbConnection throws InvalidOperationException.
            If con.State <> ConnectionState.Open Then
                con.Open()
            End If

            CallingFunction = "3"
            ' Looks up the sending store by a filter string; its Precision yields the number
            ' format passed to both the header and detail helpers.
            Dim GenericStore As New Data4Sql.Store("StoreCode=" & TOFromStoreCode, con)
            Precisionformat = Fennoren.Web.Help.Helper.GetPrecision4FormatFnc(GenericStore.Precision)
            ' Quantity precision for the same sending store, passed alongside Precisionformat to
            ' both XML helpers.
            Precisionqty = Fennoren.Web.Help.Helper.GetPrecision4XtraReportQty(con, False, TOFromStoreCode, False, Nothing, False, Nothing)
            Dim FolderName As String = Fennoren.Web.Help.Helper.GetParentFolderName()
            CallingFunction = "4"

            ' Lookup keys for the header query: the same date goes in under both fDate and gDate,
            ' together with the transfer number and both store codes.
            TransferOutCopy4PrintFieldsTable = New Hashtable
            TransferOutCopy4PrintFieldsTable.Add("fDate", TODate)
            TransferOutCopy4PrintFieldsTable.Add("gDate", TODate)
            TransferOutCopy4PrintFieldsTable.Add("gNumber", TONumber)
            TransferOutCopy4PrintFieldsTable.Add("SCode", TOToStoreCode)
            TransferOutCopy4PrintFieldsTable.Add("FSCode", TOFromStoreCode)

            ' The helper returns XML text; the TransferOut element selected below supplies
            ' NetQuantity and MRPValue for the totals line.
            Dim XmlStr4TransferOutHeader As String = TransferoutHelper.GetTransferOutCopyHeader4Print(con, TransferOutCopy4PrintFieldsTable, Precisionformat, Precisionqty)
            XmlDoc4TransferOutHeader = New Xml.XmlDocument
            XmlDoc4TransferOutHeader.LoadXml(XmlStr4TransferOutHeader)
            ' The leading // makes the XPath search the whole document rather than only below
            ' DocumentElement. When no node matches, the result is Nothing and the totals line
            ' later throws into the Catch with step 11.
            XmlNodeTransferOutHeader = XmlDoc4TransferOutHeader.DocumentElement.SelectSingleNode("//TransferOutCopy/TransferOut")

            CallingFunction = "5"

            ' A fresh table is built because Hashtable.Add throws on a key that is already
            ' present; the detail query is given no fDate.
            TransferOutCopy4PrintFieldsTable = New Hashtable
            TransferOutCopy4PrintFieldsTable.Add("gDate", TODate)
            TransferOutCopy4PrintFieldsTable.Add("gNumber", TONumber)
            TransferOutCopy4PrintFieldsTable.Add("SCode", TOToStoreCode)
            TransferOutCopy4PrintFieldsTable.Add("FSCode", TOFromStoreCode)
            ' Each TransferOutDetail node selected below becomes one product row, read for
            ' ProductName, Quantity and MRPTotal.
            Dim XmlstrTransferoutCopy As String = TransferoutHelper.GetTransferOutCopyDetail4Print(con, TransferOutCopy4PrintFieldsTable, 0, Precisionformat, Precisionqty)
            XmlDoc4TransferoutDetail = New XmlDocument
            XmlDoc4TransferoutDetail.LoadXml(XmlstrTransferoutCopy)
            XmlNodeDetail = XmlDoc4TransferoutDetail.DocumentElement.SelectNodes("//TransferOutDetails/TransferOutDetail")

            CallingFunction = "6"
            ' The procedure answers with either XML containing <StoreDetails> or plain error text.
            ' Error text is rethrown with the procedure name appended, so the caller receives it
            ' tagged with step 6.
            Dim ResultStr As String = TransferoutHelper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", TOFromStoreCode)

            If ResultStr.Contains("<StoreDetails>") = True Then
                XmlDocColumn = New Xml.XmlDocument
                XmlDocColumn.LoadXml(ResultStr)
            Else
                Throw New ApplicationException(ResultStr & "-ssp_GetStoreDetails4PrintOut")
            End If
            ' Source store attributes used for the centred letterhead that opens the file.
            XmlColumn = XmlDocColumn.SelectSingleNode("//StoreDetails/Store")

            ' The same lookup and check for the destination store, whose details are printed
            ' left-aligned after the totals.
            Result = TransferoutHelper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", TOToStoreCode)

            If Result.Contains("<StoreDetails>") = True Then
                XmlDocToStoreColumn = New Xml.XmlDocument
                XmlDocToStoreColumn.LoadXml(Result)
            Else
                Throw New ApplicationException(Result & "-ssp_GetStoreDetails4PrintOut")
            End If
            XmlToStoreColumn = XmlDocToStoreColumn.SelectSingleNode("//StoreDetails/Store")


            CallingFunction = "7"

            If Not (System.IO.Directory.Exists(TOFilepath)) Then
                System.IO.Directory.CreateDirectory(TOFilepath)
            End If
            ' The file name is the series and number joined, with no separator, directly under
            ' FilePath.
            Dim path As String = TOFilepath & "\" & TOSeries & TONumber & ".Txt"
            ' FileMode.Create truncates an existing file, so reprinting the same series and number
            ' replaces the earlier copy instead of appending to it.
            FileStrTransferoutCopy = New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.Write)
            StrWriterTransferoutCopy = New StreamWriter(FileStrTransferoutCopy)

            CallingFunction = "8"

            ' Centring example: a 13-character name gives CInt(20 + 6.5) = CInt(26.5) = 26 by
            ' banker's rounding, so 13 leading spaces. Text of 40 or more characters gets no
            ' padding, because PadLeft never shortens a string.
            If (XmlColumn.Attributes("StoreBrandName").Value) IsNot Nothing AndAlso XmlColumn.Attributes("StoreBrandName").Value <> "" Then
                ResultDescr = New StringBuilder()
                ResultDescr.Append(XmlColumn.Attributes("StoreBrandName").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (XmlColumn.Attributes("StoreBrandName").Value.Length) / 2)))
            End If
            ResultDescr = New StringBuilder()
            If XmlColumn.Attributes("Address1").Value <> "" AndAlso XmlColumn.Attributes("Address1").Value IsNot Nothing Then
                ResultDescr.Append(XmlColumn.Attributes("Address1").Value & ",")
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            End If
            ResultDescr = New StringBuilder()
            If XmlColumn.Attributes("Address2").Value <> "" AndAlso XmlColumn.Attributes("Address2").Value IsNot Nothing Then
                ResultDescr.Append(XmlColumn.Attributes("Address2").Value & ",")
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            End If
            ResultDescr = New StringBuilder()
            If XmlColumn.Attributes("Address3").Value <> "" AndAlso XmlColumn.Attributes("Address3").Value IsNot Nothing Then
                ResultDescr.Append(XmlColumn.Attributes("Address3").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            End If
            ResultDescr = New StringBuilder()

            ' City and pincode: both present gives "City - Pin" on one line, city alone prints
            ' bare, and a pincode alone gets a "Pincode - " label.
            If (XmlColumn.Attributes("CityName").Value) <> "" AndAlso XmlColumn.Attributes("CityName").Value IsNot Nothing AndAlso (XmlColumn.Attributes("Pincode").Value) <> "" AndAlso XmlColumn.Attributes("Pincode").Value IsNot Nothing Then
                ResultDescr.Append(XmlColumn.Attributes("CityName").Value)
                ResultDescr.Append(" - " & XmlColumn.Attributes("Pincode").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            ElseIf (XmlColumn.Attributes("CityName").Value) <> "" AndAlso XmlColumn.Attributes("CityName").Value IsNot Nothing Then
                ResultDescr.Append(XmlColumn.Attributes("CityName").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            ElseIf (XmlColumn.Attributes("Pincode").Value) <> "" AndAlso XmlColumn.Attributes("Pincode").Value IsNot Nothing Then
                ResultDescr.Append("Pincode - " & XmlColumn.Attributes("Pincode").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            End If

            ResultDescr = New StringBuilder()

            ' Phones: both present gives "PH - landline/mobile"; otherwise whichever one exists is
            ' printed with its own MOBILE or LANDLINE label.
            If (XmlColumn.Attributes("LandLine").Value) <> "" AndAlso XmlColumn.Attributes("LandLine").Value IsNot Nothing AndAlso (XmlColumn.Attributes("Mobile").Value) <> "" AndAlso XmlColumn.Attributes("Mobile").Value IsNot Nothing Then
                ResultDescr.Append("PH - " & XmlColumn.Attributes("LandLine").Value)
                ResultDescr.Append("/" & XmlColumn.Attributes("Mobile").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            ElseIf (XmlColumn.Attributes("Mobile").Value) <> "" AndAlso XmlColumn.Attributes("Mobile").Value IsNot Nothing Then
                ResultDescr.Append("MOBILE -" & XmlColumn.Attributes("Mobile").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            ElseIf (XmlColumn.Attributes("LandLine").Value) <> "" AndAlso XmlColumn.Attributes("LandLine").Value IsNot Nothing Then
                ResultDescr.Append("LANDLINE -" & XmlColumn.Attributes("LandLine").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            End If

            ResultDescr = New StringBuilder()
            ' The two leading spaces before FAX count toward the length used for centring.
            If (XmlColumn.Attributes("Fax").Value) <> "" AndAlso XmlColumn.Attributes("Fax").Value IsNot Nothing Then
                ResultDescr.Append("  FAX - " & XmlColumn.Attributes("Fax").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            End If
            ResultDescr = New StringBuilder()

            ' TIN and CST: when both exist they go on two separately centred lines; otherwise only
            ' the one present is printed.
            If (XmlColumn.Attributes("TINNumber").Value) <> "" AndAlso XmlColumn.Attributes("TINNumber").Value IsNot Nothing AndAlso (XmlColumn.Attributes("CSTNumber").Value) <> "" AndAlso XmlColumn.Attributes("CSTNumber").Value IsNot Nothing Then
                ResultDescr.Append("TIN NO-" & XmlColumn.Attributes("TINNumber").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
                ResultDescr = New StringBuilder()
                ResultDescr.Append("  CST-" & XmlColumn.Attributes("CSTNumber").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            ElseIf (XmlColumn.Attributes("CSTNumber").Value) <> "" AndAlso XmlColumn.Attributes("CSTNumber").Value IsNot Nothing Then
                ResultDescr.Append("  CST-" & XmlColumn.Attributes("CSTNumber").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            ElseIf (XmlColumn.Attributes("TINNumber").Value) <> "" AndAlso XmlColumn.Attributes("TINNumber").Value IsNot Nothing Then
                ResultDescr.Append("TIN NO-" & XmlColumn.Attributes("TINNumber").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr.ToString.PadLeft(CInt(colwidth / 2 + (ResultDescr.ToString.Length) / 2)))
            End If
            ' A blank line separates the letterhead from the number and date line.
            StrWriterTransferoutCopy.WriteLine("")
            CallingFunction = "9"

            StrLine = ""
            ' Number line layout, e.g. number 15: "TONumber:" padded to 10, then "15" padded to
            ' 10, then "TODate:" padded to 8, then the formatted date padded to 12.
            StrLine = "TONumber:".PadRight(10)
            StrLine += TONumber.PadRight(10)
            StrLine += "TODate:".PadRight(8)
            StrLine += Helper.Format2MMDDYYYY(TODate).PadRight(12)
            StrWriterTransferoutCopy.WriteLine(StrLine)
            StrWriterTransferoutCopy.WriteLine("")

            StrWriterTransferoutCopy.WriteLine(seperator)

            CallingFunction = "10"
            StrLine = ""

            ' Column widths 28 + 3 + 9 = 40 must match the PadRight(stringlength), PadLeft(3) and PadLeft(9)
            ' used for every detail and total line below. Values wider than 3 or 9 are not cut and
            ' shift the line right.
            StrLine += "ProductName".PadRight(28)
            StrLine += "Qty".PadLeft(3)
            StrLine += "MRPTotal".PadLeft(9)
            StrWriterTransferoutCopy.WriteLine(StrLine)
            StrWriterTransferoutCopy.WriteLine(seperator)

            CallingFunction = "11"
            ' stringlength is the product-name column width; names longer than this wrap onto
            ' several lines.
            stringlength = 28
            For Each XmlNodeDetail1 In XmlNodeDetail
                Position = 0
                ProductName = XmlNodeDetail1.Attributes("ProductName").Value
                ' Number of 28-character pieces, rounded up, e.g. a 60-character name gives
                ' Ceiling(2.14) = 3 pieces.
                piececount = Math.Ceiling(ProductName.Length / stringlength)
                If ProductName.Length > stringlength Then
                    ' Only the last piece carries the quantity and MRP. Earlier pieces are written
                    ' alone, with leading spaces removed and no padding, so wrapped lines can be
                    ' shorter than 28.
                    For Index = 1 To piececount Step 1
                        Try
                            If Index <> piececount Then
                                StrLine = ""
                                StrLine = LTrim(ProductName.Substring(Position, stringlength))
                                StrWriterTransferoutCopy.WriteLine(StrLine)
                                Position = Position + stringlength
                            ElseIf Index = piececount Then
                                ' When the length is an exact multiple of 28 (e.g. 56), the last
                                ' piece is a full 28 characters; it is padded back to 28 after
                                ' LTrim and takes the quantity and MRP.
                                If ProductName.Length Mod stringlength = 0 Then
                                    StrLine = ""
                                    StrLine = LTrim(ProductName.Substring(Position, stringlength)).PadRight(stringlength)
                                    StrLine = StrLine & XmlNodeDetail1.Attributes("Quantity").Value.PadLeft(3)
                                    StrLine = StrLine & XmlNodeDetail1.Attributes("MRPTotal").Value.PadLeft(9)
                                    StrWriterTransferoutCopy.WriteLine(StrLine)
                                    Position = Position + stringlength
                                Else
                                    ' Reached when the length is not a multiple of 28:
                                    ' Substring(Position, 28) runs past the end and throws, so
                                    ' control passes to the Catch below, which prints the short
                                    ' final piece.
                                    StrLine = ""
                                    StrLine = LTrim(ProductName.Substring(Position, stringlength))
                                    StrWriterTransferoutCopy.WriteLine(StrLine)
                                    Position = Position + stringlength

                                End If
                            End If

                        Catch ex As Exception
                            StrLine = ""
                            ' Worked example: for 60 characters, pieces 1 and 2 cover indexes 0–27
                            ' and 28–55. Piece 3 throws, and 60 Mod 28 = 4 takes the last 4
                            ' characters from index 56, padded to 28 and followed by the quantity
                            ' and MRP.
                            Dim remainderlength As Integer = ProductName.Length Mod stringlength
                            StrLine = LTrim(ProductName.Substring(ProductName.Length - remainderlength, remainderlength)).PadRight(stringlength)
                            StrLine = StrLine & XmlNodeDetail1.Attributes("Quantity").Value.PadLeft(3)
                            StrLine = StrLine & XmlNodeDetail1.Attributes("MRPTotal").Value.PadLeft(9)
                            StrWriterTransferoutCopy.WriteLine(StrLine)

                        End Try
                    Next
                Else
                    ' A name of 28 characters or fewer fits on one row, padded to the column width
                    ' and followed by the quantity and MRP.
                    StrLine = ""
                    StrLine = ProductName.PadRight(stringlength)
                    StrLine = StrLine & XmlNodeDetail1.Attributes("Quantity").Value.PadLeft(3)
                    StrLine = StrLine & XmlNodeDetail1.Attributes("MRPTotal").Value.PadLeft(9)
                    StrWriterTransferoutCopy.WriteLine(StrLine)
                End If
            Next
            StrWriterTransferoutCopy.WriteLine(seperator)
            StrWriterTransferoutCopy.WriteLine("")
            StrLine = ""
            ' The totals row uses the same 28/3/9 layout as the product rows, with NetQuantity and
            ' MRPValue taken from the header XML rather than summed from the detail rows.
            StrLine = "Total".PadRight(stringlength)
            StrLine = StrLine & XmlNodeTransferOutHeader.Attributes("NetQuantity").Value.PadLeft(3)
            StrLine = StrLine & XmlNodeTransferOutHeader.Attributes("MRPValue").Value.PadLeft(9)
            StrWriterTransferoutCopy.WriteLine(StrLine)
            StrWriterTransferoutCopy.WriteLine("")

            ' The destination block is left-aligned with no centring. WriteLine is given the
            ' StringBuilder itself and writes its ToString() text.
            If (XmlToStoreColumn.Attributes("StoreName").Value) IsNot Nothing AndAlso XmlToStoreColumn.Attributes("StoreName").Value <> "" Then
                ResultDescr = New StringBuilder()
                ResultDescr.Append("ToStoreName:")
                ResultDescr.Append(XmlToStoreColumn.Attributes("StoreName").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr)
            End If
            ResultDescr = New StringBuilder()
            If XmlToStoreColumn.Attributes("Address1").Value <> "" AndAlso XmlToStoreColumn.Attributes("Address1").Value IsNot Nothing Then
                ResultDescr.Append(XmlToStoreColumn.Attributes("Address1").Value & ",")
                StrWriterTransferoutCopy.WriteLine(ResultDescr)
            End If
            ResultDescr = New StringBuilder()
            If XmlToStoreColumn.Attributes("Address2").Value <> "" AndAlso XmlToStoreColumn.Attributes("Address2").Value IsNot Nothing Then
                ResultDescr.Append(XmlToStoreColumn.Attributes("Address2").Value & ",")
                StrWriterTransferoutCopy.WriteLine(ResultDescr)
            End If
            ResultDescr = New StringBuilder()
            If XmlToStoreColumn.Attributes("Address3").Value <> "" AndAlso XmlToStoreColumn.Attributes("Address3").Value IsNot Nothing Then
                ResultDescr.Append(XmlToStoreColumn.Attributes("Address3").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr)
            End If
            ResultDescr = New StringBuilder()

            ' TIN and CST follow the letterhead rule: both present gives two lines, otherwise only
            ' the one present is printed.
            If XmlToStoreColumn.Attributes("TINNumber").Value <> "" AndAlso XmlToStoreColumn.Attributes("TINNumber").Value IsNot Nothing AndAlso XmlToStoreColumn.Attributes("CSTNumber").Value <> "" AndAlso XmlToStoreColumn.Attributes("CSTNumber").Value IsNot Nothing Then
                ResultDescr.Append("TIN NO-" & XmlToStoreColumn.Attributes("TINNumber").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr)
                ResultDescr = New StringBuilder()
                ResultDescr.Append("  CST-" & XmlToStoreColumn.Attributes("CSTNumber").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr)
            ElseIf XmlToStoreColumn.Attributes("CSTNumber").Value <> "" AndAlso XmlToStoreColumn.Attributes("CSTNumber").Value IsNot Nothing Then
                ResultDescr.Append("  CST-" & XmlToStoreColumn.Attributes("CSTNumber").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr)
            ElseIf (XmlToStoreColumn.Attributes("TINNumber").Value) <> "" AndAlso XmlToStoreColumn.Attributes("TINNumber").Value IsNot Nothing Then
                ResultDescr.Append("TIN NO-" & XmlToStoreColumn.Attributes("TINNumber").Value)
                StrWriterTransferoutCopy.WriteLine(ResultDescr)
            End If
            ' Five blank lines close the file after the destination store's details.
            StrWriterTransferoutCopy.WriteLine("")
            StrWriterTransferoutCopy.WriteLine("")

            StrWriterTransferoutCopy.WriteLine("")

            StrWriterTransferoutCopy.WriteLine("")

            StrWriterTransferoutCopy.WriteLine("")
        Catch ex As Exception
            ' Error result format, e.g. a failed store lookup returns the procedure's text,
            ' "-ssp_GetStoreDetails4PrintOut", then " - Error In FirstStep Print : 6".
            CreatePrint = ex.Message & " - Error In FirstStep Print : " & CallingFunction
        Finally
            ' The writer is closed before the stream so its buffered text is flushed into the
            ' file; both are Nothing when the failure came before the file was opened.
            If StrWriterTransferoutCopy IsNot Nothing Then
                StrWriterTransferoutCopy.Close()
            End If
            If FileStrTransferoutCopy IsNot Nothing Then
                FileStrTransferoutCopy.Close()
            End If

            ' con is Nothing when GetConnection itself failed, so only an obtained connection is
            ' closed.
            If Not con Is Nothing Then
                con.Close()
            End If
        End Try

        ' Returns "1", or the error text set in the Catch block.
        Return CreatePrint
    End Function
End Class
