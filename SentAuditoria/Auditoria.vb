Imports System.Data.SqlClient

Public Class Auditoria
    ''' <summary>
    ''' Writes one AUDITORIA row stamped with the local time through the caller's command, so it
    ''' runs on that command's connection and transaction. The nine parameters are added to any the
    ''' command already has, so none of these names may already be among them.
    ''' </summary>
    Public Sub InsertarTabla(ByVal tabla As String, ByVal accion As String, ByVal detalle As String, ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal comando As SqlCommand)
        comando.CommandText = "INSERT INTO AUDITORIA (FECHA, TABLA, ACCION, DETALLE, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA) " _
        & "VALUES (@fecha, @tabla, @accion, @detalle, @alta, @modificacion, @baja, @codUsuario, @codEmpresa)"
        comando.Parameters.AddWithValue("@fecha", Now)
        comando.Parameters.AddWithValue("@tabla", tabla)
        comando.Parameters.AddWithValue("@accion", accion)
        comando.Parameters.AddWithValue("@detalle", detalle)
        comando.Parameters.AddWithValue("@alta", alta)
        comando.Parameters.AddWithValue("@modificacion", modificacion)
        comando.Parameters.AddWithValue("@baja", baja)
        comando.Parameters.AddWithValue("@codUsuario", codUsuario)
        comando.Parameters.AddWithValue("@codEmpresa", codEmpresa)
        ' The command's connection must already be open. Any error goes back to the caller, which
        ' can then roll back the work this row was meant to record.
        comando.ExecuteNonQuery()
    End Sub
End Class
