Namespace Fennoren.Shopaid.Interfaces

    ''' <summary>
    ''' The till application's print interface: the application sets the properties and
    ''' calls CreateITillPrint, which writes the slip to FilePath.
    ''' </summary>
    Public Interface ITillPrint
        Function CreateITillPrint() As Object
        Property FilePath() As String
        Property UserName() As String
        Property Mode() As String
        Property Type() As String
        Property OpenDate() As DateTime
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TillID() As Integer
    End Interface

End Namespace
