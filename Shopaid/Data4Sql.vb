Imports System.Configuration

Namespace Fennoren.Shopaid.Data4Sql

    Public Module Database

        ''' <summary>Name of the host configuration's connectionStrings entry for the store database.</summary>
        Private Const ConnectionName As String = "StoreDatabase"

        ''' <summary>
        ''' A new, closed connection to the store database, made by the provider that the
        ''' entry's providerName names (registered with DbProviderFactories by the host).
        ''' </summary>
        Public Function GetConnection() As DbConnection
            Dim Setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(ConnectionName)
            If Setting Is Nothing Then
                Throw New ApplicationException("Connection string " & ConnectionName & " not found in the configuration file")
            End If
            Dim Con As DbConnection = DbProviderFactories.GetFactory(Setting.ProviderName).CreateConnection()
            Con.ConnectionString = Setting.ConnectionString
            Return Con
        End Function

        ''' <summary>
        ''' Runs stored procedure Name on its own connection with Value as its one parameter
        ''' (@Value) and returns the text of its result rows joined, "" when there is none.
        ''' </summary>
        Public Function GetResult4StoredProcedure(ByVal Name As String, ByVal Value As String) As String
            Dim Result As New System.Text.StringBuilder
            Using Con As DbConnection = GetConnection()
                Con.Open()
                Using Command As DbCommand = Factory.CreateCommand(Con)
                    Command.CommandType = CommandType.StoredProcedure
                    Command.CommandText = Name
                    Command.Parameters.Add(Factory.CreateParameter(Con, "Value", Value))
                    Using Reader As DbDataReader = Command.ExecuteReader()
                        While Reader.Read()
                            If Not Reader.IsDBNull(0) Then Result.Append(Reader.GetValue(0).ToString())
                        End While
                    End Using
                End Using
            End Using
            Return Result.ToString()
        End Function

    End Module

    ''' <summary>Provider objects for a connection, taken from its DbProviderFactory.</summary>
    Public Class Factory

        Public Shared Function CreateCommand(ByVal Con As DbConnection) As DbCommand
            Dim Command As DbCommand = DbProviderFactories.GetFactory(Con).CreateCommand()
            Command.Connection = Con
            Return Command
        End Function

        Public Shared Function CreateParameter(ByVal Con As DbConnection, ByVal Name As String, ByVal Value As Object) As DbParameter
            Dim Parameter As DbParameter = DbProviderFactories.GetFactory(Con).CreateParameter()
            Parameter.ParameterName = Name
            Parameter.Value = Value
            Return Parameter
        End Function

        Public Shared Function CreateAdapter(ByVal Command As DbCommand) As DbDataAdapter
            Dim Adapter As DbDataAdapter = DbProviderFactories.GetFactory(Command.Connection).CreateDataAdapter()
            Adapter.SelectCommand = Command
            Return Adapter
        End Function

    End Class

End Namespace
