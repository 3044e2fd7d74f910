' Stand-in for the host's library: a Store row, read from the stand-in database.
Imports System.Data.Common
Imports Npgsql

Namespace Global.Fennoren.Shopaid.Data4Sql
    Public Class Store
        Public Property Precision As Integer

        ''' <summary>Loads the Store row that Condition (a WHERE clause, as the caller gives it) picks.</summary>
        Public Sub New(ByVal Condition As String, ByVal con As DbConnection)
            Using cmd As New NpgsqlCommand("SELECT Precision FROM Store WHERE " & Condition, con)
                Precision = cmd.ExecuteScalar()
            End Using
        End Sub
    End Class
End Namespace
