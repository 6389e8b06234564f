Imports System.Configuration
Imports System.Data.SqlClient

Namespace BD

    ''' <summary>
    ''' Opens the database that the calling program's configuration file names under the
    ''' connection string "BD".
    ''' </summary>
    Public Class ABD

        Public Function Abrir() As SqlConnection

            Dim cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("BD").ConnectionString)

            cnn.Open()

            Return cnn

        End Function

    End Class

End Namespace
