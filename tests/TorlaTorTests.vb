Imports System.IO
Imports Xunit

' Prints the sample bills of example/Sample.sql through the host example, as example/run does.
Public Class TorlaTorTests
    ''' <summary>
    ''' The example folder that Runner hosts as /shopaid, found four directories above the test
    ''' binaries, so the tests run against whatever that folder holds.
    ''' </summary>
    Private Shared ReadOnly Site As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../example"))
    ''' <summary>
    ''' Control sequences that the print wraps around emphasised text; expected strings must contain
    ''' them exactly where emphasis switches.
    ''' </summary>
    Private Shared ReadOnly Bold As String = Chr(27) & "E" & Chr(1), Plain As String = Chr(27) & "F"

    ''' <summary>
    ''' Each call creates a fresh application host through Runner.PrintBill and returns the printed
    ''' file's text; args follow Runner's order STORECODE SERIES NUMBER DATE [TYPE].
    ''' </summary>
    Private Shared Function Print(ByVal ParamArray args As String()) As String
        Return Runner.PrintBill(Site, args)
    End Function

    <Fact>
    Public Sub PrintsACashBill()
        ' With no fifth argument Runner sets Type to "Bill"; the date goes in as 2026-12-01 and is
        ' expected back as 01/12/2026.
        Dim Bill As String = Print("1", "A", "1", "2026-12-01")
        Assert.Contains(vbCrLf & "               Cash Bill" & vbCrLf, Bill)
        Assert.Contains("Bill No :A1", Bill)
        Assert.Contains("Bill Date: 01/12/2026 - 10:15", Bill)
        ' The item row ends in vbLf while the heading above uses vbCrLf, so each expected string
        ' must match its section's own line ending.
        Assert.Contains("1   Paracetamol  GSK    2 06/27    56.00" & vbLf & "30049099    GST 12%            6.00   ", Bill)
        Assert.Contains("Total Items : " & Plain & "2  ", Bill)
        ' 151.20 is the net amount including the 16.20 tax, which is CGST 8.10 plus SGST 8.10 in
        ' the break-up test.
        Assert.Contains("Get well soon         " & Bold & "Net Amt  " & Plain & "   151.20", Bill)
    End Sub

    <Fact>
    Public Sub PrintsABillCopy()
        ' Type "BillCopy" prints the same layout under the heading "Cash Bill Copy".
        Dim Bill As String = Print("1", "A", "2", "2026-12-01", "BillCopy")
        Assert.Contains(vbCrLf & "             Cash Bill Copy" & vbCrLf, Bill)
        Assert.Contains("1   Insulin Pen  NOV    1 01/27   449.50", Bill)
    End Sub

    <Fact>
    Public Sub WrapsATextAtItsLastSpaceOrCutsALongWord()
        Dim NL As String = Environment.NewLine
        ' Width 10 breaks at the last space that fits, and the doubled space does not survive:
        ' "Keep  the" comes back as "Keep the". Lines join with Environment.NewLine.
        Assert.Equal("Keep the" & NL & "bill" & NL & "safely", TorlaTor.splitPaymentStr("Keep  the bill safely", 10))
        ' With no space inside 5 columns the word is cut every 5 characters.
        Assert.Equal("Unbre" & NL & "akabl" & NL & "eword", TorlaTor.splitPaymentStr("Unbreakableword", 5))
    End Sub

    <Fact>
    Public Sub WrapsTheStoreAddressOver40Columns()
        ' The address is cut every 40 characters regardless of words ("Sc" / "hool"), the last cut
        ' row is padded to 40, and the city follows unpadded.
        Assert.Contains("12, Lakshmi Complex, Gandhi Bazaar Main ," & vbCrLf &
                        "Road,Basavanagudi, Opp. National High Sc," & vbCrLf &
                        "hool,Near Bull Temple,                  " & vbCrLf &
                        "Bengaluru - 560004", Print("1", "A", "3", "2026-12-01"))
        Assert.Contains("4, Sri Venkateshwara Complex, Sayyaji Ra," & vbCrLf &
                        "o Road,Opposite Devaraja Market, Near Cl," & vbCrLf &
                        "ock Tower,                              " & vbCrLf &
                        "Mysuru" & vbCrLf, Print("2", "B", "1", "2026-12-02"))
        ' Here a padded row ends before 40 characters are filled and the next part starts its own
        ' row.
        Assert.Contains("d,Vijayanagar,                          " & vbCrLf &
                        "Near Chamundi Circle,                   " & vbCrLf, Print("3", "C", "1", "2026-12-02"))
    End Sub

    <Fact>
    Public Sub OnlyARegisteredDealerPrintsHSNTaxColumnsAndTax()
        Dim Dealer As String = Print("1", "A", "1", "2026-12-01")
        Assert.Contains("HSNCode          TaxDesc            Tax   ", Dealer)
        Assert.Contains(Bold & "Tax      " & Plain & "    16.20", Dealer)
        Assert.Contains("Tax Break Up:", Dealer)
        ' Store 2 is not a registered dealer: its header keeps only HSNCode and "Tax " appears
        ' nowhere.
        Dim Other As String = Print("2", "B", "1", "2026-12-02")
        Assert.Contains("HSNCode             " & vbCrLf, Other)
        Assert.Contains("30049099       " & vbCrLf, Other)
        Assert.DoesNotContain("Tax ", Other)
    End Sub

    <Theory>
    <InlineData("1", "CGST:8.10,SGST:8.10")>
    <InlineData("2", "IGST:48.00,CESS:1.50")>
    <InlineData("3", "CGST:4.25,UTGST:4.25")>
    Public Sub BreaksUpTheTaxByTaxType(ByVal Number As String, ByVal BreakUp As String)
        ' Bills 1 to 3 give one break-up each: bill 2 shows IGST with CESS, bill 3 CGST with
        ' UTGST.
        Assert.Contains("Tax Break Up:" & vbCrLf & BreakUp & vbLf, Print("1", "A", Number, "2026-12-01"))
    End Sub

    <Fact>
    Public Sub NeedsARegisteredCustomerInTheDatabase()
        Dim Bill As String = Print("1", "A", "1", "2026-12-01")
        Assert.Contains("Patient Name :Ravi Kumar", Bill)
        Assert.Contains("Patient Address :5th Cross Jayanagar", Bill)
        Assert.Contains("Patient Name :Meena", Print("1", "A", "2", "2026-12-01"))
        ' Bill 4 has no customer record, so printing fails with the procedure name and its ErrChk
        ' code.
        Dim ex As Exception = Assert.Throws(Of ApplicationException)(Function() Print("1", "A", "4", "2026-12-01"))
        Assert.Equal("Customer Detail Not Found Exception - ssp_GetCustomerDetails4PrintOut ErrChk : 7", ex.Message)
    End Sub

    <Fact>
    Public Sub PrintsTheStoresOwnTermsBeforeTermsTxt()
        Assert.Contains("-" & vbLf & "Goods once sold will not be taken back" & vbLf & "or exchanged without the bill." & vbLf &
                        "Subject to Bengaluru jurisdiction." & vbLf, Print("1", "A", "1", "2026-12-01"))
        ' Store 2's own terms appear, and none of the lines printed for store 1 do.
        Dim Own As String = Print("2", "B", "1", "2026-12-02")
        Assert.Contains("-" & vbLf & "Keep this bill for any return." & vbLf, Own)
        Assert.DoesNotContain("Goods once sold", Own)
    End Sub

    <Theory>
    <InlineData("9", "1", "Store Details not Found Exception - ssp_GetStoreDetails4PrintOut ErrChk : 3")>
    <InlineData("1", "99", "Invalid Header - ssp_BillCopyHeader4Print ErrChk : 5")>
    Public Sub FailsWithTheStepOfAnUnknownStoreOrBill(ByVal Store As String, ByVal Number As String, ByVal Message As String)
        ' An unknown store fails at the store step and an unknown bill at the header step; each
        ' message is matched exactly.
        Assert.Equal(Message, Assert.Throws(Of ApplicationException)(Function() Print(Store, "A", Number, "2026-12-01")).Message)
    End Sub
End Class
