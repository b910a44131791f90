Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test runs a job through BD, Funcion and SentAuditoria against the SQL Server stand-in, on the rows of db/datos.sql.
Public Class ActualizacionPrecioTests
    Private Const Precios As String = "SELECT PRECIOVENTA, CODMONEDA FROM PRECIO ORDER BY CODEMPRESA, CODPRODUCTO, CODLISTA"
    Private Const Costos As String = "SELECT COSTOPP, COSTOANTERIOR, ULTIMOCOSTO, CODMONEDA FROM PRODUCTOS ORDER BY CODPRODUCTO"
    Private Const Auditoria As String = "SELECT DETALLE, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA FROM AUDITORIA"
    Private ReadOnly actualizacion As New ActualizacionPrecio

    Shared Sub New()
        SqlServer.SqlServer.Iniciar({"14330", IO.Path.GetTempFileName(), "esquema.sql"})
    End Sub

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-PY")
        Sql(IO.File.ReadAllText("datos.sql"))
    End Sub

    ' Every value that the statement reads, in the invariant format, separated by spaces.
    Private Shared Function Sql(ByVal texto As String) As String
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir
        Dim valores As New List(Of String)
        Using dr = New SqlCommand(texto, cnn).ExecuteReader
            While dr.Read
                For i = 0 To dr.FieldCount - 1
                    valores.Add(Convert.ToString(dr(i), Globalization.CultureInfo.InvariantCulture))
                Next
            End While
        End Using
        ser.Cerrar(cnn)
        Return String.Join(" ", valores)
    End Function

    ' What the job left in one of its private fields, such as its second connection cnn2 or the command of contar.
    Private Function Campo(ByVal nombre As String) As Object
        Return GetType(ActualizacionPrecio).GetField(nombre, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(actualizacion)
    End Function

    ' Runs a job while a timer closes the message box that an error shows, so that the error does not wait for a user.
    Private Function SinEsperar(ByVal trabajo As Func(Of Long)) As Long
        Dim reloj As New Timer With {.Interval = 500}
        AddHandler reloj.Tick, Sub() Application.OpenForms.Cast(Of Form).ToList.ForEach(Sub(f) f.Close())
        reloj.Start()
        Try
            Return trabajo()
        Finally
            reloj.Stop()
        End Try
    End Function

    <Fact>
    Public Sub ActualizaPrecioPorPorcentaje()
        Assert.Equal(0, actualizacion.actualizaPrecio(1, "10,5", 0, "0", False, 7, 1, 1, 1, 1, 1, 1, 1, 2, 1, 2, condiciones:=" AND PC.CODLISTA = 1"))
        Assert.Equal("1364.00 1 1300.00 1 28.50 2 700.00 1", Sql(Precios))
        Assert.Matches("^Porcentaje de ajuste: 10.5 Lista Precio Desde: Contado Lista Precio Hasta: Credito Familia Desde: Bebidas .* Producto Hasta: Agua 500ml 0 1 0 7 1$", Sql(Auditoria))
        Assert.Equal(ConnectionState.Closed, Campo("cnn2").State)
        ' A negative percentage lowers them.
        Assert.Equal(0, actualizacion.actualizaPrecio(1, "-10", 0, "0", False, 7, 1, 1, 1, 1, 1, 1, 1, 2, 1, 2, condiciones:=" AND PC.CODLISTA = 2"))
        Assert.Equal("1364.00 1 1170.00 1 28.50 2 700.00 1", Sql(Precios))
    End Sub

    <Fact>
    Public Sub ActualizaPrecioPorImporteFijo()
        Assert.Equal(0, actualizacion.actualizaPrecio(1, "0", 2, "1.500", False, 7, 1, 1, 1, 1, 1, 1, 1, 2, 1, 2, CondicionMoneda:=" AND PC.CODMONEDA = 1"))
        Assert.Equal("2734.00 1 2800.00 1 25.50 2 700.00 1", Sql(Precios))
        Assert.StartsWith("Importe de ajuste: 1500 Lista Precio Desde: Contado", Sql(Auditoria))
        ' An empty percentage is no percentage either.
        Assert.Equal(0, SinEsperar(Function() actualizacion.actualizaPrecio(1, "", 0, "100", False, 7, 1, 1, 1, 1, 1, 1, 1, 2, 1, 2)))
        Assert.Equal("2834.00 1 2900.00 1 125.50 2 700.00 1", Sql(Precios))
    End Sub

    <Fact>
    Public Sub ActualizaPrecioCambio()
        Assert.Equal(2, actualizacion.actualizaPrecioCambio(1, "6.25", 0, 1, 2, " AND PC.CODMONEDA = 1"))
        Assert.Equal("7713.00 2 8125.00 2 25.50 2 700.00 1", Sql(Precios))
        Assert.Equal(ConnectionState.Closed, Campo("cnn2").State)
        Assert.Equal(ConnectionState.Closed, Campo("cmd").Connection.State)
    End Sub

    <Fact>
    Public Sub Contar()
        Dim dr = actualizacion.contar("SELECT count(*) as CONTAR FROM PRECIO PC WHERE PC.CODEMPRESA = 1")
        Assert.True(dr.Read())
        Assert.Equal(3L, CLng(dr("CONTAR")))
        ' Closing the reader closes its connection.
        dr.Close()
        Assert.Equal(ConnectionState.Closed, Campo("cmd").Connection.State)
    End Sub

    <Fact>
    Public Sub ActualizaCostoenPorcentaje()
        Assert.Equal(2, actualizacion.actualizaCostoenPorcentaje(1, "10.5", 0, 1, " AND P.CODMONEDA = 1"))
        Assert.Equal("1105.00 995.00 1216.00 1 20.50 20.00 21.00 2 500.00 500.00 500.00 1", Sql(Costos))
        Assert.Equal(ConnectionState.Closed, Campo("cnn2").State)
        Assert.Equal(ConnectionState.Closed, Campo("cmd").Connection.State)
    End Sub

    <Fact>
    Public Sub ActualizaCostoCambioDirecto()
        Assert.Equal(2, actualizacion.actualizaCostoCambioDirecto(1, "0.5", 2, 1, 3, " AND P.CODMONEDA = 1"))
        Assert.Equal("500.00 450.00 550.00 3 20.50 20.00 21.00 2 500.00 500.00 500.00 1", Sql(Costos))
        Assert.Equal(ConnectionState.Closed, Campo("cnn2").State)
        Assert.Equal(ConnectionState.Closed, Campo("cmd").Connection.State)
    End Sub

    ' The audit insert fails after the prices were raised: the error box shows, and the rollback undoes the raise.
    <Fact>
    Public Sub UnErrorDevuelveElCodigoYDeshaceTodo()
        Dim antes = Sql(Precios)
        Sql("ALTER TABLE AUDITORIA RENAME TO AUDITORIA_X")
        Try
            Assert.Equal(1000000001, SinEsperar(Function() actualizacion.actualizaPrecio(1, "10,5", 0, "0", False, 7, 1, 1, 1, 1, 1, 1, 1, 2, 1, 2)))
        Finally
            Sql("ALTER TABLE AUDITORIA_X RENAME TO AUDITORIA")
        End Try
        Assert.Equal(antes, Sql(Precios))
    End Sub
End Class
