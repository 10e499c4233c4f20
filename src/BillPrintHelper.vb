Imports System.Data.Common
Imports Fennoren.Web.Help

Namespace Global.Fennoren.Web.Util4BillPrint
    ' What the bill print formats read of a bill and its store.
    Public Class BillPrintHelper

        Public Shared Function GetBillCopyHeader4Print(ByVal Con As DbConnection, ByVal Params As Hashtable, ByVal Decimals As Integer) As String
            Return GetResult4Print("ssp_BillCopyHeader4Print", Con, Params, Decimals)
        End Function

        Public Shared Function GetBillCopyDetail4Print(ByVal Con As DbConnection, ByVal Params As Hashtable, ByVal Decimals As Integer) As String
            Return GetResult4Print("ssp_BillCopyDetail4Print", Con, Params, Decimals)
        End Function

        ' runs the procedure with the bill's keys (BDate, BSeries, BNumber, SCode) and the decimals of its amounts
        Private Shared Function GetResult4Print(ByVal ProcedureName As String, ByVal Con As DbConnection, ByVal Params As Hashtable, ByVal Decimals As Integer) As String
            Dim Cmd As DbCommand = Con.CreateCommand()
            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.CommandText = ProcedureName
            For Each Param As DictionaryEntry In Params
                Helper.AddParameter(Cmd, Param.Key, Param.Value)
            Next
            Helper.AddParameter(Cmd, "Decimals", Decimals)
            Return Helper.ToResult(Cmd.ExecuteScalar())
        End Function

        ' the store's footer messages are store options; "" when the store has none
        Public Shared Function GetBillFooterMessage1(ByVal StoreCode As Integer, ByVal Con As DbConnection) As String
            Return Helper.GetOptionValue4ParamKey("BillFooterMessage1", StoreCode, Con, Nothing) & ""
        End Function

        Public Shared Function GetBillFooterMessage2(ByVal StoreCode As Integer, ByVal Con As DbConnection) As String
            Return Helper.GetOptionValue4ParamKey("BillFooterMessage2", StoreCode, Con, Nothing) & ""
        End Function
    End Class
End Namespace
