Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.IO
Imports System.Web
Imports System.Xml
Imports Fennoren.Web.Help
Imports Fennoren.Shopaid.Interfaces


Imports Fennoren.Shopaid.Data4Sql
Imports Fennoren.Web.Util4BillPrint

''' <summary>
''' Renders one sale as a fixed-width text receipt for a 40-column printer and saves it as a .txt
''' file. The IBillPrint properties (store, series, number, date, type, folder) must be set before
''' CreatePrint is called, because CreatePrint reads them to query the store, bill header, bill
''' lines and customer, and then writes every section in order to one file.
''' </summary>
Public Class TorlaTor
    Implements IBillPrint

    ''' <summary>
    ''' Backing fields for the IBillPrint properties; CreatePrint reads them directly and rewrites
    ''' Print_Type and Print_FilePath while it runs.
    ''' </summary>
    Private Print_StoreCode As Integer
    Private Print_TerminalNumber As Integer
    Private Print_TransactionDate As Date
    Private Print_TransactionNumber As Integer
    Private Print_TransactionSeries As String
    Private Print_Type As String
    Private Print_FilePath As String
    Private Print_Mode As String
    Private Print_ImagePat As String
    ''' <summary>
    ''' Opened at the start of CreatePrint and closed in its Finally block; passed to the helper
    ''' calls that take a connection argument.
    ''' </summary>
    Dim Con As DbConnection = Nothing
    ''' <summary>
    ''' Query keys BDate, BSeries, BNumber and SCode, built from the transaction fields and passed
    ''' to the bill header and bill detail helpers; rebuilt on every CreatePrint call.
    ''' </summary>
    Dim ParamTable As Hashtable

    ''' <summary>
    ''' Returns "1" once the file is fully written. The order is: fetch store XML, header XML,
    ''' product XML and optional customer XML; open the output file; then write client name, store
    ''' block, bill heading, bill and patient block, item table, totals, tax breakup, terms text and
    ''' trailing blank lines. Any failure is rethrown as an ApplicationException whose message ends
    ''' with the last ErrChk value reached.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Fennoren.Shopaid.Interfaces.IBillPrint.CreatePrint
        ' Checkpoint number appended to the rethrown message. Some values (12, 13, 14, 16) are set
        ' again later in the method, so a reported number can match more than one stretch of code.
        Dim ErrChk As Double
        Dim i As Short, j As Integer
        Dim str As String, tempstr As String
        Dim TempData As Object
        'XML
        Dim XmlDoc As XmlDocument, ProductNode As XmlNodeList, Childnode As XmlNode
        Dim XmlDoc2 As XmlDocument, StoreNode As XmlNode, CustomerNode As XmlNode
        Dim Headerxml As XmlDocument, Headernode As XmlNode, FooterParamNode As XmlNodeList
        Dim Detailxml As XmlDocument, DetailNode As XmlNodeList
        Dim xmlstore As XmlDocument, storedetailnode As XmlNode
        'xml close
        Dim StoreXml As String = ""
        Dim sale As DataSet
        Dim strData As String, strData2 As String
        Dim temp As String, temp2 As String
        Dim lineWidth As Integer
        Dim TermStr As String
        Dim cashamt As Double
        Dim strstring As String()

        Dim strPath As String
        Dim strDetailheader As String
        Dim strHeader As String
        Dim strbarcode As String
        Dim FooterMessage As String = ""
        Dim Footer2 As String = ""
        Dim temppath As String = ""
        Dim strdetail As String
        Dim strFooter As String
        Dim PrintType As String
        Dim totalcashamt As Double = 0
        ' Printer width in characters. The dashed rule, the centring arithmetic, the padding of
        ' labelled lines and the wrapping of terms text all use it.
        Dim printlimit As Integer = 40
        ' Records which extra store address field was joined onto the overflow of Address1: "1"
        ' for Address2, "2" for Address3, "0" when neither.
        Dim addcount As String = "0"

        Dim strheaderlineseparator As String()
        Dim SplitAdd1 As String()

        Dim sFileWriter As FileStream = Nothing, sStreamWriter As StreamWriter = Nothing

        Try
            ErrChk = 1
            ' Normalises the requested type to heading text: "BillCopy" becomes "Cash Bill Copy"
            ' and any other value becomes "Cash Bill". The heading printed later is this value.
            If Me.Type = "BillCopy" Then
                Me.Type = "Cash Bill Copy"
            Else
                Me.Type = "Cash Bill"
            End If
            Con = Fennoren.Web.Help.Helper.GetConnection
            If Con.State <> ConnectionState.Open Then Con.Open()
            TermStr = ""
            ' Builds the separator rule from printlimit dashes, which is 40 with the current
            ' setting.
            For i = 1 To printlimit
                TermStr = TermStr & "-"
            Next
            Dim PrintMode As String = ""

            Dim PrinterId As Integer
            ParamTable = New Hashtable
            ParamTable.Add("BDate", Me.Print_TransactionDate)
            ParamTable.Add("BSeries", Me.Print_TransactionSeries)
            ParamTable.Add("BNumber", Me.Print_TransactionNumber)
            ParamTable.Add("SCode", Me.Print_StoreCode)
            ' A type starting with "Tes" is expected in the form "mode|printerId". The first part
            ' selects the printer-based store lookup below, and the second part is converted to
            ' the Integer printer id.
            If Me.Print_Type.Substring(0, 3) = "Tes" Then
                PrintMode = Me.Print_Type.Split("|")(0)
                PrinterId = Me.Print_Type.Split("|")(1)
                Me.Print_Type = "TestPrint"
            End If
            ErrChk = 2
            ' Store details come from the printer id in test mode and from the store code
            ' otherwise. With store code 0 and no test mode, no lookup runs, StoreXml stays empty
            ' and the next check throws.
            If PrintMode = "TestPrint" Then
                StoreXml = Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", PrinterId)
            ElseIf Me.Print_StoreCode <> 0 Then
                StoreXml = Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", Me.Print_StoreCode)
            End If
            ErrChk = 3
            If StoreXml Is Nothing Or StoreXml = "No Record Found" Or StoreXml = "" Then Throw New ApplicationException("Store Details not Found Exception - ssp_GetStoreDetails4PrintOut")
            ' Only text containing a StoreDetails element is parsed. Otherwise storedetailnode
            ' stays Nothing, the first attribute read below fails, and the failure surfaces
            ' through the Catch.
            If StoreXml.Contains("<StoreDetails>") Then
                xmlstore = New XmlDocument
                xmlstore.LoadXml(StoreXml)
                storedetailnode = xmlstore.SelectSingleNode("//StoreDetails/Store")
            End If

            StoreXml = ""
            ErrChk = 4
            ' The header helper is called with the shared parameter table and 2 as its last
            ' argument. Its XML supplies the BillHeader attributes read later, such as customer,
            ' totals and tax figures.
            StoreXml = BillPrintHelper.GetBillCopyHeader4Print(Con, ParamTable, 2)
            ErrChk = 5
            If StoreXml Is Nothing Or StoreXml = "No Record Found" Or StoreXml = "" Then Throw New ApplicationException("Invalid Header - ssp_BillCopyHeader4Print")
            If StoreXml.Contains("<BillInfo>") Then
                Headerxml = New XmlDocument
                Headerxml.LoadXml(StoreXml)
                Headernode = Headerxml.SelectSingleNode("//BillInfo/BillHeader")
            End If
            StoreXml = ""
            ErrChk = 6
            ' Each Product element under BillInfo becomes one two-line entry in the item table.
            StoreXml = BillPrintHelper.GetBillCopyDetail4Print(Con, ParamTable, 2)
            ErrChk = 7
            If StoreXml Is Nothing Or StoreXml = "No Record Found" Or StoreXml = "" Then Throw New ApplicationException("Invalid Detail - ssp_BillCopyDetail4Print")
            If StoreXml.Contains("<BillInfo>") Then
                Detailxml = New XmlDocument
                Detailxml.LoadXml(StoreXml)
                DetailNode = Detailxml.DocumentElement.SelectNodes("//BillInfo/Product")

            End If
            ' Customer details are fetched only for a non-empty code other than "0". If the
            ' response lacks a CustomerDetails element, the method throws before the output file
            ' is opened, so no bill file is written.
            TempData = Headernode.Attributes("CustomerCode").Value
            If Not TempData Is Nothing And TempData <> "" And TempData <> "0" Then
                StoreXml = Helper.GetResult4StoredProcedure("ssp_GetCustomerDetails4PrintOut", TempData)
                If StoreXml.Contains("<CustomerDetails>") Then
                    XmlDoc2 = New XmlDocument
                    XmlDoc2.LoadXml(StoreXml)
                    Childnode = XmlDoc2.DocumentElement.SelectSingleNode("//CustomerDetails/Customer")
                Else
                    Throw New ApplicationException("Customer Detail Not Found Exception - ssp_GetCustomerDetails4PrintOut")
                End If
            End If
            Dim ForwardFeed As Integer = CType(Helper.GetOptionValue4ParamKey("ForwardFeed", Me.StoreCode, Con, Nothing), Integer)

            ErrChk = 8
            ' On entry Print_FilePath holds the target folder, which is created if missing. It is
            ' then replaced by the full file name; for example, series "CB" and number 125 give
            ' "CB125.txt" inside that folder. FileMode.Create overwrites an existing file of the
            ' same name.
            If Directory.Exists(Print_FilePath) = False Then Directory.CreateDirectory(Print_FilePath)
            Print_FilePath = Print_FilePath & "\" & Print_TransactionSeries & Print_TransactionNumber.ToString & ".txt"
            sFileWriter = New FileStream(Print_FilePath, FileMode.Create, FileAccess.Write, FileShare.Write)
            sStreamWriter = New StreamWriter(sFileWriter)

            ErrChk = 9

            strData = ""
            strData2 = ""

            strData = TermStr & vbNewLine

            ' The client name is written centred between two rules, inside the same ESC E / ESC F
            ' pair that surrounds every highlighted label.
            If Fennoren.Shopaid.Data4Sql.Setup.GetClientName(Con) <> "" Then strData2 = Fennoren.Shopaid.Data4Sql.Setup.GetClientName(Con)
            If Trim(strData2) <> "" Then
                ' Centring pads to a width of half the line plus half the text. For "ABC STORES"
                ' (10 chars) the width is 20 + 5 = 25, giving 15 leading spaces. For a 9-char
                ' name, 24.5 is converted to an Integer with round-half-to-even, giving 24.
                strData = strData & Left(strData2, printlimit).PadLeft((printlimit / 2) + Left(strData2, printlimit).Length / 2) & vbNewLine
            End If
            sStreamWriter.Write(Chr(27) & "E" & Chr(1) & strData & Chr(27) & "F")


            strData = TermStr & vbNewLine
            sStreamWriter.Write(strData)

            strData = ""
            strData2 = ""
            temp = ""
            tempstr = ""
            ' The first store address line is up to 40 characters of Address1 followed by a comma.
            ' temp collects the whole store block and is written in one go after the city line.
            If storedetailnode.Attributes("Address1") IsNot Nothing AndAlso Trim(storedetailnode.Attributes("Address1").Value) <> "" Then
                strData2 = (Left(storedetailnode.Attributes("Address1").Value, printlimit) & ",").PadRight(printlimit) 'Store Address 1
            End If

            If Trim(strData2) <> "" Then temp = Trim(strData2) & vbNewLine
            strData2 = ""
            ' An Address1 of 40 or more characters spills into line two. The part after position
            ' 40 is joined with Address2, or with Address3 when Address2 is blank, and the result
            ' is cut to 40. With a shorter Address1, line two is just Address2, up to 39
            ' characters.
            If storedetailnode.Attributes("Address1") IsNot Nothing AndAlso storedetailnode.Attributes("Address1").Value.Length > 39 Then
                If storedetailnode.Attributes("Address2") IsNot Nothing AndAlso Trim(storedetailnode.Attributes("Address2").Value) <> "" Then
                    strData2 = Left(storedetailnode.Attributes("Address1").Value.Substring(printlimit, storedetailnode.Attributes("Address1").Value.Length - printlimit) & "," & storedetailnode.Attributes("Address2").Value, printlimit)
                    addcount = "1"
                ElseIf storedetailnode.Attributes("Address3") IsNot Nothing AndAlso Trim(storedetailnode.Attributes("Address3").Value) <> "" Then
                    strData2 = Left(storedetailnode.Attributes("Address1").Value.Substring(printlimit, storedetailnode.Attributes("Address1").Value.Length - printlimit) & "," & storedetailnode.Attributes("Address3").Value, printlimit)
                    addcount = "2"
                Else
                    strData2 = storedetailnode.Attributes("Address1").Value.Substring(printlimit, storedetailnode.Attributes("Address1").Value.Length - printlimit)
                End If
            Else
                If storedetailnode.Attributes("Address2") IsNot Nothing AndAlso Trim(storedetailnode.Attributes("Address2").Value) <> "" Then
                    strData2 = Left(storedetailnode.Attributes("Address2").Value, 39)
                End If
            End If
            If Trim(strData2) <> "" Then temp = temp & (Trim(strData2) & ",").PadRight(printlimit) & vbNewLine
            strData2 = ""
            ' Line three carries whatever part of the joined line two did not fit. Example: an
            ' Address1 of 50 chars leaves 10; with a 35-char Address2, lineWidth is 45 and the
            ' joined text is 46 long. Line two took 40, so Substring(40, 6) takes the rest, and
            ' ",Address3" (up to 40 chars) is then appended.
            If addcount = "1" Then
                If ((storedetailnode.Attributes("Address1").Value.Substring(printlimit, storedetailnode.Attributes("Address1").Value.Length - printlimit).Length) _
         + (storedetailnode.Attributes("Address2").Value.Length)) > 39 Then
                    lineWidth = (storedetailnode.Attributes("Address1").Value.Substring(printlimit, storedetailnode.Attributes("Address1").Value.Length - printlimit).Length) _
         + (storedetailnode.Attributes("Address2").Value.Length)
                    strData2 = (storedetailnode.Attributes("Address1").Value.Substring(printlimit, storedetailnode.Attributes("Address1").Value.Length - printlimit) & "," & storedetailnode.Attributes("Address2").Value).Substring(printlimit, lineWidth - 39)

                    If storedetailnode.Attributes("Address3") IsNot Nothing AndAlso Trim(storedetailnode.Attributes("Address3").Value) <> "" Then strData2 = strData2 & Left("," & storedetailnode.Attributes("Address3").Value, printlimit)

                ElseIf storedetailnode.Attributes("Address3") IsNot Nothing AndAlso Trim(storedetailnode.Attributes("Address3").Value) <> "" Then
                    strData2 = Left(storedetailnode.Attributes("Address3").Value, 39)
                End If


            ElseIf addcount = "2" Then
                If ((storedetailnode.Attributes("Address1").Value.Substring(printlimit, storedetailnode.Attributes("Address1").Value.Length - printlimit).Length) _
        + (storedetailnode.Attributes("Address3").Value.Length)) > 39 Then
                    lineWidth = (storedetailnode.Attributes("Address1").Value.Substring(printlimit, storedetailnode.Attributes("Address1").Value.Length - printlimit).Length) _
        + (storedetailnode.Attributes("Address3").Value.Length)
                    strData2 = (storedetailnode.Attributes("Address1").Value.Substring(printlimit, storedetailnode.Attributes("Address1").Value.Length - printlimit) & "," & storedetailnode.Attributes("Address3").Value).Substring(printlimit, lineWidth - 39)
                End If
            Else
                If storedetailnode.Attributes("Address3") IsNot Nothing AndAlso Trim(storedetailnode.Attributes("Address3").Value) <> "" Then
                    strData2 = Left(storedetailnode.Attributes("Address3").Value, 39)
                End If
            End If
            If Trim(strData2) <> "" Then temp = temp & (Trim(strData2) & ",").PadRight(printlimit) & vbNewLine
            strData2 = ""


            ' City and pincode share one line as "City - Pincode". Without a pincode, the city is
            ' written unpadded.
            If storedetailnode.Attributes("CityName") IsNot Nothing AndAlso Trim(storedetailnode.Attributes("CityName").Value) <> "" Then
                If storedetailnode.Attributes("Pincode") IsNot Nothing AndAlso Trim(storedetailnode.Attributes("Pincode").Value) <> "" Then
                    temp = temp & (storedetailnode.Attributes("CityName").Value & " - " & storedetailnode.Attributes("Pincode").Value).PadRight(printlimit) & vbNewLine
                Else
                    temp = temp & storedetailnode.Attributes("CityName").Value & vbNewLine  'City

                End If

            End If
            sStreamWriter.Write(temp)

            ErrChk = 10
            strData = "": strData2 = "": temp = ""
            ' The phone, landline, email, DL number, GSTIN and CIN lines are printed with their
            ' labels even when the value is blank, so the store block always has the same set of
            ' lines.
            If storedetailnode.Attributes("Mobile") IsNot Nothing AndAlso storedetailnode.Attributes("Mobile").Value <> "" Then strData2 = storedetailnode.Attributes("Mobile").Value  'Mobile
            If Trim(strData2) <> "" Then
                temp = temp & ("Phone : " & strData2).PadRight(printlimit) & vbNewLine

            Else
                temp = temp & "Phone :".PadRight(printlimit) & vbNewLine
            End If
            If Trim(temp) <> "" Then strData = strData & temp
            sStreamWriter.Write(strData)

            ErrChk = 11
            strData = "": strData2 = "": temp = ""
            If storedetailnode.Attributes("LandLine") IsNot Nothing AndAlso storedetailnode.Attributes("LandLine").Value <> "" Then strData2 = storedetailnode.Attributes("LandLine").Value  'LandLine
            If Trim(strData2) <> "" Then temp = temp & ("LandLine Number : " & strData2).PadRight(printlimit) & vbNewLine Else temp = temp & "LandLine Number :".PadRight(printlimit) & vbNewLine
            If Trim(temp) <> "" Then strData = strData & temp
            sStreamWriter.Write(strData)

            ErrChk = 12
            strData = "": strData2 = "": temp = ""
            If storedetailnode.Attributes("Email") IsNot Nothing AndAlso storedetailnode.Attributes("Email").Value <> "" Then strData2 = storedetailnode.Attributes("Email").Value  'Email
            If Trim(strData2) <> "" Then temp = temp & ("Email ID: " & Left(strData2, printlimit)).PadRight(printlimit) & vbNewLine Else temp = temp & "Email ID:".PadRight(printlimit) & vbNewLine
            If Trim(temp) <> "" Then strData = strData & temp
            sStreamWriter.Write(strData)

            ErrChk = 13
            strData = "": strData2 = "": temp = ""
            ' The DL number is cut to 30 characters so that, with its 9-character label, the line
            ' stays within 40.
            If storedetailnode.Attributes("DLNumber") IsNot Nothing AndAlso storedetailnode.Attributes("DLNumber").Value <> "" Then strData2 = Left(storedetailnode.Attributes("DLNumber").Value, 30)  'Dltin
            If Trim(strData2) <> "" Then temp = temp & ("DL No. : " & strData2).PadRight(printlimit) & vbNewLine Else temp = temp & "DL No. :".PadRight(printlimit) & vbNewLine
            If Trim(temp) <> "" Then strData = strData & temp
            sStreamWriter.Write(strData)


            ErrChk = 14
            strData = "": strData2 = "": temp = ""
            ' This GSTIN comes from the bill header rather than from the store details.
            If Headernode.Attributes("StoreGSTIN") IsNot Nothing AndAlso Headernode.Attributes("StoreGSTIN").Value <> "" Then strData2 = Headernode.Attributes("StoreGSTIN").Value  'GSTIN
            If Trim(strData2) <> "" Then temp = temp & ("GSTIN   : " & Left(strData2, printlimit)).PadRight(printlimit) & vbNewLine Else temp = temp & "GSTIN   : ".PadRight(printlimit) & vbNewLine
            strData2 = ""
            If storedetailnode.Attributes("CIN") IsNot Nothing AndAlso storedetailnode.Attributes("CIN").Value <> "" Then strData2 = storedetailnode.Attributes("CIN").Value  'CIN
            If Trim(strData2) <> "" Then temp = temp & ("CIN   : " & Left(strData2, printlimit)).PadRight(printlimit) & vbNewLine Else temp = temp & "CIN   : ".PadRight(printlimit) & vbNewLine
            If Trim(temp) <> "" Then strData = strData & temp
            strData = strData & TermStr & vbNewLine
            sStreamWriter.Write(strData)

            strData = "": temp = "": strData2 = ""

            ' The heading is centred with the same arithmetic as the client name, using the Type
            ' value set at the top of the method.
            If Me.Print_Type = "BillCopy" Then strData2 = "CASH BILL COPY" Else strData2 = Me.Print_Type 'Cash Bill Copy,cash Bill ,cash Refund Bill

            If Trim(strData2) <> "" Then strData = strData & Left(strData2, printlimit).PadLeft((printlimit / 2) + Left(strData2, printlimit).Length / 2) & vbNewLine 'Type
            strData = strData & TermStr & vbNewLine
            sStreamWriter.Write(strData)

            ErrChk = 15
            ' Place of supply is printed only when both the state name and the state value are
            ' present.
            If Headernode.Attributes("PODStateName") IsNot Nothing AndAlso Headernode.Attributes("PODStateName").Value <> "" Then
                If Headernode.Attributes("PODState") IsNot Nothing AndAlso Headernode.Attributes("PODState").Value <> "" Then
                    strData2 = "Place Of Supply : " & Headernode.Attributes("PODStateName").Value & " & " & Headernode.Attributes("PODState").Value
                    sStreamWriter.Write(strData2 & vbNewLine)
                End If

            End If
            Dim PrintTime As Date = Now
            strData = "": temp = "": strData2 = ""
            ' The bill number is the series followed by the number, the same text used in the
            ' output file name.
            If Trim(Print_TransactionSeries & CType(Print_TransactionNumber, String)) <> "" Then strData2 = strData2 + ("Bill No :" & Print_TransactionSeries & CType(Print_TransactionNumber, String)).PadRight(printlimit) 'Billno
            If Trim(strData2) <> "" Then strData = strData & (strData2 & vbNewLine)
            sStreamWriter.Write(strData)
            strData = "": temp = "": strData2 = ""
            strData2 = strData2 & "Bill Date: " & Headernode.Attributes("BillDate").Value & " - " & Headernode.Attributes("BillTime").Value  'Date Time
            If Trim(strData2) <> "" Then strData = strData & (strData2 & vbNewLine)
            strData = strData & TermStr & vbNewLine
            sStreamWriter.Write(strData)
            ErrChk = 16
            strData = "": temp = "": strData2 = ""
            ' The patient name, GSTIN, address, mobile and doctor lines also keep their labels
            ' when the value is blank.
            If Headernode.Attributes("CustomerName") IsNot Nothing AndAlso Headernode.Attributes("CustomerName").Value <> "" Then strData2 = strData2 & ("Patient Name :" & Headernode.Attributes("CustomerName").Value).PadRight(printlimit) Else strData2 = strData2 & "Patient Name :" 'Cutomer Name
            If Trim(strData2) <> "" Then strData = strData & (strData2 & vbNewLine)
            sStreamWriter.Write(strData)
            ErrChk = 16.1
            strData = "": temp = "": strData2 = ""
            If Headernode.Attributes("GSTNumber") IsNot Nothing AndAlso Headernode.Attributes("GSTNumber").Value <> "" Then strData2 = strData2 & ("GSTIN        :" & Headernode.Attributes("GSTNumber").Value).PadRight(printlimit) Else strData2 = strData2 & "GSTIN        :"
            If Trim(strData2) <> "" Then strData = strData & (strData2 & vbNewLine)
            sStreamWriter.Write(strData)

            ErrChk = 17
            strData = "": temp = "": strData2 = ""
            ' The three customer address parts are joined with spaces. The whole line, including
            ' its 17-character label, is then cut to 38 characters, so at most 21 characters of
            ' address appear.
            If Headernode.Attributes("Address1") IsNot Nothing AndAlso Headernode.Attributes("Address1").Value <> "" Then strData2 = strData2 & "Patient Address :" & Headernode.Attributes("Address1").Value Else strData2 = strData2 & "Patient Address :".PadRight(printlimit) 'Cutomer Address1
            If Headernode.Attributes("Address2") IsNot Nothing AndAlso Headernode.Attributes("Address2").Value <> "" Then strData2 = strData2 & " " & Headernode.Attributes("Address2").Value 'Customer Address2
            If Headernode.Attributes("Address3") IsNot Nothing AndAlso Headernode.Attributes("Address3").Value <> "" Then strData2 = strData2 & " " & Headernode.Attributes("Address3").Value 'Customer address 3
            strData2 = Trim(Left(strData2, 38)).PadRight(printlimit) 'Customer address
            If Trim(strData2) <> "" Then strData = strData & (strData2 & vbNewLine)
            sStreamWriter.Write(strData)


            ErrChk = 18
            strData = "": temp = "": strData2 = ""
            If Headernode.Attributes("CAMobile") IsNot Nothing AndAlso Headernode.Attributes("CAMobile").Value <> "" Then strData2 = strData2 & ("Patient Mobile : " & Left(Headernode.Attributes("CAMobile").Value, 30)) Else strData2 = strData2 & "Patient Mobile : "
            If Trim(strData2) <> "" Then strData = strData & (strData2 & vbNewLine)
            sStreamWriter.Write(strData)
            strData = "": temp = "": strData2 = ""

            ErrChk = 19
            If Headernode.Attributes("DoctorName") IsNot Nothing AndAlso Headernode.Attributes("DoctorName").Value <> "" Then strData2 = strData2 & ("Doctor Name : " & Left(Headernode.Attributes("DoctorName").Value, 30)) Else strData2 = strData2 & "Doctor Name : "
            If Trim(strData2) <> "" Then strData = strData & (strData2 & vbNewLine)
            strData = strData & TermStr & vbNewLine
            sStreamWriter.Write(strData)

            ErrChk = 13
            strData = ""
            ' The column header widths 3+1+12+1+3+1+4+1+4+1+9 add up to 40. The item rows below
            ' use 3+1+12+1+3+1+4+1+5+1+8, which also make 40, so values stay under their headings.
            strData = strData + "SNo".PadRight(3) & " "
            strData = strData + "Particulars".PadRight(12) & " "
            strData = strData + "Mfr".PadRight(3) & " "
            strData = strData + "Qty".PadLeft(4) & " "
            strData = strData + "Exp".PadLeft(4) & " "
            strData = strData + "Amount".PadLeft(9)
            sStreamWriter.WriteLine(Chr(27) & "E" & Chr(1) & strData & Chr(27) & "F")
            strData = ""
            ' Second header row. The tax description and tax columns appear only when the store's
            ' DealerType converts to 1; DealerType must be present and numeric, since CType to
            ' Double throws otherwise.
            strData = strData + "HSNCode".PadRight(15) & "  "
            If CType(storedetailnode.Attributes("DealerType").Value, Double) = 1 Then

                strData = strData + "TaxDesc".PadRight(10) & "  "

                strData = strData + "Tax".PadLeft(10) & "   " & vbNewLine
            Else
                strData = strData + "   " & vbNewLine

            End If

            sStreamWriter.Write(Chr(27) & "E" & Chr(1) & strData & Chr(27) & "F")


            strData = ""
            strData = strData & TermStr & vbNewLine

            ' Childnode is reused here as the loop variable over the product nodes. Every field is
            ' cut and padded to its column width, so long product names lose their tail. Quantity
            ' goes through CDbl, so a value such as 2.000 prints as 2.
            For Each Childnode In DetailNode ' to print all the product details
                strData = strData & Left(Childnode.Attributes("SNo").Value, 3).PadRight(3) & " "
                strData = strData & Left(Childnode.Attributes("ProductName").Value, 12).PadRight(12) & " "
                strData = strData & Left(Childnode.Attributes("MfrShortName").Value, 3).PadRight(3) & " "
                strData = strData & Left(CDbl(Childnode.Attributes("Quantity").Value).ToString, 4).PadLeft(4) & " "
                strData = strData & Left(Childnode.Attributes("ExpDate1").Value, 5).PadLeft(5) & " "
                strData = strData & Childnode.Attributes("GrossWithDiscount").Value.PadLeft(8)
                sStreamWriter.WriteLine(strData)

                strData = ""
                ' The second row of each item starts with the HSN code in 10 characters. Because
                ' strData already ends with a line break, WriteLine adds a blank line after each
                ' item.
                strData = strData & Left(Childnode.Attributes("HSNCode").Value, 10).PadRight(10) & "  "
                If CType(storedetailnode.Attributes("DealerType").Value, Double) = 1 Then
                    strData = strData & Left(Childnode.Attributes("TaxDescription").Value, 10).PadRight(10) & "   "
                    strData = strData & Left(Childnode.Attributes("TaxAmount").Value, 10).PadLeft(10) & "   " & vbNewLine

                Else
                    strData = strData & "   " & vbNewLine

                End If
                sStreamWriter.WriteLine(strData)
                strData = ""
            Next

            ErrChk = 12

            strData = ""
            strData = strData + TermStr
            strData2 = ""
            ' Footer message 1 is preferred, and message 2 is used only when message 1 is empty.
            ' The chosen text, cut to 22 characters, is shown to the left of the Net Amt figure.
            If Fennoren.Web.Util4BillPrint.BillPrintHelper.GetBillFooterMessage1(Me.Print_StoreCode, Con) <> "" Then
                strData2 = Fennoren.Web.Util4BillPrint.BillPrintHelper.GetBillFooterMessage1(Me.Print_StoreCode, Con)
            ElseIf Fennoren.Web.Util4BillPrint.BillPrintHelper.GetBillFooterMessage2(Me.Print_StoreCode, Con) <> "" Then
                strData2 = Fennoren.Web.Util4BillPrint.BillPrintHelper.GetBillFooterMessage2(Me.Print_StoreCode, Con)
            End If

            sStreamWriter.WriteLine(strData)
            strData = ""
            ' Totals come first: the item count padded to 3 and the discount right-aligned in 9
            ' share one line. For a DealerType 1 store, tax follows on a line indented by 22
            ' spaces. The net amount comes last.
            strData = strData & Chr(27) & "E" & Chr(1) & "Total Items : " & Chr(27) & "F" & Headernode.Attributes("TotalItems").Value.PadRight(3) & Chr(27) & "E" & Chr(1) & "Discount ".PadLeft(14) & Chr(27) & "F" & Headernode.Attributes("DiscountAmount").Value.PadLeft(9) & vbNewLine
            If CType(storedetailnode.Attributes("DealerType").Value, Double) = 1 Then
                strData = strData & "".PadLeft(22) & Chr(27) & "E" & Chr(1) & "Tax ".PadRight(9) & Chr(27) & "F" & Headernode.Attributes("TotalVAT").Value.PadLeft(9) & vbNewLine
            End If
            strData = strData & Left(strData2, 22).PadRight(22) & Chr(27) & "E" & Chr(1) & "Net Amt ".PadRight(9) & Chr(27) & "F" & Headernode.Attributes("BillAmount").Value.PadLeft(9) & vbNewLine
            sStreamWriter.Write(strData)
            If CType(storedetailnode.Attributes("DealerType").Value, Double) = 1 Then
                strData = ""
                strData = strData + TermStr
                sStreamWriter.WriteLine(strData)
                ' TaxType selects the components: 1 lists CGST, SGST and CESS; 2 lists IGST and
                ' CESS; 3 lists CGST, UTGST and CESS. CESS is listed only when its value is above
                ' zero, the others only when non-empty. Any other TaxType leaves just the heading.
                Dim TaxType As Integer = Headernode.Attributes("TaxType").Value
                strData = "Tax Break Up:" & vbNewLine
                If TaxType = 1 Then
                    If Headernode.Attributes("CGST") IsNot Nothing AndAlso Headernode.Attributes("CGST").Value <> "" Then strData = strData + "CGST:" & Headernode.Attributes("CGST").Value & ","
                    If Headernode.Attributes("SGST") IsNot Nothing AndAlso Headernode.Attributes("SGST").Value <> "" Then strData = strData + "SGST:" & Headernode.Attributes("SGST").Value & ","
                    If Headernode.Attributes("CESS") IsNot Nothing AndAlso Headernode.Attributes("CESS").Value > 0 Then strData = strData + "CESS:" & Headernode.Attributes("CESS").Value & ","

                ElseIf TaxType = 2 Then
                    If Headernode.Attributes("IGST") IsNot Nothing AndAlso Headernode.Attributes("IGST").Value <> "" Then strData = strData + "IGST:" & Headernode.Attributes("IGST").Value & ","
                    If Headernode.Attributes("CESS") IsNot Nothing AndAlso Headernode.Attributes("CESS").Value > 0 Then strData = strData + "CESS:" & Headernode.Attributes("CESS").Value & ","

                ElseIf TaxType = 3 Then
                    If Headernode.Attributes("CGST") IsNot Nothing AndAlso Headernode.Attributes("CGST").Value <> "" Then strData = strData + "CGST:" & Headernode.Attributes("CGST").Value & ","
                    If Headernode.Attributes("UTGST") IsNot Nothing AndAlso Headernode.Attributes("UTGST").Value <> "" Then strData = strData + "UTGST:" & Headernode.Attributes("UTGST").Value & ","
                    If Headernode.Attributes("CESS") IsNot Nothing AndAlso Headernode.Attributes("CESS").Value > 0 Then strData = strData + "CESS:" & Headernode.Attributes("CESS").Value & ","

                End If
                ' Each component ends with a comma, so the last character is dropped. When no
                ' component was added, this drops the final character of the heading's line break
                ' instead.
                If strData.Length > 1 Then sStreamWriter.WriteLine(strData.Substring(0, strData.Length - 1))

            End If
            strData = ""
            strData = strData + TermStr
            sStreamWriter.WriteLine(strData)


            ' Terms text is looked up under the site's bills folder for this parent folder. A file
            ' named after the store code wins over the shared Terms.txt. With neither file, the
            ' terms section and its closing rule are skipped.
            If File.Exists(HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/" & Fennoren.Web.Help.Helper.GetParentFolderName & "/Terms/" & Me.Print_StoreCode & ".txt")) Then
                temppath = HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/" & Fennoren.Web.Help.Helper.GetParentFolderName & "/Terms/" & Me.Print_StoreCode & ".txt")

            ElseIf File.Exists(HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/" & Fennoren.Web.Help.Helper.GetParentFolderName & "/Terms/" & "Terms.txt")) Then
                temppath = HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/" & Fennoren.Web.Help.Helper.GetParentFolderName & "/Terms/" & "Terms.txt")
            End If

            If Not temppath = "" Then

                Dim sr As New StreamReader(temppath)
                Try
                    ' Line feeds become spaces and the text is split on carriage returns. In a
                    ' CRLF file, each line after the first therefore begins with a space, which is
                    ' removed when the line is written.
                    strstring = sr.ReadToEnd().Replace(vbLf, " ").Split(vbCr)
                Finally
                    If sr IsNot Nothing Then sr.Dispose()

                End Try


                For Each termLine As String In strstring
                    ' Lines over 40 characters are word-wrapped by splitPaymentStr, and empty
                    ' lines are not written.
                    If termLine.Length > printlimit Then
                        sStreamWriter.WriteLine(splitPaymentStr(termLine, printlimit))
                    ElseIf termLine.Length > 0 Then
                        sStreamWriter.WriteLine(IIf(termLine.Substring(0, 1) = " ", termLine.Substring(1, termLine.Length - 1), termLine))
                    End If
                Next

                sStreamWriter.WriteLine(TermStr)
            End If

            ErrChk = 14

            ' Four empty lines end the file after the final rule.
            sStreamWriter.WriteLine("")
            sStreamWriter.WriteLine("")
            sStreamWriter.WriteLine("")
            sStreamWriter.WriteLine("")


            ErrChk = 16
            Return "1"
        Catch ex As Exception
            ' Only the original message and the checkpoint number are passed on in the new
            ' exception.
            Throw New ApplicationException(ex.Message & " ErrChk : " & CType(ErrChk, String))

        Finally
            ' Runs on both success and failure. The writer is closed before the FileStream so that
            ' its buffered text is flushed into the file first.
            If Con IsNot Nothing Then Con.Close()
            If sStreamWriter IsNot Nothing Then sStreamWriter.Close()
            If sStreamWriter IsNot Nothing Then sStreamWriter.Dispose()
            If sFileWriter IsNot Nothing Then sFileWriter.Close()
            If sFileWriter IsNot Nothing Then sFileWriter.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Word-wraps str into lines of at most linewidth characters, joined by Environment.NewLine.
    ''' Each pass takes linewidth characters and cuts back to the last space at index 1 or higher;
    ''' with no such space, the chunk is cut hard at linewidth. Example with width 5: "aaa bbb ccc"
    ''' gives "aaa", "bbb", "ccc".
    ''' </summary>
    Public Shared Function splitPaymentStr(ByVal str As String, ByVal linewidth As Integer) As String
        Dim strTemp As String = "", strTemp1 As String = "", i As Integer
        ' Each pair of spaces is replaced by one in a single pass, so a run of three spaces still
        ' leaves two.
        str = str.Replace("  ", " ")
        While str.Length > linewidth
            strTemp1 = str.Substring(0, linewidth)
            ' The search stops at index 1, so a space at the very start is never a cut point.
            ' Cutting there would yield an empty chunk, and the loop would not advance.
            For i = strTemp1.Length - 1 To 1 Step -1
                If strTemp1.Substring(i, 1) = " " Then
                    strTemp1 = strTemp1.Substring(0, i) : Exit For
                End If
            Next

            ' The remainder keeps the space where the cut stopped. That space becomes the leading
            ' character of the next chunk and is stripped there.
            str = str.Substring(strTemp1.Length, str.Length - strTemp1.Length)
            If strTemp1.Substring(0, 1) = " " Then strTemp1 = strTemp1.Substring(1, strTemp1.Length - 1)
            strTemp = strTemp & strTemp1 & Environment.NewLine

        End While
        ' The loop runs only while the text is longer than linewidth and removes at most linewidth
        ' characters per pass. For non-empty input, at least one character is therefore left here,
        ' so Substring(0, 1) has input.
        If str.Substring(0, 1) = " " Then str = str.Substring(1, str.Length - 1)
        strTemp = strTemp & str
        Return strTemp
    End Function

    Public Property StoreCode() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.StoreCode
        Get
            Return Print_StoreCode
        End Get
        Set(ByVal value As Integer)
            Print_StoreCode = value
        End Set
    End Property

    Public Property TerminalNumber() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.TerminalNumber
        Get
            Return Print_TerminalNumber
        End Get
        Set(ByVal value As Integer)
            Print_TerminalNumber = value
        End Set
    End Property

    Public Property TransactionDate() As Date Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionDate
        Get
            Return Print_TransactionDate
        End Get
        Set(ByVal value As Date)
            Print_TransactionDate = value
        End Set
    End Property

    Public Property TransactionNumber() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionNumber
        Get
            Return Print_TransactionNumber
        End Get
        Set(ByVal value As Integer)
            Print_TransactionNumber = value
        End Set
    End Property

    Public Property TransactionSeries() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionSeries
        Get
            Return Print_TransactionSeries
        End Get
        Set(ByVal value As String)
            Print_TransactionSeries = value
        End Set
    End Property

    ''' <summary>
    ''' CreatePrint rewrites this field to heading text at its start, so reading it after a call
    ''' does not return the value that was set.
    ''' </summary>
    Public Property Type() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.Type
        Get
            Return Print_Type
        End Get
        Set(ByVal value As String)
            Print_Type = value
        End Set
    End Property

    ''' <summary>
    ''' Must hold a folder before CreatePrint. After the call it holds the full path of the written
    ''' .txt file, so it has to be set to the folder again before another call.
    ''' </summary>
    Public Property FilePath() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.FilePath
        Get
            Return Print_FilePath
        End Get
        Set(ByVal value As String)
            Print_FilePath = value
        End Set
    End Property

    Public Property Mode() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.Mode
        Get
            Return Print_Mode
        End Get
        Set(ByVal value As String)
            Print_Mode = value
        End Set
    End Property
End Class
