Imports System.Data.SqlClient

Public Class Funcion
    ''' <summary>
    ''' Reads one value from the row whose campoCodigo equals codigo within company codEmpresa.
    ''' ExecuteScalar takes the first column of the first row, and both no row and NULL give an
    ''' empty string.
    ''' </summary>
    Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Long, ByVal codEmpresa As Long) As String
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir
        Try
            Dim cmd As New SqlCommand("SELECT " & campo & " FROM " & tabla & " WHERE " & campoCodigo & " = @codigo AND CODEMPRESA = @codEmpresa", cnn)
            cmd.Parameters.AddWithValue("@codigo", codigo)
            cmd.Parameters.AddWithValue("@codEmpresa", codEmpresa)
            Dim valor As Object = cmd.ExecuteScalar
            If valor Is Nothing OrElse IsDBNull(valor) Then
                Return ""
            End If
            Return valor.ToString
        Finally
            ' Closes the connection that Abrir opened, even when the query throws.
            ser.Cerrar(cnn)
        End Try
    End Function
End Class

Public Class Cadenas
End Class
