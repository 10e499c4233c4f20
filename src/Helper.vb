Imports System.Configuration
Imports System.Data.Common

Namespace Global.Fennoren.Web.Help
    ' The web application's shared helpers: its connection, stored procedures, store options and settings.
    Public Class Helper

        ' a new connection from the connection string "Shopaid", made by the provider that the entry names
        Public Shared Function GetConnection() As DbConnection
            Dim Setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("Shopaid")
            Dim Con As DbConnection = DbProviderFactories.GetFactory(Setting.ProviderName).CreateConnection()
            Con.ConnectionString = Setting.ConnectionString
            Return Con
        End Function

        Public Shared Function GetResult4StoredProcedure(ByVal ProcedureName As String, ByVal Value As Object) As String
            Using Con As DbConnection = GetConnection()
                Con.Open()
                Dim Cmd As DbCommand = Con.CreateCommand()
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.CommandText = ProcedureName
                AddParameter(Cmd, "", Value)
                Return ToResult(Cmd.ExecuteScalar())
            End Using
        End Function

        ' the XML that a stored procedure gave back, or "No Record Found" when it gave none
        Friend Shared Function ToResult(ByVal Result As Object) As String
            If Result Is Nothing OrElse IsDBNull(Result) OrElse Result = "" Then Return "No Record Found"
            Return Result
        End Function

        ' an unnamed parameter goes by position
        Friend Shared Sub AddParameter(ByVal Cmd As DbCommand, ByVal Name As String, ByVal Value As Object)
            Dim Param As DbParameter = Cmd.CreateParameter()
            Param.ParameterName = Name
            Param.Value = Value
            Cmd.Parameters.Add(Param)
        End Sub

        ' the store's value for the option, or Nothing when the store has none
        Public Shared Function GetOptionValue4ParamKey(ByVal ParamKey As String, ByVal StoreCode As Integer, ByVal Con As DbConnection, ByVal Trans As DbTransaction) As Object
            Dim Cmd As DbCommand = Con.CreateCommand()
            Cmd.Transaction = Trans
            Cmd.CommandText = "SELECT OptionValue FROM StoreOption WHERE StoreCode = @SCode AND ParamKey = @ParamKey"
            AddParameter(Cmd, "SCode", StoreCode)
            AddParameter(Cmd, "ParamKey", ParamKey)
            Dim Result As Object = Cmd.ExecuteScalar()
            If IsDBNull(Result) Then Return Nothing
            Return Result
        End Function

        ' the client's folder under /shopaid/billpages/bills/
        Public Shared Function GetParentFolderName() As String
            Return ConfigurationManager.AppSettings("ParentFolderName")
        End Function
    End Class
End Namespace
