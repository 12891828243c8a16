''' <summary>
''' Prints slips through ITillPrint, as the till application does, from a SQLite database made
''' from the shipped schema and run by the SQL Server stand-in.
''' </summary>
Public Class SlipTests

    ' Store 7, terminal 1, till 5 of user cashier, opened 2026-12-16 with 500. Close figures:
    ' 500 + 1200 cash sales + 300 cash receipts - 200 cash payments = 1800, less 1000 picked
    ' up = 800 expected, 750 declared.
    Private Const Rows As String = "
INSERT INTO Setup VALUES ('Client Name');
INSERT INTO Store (StoreCode, StoreBrandName, StoreName, Address1, CityName, Pincode)
VALUES (7, 'BRAND', 'Quay', 'Unit 4, Harbour Trade Park, Old Quay Road West', 'Town', '123');
INSERT INTO TillHeader (TillID, StoreCode, TerminalNumber, OpenedBy, OpenDate, OpenTime, OpeningBalance,
  CashDenomination, CashDenominationForMC, CashDenominationTotal, CashDeclared, CardDeclared, NoOfCardSlipsDeclared)
VALUES (5, 7, 1, 'cashier', '2026-12-16', '2026-12-16 08:30:00', 500,
  '1:0|2:1|3:2|4:0|5:0|6:0|7:3|8:35|', '1:500:3|2:100:4|', 750, 750, 100, 2);
