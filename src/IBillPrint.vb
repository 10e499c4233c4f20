Namespace Global.Fennoren.Shopaid.Interfaces
    ' A bill print format: the web application sets the bill's keys and calls CreatePrint,
    ' which writes the bill into FilePath and leaves FilePath naming the printed file.
    Public Interface IBillPrint
        Function CreatePrint() As Object
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TransactionNumber() As Integer
        Property TransactionDate() As Date
        Property TransactionSeries() As String
        Property Type() As String
        Property FilePath() As String
        Property Mode() As String
    End Interface
End Namespace
