Namespace Fennoren.Web.Help.Helper

    Public Module DateTimeHelper

        ''' <summary>The current date and time as printed on the slips.</summary>
        Public Function GetDateTime() As String
            Return Now.ToString("dd/MM/yyyy HH:mm:ss")
        End Function

    End Module

End Namespace
