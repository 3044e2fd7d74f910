' Stand-in for the host's library: a transfer-out's header and lines, and the store routine, from the stand-in database.
Imports System.Data.Common
Imports System.Xml.Linq
Imports Fennoren.Web.Help
Imports Npgsql

Namespace Global.Fennoren.Web.eshopaidTransferoutFormats
    Public Class TransferoutHelper
        Private Const TransferOutKeys As String = " WHERE TODate = @gDate AND TONumber = @gNumber AND ToStoreCode = @SCode AND FromStoreCode = @FSCode"

        ''' <summary>A command on Sql whose key parameters come from the fields that pick the transfer-out.</summary>
        Private Shared Function TransferOutCommand(ByVal Sql As String, ByVal con As DbConnection, ByVal Fields As Hashtable) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(Sql, con)
            cmd.Parameters.AddWithValue("gDate", CDate(Fields("gDate")))
            cmd.Parameters.AddWithValue("gNumber", CInt(Fields("gNumber")))
            cmd.Parameters.AddWithValue("SCode", CInt(Fields("SCode")))
            cmd.Parameters.AddWithValue("FSCode", CInt(Fields("FSCode")))
            Return cmd
        End Function

        Public Shared Function GetTransferOutCopyHeader4Print(ByVal con As DbConnection, ByVal Fields As Hashtable, ByVal PrecisionFormat As String, ByVal PrecisionQty As String) As String
            Dim Copy As New XElement("TransferOutCopy")
            Using cmd As NpgsqlCommand = TransferOutCommand("SELECT NetQuantity, MRPValue FROM TransferOut" & TransferOutKeys, con, Fields), reader As DbDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Copy.Add(New XElement("TransferOut", New XAttribute("NetQuantity", reader.GetDecimal(0).ToString(PrecisionQty)), New XAttribute("MRPValue", reader.GetDecimal(1).ToString(PrecisionFormat))))
                End While
            End Using
            Return Copy.ToString(SaveOptions.DisableFormatting)
        End Function

        Public Shared Function GetTransferOutCopyDetail4Print(ByVal con As DbConnection, ByVal Fields As Hashtable, ByVal DetailType As Integer, ByVal PrecisionFormat As String, ByVal PrecisionQty As String) As String
            Dim Details As New XElement("TransferOutDetails")
            Using cmd As NpgsqlCommand = TransferOutCommand("SELECT ProductName, Quantity, MRPTotal FROM TransferOutDetail" & TransferOutKeys & " ORDER BY LineNumber", con, Fields), reader As DbDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Details.Add(New XElement("TransferOutDetail", New XAttribute("ProductName", reader.GetString(0)), New XAttribute("Quantity", reader.GetDecimal(1).ToString(PrecisionQty)), New XAttribute("MRPTotal", reader.GetDecimal(2).ToString(PrecisionFormat))))
                End While
            End Using
            Return Details.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>Calls the named routine with the store code on a connection of its own; its text, or the error's message.</summary>
        Public Shared Function GetResult4StoredProcedure(ByVal ProcedureName As String, ByVal StoreCode As Integer) As String
            Dim con As DbConnection = Helper.GetConnection()
            Try
                con.Open()
                Using cmd As New NpgsqlCommand("SELECT " & ProcedureName & "(@StoreCode)", con)
                    cmd.Parameters.AddWithValue("StoreCode", StoreCode)
                    Return cmd.ExecuteScalar().ToString()
                End Using
            Catch ex As Exception
                Return ex.Message
            Finally
                con.Close()
            End Try
        End Function
    End Class
End Namespace
