' Stand-in for SQL Server, which can't be had here: a small ADO.NET provider that hands the
' work to SQLite through Microsoft.Data.Sqlite. Beyond SQLite it does only what the store
' database's SQL needs, on every execute path:
'   CONVERT(VARCHAR, column, 103)  ->  the column as dd/mm/yyyy text;
'   a number written against a keyword ("5AND")  ->  "5 AND", as SQL Server reads it;
'   CommandType.StoredProcedure  ->  runs the body kept in table Procedures(Name, Body), the
'   command's parameters bound by name (@Name), one result set per SELECT.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public NotInheritable Class SqlServerStandInFactory
    Inherits DbProviderFactory

    ''' <summary>The name that hosts register the factory under and providerName gives.</summary>
    Public Const ProviderName As String = "SqlServerStandIn"
    Public Shared ReadOnly Instance As New SqlServerStandInFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New StandInCommand
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New SqliteParameter
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New StandInDataAdapter
    End Function

End Class

Public Class StandInConnection
    Inherits SqliteConnection

    Protected Overrides ReadOnly Property DbProviderFactory As DbProviderFactory
        Get
            Return SqlServerStandInFactory.Instance
        End Get
    End Property

End Class

Public Class StandInDataAdapter
    Inherits DbDataAdapter
End Class

Public Class StandInCommand
    Inherits SqliteCommand

    Private Kind As CommandType = CommandType.Text

    Public Overrides Property CommandType As CommandType
        Get
            Return Kind
        End Get
        Set(ByVal Value As CommandType)
            Kind = Value
        End Set
    End Property

    ''' <summary>ExecuteNonQuery, ExecuteScalar and every reader come through here.</summary>
    Public Overrides Function ExecuteReader(ByVal behavior As CommandBehavior) As SqliteDataReader
        Dim Sql As String = CommandText
        If Kind = CommandType.StoredProcedure Then
            Using Lookup As New SqliteCommand("SELECT Body FROM Procedures WHERE Name = @Name", Connection, Transaction)
                Lookup.Parameters.AddWithValue("@Name", Sql)
                Dim Body As Object = Lookup.ExecuteScalar()
                If Body Is Nothing Then Throw New SqliteException("Could not find stored procedure '" & Sql & "'.", 2812)
                Sql = Body.ToString()
            End Using
            Kind = CommandType.Text
        End If
        Sql = Regex.Replace(Sql, "CONVERT\s*\(\s*VARCHAR\s*,\s*(\w+)\s*,\s*103\s*\)", "strftime('%d/%m/%Y', $1)", RegexOptions.IgnoreCase)
        Sql = Regex.Replace(Sql, "\b(\d+)(AND|OR)\b", "$1 $2", RegexOptions.IgnoreCase)
        If Sql <> CommandText Then CommandText = Sql
        Return MyBase.ExecuteReader(behavior)
    End Function

End Class
