Imports Fennoren.Shopaid.Data4Sql

Namespace Fennoren.Shopaid

    ''' <summary>
    ''' Reads whole rows for the table classes below: each caller passes a table name and an SQL
    ''' condition, then checks and copies the matched rows.
    ''' </summary>
    Friend Module TableReader

        ''' <summary>The rows of Table that the SQL Filter matches, read through Con.</summary>
        Friend Function ReadRows(ByVal Table As String, ByVal Filter As String, ByVal Con As DbConnection) As DataRowCollection
            ' The DataTable outlives the Using blocks below, which dispose only the command and
            ' the adapter, so its Rows stay readable after return.
            Dim Rows As New DataTable
            Using Command As DbCommand = Factory.CreateCommand(Con)
                ' Table and Filter are pasted in verbatim and no parameters are bound, so Filter
                ' must be a complete, non-empty SQL condition with its values already written into
                ' it.
                Command.CommandText = "SELECT * FROM " & Table & " WHERE " & Filter
                Using Adapter As DbDataAdapter = Factory.CreateAdapter(Command)
                    ' Fill opens Con itself when it is closed and closes it again afterwards, so
                    ' callers may pass an open or a closed connection.
                    Adapter.Fill(Rows)
                End Using
            End Using
            ' Gives an empty collection, not an exception, when nothing matches; each caller
            ' decides what counts as too few or too many.
            Return Rows.Rows
        End Function

    End Module

    Public Class GenericTillHeader
        Public Property TillID As Integer
        Public Property OpenDate As Date
        Public Property OpenTime As Date
        Public Property CloseTime As Date
        Public Property TillStatus As Integer
        Public Property OpeningBalance As Double
        Public Property CashDenomination As String
        Public Property CashDenominationForMC As String
        Public Property CashDenominationTotal As Double
        Public Property CashDeclared As Double
        Public Property CouponDeclared As Double
        Public Property CardDeclared As Double
        Public Property ChequeDeclared As Double
        Public Property NoOfCouponsDeclared As Integer
        Public Property NoOfCardSlipsDeclared As Integer
        Public Property NoOfChequesDeclared As Integer
    End Class

    ''' <summary>
    ''' TillHeader throws this for several matches and a plain ApplicationException for none; both
    ''' derive from ApplicationException, so a catch of that type takes either.
    ''' </summary>
    Public Class TillHeaderOverflowException
        Inherits ApplicationException
        Public Sub New(ByVal Filter As String)
            MyBase.New("More than one TillHeader matches " & Filter)
        End Sub
    End Class

    ''' <summary>The one TillHeader row that Filter matches.</summary>
    Public Class TillHeader
        Inherits GenericTillHeader

        Public Sub New(ByVal Filter As String, ByVal Con As DbConnection)
            Dim Rows As DataRowCollection = ReadRows("TillHeader", Filter, Con)
            If Rows.Count = 0 Then Throw New ApplicationException("No TillHeader matches " & Filter)
            If Rows.Count > 1 Then Throw New TillHeaderOverflowException(Filter)
            Dim Row As DataRow = Rows(0)
            ' CInt, CDate and CDbl throw InvalidCastException on a DBNull value, so every column
            ' read this way must be non-null; only CloseTime is guarded.
            TillID = CInt(Row("TillID"))
            OpenDate = CDate(Row("OpenDate"))
            OpenTime = CDate(Row("OpenTime"))
            ' CloseTime is null while a till is still open, and the property then keeps Date's
            ' default, 1/1/0001 00:00:00.
            If Not IsDBNull(Row("CloseTime")) Then CloseTime = CDate(Row("CloseTime"))
            TillStatus = CInt(Row("TillStatus"))
            OpeningBalance = CDbl(Row("OpeningBalance"))
            ' ToString turns a null denomination text into "" instead of throwing.
            CashDenomination = Row("CashDenomination").ToString()
            CashDenominationForMC = Row("CashDenominationForMC").ToString()
            CashDenominationTotal = CDbl(Row("CashDenominationTotal"))
            CashDeclared = CDbl(Row("CashDeclared"))
            CouponDeclared = CDbl(Row("CouponDeclared"))
            CardDeclared = CDbl(Row("CardDeclared"))
            ChequeDeclared = CDbl(Row("ChequeDeclared"))
            NoOfCouponsDeclared = CInt(Row("NoOfCouponsDeclared"))
            NoOfCardSlipsDeclared = CInt(Row("NoOfCardSlipsDeclared"))
            NoOfChequesDeclared = CInt(Row("NoOfChequesDeclared"))
        End Sub
    End Class

    Public Class GenericCurrency
        Public Property CurrencyDescription As String
    End Class

    ''' <summary>The one Currency row that Filter matches.</summary>
    Public Class Currency
        Inherits GenericCurrency

        Public Sub New(ByVal Filter As String, ByVal Con As DbConnection)
            Dim Rows As DataRowCollection = ReadRows("Currency", Filter, Con)
            ' One check covers both failures, and the message leads with the count, e.g. "0
            ' Currency rows match ..." or "2 Currency rows match ...".
            If Rows.Count <> 1 Then Throw New ApplicationException(Rows.Count & " Currency rows match " & Filter)
            CurrencyDescription = Rows(0)("CurrencyDescription").ToString()
        End Sub
    End Class

    Public Class GenericCashPickUps
        Public Property CashPickedUp As Double
    End Class

    ''' <summary>
    ''' Separate types for none and several let a caller tell the two cases apart by type rather
    ''' than by message.
    ''' </summary>
    Public Class CashPickUpsNotFoundException
        Inherits ApplicationException
        Public Sub New(ByVal Filter As String)
            MyBase.New("No CashPickUps row matches " & Filter)
        End Sub
    End Class

    Public Class CashPickUpsOverflowException
        Inherits ApplicationException
        Public Sub New(ByVal Filter As String)
            MyBase.New("More than one CashPickUps row matches " & Filter)
        End Sub
    End Class

    ''' <summary>The one CashPickUps row that Filter matches.</summary>
    Public Class CashPickUps
        Inherits GenericCashPickUps

        Public Sub New(ByVal Filter As String, ByVal Con As DbConnection)
            Dim Rows As DataRowCollection = ReadRows("CashPickUps", Filter, Con)
            If Rows.Count = 0 Then Throw New CashPickUpsNotFoundException(Filter)
            If Rows.Count > 1 Then Throw New CashPickUpsOverflowException(Filter)
            CashPickedUp = CDbl(Rows(0)("CashPickedUp"))
        End Sub
    End Class

    Public Class Setup

        ''' <summary>The client name from the Setup table, "" when there is none.</summary>
        Public Shared Function GetClientName(ByVal Con As DbConnection) As String
            Using Command As DbCommand = Factory.CreateCommand(Con)
                Command.CommandText = "SELECT ClientName FROM Setup"
                ' ExecuteScalar needs Con already open and returns the first column of the first
                ' row: Nothing when Setup has no row, DBNull when the name is null, and only the
                ' first name when there are several rows.
                Dim Name As Object = Command.ExecuteScalar()
                If Name Is Nothing OrElse IsDBNull(Name) Then Return ""
                Return Name.ToString()
            End Using
        End Function

    End Class

End Namespace
