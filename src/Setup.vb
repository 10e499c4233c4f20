Imports System.Data.Common

Namespace Global.Fennoren.Shopaid.Data4Sql
    Public Class Setup

        ' the client's name, or "" when none is set
        Public Shared Function GetClientName(ByVal Con As DbConnection) As String
            Dim Cmd As DbCommand = Con.CreateCommand()
            Cmd.CommandText = "SELECT ClientName FROM Client"
            Return Cmd.ExecuteScalar() & ""
        End Function
    End Class
End Namespace
