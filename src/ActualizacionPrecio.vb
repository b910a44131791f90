Imports System.Data.SqlClient
Imports BD.ABD

''' <summary>
''' Each public update method opens its own connection and named transaction, builds one UPDATE from
''' fixed joins plus caller-supplied WHERE fragments, then commits. It returns a long result, or
''' 1000000001 when anything fails.
''' </summary>
Public Class ActualizacionPrecio
    Private sql As String
    Private sql2 As String
    Private cmd As System.Data.SqlClient.SqlCommand
    Private cmdc2 As System.Data.SqlClient.SqlCommand
    ''' <summary>
    ''' Shared reader field: contar assigns it and returns it, and callers read it and close it
    ''' through the same field.
    ''' </summary>
    Private dr2 As System.Data.SqlClient.SqlDataReader
    Private da As System.Data.SqlClient.SqlDataAdapter
    Private cnn As SqlConnection
    Private cnn2 As SqlConnection
    ''' <summary>
    ''' Each update method replaces this instance before opening its connections, and contar opens
    ''' its connection through whichever instance is current at that moment.
    ''' </summary>
    Private ser As New BD.ABD
    Private sentFuncion As New Funcion.Funcion
    Private sentFuncionC As New Funcion.Cadenas
    Private codA As Long
    Private costo_promedio As Decimal
    Private ds As DataSet
    Private myTrans As SqlTransaction
    Private productos As DataTable
    Private strFecha As String
    ''' <summary>
    ''' The es-PY culture is used only to parse the current date and time in each method.
    ''' </summary>
    Private formato As New System.Globalization.CultureInfo("es-PY", True)
    Private fecha, b As Date
    Private cantidad, costo, costopromedio As Decimal
    Private Auditoria As New SentAuditoria.Auditoria
    Private funcion As New Funcion.Funcion
    ''' <summary>
    ''' Raises PRECIOVENTA by a percentage when PorcenProcesar is nonzero, otherwise by ImporteFijo.
    ''' It writes an audit row in the same transaction and returns the local codA, which stays at 0
    ''' here on success. The desde/hasta codes appear only in the audit text; any row filtering must
    ''' come from the string fragments.
    ''' </summary>
    Public Function actualizaPrecio(ByVal CodEmpresa As Long, ByVal PorcenProcesar As String, ByVal CanDecimales As Integer, ByVal ImporteFijo As String, ByVal Afectar As Boolean, ByVal Codigo_Usuario As Long, ByVal desdeFamilia As Long, ByVal hastaFamilia As Long, ByVal desdeLinea As Long, ByVal hastaLinea As Long, ByVal desdeRubro As Long, ByVal hastaRubro As Long, ByVal desdeProducto As Long, ByVal hastaProducto As Long, ByVal desdeLista As Long, ByVal hastaLista As Long, Optional ByVal CondicionTipoCliente As String = "", Optional ByVal CondicionMoneda As String = "", Optional ByVal condiciones As String = "", Optional ByVal condicionesAfecta As String = "") As Long
        Dim codA As Long
        ser = New BD.ABD
        ' cnn carries the command and the transaction. Both connections are closed in Finally.
        cnn = ser.Abrir

        ser = New BD.ABD
        cnn2 = ser.Abrir

        Dim comando As SqlCommand = cnn.CreateCommand
        ' The transaction is named "actualiza", and the Catch block rolls it back by that same
        ' name.
        Dim tr As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "actualiza")

        comando.Connection = cnn
        comando.Transaction = tr
        ' Now is turned into text, parsed back with es-PY, and kept as a string in strFecha.
        b = Date.Parse(Now, formato)
        strFecha = b

        ' Converts es-PY number text to invariant form, with dots removed first and then the comma
        ' made the decimal point. For example, "1.234,5" becomes "1234,5" and then "1234.5".
        ' Swapping the order would give "1.234.5" and then "12345".
        PorcenProcesar = PorcenProcesar.Replace(".", "")
        PorcenProcesar = PorcenProcesar.Replace(",", ".")
        ImporteFijo = ImporteFijo.Replace(".", "")
        ImporteFijo = ImporteFijo.Replace(",", ".")
        Try
            ' Val reads the converted text with '.' as the decimal point. Zero or empty percentage
            ' text selects the fixed-amount branch, and there an empty ImporteFijo makes
            ' Decimal.Parse throw, so the method returns the failure value.
            If Val(PorcenProcesar) <> 0 Then
                ' With @porcentaje 10 and CanDecimales 0, a price of 1234 becomes 1234 +
                ' round(123.4, 0) = 1357.
                comando.Parameters.AddWithValue("@porcentaje", Decimal.Parse(PorcenProcesar, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture))
                ' Company code and decimal count are inlined into the SQL text, and the joins are
                ' written as comma lists tied together by the WHERE equalities.
                sql = "UPDATE PRECIO SET PRECIOVENTA = PRECIOVENTA + round(((CAST(PRECIOVENTA AS NUMERIC) * @porcentaje) / 100)," & CanDecimales & ") " _
                & "FROM PRECIO PC, FAMILIA F, LINEA L, RUBRO R, PRODUCTOS P, PROVEEDOR PR, SUCURSAL S, TIPOLISTA TL " _
                & "WHERE PC.CODEMPRESA = " & CodEmpresa _
                & " AND PC.CODPRODUCTO = P.CODPRODUCTO" _
                & " AND PC.CODSUCURSAL = S.CODSUCURSAL" _
                & " AND PC.CODLISTA = TL.CODLISTA" _
                & " AND P.CODPROVEEDOR = PR.CODPROVEEDOR" _
                & " AND P.CODLINEA = L.CODLINEA AND P.CODRUBRO = R.CODRUBRO AND P.CODFAMILIA = F.CODFAMILIA "
            Else
                ' The amount is rounded once and added to every matching row. For example, 500.555
                ' with 2 decimals adds 500.56.
                comando.Parameters.AddWithValue("@importe", Decimal.Parse(ImporteFijo, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture))
                sql = "UPDATE PRECIO SET PRECIOVENTA = PRECIOVENTA + round(@importe," & CanDecimales & ") " _
                & "FROM PRECIO PC, FAMILIA F, LINEA L, RUBRO R, PRODUCTOS P, PROVEEDOR PR, SUCURSAL S, TIPOLISTA TL  " _
                & "WHERE PC.CODEMPRESA = " & CodEmpresa _
                & " AND PC.CODPRODUCTO = P.CODPRODUCTO" _
                & " AND PC.CODSUCURSAL = S.CODSUCURSAL" _
                & " AND PC.CODLISTA = TL.CODLISTA" _
                & " AND P.CODPROVEEDOR = PR.CODPROVEEDOR" _
                & " AND P.CODLINEA = L.CODLINEA AND P.CODRUBRO = R.CODRUBRO AND P.CODFAMILIA = F.CODFAMILIA "
            End If
            ' The fragments are appended verbatim in the order moneda, tipo cliente, condiciones.
            ' Each must begin with " AND" and may use only the aliases PC, F, L, R, P, PR, S and
            ' TL.
            If CondicionMoneda <> "" Then
                sql += CondicionMoneda
            End If
            If CondicionTipoCliente <> "" Then
                sql += CondicionTipoCliente
            End If
            If condiciones <> "" Then
                sql += condiciones
            End If
            comando.CommandText = sql
            comando.ExecuteNonQuery()
            ' Clearing the parameters leaves comando empty before it is handed, still bound to the
            ' open transaction, to the audit insert.
            comando.Parameters.Clear()
            If Val(PorcenProcesar) <> 0 Then
                ' The audit text holds the converted percentage and the names of each range bound.
                ' The commit comes after the audit call, so an exception there also undoes the
                ' price update.
                Auditoria.InsertarTabla("Precios", "Actualización de Precios", "Porcentaje de ajuste: " & PorcenProcesar & " Lista Precio Desde: " & funcion.Descripcion_Tabla("DESLISTA", "TIPOLISTA", "CODLISTA", desdeLista, CodEmpresa) & " Lista Precio Hasta: " & funcion.Descripcion_Tabla("DESLISTA", "TIPOLISTA", "CODLISTA", hastaLista, CodEmpresa) & " Familia Desde: " & funcion.Descripcion_Tabla("DESFAMILIA", "FAMILIA", "CODFAMILIA", desdeFamilia, CodEmpresa) & " Familia Hasta: " & funcion.Descripcion_Tabla("DESFAMILIA", "FAMILIA", "CODFAMILIA", hastaFamilia, CodEmpresa) & " Linea Desde: " & funcion.Descripcion_Tabla("DESLINEA", "LINEA", "CODLINEA", desdeLinea, CodEmpresa) & " Linea Hasta: " & funcion.Descripcion_Tabla("DESLINEA", "LINEA", "CODLINEA", hastaLinea, CodEmpresa) & " Rubro Desde: " & funcion.Descripcion_Tabla("DESRUBRO", "RUBRO", "CODRUBRO", desdeRubro, CodEmpresa) & " Rubro Hasta: " & funcion.Descripcion_Tabla("DESRUBRO", "RUBRO", "CODRUBRO", hastaRubro, CodEmpresa) & " Producto Desde: " & funcion.Descripcion_Tabla("DESPRODUCTO", "PRODUCTOS", "CODPRODUCTO", desdeProducto, CodEmpresa) & " Producto Hasta: " & funcion.Descripcion_Tabla("DESPRODUCTO", "PRODUCTOS", "CODPRODUCTO", hastaProducto, CodEmpresa), 0, 1, 0, Codigo_Usuario, CodEmpresa, comando)
                tr.Commit()
            Else
                Auditoria.InsertarTabla("Precios", "Actualización de Precios", "Importe de ajuste: " & ImporteFijo & " Lista Precio Desde: " & funcion.Descripcion_Tabla("DESLISTA", "TIPOLISTA", "CODLISTA", desdeLista, CodEmpresa) & " Lista Precio Hasta: " & funcion.Descripcion_Tabla("DESLISTA", "TIPOLISTA", "CODLISTA", hastaLista, CodEmpresa) & " Familia Desde: " & funcion.Descripcion_Tabla("DESFAMILIA", "FAMILIA", "CODFAMILIA", desdeFamilia, CodEmpresa) & " Familia Hasta: " & funcion.Descripcion_Tabla("DESFAMILIA", "FAMILIA", "CODFAMILIA", hastaFamilia, CodEmpresa) & " Linea Desde: " & funcion.Descripcion_Tabla("DESLINEA", "LINEA", "CODLINEA", desdeLinea, CodEmpresa) & " Linea Hasta: " & funcion.Descripcion_Tabla("DESLINEA", "LINEA", "CODLINEA", hastaLinea, CodEmpresa) & " Rubro Desde: " & funcion.Descripcion_Tabla("DESRUBRO", "RUBRO", "CODRUBRO", desdeRubro, CodEmpresa) & " Rubro Hasta: " & funcion.Descripcion_Tabla("DESRUBRO", "RUBRO", "CODRUBRO", hastaRubro, CodEmpresa) & " Producto Desde: " & funcion.Descripcion_Tabla("DESPRODUCTO", "PRODUCTOS", "CODPRODUCTO", desdeProducto, CodEmpresa) & " Producto Hasta: " & funcion.Descripcion_Tabla("DESPRODUCTO", "PRODUCTOS", "CODPRODUCTO", hastaProducto, CodEmpresa), 0, 1, 0, Codigo_Usuario, CodEmpresa, comando)
                tr.Commit()
            End If
            ' On this path codA is still 0.
            Return codA
        Catch ex As Exception
            ' After the message box, a rollback SqlException is swallowed, and both paths return
            ' the same sentinel 1000000001.
            MsgBox(ex.ToString)
            Try
                tr.Rollback("actualiza")
            Catch exRoll As SqlException
                If tr.Connection IsNot Nothing Then
                    Return 1000000001
                End If
            End Try
            Return 1000000001
        Finally
            ' These run on every path, including after a Return inside Try.
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
    End Function
    ''' <summary>
    ''' Converts prices to another currency by multiplying PRECIOVENTA by CambioDirecto and setting
    ''' CODMONEDA to codmoneda2. It returns how many joined price rows matched, counted before the
    ''' update.
    ''' </summary>
    Public Function actualizaPrecioCambio(ByVal CodEmpresa As Long, ByVal CambioDirecto As String, ByVal CanDecimales As Integer, ByVal codmoneda1 As Long, ByVal codmoneda2 As Long, Optional ByVal CondicionMoneda As String = "", Optional ByVal condiciones As String = "") As Long
        Dim codA As Long
        ser = New BD.ABD
        cnn = ser.Abrir

        ser = New BD.ABD
        cnn2 = ser.Abrir

        Dim comando As SqlCommand = cnn.CreateCommand
        Dim tr As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "actualiza")

        comando.Connection = cnn
        comando.Transaction = tr
        b = Date.Parse(Now, formato)
        strFecha = b

        Try
            ' The same fragments go into this count and into the UPDATE, so they must use only the
            ' aliases PC, P, L and R, which both statements share.
            sql2 = "SELECT count(*) as CONTAR FROM LINEA L, RUBRO R, PRODUCTOS P, PRECIO PC  WHERE PC.CODEMPRESA = " & CodEmpresa & " AND PC.CODPRODUCTO = P.CODPRODUCTO AND P.CODLINEA = L.CODLINEA AND P.CODRUBRO = R.CODRUBRO "
            If CondicionMoneda <> "" Then
                sql2 += CondicionMoneda
            End If
            If condiciones <> "" Then
                sql2 += condiciones
            End If
            ' contar runs on its own connection outside the transaction. The loop keeps the last
            ' CONTAR value, and count(*) yields a single row.
            dr2 = contar(sql2)
            While dr2.Read()
                codA = dr2("CONTAR")
            End While
            dr2.Close()

            ' No comma conversion happens here, so CambioDirecto must already use '.' as the
            ' decimal point. "1,5" fails Float parsing, and the method returns 1000000001.
            comando.Parameters.AddWithValue("@cambio", Decimal.Parse(CambioDirecto, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture))
            ' Me.sql is the same field as sql below. For example, 7000 × 0.000143 = 1.001, which
            ' rounds to 1.00 with 2 decimals.
            Me.sql = "UPDATE PRECIO SET PRECIOVENTA = round(PRECIOVENTA * @cambio," & CanDecimales & "), CODMONEDA = " & codmoneda2 & " FROM PRECIO PC, LINEA L, RUBRO R, PRODUCTOS P WHERE PC.CODEMPRESA = " & CodEmpresa & " AND PC.CODPRODUCTO = P.CODPRODUCTO AND P.CODLINEA = L.CODLINEA AND P.CODRUBRO = R.CODRUBRO "
            If CondicionMoneda <> "" Then
                sql += CondicionMoneda
            End If
            If condiciones <> "" Then
                sql += condiciones
            End If
            comando.CommandText = sql
            comando.ExecuteNonQuery()
            ' Unlike actualizaPrecio, no audit row is written before the commit.
            tr.Commit()
            Return codA
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                tr.Rollback("actualiza")
            Catch exRoll As SqlException
                If tr.Connection IsNot Nothing Then
                    Return 1000000001
                End If
            End Try
            Return 1000000001
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
    End Function
    ''' <summary>
    ''' Runs a query on a fresh connection from the current ser. CloseConnection makes closing the
    ''' returned reader also close that connection, so every caller must call Close.
    ''' </summary>
    Public Function contar(ByVal Sentencia_sql As String) As SqlDataReader
        Dim cnn As SqlConnection = ser.Abrir
        cmd = New SqlCommand(Sentencia_sql, cnn)
        dr2 = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr2
    End Function
    ''' <summary>
    ''' Raises COSTOPP, COSTOANTERIOR and ULTIMOCOSTO of matching products by a percentage. It then
    ''' returns a count of matching PRECIO rows, not product rows. PorcenProcesar gets no comma
    ''' conversion, so it must use '.' as the decimal point.
    ''' </summary>
    Public Function actualizaCostoenPorcentaje(ByVal CodEmpresa As Long, ByVal PorcenProcesar As String, ByVal CanDecimales As Integer, ByVal codmoneda1 As Long, Optional ByVal CondicionMoneda As String = "", Optional ByVal condiciones As String = "") As Long
        Dim codA As Long
        ser = New BD.ABD
        cnn = ser.Abrir

        ser = New BD.ABD
        cnn2 = ser.Abrir

        Dim comando As SqlCommand = cnn.CreateCommand
        Dim tr As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "actualiza")

        comando.Connection = cnn
        comando.Transaction = tr
        b = Date.Parse(Now, formato)
        strFecha = b
        Try
            comando.Parameters.AddWithValue("@porcentaje", Decimal.Parse(PorcenProcesar, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture))
            ' Each cost is raised by its own rounded share. For example, COSTOPP 2000 at 5% with 0
            ' decimals gives 2000 + 100 = 2100.
            sql = "UPDATE PRODUCTOS SET  COSTOPP  = COSTOPP + round(((COSTOPP * @porcentaje) / 100)," & CanDecimales & ")," _
            & "  COSTOANTERIOR  = COSTOANTERIOR + round(((COSTOANTERIOR * @porcentaje) / 100)," & CanDecimales & ")," _
            & "  ULTIMOCOSTO  = ULTIMOCOSTO + round(((ULTIMOCOSTO * @porcentaje) / 100)," & CanDecimales & ") FROM LINEA L, RUBRO R, PRODUCTOS P WHERE P.CODEMPRESA = " & CodEmpresa _
            & " AND P.CODLINEA = L.CODLINEA AND P.CODRUBRO = R.CODRUBRO "
            If CondicionMoneda <> "" Then
                sql += CondicionMoneda
            End If
            If condiciones <> "" Then
                sql += condiciones
            End If
            comando.CommandText = sql
            comando.ExecuteNonQuery()

            ' The count joins PRECIO, but the UPDATE does not. Fragments that reference PC
            ' therefore break the UPDATE, while fragments that reference only P, L and R work in
            ' both.
            sql2 = "SELECT count(*) as CONTAR FROM LINEA L, RUBRO R, PRODUCTOS P, PRECIO PC  WHERE PC.CODEMPRESA = " & CodEmpresa & " AND PC.CODPRODUCTO = P.CODPRODUCTO AND P.CODLINEA = L.CODLINEA AND P.CODRUBRO = R.CODRUBRO "
            If CondicionMoneda <> "" Then
                sql2 += CondicionMoneda
            End If
            If condiciones <> "" Then
                sql2 += condiciones
            End If
            ' The commit happens before counting, so contar's separate connection reads the
            ' already committed costs.
            tr.Commit()
            dr2 = contar(sql2)
            While dr2.Read()
                codA = dr2("CONTAR")
            End While
            dr2.Close()
            Return codA
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                tr.Rollback("actualiza")
            Catch exRoll As SqlException
                If tr.Connection IsNot Nothing Then
                    Return 1000000001
                End If
            End Try
            Return 1000000001
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
    End Function
    ''' <summary>
    ''' Converts product costs to another currency by multiplying all three cost columns by
    ''' CambioDirecto and setting CODMONEDA to codmoneda2. The count of matching price rows is taken
    ''' first, on a separate connection, and returned.
    ''' </summary>
    Public Function actualizaCostoCambioDirecto(ByVal CodEmpresa As Long, ByVal CambioDirecto As String, ByVal CanDecimales As Integer, ByVal codmoneda1 As Long, ByVal codmoneda2 As Long, Optional ByVal CondicionMoneda As String = "", Optional ByVal condiciones As String = "") As Long
        Dim codA As Long
        ser = New BD.ABD
        cnn = ser.Abrir

        ser = New BD.ABD
        cnn2 = ser.Abrir

        Dim comando As SqlCommand = cnn.CreateCommand
        Dim tr As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "actualiza")

        comando.Connection = cnn
        comando.Transaction = tr
        b = Date.Parse(Now, formato)
        strFecha = b
        Try
            sql2 = "SELECT count(*) as CONTAR FROM LINEA L, RUBRO R, PRODUCTOS P, PRECIO PC  WHERE PC.CODEMPRESA = " & CodEmpresa & " AND PC.CODPRODUCTO = P.CODPRODUCTO AND P.CODLINEA = L.CODLINEA AND P.CODRUBRO = R.CODRUBRO "
            If CondicionMoneda <> "" Then
                sql2 += CondicionMoneda
            End If
            If condiciones <> "" Then
                sql2 += condiciones
            End If
            ' The count runs before the update and outside its transaction, so it reflects the
            ' data as it stood before conversion.
            dr2 = contar(sql2)
            While dr2.Read()
                codA = dr2("CONTAR")
            End While
            dr2.Close()

            comando.Parameters.AddWithValue("@cambio", Decimal.Parse(CambioDirecto, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture))
            ' For example, with CambioDirecto 7300 and 0 decimals, a cost of 1.5 becomes
            ' round(10950, 0) = 10950. All three columns use the same factor.
            Me.sql = "UPDATE PRODUCTOS SET  COSTOPP  = round(COSTOPP * @cambio," & CanDecimales & "), " _
            & " ULTIMOCOSTO  = round(ULTIMOCOSTO * @cambio," & CanDecimales & "), " _
            & " COSTOANTERIOR  = round(COSTOANTERIOR * @cambio," & CanDecimales & "), CODMONEDA = " & codmoneda2 & " " _
            & "FROM LINEA L, RUBRO R, PRODUCTOS P WHERE P.CODEMPRESA = " & CodEmpresa _
            & " AND P.CODLINEA = L.CODLINEA AND P.CODRUBRO = R.CODRUBRO "

            ' These fragments must also fit the FROM list here, which has only the aliases L, R
            ' and P.
            If CondicionMoneda <> "" Then
                sql += CondicionMoneda
            End If
            If condiciones <> "" Then
                sql += condiciones
            End If
            comando.CommandText = sql
            comando.ExecuteNonQuery()
            ' Nothing is audited here. A successful call returns the count taken before the
            ' update.
            tr.Commit()
            Return codA
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                tr.Rollback("actualiza")
            Catch exRoll As SqlException
                If tr.Connection IsNot Nothing Then
                    Return 1000000001
                End If
            End Try
            Return 1000000001
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
    End Function
End Class
