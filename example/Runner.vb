Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports Fennoren.Shopaid.Interfaces

' The web application's part in printing a bill, and no more: it hosts ASP.NET over this folder as /shopaid,
' loads TorlaTor as an IBillPrint inside a request and returns the text of the file that it prints.
Public Class Runner
    Inherits MarshalByRefObject

    ' args: STORECODE SERIES NUMBER DATE (yyyy-MM-dd) [TYPE, Bill by default]
    Public Shared Function PrintBill(ByVal SiteFolder As String, ByVal ParamArray args As String()) As String
        Dim Host As Runner = ApplicationHost.CreateApplicationHost(GetType(Runner), "/shopaid", SiteFolder)
        Return Host.Print(args)
    End Function

    Public Function Print(ByVal args As String()) As String
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("Print", "", TextWriter.Null))
        Dim Bill As IBillPrint = New TorlaTor
        Bill.StoreCode = args(0)
        Bill.TransactionSeries = args(1)
        Bill.TransactionNumber = args(2)
        Bill.TransactionDate = Date.ParseExact(args(3), "yyyy-MM-dd", Nothing)
        Bill.Type = If(args.Length > 4, args(4), "Bill")
        Bill.FilePath = HttpContext.Current.Server.MapPath("/shopaid/prints")
        Bill.CreatePrint()
        Return File.ReadAllText(Bill.FilePath)
    End Function

    Public Shared Function Main(ByVal args As String()) As Integer
        Try
            Console.Write(PrintBill(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)), args))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Class