INSERT INTO Currency VALUES (1, 'Rupee'), (2, 'Dollar');
INSERT INTO Sales VALUES (7, 1, 5, 'Cash', 1200), (7, 1, 5, 'Card', 100);
INSERT INTO CustomerReceipts VALUES (7, 1, 5, 'Cash', 300), (7, 1, 5, 'Cheque', 50);
INSERT INTO SupplierPayments VALUES (7, 1, 5, 'Cash', 200);
INSERT INTO CashPickUps VALUES (7, 1, 5, '2026-12-16', 1000), (7, 1, 5, '2026-12-15', 300);
INSERT INTO PettyCash VALUES (7, 1, 5, 'In', 60);
"

    Shared Sub New()
        DbProviderFactories.RegisterFactory(SqlServerStandInFactory.ProviderName, SqlServerStandInFactory.Instance)
    End Sub

    ''' <summary>Makes the database with Rows and then Changes, prints Mode (on Printer, else a new one) and returns the slip's lines.</summary>
    Private Shared Function Print(ByVal Mode As String, Optional ByVal Changes As String = "", Optional ByVal StoreCode As Integer = 7, Optional ByVal Printer As ITillPrint = Nothing) As String()
        ' File.Delete does nothing when tests.db is absent, so every call starts from a fresh
        ' database.
        File.Delete("tests.db")
        ' Pooling=False makes disposal really release the file, so the next call's Delete is not
        ' blocked by a pooled handle.
        Using Con As New SqliteConnection("Data Source=tests.db;Pooling=False")
            Con.Open()
            Using Command As SqliteCommand = Con.CreateCommand()
                ' Schema, then the seed Rows, then the test's Changes, all in one batch, so
                ' Changes can delete or update seeded rows and stored procedure bodies.
                Command.CommandText = File.ReadAllText("StoreDatabase.sql") & Rows & Changes
                Command.ExecuteNonQuery()
            End Using
        End Using
        ' Passing a Printer reuses one instance across calls, which the second-close test depends
        ' on.
        If Printer Is Nothing Then Printer = New SolriVik
        Printer.Mode = Mode
        Printer.StoreCode = StoreCode
        Printer.TerminalNumber = 1
        Printer.UserName = "cashier"
        Printer.TillID = 5
        Printer.OpenDate = New Date(2026, 12, 16)
        Printer.FilePath = "slip"
        Printer.CreateITillPrint()
        ' CRLF is normalised before splitting, so a slip ending in a line break yields a last,
        ' empty element.
        Return File.ReadAllText(Printer.FilePath).Replace(vbCrLf, vbLf).Split(vbLf)
    End Function

    <Fact>
    Public Sub OpenSlipShowsTheOpeningBalance()
        Dim Slip = Print("open")
        Assert.Contains("               Till Open", Slip)
        Assert.Contains("User Name   : cashier", Slip)
        Assert.Contains("Amount      : 500.00", Slip)
        Assert.Equal(Chr(27) & "i", Slip(Slip.Length - 2))
    End Sub

    <Fact>
    Public Sub OpenTillIsNarrowedByOpenDateWhenSeveralAreOpen()
        ' Adds a second open till (4, opened the day before with 99) for the same store, terminal
        ' and user; the slip must still show till 5's 500.
        Dim Slip = Print("open", "INSERT INTO TillHeader (TillID, StoreCode, TerminalNumber, OpenedBy, OpenDate, OpenTime, OpeningBalance)
            VALUES (4, 7, 1, 'cashier', '2026-12-15', '2026-12-15 08:00:00', 99);")
        Assert.Contains("Amount      : 500.00", Slip)
    End Sub

    <Fact>
    Public Sub CloseSlipShowsTakingsCashFlowAndShortage()
        Dim Slip = Print("close")
        ' 1300 = 1200 cash + 100 card sales; 350 = 300 cash + 50 cheque receipts; 1500 = 500
        ' opening + 1200 cash sales - 200 cash payments; Balance 1800 adds the 300 cash receipt;
        ' 800 = 1800 - 1000 picked up on the open day, leaving out the 300 of the day before.
        Assert.Contains("Total Sales         :            1300.00", Slip)
        Assert.Contains("Total Receipts      :             350.00", Slip)
        Assert.Contains("(+)Cash Receipt     :                300", Slip)
        Assert.Contains("                                 1500.00", Slip)
        Assert.Contains("   Balance          :            1800.00", Slip)
        Assert.Contains("(-)Cash Pickup      :            1000.00", Slip)
        Assert.Contains("   Closing Balance  :             800.00", Slip)
        Assert.Contains("Cash In             :                 60", Slip)
        ' Shortage 50 = 800 expected - 750 declared, with no excess.
        Assert.Contains("Cash   :        50.00               0.00", Slip)
        Assert.Contains("Card   :         0.00               0.00", Slip)
    End Sub

    ''' <summary>
    ''' With no pick-up row, the pick-up is 0 and the closing balance stays 1800; with two rows on
    ''' the open day, the expected 1500 is all three of the till's rows, 1000 + 200 + 300, leaving
    ''' 1800 - 1500 = 300.
    ''' </summary>
    <Theory>
    <InlineData("DELETE FROM CashPickUps;", "0.00", "1800.00")>
    <InlineData("INSERT INTO CashPickUps VALUES (7, 1, 5, '2026-12-16', 200);", "1500.00", "300.00")>
    Public Sub ClosePickUpsWhenNoneOrSeveralMatch(ByVal Changes As String, ByVal PickedUp As String, ByVal Closing As String)
        Dim Slip = Print("close", Changes)
        Assert.Contains("(-)Cash Pickup      :" & PickedUp.PadLeft(19), Slip)
        Assert.Contains("   Closing Balance  :" & Closing.PadLeft(19), Slip)
    End Sub

    <Fact>
    Public Sub SecondCloseWithNoSalesRowFailsInsteadOfReprintingTheFirst()
        Dim Printer As ITillPrint = New SolriVik
        Print("close", , , Printer)
        ' Appending GROUP BY TillID where a procedure body ends in '@TID;' means an aggregate over
        ' the now-empty Sales returns no row instead of one row of nulls; the same printer must
        ' then fail with ErrorCheck 12 rather than print its earlier slip.
        Dim Failure = Assert.Throws(Of ApplicationException)(Sub() Print("close", "DELETE FROM Sales;
            UPDATE Procedures SET Body = replace(Body, '@TID;', '@TID GROUP BY TillID;');", , Printer))
        Assert.EndsWith("ErrorCheck : 12", Failure.Message)
    End Sub

    <Theory>
    <InlineData("UPDATE TillHeader SET CashDeclared = 850;", "0.00", "50.00")>
    <InlineData("UPDATE TillHeader SET CashDenominationTotal = 0;", "0.00", "0.00")>
    Public Sub CloseExcessAndNoDeclaration(ByVal Changes As String, ByVal Shortage As String, ByVal Excess As String)
        Dim Slip = Print("close", Changes)
        Assert.Contains("Cash   :" & Shortage.PadLeft(13) & Excess.PadLeft(19), Slip)
    End Sub

    <Fact>
    Public Sub DeclarationSlipShowsFixedDenominations()
        ' 500 × 1 + 100 × 2 + 5 × 3 + 35 in coins = 750, the seeded CashDenominationTotal.
        Dim Slip = Print("declaration")
        Assert.Contains("        500 *        1=           500.00", Slip)
        Assert.Contains("        100 *        2=           200.00", Slip)
        Assert.Contains("          5 *        3=            15.00", Slip)
        Assert.Contains("      Coins           =            35.00", Slip)
        Assert.Contains("Total Cash In Hand    :           750.00", Slip)
    End Sub

    <Fact>
    Public Sub MultiCurrencyDeclarationDescribesEachGroup()
        ' The seeded groups '1:500:3' and '2:100:4' are expected as Rupee 500 × 3 = 1500 and
        ' Dollar 100 × 4 = 400, totalling 1900.
        Dim Slip = Print("declaration4MC")
        Assert.Contains("         Rupee     500  *  3   = 1500.00", Slip)
        Assert.Contains("        Dollar     100  *  4   =  400.00", Slip)
        Assert.Contains("Total                 :          1900.00", Slip)
    End Sub

    <Fact>
    Public Sub UnknownModePrintsTheCentredHeaderAlone()
        ' The address is expected wrapped over two lines, with the city joined to the pincode by a
        ' hyphen.
        Dim Slip = Print("none")
        Assert.Equal({"               Client Name", "                 BRAND", "               Quay BRANCH",
                      "  Unit 4, Harbour Trade Park, Old Quay", "                Road West,", "                Town-123",
                      "", Chr(27) & "i", ""}, Slip)
    End Sub

    <Theory>
    <InlineData(9, "ErrorCheck : 2")>
    <InlineData(7, "ErrorCheck : 3")>
    Public Sub FailuresComeBackWithTheirErrorCheck(ByVal StoreCode As Integer, ByVal Check As String)
        ' With TillHeader emptied, store 9, which has no Store row, expects ErrorCheck 2, and
        ' store 7, which has one, expects ErrorCheck 3.
        Dim Failure = Assert.Throws(Of ApplicationException)(Sub() Print("open", "DELETE FROM TillHeader;", StoreCode))
        Assert.EndsWith(Check, Failure.Message)
    End Sub

End Class
