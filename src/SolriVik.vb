' Writes a plain-text till slip for one store, terminal and user into a file named after the till
' ID, choosing the slip's body from the Mode property: a till-open slip, a close summary, or a
' cash declaration in a fixed-denomination or per-currency layout. The caller sets the properties
' first and then calls CreateITillPrint. That method opens the connection held in a field, reads
' store details as XML, finds the open till header, writes a centred address block, and then
' writes the body for the mode. In close mode, BuildCloseSummary reuses the same open connection
' and header and returns a pipe-and-colon string, which CreateITillPrint splits back into columns.
' A failure is rethrown with the last progress marker, and the Finally block closes the
' connection, writer and stream.
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Data.Common
Imports Fennoren.Shopaid
Imports Fennoren.Shopaid.Data4Sql
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Web.Help.Helper

''' <summary>
''' Implements the till-print contract through the eight properties below and CreateITillPrint; the
''' properties are plain get/set wrappers over the Print_ fields.
''' </summary>
Public Class SolriVik
    Implements ITillPrint

    Private Print_StoreCode As Int32
    Private Print_TerminalNumber As Int32
    Private Print_OpenDate As DateTime
    Private Print_TillID As Int32
    Private Print_UserName As String
    ''' <summary>
    ''' Print_FilePath is set to a folder, and CreateITillPrint extends this same field in place
    ''' with "\&lt;TillID&gt;.txt". Print_Mode is compared exactly, with case, against "open",
    ''' "close", "declaration" and "declaration4MC". Any other value writes only the address block
    ''' and the closing escape sequence.
    ''' </summary>
    Private Print_Type, Print_FilePath, Print_Mode As String

    ''' <summary>
    ''' Filled by BuildCloseSummary with the result tables of ssp_CloseTill and read right after the
    ''' fill, in the same call.
    ''' </summary>
    Private DS As DataSet
    ''' <summary>
    ''' Loaded in CreateITillPrint before any mode branch runs. BuildCloseSummary reads its opening
    ''' balance, declared amounts and till ID, so the header must be loaded before the summary is
    ''' built.
    ''' </summary>
    Private TH As TillHeader
    ''' <summary>
    ''' Reassigned for each currency group in the declaration4MC loop, only to read that currency's
    ''' description.
    ''' </summary>
    Private CU As Currency
    Private CP As CashPickUps
    ''' <summary>
    ''' Opened once per CreateITillPrint call and shared with BuildCloseSummary and the header,
    ''' currency and pickup lookups, which all receive it. It is closed in that call's Finally
    ''' block.
    ''' </summary>
    Private Con As DbConnection
    Private Cmd As DbCommand
    Private Da As DbDataAdapter
    ''' <summary>
    ''' These fields carry working totals and the close slip's result string. They are set
    ''' again on each call, so one instance prints one slip at a time.
    ''' </summary>
    Private TotalSales As Double = 0
    Private OtherSales As Double = 0
    Private CashRecTotal As Double = 0
    Private CashBalance As Double = 0
    Private CashPicked As Double = 0
    Private Result As String = ""
    ''' <summary>
    ''' In declaration mode these hold the second colon field of the first eight denomination
    ''' groups. The first seven are multiplied by fixed face values, and the last is printed as a
    ''' coin amount.
    ''' </summary>
    Private t1000, t500, t100, t50, t20, t10, t5, tCoins As String
    Private QStrNode As XmlNode
    Private QStrXml As XmlDocument
    Private Sr As StreamReader
    Private xmlString As String
    ''' <summary>
    ''' Reused split buffer: one denomination group split on ":" at a time.
    ''' </summary>
    Private AmountAndCount() As String
    Private i As Integer
    ''' <summary>
    ''' Index of the last space inside the first LineLength characters of an address line, where a
    ''' long line is wrapped.
    ''' </summary>
    Private LastSpace As Int32


    ''' <summary>
    ''' Builds the whole slip and returns the string "Success" as an Object. It only returns when
    ''' every write has finished. Any exception is rethrown as an ApplicationException whose message
    ''' ends with the ErrCheck marker reached, so the marker tells how far the slip got.
    ''' </summary>
    Public Overloads Function CreateITillPrint() As Object Implements ITillPrint.CreateITillPrint

        Dim ErrCheck As String = Nothing
        ' Every centred line is placed within this 40-column width, and long texts are cut or
        ' wrapped to it.
        Dim LineLength As Int32 = 40 'Default length for the receipt

        ' Writer and Stream start as Nothing so the Finally block can tell whether each was ever
        ' created.
        Dim Writer As StreamWriter = Nothing
        Dim Stream As FileStream = Nothing


        Dim tempValue, Paras(), CashDe() As String
        Dim Address, CenterL As String
        Dim StoreDetailQ As String
        Dim StoreDetailNode As XmlNode
        Dim StoreDetailXml As XmlDocument

        Try
            ' ErrCheck is a progress marker, advanced before each stage. For example, an error
            ' while reading the store XML is reported as "ErrorCheck : 2".
            ErrCheck = "1"

            ' The connection goes into the class field, not a local, because BuildCloseSummary and
            ' the object lookups below reuse it while it is open.
            Con = GetConnection()
            Con.Open()


            ErrCheck = "2"

            ' The store code is passed as text. The reply is accepted only if it contains the
            ' StoreDetails tag; anything else raises an ApplicationException, which is wrapped
            ' again with marker 2.
            StoreDetailQ = GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", CStr(Print_StoreCode))

            If (StoreDetailQ.Contains("<StoreDetails>")) Then
                StoreDetailXml = New XmlDocument
                StoreDetailXml.LoadXml(StoreDetailQ)
            Else
                Throw New System.ApplicationException("Store Details not found exception - ssp_GetStoreDetails4PrintOut")
            End If

            ' Only the first Store element is used. If none exists, the node is Nothing and the
            ' first attribute read below fails under marker 4.
            StoreDetailNode = StoreDetailXml.SelectSingleNode("//StoreDetails/Store")

            ErrCheck = "3"

            ' Example: a folder of "slips" and till ID 42 give "slips\42.txt".
            Print_FilePath = Print_FilePath & "\" & CStr(Print_TillID) & ".txt"


            ' FileMode.Create truncates an existing file, so printing again for the same till
            ' replaces the earlier slip.
            Stream = New FileStream(Print_FilePath, FileMode.Create, FileAccess.Write, FileShare.Write)
            Writer = New StreamWriter(Stream)

            ' The first lookup finds this user's open till (status 0) on the terminal. Single
            ' quotes in the user name are doubled so that a name such as O'Neil stays inside the
            ' quoted literal.
            Try
                TH = New TillHeader("StoreCode=" & CStr(Print_StoreCode) & " AND TerminalNumber=" & CStr(Print_TerminalNumber) & " AND OpenedBy='" & Replace(Print_UserName, "'", "''") & "' AND TillStatus = 0", Con)
            Catch ex As TillHeaderOverflowException
                ' Reached only when the first lookup raises TillHeaderOverflowException. The retry
                ' adds the open date, formatted yyyy-MM-dd, to narrow the filter. An exception
                ' from the retry falls through to the outer handler with marker 3.
                TH = New TillHeader("StoreCode=" & CStr(Print_StoreCode) & " AND TerminalNumber=" & CStr(Print_TerminalNumber) & " AND OpenDate='" & Print_OpenDate.ToString("yyyy-MM-dd") & "' AND OpenedBy='" & Replace(Print_UserName, "'", "''") & "' AND TillStatus = 0", Con)
            End Try

            Address = ""
            CenterL = ""


            ' The client name is the first line of the address block, and it is skipped when
            ' blank.
            CenterL = Setup.GetClientName(Con)

            If Trim(CenterL) <> "" Then
                ' The centring pads to LineLength/2 plus half the text length. A 10-character text
                ' gives 20 + 5 = 25, so 15 leading spaces. The "/" yields a Double, and its
                ' conversion to Integer rounds halves to even: 11 characters give 25.5, which
                ' becomes 26, and 9 characters give 24.5, which becomes 24. Left first cuts the
                ' text to 40 characters.
                Address = Left(CenterL, LineLength).PadLeft(LineLength / 2 + Left(CenterL, LineLength).Length / 2) & vbCrLf
            End If


            ErrCheck = "4"

            CenterL = ""
            ' StoreBrandName and StoreName are read without the Nothing check used for the address
            ' attributes, so both must exist on the Store element.
            CenterL = StoreDetailNode.Attributes("StoreBrandName").Value

            If Trim(CenterL) <> "" Then
                Address = Address & Left(CenterL, LineLength).PadLeft(LineLength / 2 + Left(CenterL, LineLength).Length / 2) & vbCrLf
            End If

            ErrCheck = "5"

            CenterL = ""
            CenterL = StoreDetailNode.Attributes("StoreName").Value

            If Trim(CenterL) <> "" Then
                ' " BRANCH" is added before centring, so it counts toward the 40-column cut.
                CenterL = CenterL & " BRANCH"
                Address = Address & Left(CenterL, LineLength).PadLeft(LineLength / 2 + Left(CenterL, LineLength).Length / 2) & vbCrLf
            End If


            'Address 1
            ErrCheck = "6"

            tempValue = ""

            ' The attribute is taken only if it exists and is not blank. Otherwise tempValue stays
            ' empty and no line is written.
            If (Not StoreDetailNode.Attributes("Address1") Is Nothing) AndAlso (Trim(StoreDetailNode.Attributes("Address1").Value) <> "") Then
                tempValue = StoreDetailNode.Attributes("Address1").Value
            End If

            If Trim(tempValue) <> "" Then
                ' The trailing comma is added first, so it counts toward the wrap test.
                tempValue = tempValue & ","

                ' Text of 40 characters or more is split at the last space in its first 40.
                ' Example: 50 characters with that space at index 32 give a 32-character first
                ' line and an 18-character second line that starts with the space. If the first 40
                ' hold no space, LastSpace is -1 and Substring throws under this section's marker.
                ' Any second part longer than 40 is cut by Left.
                If tempValue.Length < LineLength Then
                    Address = Address & Left(tempValue, LineLength).PadLeft(LineLength / 2 + Left(tempValue, LineLength).Length / 2) & vbCrLf
                Else
                    LastSpace = tempValue.Substring(0, LineLength).LastIndexOf(" ")
                    Address = Address & Left(tempValue.Substring(0, LastSpace), LineLength).PadLeft(LineLength / 2 + Left(tempValue.Substring(0, LastSpace), LineLength).Length / 2) & vbCrLf
                    Address = Address & Left(tempValue.Substring(LastSpace, tempValue.Length - LastSpace), LineLength).PadLeft(LineLength / 2 + Left(tempValue.Substring(LastSpace, tempValue.Length - LastSpace), LineLength).Length / 2) & vbCrLf
                End If
            End If

            'Address 2
            ErrCheck = "7"

            tempValue = ""

            ' Same rules as Address1: optional, comma added, wrapped at the last space within 40
            ' columns.
            If (Not StoreDetailNode.Attributes("Address2") Is Nothing) AndAlso (Trim(StoreDetailNode.Attributes("Address2").Value) <> "") Then
                tempValue = StoreDetailNode.Attributes("Address2").Value
            End If

            If Trim(tempValue) <> "" Then
                tempValue = tempValue & ","

                If tempValue.Length < LineLength Then
                    Address = Address & Left(tempValue, LineLength).PadLeft(LineLength / 2 + Left(tempValue, LineLength).Length / 2) & vbCrLf
                Else
                    LastSpace = tempValue.Substring(0, LineLength).LastIndexOf(" ")
                    Address = Address & Left(tempValue.Substring(0, LastSpace), LineLength).PadLeft(LineLength / 2 + Left(tempValue.Substring(0, LastSpace), LineLength).Length / 2) & vbCrLf
                    Address = Address & Left(tempValue.Substring(LastSpace, tempValue.Length - LastSpace), LineLength).PadLeft(LineLength / 2 + Left(tempValue.Substring(LastSpace, tempValue.Length - LastSpace), LineLength).Length / 2) & vbCrLf
                End If
            End If

            'Address 3
            ErrCheck = "8"

            tempValue = ""

            ' Same rules as Address1 and Address2, under marker 8.
            If (Not StoreDetailNode.Attributes("Address3") Is Nothing) AndAlso (Trim(StoreDetailNode.Attributes("Address3").Value) <> "") Then
                tempValue = StoreDetailNode.Attributes("Address3").Value
            End If

            If Trim(tempValue) <> "" Then
                tempValue = tempValue & ","

                If tempValue.Length < LineLength Then
                    Address = Address & Left(tempValue, LineLength).PadLeft(LineLength / 2 + Left(tempValue, LineLength).Length / 2) & vbCrLf
                Else
                    LastSpace = tempValue.Substring(0, LineLength).LastIndexOf(" ")
                    Address = Address & Left(tempValue.Substring(0, LastSpace), LineLength).PadLeft(LineLength / 2 + Left(tempValue.Substring(0, LastSpace), LineLength).Length / 2) & vbCrLf
                    Address = Address & Left(tempValue.Substring(LastSpace, tempValue.Length - LastSpace), LineLength).PadLeft(LineLength / 2 + Left(tempValue.Substring(LastSpace, tempValue.Length - LastSpace), LineLength).Length / 2) & vbCrLf
                End If
            End If


            'City, Pincode
            ErrCheck = "9"

            tempValue = ""

            ' The pincode is joined only when a city exists, so a pincode alone is dropped.
            ' Example: city "Town" and pincode "123456" give "Town-123456".
            If (Not StoreDetailNode.Attributes("CityName") Is Nothing) AndAlso (Trim(StoreDetailNode.Attributes("CityName").Value) <> "") Then
                tempValue = StoreDetailNode.Attributes("CityName").Value

                If (Not StoreDetailNode.Attributes("Pincode") Is Nothing) AndAlso (Trim(StoreDetailNode.Attributes("Pincode").Value) <> "") Then
                    tempValue = tempValue & "-" & StoreDetailNode.Attributes("Pincode").Value
                End If

            End If

            If Trim(tempValue) <> "" Then
                Address = Address & Left(tempValue, LineLength).PadLeft(LineLength / 2 + Left(tempValue, LineLength).Length / 2) & vbCrLf
            End If

            'Land Line
            ErrCheck = "10"

            tempValue = ""

            If (Not StoreDetailNode.Attributes("LandLine") Is Nothing) AndAlso (Trim(StoreDetailNode.Attributes("LandLine").Value) <> "") Then
                tempValue = StoreDetailNode.Attributes("LandLine").Value
            End If

            If Trim(tempValue) <> "" Then
                ' The "PH : " prefix is part of the centred text, so it counts toward the
                ' 40-column cut.
                Address = Address & Left("PH : " & tempValue, LineLength).PadLeft(LineLength / 2 + Left("PH : " & tempValue, LineLength).Length / 2) & vbCrLf
            End If

            'TIN Number
            tempValue = ""

            If (Not StoreDetailNode.Attributes("TINNumber") Is Nothing) AndAlso (Trim(StoreDetailNode.Attributes("TINNumber").Value) <> "") Then
                tempValue = StoreDetailNode.Attributes("TINNumber").Value
            End If

            If Trim(tempValue) <> "" Then
                ' The TIN and CST lines follow the same pattern. They are still under marker 10
                ' because the marker is not advanced here.
                Address = Address & Left("TIN No : " & tempValue, LineLength).PadLeft(LineLength / 2 + Left("TIN No : " & tempValue, LineLength).Length / 2) & vbCrLf
            End If

            tempValue = ""

            If (Not StoreDetailNode.Attributes("CSTNumber") Is Nothing) AndAlso (Trim(StoreDetailNode.Attributes("CSTNumber").Value) <> "") Then
                tempValue = StoreDetailNode.Attributes("CSTNumber").Value
            End If

            If Trim(tempValue) <> "" Then
                Address = Address & Left("CST No : " & tempValue, LineLength).PadLeft(LineLength / 2 + Left("CST No : " & tempValue, LineLength).Length / 2) & vbCrLf
            End If

            ' Each address line already ends in CrLf, so WriteLine adds one blank line after the
            ' block.
            Writer.WriteLine(Address)

            ErrCheck = "11"
            If Print_Mode = "open" Then

                ' The header is centred on a fixed half-width of 20. "Till Open" has 9 characters,
                ' so 20 + 4.5 rounds to 24.
                Writer.WriteLine("Till Open".PadLeft(20 + ("Till Open".Length / 2)))
                Writer.WriteLine("---------".PadLeft(20 + ("---------".Length / 2)))
                Writer.WriteLine("Date & Time : " & GetDateTime())
                Writer.WriteLine("".PadLeft(40, "-"))
                Writer.WriteLine()
                Writer.WriteLine("Terminal No : " & CStr(Print_TerminalNumber))
                Writer.WriteLine("User Name   : " & Print_UserName)
                ' IIf evaluates both branches. The header was found with TillStatus = 0, so the
                ' opening balance branch is the one printed, as "Fixed" with two decimals.
                Writer.WriteLine("Amount      : " & Format(IIf(CType(TH, GenericTillHeader).TillStatus = 0, CType(TH, GenericTillHeader).OpeningBalance.ToString, ""), "Fixed"))
                Writer.WriteLine()
                Writer.WriteLine()
                Writer.WriteLine("Signature   : ")
                Writer.WriteLine()
                Writer.WriteLine()
                Writer.WriteLine()
                Writer.WriteLine("Signature of Store Manager/Supervisor")
                Writer.WriteLine("")
                Writer.WriteLine("")
                Writer.WriteLine("")
                Writer.WriteLine("")

            ElseIf Print_Mode = "close" Then

                ErrCheck = "12"
                ' CashDe must hold at least eight groups in the layout built by
                ' BuildCloseSummary. A missing group raises IndexOutOfRangeException,
                ' reported as ErrorCheck 12.
                CashDe = BuildCloseSummary().Split("|")
                'Below CashDe(0) Has the Till Sales
                Paras = CashDe(0).Split(":")
                ' Sales fields set by BuildCloseSummary: 0 cash, 1 all non-cash, 2 credit, 3 card,
                ' 4 coupon, 5 total.
                Dim TillSales() As String = Paras
                'Below CashDe(1) Has the Till Receipts
                Paras = CashDe(1).Split(":")
                ' Receipt fields: 0 cash, 1 non-cash, 2 cheque, 3 card, 4 empty, 5 total.
                Dim TillReceipts() As String = Paras
                'Below CashDe(2) Has the Supplier Payments
                Paras = CashDe(2).Split(":")
                ' Payment fields: 0 cash, 1 non-cash, 2 cheque, 3 card, 4 empty, 5 total.
                Dim SupplierPayments() As String = Paras
                'Below CashDe(3) Has the Cash Collection Details
                Paras = CashDe(3).Split(":")
                ' Cash-flow fields: 0 opening balance, 1 cash sales plus cash receipts, 2 cash
                ' payments, 3 balance, 4 cash picked up, 5 closing balance.
                Dim CashCollection() As String = Paras
                'Below CashDe(4) Has the Till Declared
                Paras = CashDe(4).Split(":")
                ' Declared fields: values at 0 cash, 1 coupon, 2 card, 3 cheque; counts at 4
                ' coupons, 5 card slips, 6 cheques.
                Dim TillDeclared() As String = Paras
                'Below CashDe(5) Has the Shortages
                Paras = CashDe(5).Split(":")
                ' Shortages and excesses each hold cash, coupon, card and cheque at indexes 0 to
                ' 3. Petty cash holds cash in at 0 and cash out at 1.
                Dim Shortages() As String = Paras
                'Below CashDe(6) Has the Excesses
                Paras = CashDe(6).Split(":")
                Dim Excesses() As String = Paras
                'Below CashDe(7) Has the Petty Cash In and out information
                Paras = CashDe(7).Split(":")
                Dim PettyCash() As String = Paras


                Writer.WriteLine("Till Information".PadLeft(20 + ("Till Information".Length / 2)))
                Writer.WriteLine("----------------".PadLeft(20 + ("Till Information".Length / 2)))
                ' Writes only spaces, whose count depends on the address length, so it prints as a
                ' blank spacer line.
                Writer.WriteLine("".PadLeft(20 + (Address.Length / 2)))

                Writer.WriteLine("Terminal Number    : " & CStr(Print_TerminalNumber))
                Writer.WriteLine("User               : " & Print_UserName)
                ' The 12-hour pattern puts the AM/PM designator right after the seconds, as in
                ' "05/03/24 09:15:30AM".
                Writer.WriteLine("Opened Date & Time : " & Format(CType(TH, GenericTillHeader).OpenTime, "dd/MM/yy hh:mm:sstt"))
                ' Only TillStatus 1 prints a close time; any other status prints "Not Closed".
                Writer.WriteLine("Closed Date & Time : " & IIf(CType(TH, GenericTillHeader).TillStatus = 1, Format(CType(TH, GenericTillHeader).CloseTime, "dd/MM/yy hh:mm:sstt"), "Not Closed"))
                Writer.WriteLine("".PadLeft(LineLength, "-"))

                'Sales Information
                Writer.WriteLine("Sales")
                Writer.WriteLine("-------")
                Writer.Write("Cash Sales          :")
                ' Each label is 21 characters, and its value is right-aligned in 19, filling the
                ' 40 columns. The non-cash field at index 1 is not printed.
                Writer.WriteLine(TillSales(0).PadLeft(19))
                Writer.Write("Credit Sales        :")
                ' Index 2 is credit sales and index 3 is card sales, under the "Credit Card Sales"
                ' label. Index 4 is coupon sales.
                Writer.WriteLine(TillSales(2).PadLeft(19))
                Writer.Write("Credit Card Sales   :")
                Writer.WriteLine(TillSales(3).PadLeft(19))
                Writer.Write("Coupon Sales        :")
                Writer.WriteLine(TillSales(4).PadLeft(19))
                Writer.WriteLine("                      ------------------")
                Writer.Write("Total Sales         :")
                Writer.WriteLine(TillSales(5).PadLeft(19))
                Writer.WriteLine()

                Writer.WriteLine("Customer Receipts")
                Writer.WriteLine("-------------------")
                Writer.Write("Cash Receipt        :")
                Writer.WriteLine(TillReceipts(0).PadLeft(19))
                Writer.Write("Cheque Receipt      :")
                Writer.WriteLine(TillReceipts(2).PadLeft(19))
                Writer.Write("Credit Receipt      :")
                ' The "Credit Receipt" label prints the card receipt field at index 3.
                Writer.WriteLine(TillReceipts(3).PadLeft(19))
                Writer.WriteLine("                      ------------------")
                Writer.Write("Total Receipts      :")
                Writer.WriteLine(TillReceipts(5).PadLeft(19))
                Writer.WriteLine()

                'Supplier Payments
                Writer.WriteLine("Supplier Payments")
                Writer.WriteLine("-------------------")
                Writer.Write("Cash Payment        :")
                Writer.WriteLine(SupplierPayments(0).PadLeft(19))
                Writer.Write("Cheque Payment      :")
                Writer.WriteLine(SupplierPayments(2).PadLeft(19))
                Writer.Write("Card Payment        :")
                Writer.WriteLine(SupplierPayments(3).PadLeft(19))
                Writer.WriteLine("                      ------------------")
                Writer.Write("Total Payments      :")
                Writer.WriteLine(SupplierPayments(5).PadLeft(19))
                Writer.WriteLine()

                'Petty Cash In and out details
                Writer.WriteLine("Petty Cash Details")
                Writer.WriteLine("--------------------")
                Writer.Write("Cash In             :")
                Writer.WriteLine(PettyCash(0).PadLeft(19))
                Writer.Write("Cash Out            :")
                Writer.WriteLine(PettyCash(1).PadLeft(19))
                Writer.WriteLine("".PadLeft(LineLength, "-"))

                'Cash Flow Information Start-----------
                Writer.WriteLine("Cash Flow")
                Writer.WriteLine("".PadLeft(LineLength, "-"))

                Writer.Write("   Opening Balance  :")
                Writer.WriteLine(CashCollection(0).PadLeft(19))
                Writer.Write("(+)Cash Sales       :")
                Writer.WriteLine(TillSales(0).PadLeft(19))
                Writer.Write("(+)Cash Receipt     :")
                Writer.WriteLine(TillReceipts(0).PadLeft(19))
                Writer.WriteLine("                      ------------------")
                ' An unlabelled subtotal right-aligned to 40: cash sales plus cash receipts,
                ' without the opening balance.
                Writer.WriteLine(CashCollection(1).PadLeft(40))
                Writer.Write("(-)Cash Payment     :")
                Writer.WriteLine(SupplierPayments(0).PadLeft(19))
                Writer.WriteLine("                      ------------------")
                Writer.Write("   Balance          :")
                ' The balance is opening plus cash received minus cash payments, as computed in
                ' BuildCloseSummary.
                Writer.WriteLine(CashCollection(3).PadLeft(19))
                Writer.Write("(-)Cash Pickup      :")
                Writer.WriteLine(CashCollection(4).PadLeft(19))
                Writer.WriteLine("                      ------------------")
                Writer.Write("   Closing Balance  :")
                Writer.WriteLine(CashCollection(5).PadLeft(19))
                Writer.WriteLine("".PadLeft(LineLength, "-"))
                Writer.Write("Cash Declared       :")
                Writer.WriteLine(TillDeclared(0).PadLeft(19))
                Writer.WriteLine()

                Writer.WriteLine("Coupon Declared")
                Writer.Write("          Nos.      :")
                ' The counts come from indexes 4 to 6 and the values from 1 to 3. The counts were
                ' formatted with two decimals, so 3 prints as "3.00".
                Writer.WriteLine(TillDeclared(4).PadLeft(19))
                Writer.Write("          Value     :")
                Writer.WriteLine(TillDeclared(1).PadLeft(19))

                Writer.WriteLine("Card Declared")
                Writer.Write("          Nos.      :")
                Writer.WriteLine(TillDeclared(5).PadLeft(19))
                Writer.Write("          Value     :")
                Writer.WriteLine(TillDeclared(2).PadLeft(19))

                Writer.WriteLine("Cheque Declared")
                Writer.Write("          Nos.      :")
                Writer.WriteLine(TillDeclared(6).PadLeft(19))
                Writer.Write("          Value     :")
                Writer.WriteLine(TillDeclared(3).PadLeft(19))

                Writer.WriteLine("".PadLeft(LineLength, "-"))

                Writer.WriteLine("             Shortage             Excess")
                Writer.WriteLine()

                Writer.Write("Cash   :")
                ' An 8-character label plus a 13-column shortage plus a 19-column excess fills the
                ' 40 columns under the heading above.
                Writer.Write(Format(Shortages(0), "").PadLeft(13))
                Writer.WriteLine(Excesses(0).PadLeft(19))

                Writer.Write("Coupon :")
                Writer.Write(Format(Shortages(1), "").PadLeft(13))
                Writer.WriteLine(Excesses(1).PadLeft(19))

                Writer.Write("Card   :")
                Writer.Write(Format(Shortages(2), "").PadLeft(13))
                Writer.WriteLine(Excesses(2).PadLeft(19))

                Writer.Write("Cheque :")
                Writer.Write(Format(Shortages(3), "").PadLeft(13))
                Writer.WriteLine(Excesses(3).PadLeft(19))

                Writer.WriteLine("".PadLeft(LineLength, "-"))
                Writer.WriteLine("")
                Writer.WriteLine("")
                Writer.WriteLine("")
                Writer.WriteLine("")

            ElseIf Print_Mode = "declaration" Then

                ErrCheck = "13"

                'The below code is to print the denomination details. previously we used to declare the cash denomination only. As we are implementing CurrencyGroup module, for making the system flexible, the system add rspective currency and its amount and the number of currency(this changes happened on "SSPCashDeclaration.vb" component only. for the below logic we are not changing anything in the property module and expecting all the values in cash denomination string separated by pipe line symbol. the denomination details are as shown below...
                '(CurrnecyCode:CurrencyAmount:NoOfCurrencies|)
                '(1:500:100|2:1000:10|3:20:1000|etc..)
                'Here I am Print the denomination details in the order of descending amount.

                'The below code is similar to specify the cash denomination amounts in the order of maimum amount to lower amount.

                Writer.WriteLine("Till Declaration".PadLeft(20 + ("Till Declaration".Length / 2)))
                Writer.WriteLine("----------------".PadLeft(20 + ("----------------".Length / 2)))
                Writer.WriteLine("Report Date & Time:" & GetDateTime())
                Writer.WriteLine("".PadLeft(40, "-"))
                Writer.WriteLine()
                Writer.WriteLine("Terminal No : " & CStr(Print_TerminalNumber))
                Writer.WriteLine("User        : " & Print_UserName)
                Writer.WriteLine("TillOpen Date&Time:" & Print_OpenDate)
                Writer.WriteLine("".PadLeft(40, "-"))
                Writer.WriteLine()
                Writer.WriteLine("Opening Cash          :" & Format(CType(TH, GenericTillHeader).OpeningBalance, "Fixed").PadLeft(17))
                Writer.WriteLine()
                Writer.WriteLine("Cash Denomination     :")
                Writer.WriteLine()

                ' The denomination text is split on "|", and exactly the first eight groups are
                ' read. Fewer groups raise IndexOutOfRangeException, reported with marker 13.
                Paras = CType(TH, GenericTillHeader).CashDenomination.Split("|")

                AmountAndCount = Paras(0).Split(":")
                t1000 = AmountAndCount(1)

                AmountAndCount = Paras(1).Split(":")
                t500 = AmountAndCount(1)

                AmountAndCount = Paras(2).Split(":")
                t100 = AmountAndCount(1)

                AmountAndCount = Paras(3).Split(":")
                t50 = AmountAndCount(1)

                AmountAndCount = Paras(4).Split(":")
                t20 = AmountAndCount(1)

                AmountAndCount = Paras(5).Split(":")
                t10 = AmountAndCount(1)

                AmountAndCount = Paras(6).Split(":")
                t5 = AmountAndCount(1)

                AmountAndCount = Paras(7).Split(":")
                tCoins = AmountAndCount(1)

                ' Val turns the count into a number and gives 0 for non-numeric text. A count of
                ' "3" prints 3000.00. The widths 14 + 8 + 1 + 17 make 40 columns.
                Writer.WriteLine("1000 * ".PadLeft(14) & t1000.PadLeft(8) & "=" & Format(CDbl(1000) * Val(t1000), "Fixed").PadLeft(17))
                Writer.WriteLine("500 * ".PadLeft(14) & t500.PadLeft(8) & "=" & Format(CDbl(500) * Val(t500), "Fixed").PadLeft(17))
                Writer.WriteLine("100 * ".PadLeft(14) & t100.PadLeft(8) & "=" & Format(CDbl(100) * Val(t100), "Fixed").PadLeft(17))
                Writer.WriteLine("50 * ".PadLeft(14) & t50.PadLeft(8) & "=" & Format(CDbl(50) * Val(t50), "Fixed").PadLeft(17))
                Writer.WriteLine("20 * ".PadLeft(14) & t20.PadLeft(8) & "=" & Format(CDbl(20) * Val(t20), "Fixed").PadLeft(17))
                Writer.WriteLine("10 * ".PadLeft(14) & t10.PadLeft(8) & "=" & Format(CDbl(10) * Val(t10), "Fixed").PadLeft(17))
                Writer.WriteLine("5 * ".PadLeft(14) & t5.PadLeft(8) & "=" & Format(CDbl(5) * Val(t5), "Fixed").PadLeft(17))
                ' The coin field is printed as an amount, not multiplied by a face value.
                Writer.WriteLine("Coins   ".PadLeft(14) & "=".PadLeft(9) & Format(CDbl(Val(tCoins)), "Fixed").PadLeft(17))

                ' The string "40" is converted to the integer width 40 when passed to PadLeft.
                Writer.WriteLine("------------------".PadLeft("40"))
                ' This total is the header's declared cash, not the sum of the denomination lines
                ' above, so the two can differ.
                Writer.WriteLine("Total Cash In Hand    :" & Format(CType(TH, GenericTillHeader).CashDeclared, "Fixed").PadLeft(17))
                Writer.WriteLine("------------------".PadLeft("40"))
                Writer.WriteLine("Coupons In Hand       :" & "NOs ".PadLeft(7) & CType(TH, GenericTillHeader).NoOfCouponsDeclared.ToString.PadLeft(10))
                Writer.WriteLine("Value ".PadLeft(30) & Format(CType(TH, GenericTillHeader).CouponDeclared, "Fixed").PadLeft(10))

                Writer.WriteLine("------------------".PadLeft("40"))
                Writer.WriteLine("Card Slips In Hand    :" & "NOs ".PadLeft(7) & CType(TH, GenericTillHeader).NoOfCardSlipsDeclared.ToString.PadLeft(10))
                Writer.WriteLine("Value ".PadLeft(30) & Format(CType(TH, GenericTillHeader).CardDeclared, "Fixed").PadLeft(10))

                Writer.WriteLine("------------------".PadLeft("40"))
                Writer.WriteLine("Cheques In Hand       :" & "NOs ".PadLeft(7) & CType(TH, GenericTillHeader).NoOfChequesDeclared.ToString.PadLeft(10))
                Writer.WriteLine("Value ".PadLeft(30) & Format(CType(TH, GenericTillHeader).ChequeDeclared, "Fixed").PadLeft(10))

                Writer.WriteLine("".PadLeft(40, "-"))
                Writer.WriteLine()
                Writer.WriteLine()
                Writer.WriteLine("Prepared By".PadRight(20) & "Received By".PadLeft(20))

            ElseIf Print_Mode = "declaration4MC" Then

                ' Shares marker 13 with the fixed-denomination declaration, so an error message
                ' does not tell the two layouts apart.
                ErrCheck = "13"

                'To print the denomination for Multicurrency, a change has been made in the header, from amount to currency code, for the below see the description mentioned for that sp.

                Writer.WriteLine("Till Declaration".PadLeft(20 + ("Till Declaration".Length / 2)))
                Writer.WriteLine("----------------".PadLeft(20 + ("----------------".Length / 2)))
                Writer.WriteLine("Report Date & Time:" & GetDateTime())
                Writer.WriteLine("".PadLeft(40, "-"))
                Writer.WriteLine()
                Writer.WriteLine("Terminal No : " & CStr(Print_TerminalNumber))
                Writer.WriteLine("User        : " & Print_UserName)
                Writer.WriteLine("TillOpen Date&Time:" & Print_OpenDate)
                Writer.WriteLine("".PadLeft(40, "-"))
                Writer.WriteLine()
                Writer.WriteLine("Opening Cash          :" & Format(CType(TH, GenericTillHeader).OpeningBalance, "Fixed").PadLeft(17))
                Writer.WriteLine()
                Writer.WriteLine("Cash Denomination     :")
                Writer.WriteLine()

                ' Each group is split on ":" into a currency code and two numeric fields that are
                ' multiplied together.
                Paras = CType(TH, GenericTillHeader).CashDenominationForMC.Split("|")

                Dim PL As Integer = Paras.Length
                Dim CDT As Double = 0
                ' Stops one short of the last element, because a text ending in "|" leaves an
                ' empty final element. Example: "1:500:2|2:100:3|" splits into three elements, and
                ' only indexes 0 and 1 are printed.
                For k As Integer = 0 To PL - 2

                    AmountAndCount = Paras(k).Split(":")

                    ' One lookup runs per group on the shared open connection, and the code is
                    ' placed into the filter without quotes.
                    CU = New Currency("CurrencyCode=" & AmountAndCount(0), Con)

                    Dim CurrencyDescription As String = ""

                    CurrencyDescription = (CType(CU, GenericCurrency).CurrencyDescription)

                    ' Column widths 14 + 8 + 3 + 3 + 4 + 8 make 40. Unlike Val in the fixed
                    ' layout, CDbl throws on a non-numeric field.
                    Writer.WriteLine(CurrencyDescription.PadLeft(14) & AmountAndCount(1).PadLeft(8) & _
                    "*".PadLeft(3) & AmountAndCount(2).PadLeft(3) & _
                    "=".PadLeft(4) & Format(CDbl(AmountAndCount(1)) * CDbl(AmountAndCount(2)), "Fixed").PadLeft(8))

                    ' With the example above, CDT becomes 500 × 2 + 100 × 3 = 1300.
                    CDT = CDT + (CDbl(AmountAndCount(1)) * CDbl(AmountAndCount(2)))

                Next

                Writer.WriteLine("------------------".PadLeft("40"))
                ' The computed sum is printed here, and the header's declared cash follows it, so
                ' a mismatch between the two is visible on the slip.
                Writer.WriteLine("Total                 :" & Format(CDT, "Fixed").PadLeft(17))
                Writer.WriteLine("------------------".PadLeft("40"))
                Writer.WriteLine("Total Cash In Hand    :" & Format(CType(TH, GenericTillHeader).CashDeclared, "Fixed").PadLeft(17))
                Writer.WriteLine("------------------".PadLeft("40"))
                Writer.WriteLine("Coupons In Hand       :" & "Nos ".PadLeft(7) & CType(TH, GenericTillHeader).NoOfCouponsDeclared.ToString.PadLeft(10))
                Writer.WriteLine("Value ".PadLeft(30) & Format(CType(TH, GenericTillHeader).CouponDeclared, "Fixed").PadLeft(10))

                Writer.WriteLine("------------------".PadLeft("40"))
                Writer.WriteLine("Card Slips In Hand    :" & "NOs ".PadLeft(7) & CType(TH, GenericTillHeader).NoOfCardSlipsDeclared.ToString.PadLeft(10))
                Writer.WriteLine("Value ".PadLeft(30) & Format(CType(TH, GenericTillHeader).CardDeclared, "Fixed").PadLeft(10))

                Writer.WriteLine("------------------".PadLeft("40"))
                Writer.WriteLine("Cheques In Hand       :" & "NOs ".PadLeft(7) & CType(TH, GenericTillHeader).NoOfChequesDeclared.ToString.PadLeft(10))
                Writer.WriteLine("Value ".PadLeft(30) & Format(CType(TH, GenericTillHeader).ChequeDeclared, "Fixed").PadLeft(10))

                Writer.WriteLine("".PadLeft(40, "-"))
                Writer.WriteLine()
                Writer.WriteLine()
                Writer.WriteLine("Prepared By".PadRight(20) & "Received By".PadLeft(20))
            End If

            ' An ESC character followed by "i" is written at the end of every slip, whatever the
            ' mode.
            Writer.WriteLine(Chr(27) & "i")

            Return "Success"

        Catch ex As Exception

            ' Only the original message survives, plus the marker; the original exception is not
            ' attached as the inner exception.
            Throw (New ApplicationException(ex.Message & " ErrorCheck : " & ErrCheck))

        Finally

            ' Closing the shared connection here means BuildCloseSummary and every lookup must
            ' finish inside this call.
            If Not Con Is Nothing Then
                Con.Close()
            End If

            ' The writer is closed before the stream so that its buffered text is flushed to the
            ' file. The later stream calls act on an already closed FileStream, which allows
            ' repeated Close and Dispose.
            If Not Writer Is Nothing Then
                Writer.Close()
            End If

            If Not Writer Is Nothing Then
                Writer.Dispose()
            End If

            If Not Stream Is Nothing Then
                Stream.Close()
            End If

            If Not Stream Is Nothing Then
                Stream.Dispose()
            End If

            If Not Cmd Is Nothing Then
                Cmd.Dispose()
            End If

            If Not Da Is Nothing Then
                Da.Dispose()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Set to a folder before calling CreateITillPrint. After a call, reading it returns the full
    ''' file path built inside that call.
    ''' </summary>
    Public Property FilePath() As String Implements ITillPrint.FilePath

        Get
            Return Print_FilePath
        End Get

        Set(ByVal Value As String)
            Print_FilePath = Value
        End Set

    End Property

    ''' <summary>
    ''' Used in both till-header filters and printed on every slip body.
    ''' </summary>
    Public Property UserName() As String Implements ITillPrint.UserName

        Get
            Return Print_UserName
        End Get

        Set(ByVal Value As String)
            Print_UserName = Value
        End Set

    End Property

    ''' <summary>
    ''' Selects the slip body and is compared exactly, with case.
    ''' </summary>
    Public Property Mode() As String Implements ITillPrint.Mode

        Get
            Return Print_Mode
        End Get

        Set(ByVal Value As String)
            Print_Mode = Value
        End Set

    End Property

    ''' <summary>
    ''' Used only for its date part in the retry header filter, sent as a parameter to
    ''' ssp_CloseTill, and printed on declaration slips.
    ''' </summary>
    Public Property OpenDate() As DateTime Implements ITillPrint.OpenDate

        Get
            Return Print_OpenDate
        End Get

        Set(ByVal Value As DateTime)
            Print_OpenDate = Value
        End Set

    End Property

    ''' <summary>
    ''' Used for the store-details fetch, both header filters, the close procedure and the pickup
    ''' filter.
    ''' </summary>
    Public Property StoreCode() As Integer Implements ITillPrint.StoreCode

        Get
            Return Print_StoreCode
        End Get

        Set(ByVal Value As Integer)
            Print_StoreCode = Value
        End Set

    End Property

    Public Property TerminalNumber() As Integer Implements ITillPrint.TerminalNumber

        Get
            Return Print_TerminalNumber
        End Get

        Set(ByVal Value As Integer)
            Print_TerminalNumber = Value
        End Set

    End Property

    ''' <summary>
    ''' Names the output file and is passed to ssp_CloseTill. The pickup filter uses the header's
    ''' own till ID instead.
    ''' </summary>
    Public Property TillID() As Integer Implements ITillPrint.TillID

        Get
            Return Print_TillID
        End Get

        Set(ByVal Value As Integer)
            Print_TillID = Value
        End Set

    End Property

    Public Property Type() As String Implements ITillPrint.Type

        Get
            Return Print_Type
        End Get

        Set(ByVal Value As String)
            Print_Type = Value
        End Set

    End Property

    ''' <summary>
    ''' Runs ssp_CloseTill on the shared connection, which must already be open, and reads the till
    ''' header loaded by CreateITillPrint. It expects result tables in the order sales, receipts,
    ''' payments, pickups and petty cash. It returns eight "|"-separated groups of ":"-separated
    ''' fields, in the order the close branch splits them.
    ''' </summary>
    Private Function BuildCloseSummary() As String

        Dim Adaptor As DbDataAdapter = Nothing
        Dim Command As DbCommand = Nothing

        Try

            Command = Factory.CreateCommand(Con)

            With Command
                .Connection = Con
                .CommandType = CommandType.StoredProcedure
                .CommandText = "ssp_CloseTill"

                .Parameters.Add(Factory.CreateParameter(Con, "TerNo", Print_TerminalNumber))
                .Parameters.Add(Factory.CreateParameter(Con, "SCode", Print_StoreCode))
                .Parameters.Add(Factory.CreateParameter(Con, "OpenDate", Print_OpenDate))
                .Parameters.Add(Factory.CreateParameter(Con, "TID", Print_TillID))
            End With

            Adaptor = Factory.CreateAdapter(Command)
            DS = New DataSet
            ' Fill puts each result set of the procedure into its own table, in order, so table
            ' indexes follow the procedure's select order.
            Adaptor.Fill(DS)

        Catch ex As Exception
            Throw ex


        Finally
            ' The adapter and command are disposed here, while the filled DataSet stays in the DS
            ' field for the code below.
            If Not Adaptor Is Nothing Then
                Adaptor.Dispose()
            End If

            If Not Command Is Nothing Then
                Command.Dispose()
            End If

        End Try

        ' Only the sales table is checked for rows. When it is empty nothing is appended and
        ' the class-level Result, cleared here, is returned empty. The caller then fails on
        ' the split and reports ErrorCheck 12. Tables 1 to 4 must each hold at least one row,
        ' or the row lookup throws.
        Result = ""
        If DS.Tables(0).Rows.Count > 0 Then

            Try
                ' Example: credit 200, coupon 50 and card 250 give other sales of 500, and cash
                ' 1000 gives a total of 1500. The group becomes "1000:500.00:200:250:50:1500.00|".
                ' Only the computed fields are formatted with 0.00; the raw items are concatenated
                ' as their stored text.
                OtherSales = DS.Tables(0).Rows(0).Item("CreditSales") + DS.Tables(0).Rows(0).Item("CouponSales") + DS.Tables(0).Rows(0).Item("CardSales")
                TotalSales = DS.Tables(0).Rows(0).Item("CashSales") + OtherSales
                Result = DS.Tables(0).Rows(0).Item("CashSales") & ":" & Format(OtherSales, "0.00") & ":" & DS.Tables(0).Rows(0).Item("CreditSales") & ":" & DS.Tables(0).Rows(0).Item("CardSales") & ":" & DS.Tables(0).Rows(0).Item("CouponSales") & ":" & Format(TotalSales, "0.00") & "|"

                OtherSales = DS.Tables(1).Rows(0).Item("ChequeRec") + DS.Tables(1).Rows(0).Item("CardRec")
                TotalSales = DS.Tables(1).Rows(0).Item("CashRec") + OtherSales
                ' The fifth field is left empty so the receipts group keeps the same six-field
                ' layout as sales; the payments group below does the same.
                Result = Result & DS.Tables(1).Rows(0).Item("CashRec") & ":" & Format(OtherSales, "0.00") & ":" & DS.Tables(1).Rows(0).Item("ChequeRec") & ":" & DS.Tables(1).Rows(0).Item("CardRec") & ":" & "" & ":" & Format(TotalSales, "0.00") & "|"

                OtherSales = DS.Tables(2).Rows(0).Item("ChequePay") + DS.Tables(2).Rows(0).Item("CardPay")
                TotalSales = DS.Tables(2).Rows(0).Item("CashPay") + OtherSales
                Result = Result & DS.Tables(2).Rows(0).Item("CashPay") & ":" & Format(OtherSales, "0.00") & ":" & DS.Tables(2).Rows(0).Item("ChequePay") & ":" & DS.Tables(2).Rows(0).Item("CardPay") & ":" & "" & ":" & Format(TotalSales, "0.00") & "|"

                ' Example: cash sales 1000 plus cash receipts 400 give 1400. With an opening
                ' balance of 500 and cash payments of 100, the balance is 500 + 1400 - 100 = 1800.
                CashRecTotal = DS.Tables(0).Rows(0).Item("CashSales") + DS.Tables(1).Rows(0).Item("CashRec")
                CashBalance = (CType(TH, GenericTillHeader).OpeningBalance + CashRecTotal) - DS.Tables(2).Rows(0).Item("CashPay")

                Try
                    ' The till date is matched as dd/MM/yyyy text, using SQL Server's CONVERT
                    ' style 103 on one side and the header's open date on the other.
                    CP = New CashPickUps("StoreCode = " & CStr(StoreCode) & " AND TerminalNumber = " & CStr(TerminalNumber) & " AND TillID = " & CStr(CType(TH, GenericTillHeader).TillID) & "AND CONVERT(VARCHAR,TillDate,103)= '" & CType(TH, GenericTillHeader).OpenDate.ToString("dd/MM/yyyy") & "'", Con)
                    CashPicked = CType(CP, GenericCashPickUps).CashPickedUp
                Catch ex As CashPickUpsNotFoundException
                    CashPicked = 0
                Catch ex As CashPickUpsOverflowException
                    CashPicked = DS.Tables(3).Rows(0).Item("CashPickedUp")
                End Try


                Dim ClosingBalance As Double = 0
                ' The expected closing cash: the balance less pickups. Example: 1800 - 1000 =
                ' 800. The declared cash is compared with it below.
                ClosingBalance = CashBalance - CashPicked

                ' Cash group: opening, cash received, cash payments as raw text, balance, picked
                ' up, closing, then an empty seventh field from the trailing ":".
                Result = Result & Format(CType(TH, GenericTillHeader).OpeningBalance, "0.00") & ":" & Format(CashRecTotal, "0.00") & ":" & DS.Tables(2).Rows(0).Item("CashPay") & ":" & Format(CashBalance, "0.00") & ":" & Format(CashPicked, "0.00") & ":" & Format(ClosingBalance, "0.00") & ":" & "|"
                ' The three counts are formatted with two decimals like the amounts, so 4 coupons
                ' become "4.00".
                Result = Result & Format(CType(TH, GenericTillHeader).CashDeclared, "0.00") & ":" & Format(CType(TH, GenericTillHeader).CouponDeclared, "0.00") & ":" & Format(CType(TH, GenericTillHeader).CardDeclared, "0.00") & ":" & Format(CType(TH, GenericTillHeader).ChequeDeclared, "0.00") & ":" & Format(CType(TH, GenericTillHeader).NoOfCouponsDeclared, "0.00") & ":" & Format(CType(TH, GenericTillHeader).NoOfCardSlipsDeclared, "0.00") & ":" & Format(CType(TH, GenericTillHeader).NoOfChequesDeclared, "0.00") & ":" & "|"

                ' When the header's denomination total is 0, every shortage is written as 0.00,
                ' whatever was declared; the excess group below follows the same rule.
                If CType(TH, GenericTillHeader).CashDenominationTotal = 0 Then
                    Result = Result & "0.00:0.00:0.00:0.00|"
                Else
                    ' Each shortage is the shortfall of declared against expected, or 0. Cash is
                    ' compared with the closing balance: 750 declared against 800 gives 50.00.
                    ' Coupon and card are compared with their sales, and cheque with ChequePay
                    ' from the payments table.
                    Result = Result & Format(IIf((CType(TH, GenericTillHeader).CashDeclared - ClosingBalance) < 0, (CType(TH, GenericTillHeader).CashDeclared - ClosingBalance) * -1, 0), "0.00") & ":" & Format(IIf(CType(TH, GenericTillHeader).CouponDeclared - DS.Tables(0).Rows(0).Item("CouponSales") < 0, (CType(TH, GenericTillHeader).CouponDeclared - DS.Tables(0).Rows(0).Item("CouponSales")) * -1, 0), "0.00") & ":" & _
                                              Format(IIf(CType(TH, GenericTillHeader).CardDeclared - DS.Tables(0).Rows(0).Item("CardSales") < 0, (CType(TH, GenericTillHeader).CardDeclared - DS.Tables(0).Rows(0).Item("CardSales")) * -1, 0), "0.00") & ":" & _
                                              Format(IIf(CType(TH, GenericTillHeader).ChequeDeclared - DS.Tables(2).Rows(0).Item("ChequePay") < 0, (CType(TH, GenericTillHeader).ChequeDeclared - DS.Tables(2).Rows(0).Item("ChequePay")) * -1, 0), "0.00") & "|"
                End If

                If CType(TH, GenericTillHeader).CashDenominationTotal = 0 Then
                    Result = Result & "0.00:0.00:0.00:0.00|"
                Else
                    ' Each excess is declared minus expected when positive: 850 against 800 gives
                    ' 50.00. The cash excess is also forced to 0 when the closing balance is
                    ' exactly 0.
                    Result = Result & Format(IIf(Not ClosingBalance = 0, IIf((CType(TH, GenericTillHeader).CashDeclared - ClosingBalance) > 0, CType(TH, GenericTillHeader).CashDeclared - ClosingBalance, 0), 0), "0.00") & ":" & _
                                              Format(IIf(CType(TH, GenericTillHeader).CouponDeclared - DS.Tables(0).Rows(0).Item("CouponSales") > 0, CType(TH, GenericTillHeader).CouponDeclared - DS.Tables(0).Rows(0).Item("CouponSales"), 0), "0.00") & ":" & _
                                              Format(IIf(CType(TH, GenericTillHeader).CardDeclared - DS.Tables(0).Rows(0).Item("CardSales") > 0, CType(TH, GenericTillHeader).CardDeclared - DS.Tables(0).Rows(0).Item("CardSales"), 0), "0.00") & ":" & _
                                              Format(IIf(CType(TH, GenericTillHeader).ChequeDeclared - DS.Tables(2).Rows(0).Item("ChequePay") > 0, CType(TH, GenericTillHeader).ChequeDeclared - DS.Tables(2).Rows(0).Item("ChequePay"), 0), "0.00") & "|"
                End If

                ' The petty-cash group ends without "|", so the caller's split yields exactly
                ' eight elements.
                Result = Result & DS.Tables(4).Rows(0).Item("CashIn") & ":" & DS.Tables(4).Rows(0).Item("CashOut")


            Catch ex As Exception
                Throw ex
            End Try

        End If

        ' Returns the class-level Result, so the string is rebuilt on every call.
        Return Result
    End Function


End Class
