' Stand-in for the host's library: connection, precision and date helpers.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports Npgsql

Namespace Global.Fennoren.Web.Help
    Public Class Helper
        ''' <summary>A new, unopened connection to SHOPAID_DB, or else to the local stand-in database.</summary>
        Public Shared Function GetConnection() As DbConnection
            Dim ConnectionString As String = Environment.GetEnvironmentVariable("SHOPAID_DB")
            If String.IsNullOrEmpty(ConnectionString) Then
                ConnectionString = "Host=localhost;Database=shopaid;Username=shopaid;Password=shopaid"
            End If
            Return New NpgsqlConnection(ConnectionString)
        End Function

        ''' <summary>The format string for that many decimals: "0" for 0, "0.00" for 2.</summary>
        Public Shared Function GetPrecision4FormatFnc(ByVal Precision As Integer) As String
            If Precision <= 0 Then Return "0"
            Return "0." & New String("0"c, Precision)
        End Function

        ''' <summary>The quantity format of the store, read from its row.</summary>
        Public Shared Function GetPrecision4XtraReportQty(ByVal con As DbConnection, ByVal IsTerminal As Boolean, ByVal StoreCode As Integer, ByVal IsUser As Boolean, ByVal UserCode As Object, ByVal IsItem As Boolean, ByVal ItemCode As Object) As String
            Using cmd As New NpgsqlCommand("SELECT QtyPrecision FROM Store WHERE StoreCode = @StoreCode", con)
                cmd.Parameters.AddWithValue("StoreCode", StoreCode)
                Return GetPrecision4FormatFnc(cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>The name of the folder above the running program's folder.</summary>
        Public Shared Function GetParentFolderName() As String
            Return New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)).Parent.Name
        End Function

        Public Shared Function Format2MMDDYYYY(ByVal DateText As String) As String
            Return CDate(DateText).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
