''' <summary>
''' Does the till application's part: registers the database provider, creates the till-slip
''' printer, sets its properties, prints and shows the slip.
''' </summary>
Module Program

    Function Main(ByVal Args() As String) As Integer
        If Args.Length <> 7 Then
            Console.Error.WriteLine("usage: Example MODE STORECODE TERMINAL USER TILLID OPENDATE(yyyy-MM-dd) FOLDER")
            Return 2
        End If

        DbProviderFactories.RegisterFactory(SqlServerStandInFactory.ProviderName, SqlServerStandInFactory.Instance)

        Dim Printer As ITillPrint = New Fennoren.Till.Transaction.SolriVik
        Printer.Mode = Args(0)
        Printer.StoreCode = CInt(Args(1))
        Printer.TerminalNumber = CInt(Args(2))
        Printer.UserName = Args(3)
        Printer.TillID = CInt(Args(4))
        Printer.OpenDate = Date.ParseExact(Args(5), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Printer.FilePath = Args(6)

        Try
            Printer.CreateITillPrint()
        Catch ex As ApplicationException
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try

        ' FilePath now names the slip file.
        Console.Write(File.ReadAllText(Printer.FilePath))
        Return 0
    End Function

End Module
