Imports System.Data.SqlClient

Public Class ABD
    ''' <summary>
    ''' Each call opens a new connection from the connection string named BD, and the caller must
    ''' pass it to Cerrar.
    ''' </summary>
    Public Function Abrir() As SqlConnection
        Dim cnn As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString)
        cnn.Open()
        Return cnn
    End Function
    Public Sub Cerrar(ByVal cnn As SqlConnection)
        cnn.Close()
    End Sub
End Class
