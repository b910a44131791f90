' Stand-in for SQL Server, for tests and tries: it answers on 127.0.0.1 the part of TDS that Mono's
' System.Data.SqlClient sends for these jobs and runs the statements on a SQLite file.
' Start: SqlServer.exe <port> <database file> [SQL scripts to run first]
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Module SqlServer
    Private archivo As String
    Private ReadOnly invariante As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    Sub Main(ByVal args() As String)
        Iniciar(args)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Iniciar(ByVal args() As String)
        archivo = args(1)
        Using db = Conectar()
            For Each script In args.Skip(2)
                Call New SqliteCommand(File.ReadAllText(script), db).ExecuteNonQuery()
            Next
        End Using
        Dim escucha As New TcpListener(Net.IPAddress.Loopback, CInt(args(0)))
        escucha.Start()
        Call New Threading.Thread(Sub()
                                     Do
                                         Dim cliente = escucha.AcceptTcpClient()
                                         Call New Threading.Thread(Sub() Atender(cliente)) With {.IsBackground = True}.Start()
                                     Loop
                                 End Sub) With {.IsBackground = True}.Start()
    End Sub

    Private Function Conectar() As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & archivo & ";Journal Mode=WAL;Default Timeout=10")
        db.Open()
        Return db
    End Function

    Private Function Leer(ByVal red As Stream, ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte, p = 0
        While p < n
            Dim leidos = red.Read(b, p, n - p)
            If leidos = 0 Then Throw New EndOfStreamException
            p += leidos
        End While
        Return b
    End Function

    Private Sub Atender(ByVal cliente As TcpClient)
        Dim red = cliente.GetStream()
        Dim enTransaccion = False
        Using db = Conectar()
            Try
                Do
                    Dim mensaje As New MemoryStream, cabecera() As Byte
                    Do
                        cabecera = Leer(red, 8)
                        Dim parte = Leer(red, cabecera(2) * 256 + cabecera(3) - 8)
                        mensaje.Write(parte, 0, parte.Length)
                    Loop Until (cabecera(1) And 1) = 1
                    If cabecera(1) = 3 Then Continue Do
                    If (cabecera(1) And 8) <> 0 AndAlso enTransaccion Then
                        Call New SqliteCommand("ROLLBACK", db).ExecuteNonQuery()
                        enTransaccion = False
                    End If
                    Dim r As New Lector With {.b = mensaje.ToArray}
                    Dim o As New BinaryWriter(New MemoryStream)
                    If cabecera(0) <> &H12 AndAlso cabecera(0) <> &H10 Then r.p = BitConverter.ToInt32(r.b, 0)
                    Select Case cabecera(0)
                        Case &H12
                            o.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10
                            ' Every login is answered as successful whatever user, password or
                            ' database it names, unlike SQL Server, which checks them.
                            o.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 16, 0, 1, &H74, 0, 0, 4, 3})
                            o.Write(Encoding.Unicode.GetBytes("SQL"))
                            o.Write(New Byte() {15, 0, 7, &HD0})
                            Done(o, 0, 0, 0)
                        Case 1
                            Ejecutar(o, db, r.Texto(r.b.Length - r.p), New List(Of SqliteParameter))
                        Case 3
                            r.p += 6
                            Dim sql As String = Nothing, parametros As New List(Of SqliteParameter)
                            While r.p < r.b.Length
                                Dim nombre = r.Texto(2 * r.U8())
                                r.p += 1
                                Dim valor = r.Valor()
                                If nombre <> "" Then
                                    parametros.Add(New SqliteParameter(nombre, valor))
                                ElseIf sql Is Nothing Then
                                    sql = valor
                                End If
                            End While
                            Ejecutar(o, db, sql, parametros)
                        Case &HE
                            Dim pedido = r.U16()
                            If pedido = 5 OrElse enTransaccion Then Call New SqliteCommand(If(pedido = 5, "BEGIN", If(pedido = 7, "COMMIT", "ROLLBACK")), db).ExecuteNonQuery()
                            enTransaccion = pedido = 5
                            If pedido = 5 Then
                                o.Write(New Byte() {&HE3, 11, 0, 8, 8, 1, 0, 0, 0, 0, 0, 0, 0, 0})
                            Else
                                o.Write(New Byte() {&HE3, 11, 0, If(pedido = 7, 9, 10), 0, 8, 1, 0, 0, 0, 0, 0, 0, 0})
                            End If
                            Done(o, 0, 0, 0)
                    End Select
                    Enviar(red, CType(o.BaseStream, MemoryStream).ToArray)
                Loop
            Catch ex As IOException
            End Try
        End Using
        cliente.Close()
    End Sub

    Private Sub Enviar(ByVal red As Stream, ByVal datos() As Byte)
        Dim p = 0
        Do
            Dim n = Math.Min(4088, datos.Length - p)
            red.Write(New Byte() {4, If(p + n = datos.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}, 0, 8)
            red.Write(datos, p, n)
            p += n
        Loop While p < datos.Length
    End Sub

    Private Sub Done(ByVal o As BinaryWriter, ByVal estado As Short, ByVal comando As Short, ByVal filas As Long)
        o.Write(CByte(&HFD))
        o.Write(estado)
        o.Write(comando)
        o.Write(filas)
    End Sub

    ' T-SQL's UPDATE T SET ... FROM T alias, ... becomes SQLite's UPDATE T AS alias SET ... FROM ...;
    ' NUMERIC without precision is NUMERIC(18,0), so CAST(x AS NUMERIC) rounds.
    Private Sub Ejecutar(ByVal o As BinaryWriter, ByVal db As SqliteConnection, ByVal sql As String, ByVal parametros As List(Of SqliteParameter))
        sql = Regex.Replace(sql, "CAST\(([^()]*) AS NUMERIC\)", "round($1)", RegexOptions.IgnoreCase)
        Dim m = Regex.Match(sql, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(.*?)\s+WHERE\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            Dim lista = m.Groups(3).Value.Split(","c).Select(Function(x) x.Trim).ToList
            Dim destino = lista.Find(Function(x) Regex.IsMatch(x, "^" & m.Groups(1).Value & "\s+\w+$", RegexOptions.IgnoreCase))
            If destino IsNot Nothing Then
                lista.Remove(destino)
                sql = "UPDATE " & Regex.Replace(destino, "\s+", " AS ") & " SET " & m.Groups(2).Value & If(lista.Count > 0, " FROM " & String.Join(", ", lista), "") & " WHERE " & m.Groups(4).Value
            End If
        End If
        Try
            ' The statement runs as SQLite SQL. Apart from the two rewrites above, T-SQL that
            ' SQLite does not know fails here where SQL Server would run it.
            Using cmd As New SqliteCommand(sql, db)
                cmd.Parameters.AddRange(parametros.ToArray)
                Using rd = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then Resultado(o, rd)
                    Loop While rd.NextResult()
                    Done(o, &H10, &HC5, Math.Max(rd.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            ' Every failure, whatever its cause, is sent as one error with the same fixed number
            ' and the SQLite message, unlike SQL Server, whose errors carry their own numbers.
            o.Write(CByte(&HAA))
            o.Write(CShort(14 + 2 * ex.Message.Length))
            o.Write(50000)
            o.Write(New Byte() {1, 16})
            o.Write(CShort(ex.Message.Length))
            o.Write(Encoding.Unicode.GetBytes(ex.Message))
            o.Write(New Byte() {0, 0, 0, 0, 0, 0})
            Done(o, 2, 0, 0)
        End Try
    End Sub

    ' Each column's TDS type comes from its declared SQLite type: text, NUMERIC(p,s), float or integer.
    Private Sub Resultado(ByVal o As BinaryWriter, ByVal rd As SqliteDataReader)
        Dim tipos(rd.FieldCount - 1) As Byte, escalas(rd.FieldCount - 1) As Integer
        o.Write(CByte(&H81))
        o.Write(CShort(rd.FieldCount))
        For i = 0 To rd.FieldCount - 1
            Dim declarado = rd.GetDataTypeName(i).ToUpperInvariant
            o.Write(New Byte() {0, 0, 0, 0, 1, 0})
            ' DATE and DATETIME columns go out as text, so a reader gets strings where SQL Server
            ' would give date values.
            If declarado.Contains("CHAR") OrElse declarado.Contains("TEXT") OrElse declarado.Contains("DATE") Then
                tipos(i) = &HE7
                o.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            ElseIf declarado.StartsWith("NUMERIC") OrElse declarado.StartsWith("DEC") Then
                tipos(i) = &H6C
                escalas(i) = Val(Regex.Match(declarado, "(?<=,)\s*\d+").Value)
                o.Write(New Byte() {&H6C, 17, 38, escalas(i)})
            ElseIf declarado.Contains("REAL") OrElse declarado.Contains("FLOA") OrElse declarado.Contains("DOUB") Then
                tipos(i) = &H6D
                o.Write(New Byte() {&H6D, 8})
            Else
                tipos(i) = &H26
                o.Write(New Byte() {&H26, 8})
            End If
            o.Write(CByte(rd.GetName(i).Length))
            o.Write(Encoding.Unicode.GetBytes(rd.GetName(i)))
        Next
        Dim filas = 0
        While rd.Read()
            filas += 1
            o.Write(CByte(&HD1))
            For i = 0 To rd.FieldCount - 1
                Dim v = rd.GetValue(i)
                If tipos(i) = &HE7 Then
                    Dim texto = If(IsDBNull(v), Nothing, Encoding.Unicode.GetBytes(Convert.ToString(v, invariante)))
                    o.Write(CUShort(If(texto Is Nothing, &HFFFF, texto.Length)))
                    If texto IsNot Nothing Then o.Write(texto)
                ElseIf IsDBNull(v) Then
                    o.Write(CByte(0))
                ElseIf tipos(i) = &H6C Then
                    Dim entero = CLng(Math.Round(Convert.ToDecimal(v, invariante) * CDec(10 ^ escalas(i))))
                    o.Write(New Byte() {17, If(entero < 0, 0, 1)})
                    o.Write(Math.Abs(entero))
                    o.Write(0L)
                Else
                    o.Write(CByte(8))
                    If tipos(i) = &H6D Then o.Write(Convert.ToDouble(v, invariante)) Else o.Write(Convert.ToInt64(v, invariante))
                End If
            Next
        End While
        Done(o, &H11, &HC1, filas)
    End Sub

    Private Class Lector
        Public b() As Byte, p As Integer

        Public Function U8() As Byte
            p += 1
            Return b(p - 1)
        End Function

        Public Function U16() As Integer
            p += 2
            Return BitConverter.ToUInt16(b, p - 2)
        End Function

        Public Function Texto(ByVal n As Integer) As String
            p += n
            Return Encoding.Unicode.GetString(b, p - n, n)
        End Function

        ' One RPC parameter value, as SQLite binds it: NVARCHAR (PLP when max), NUMERIC, FLTN, DATETIME, INTN, BIT.
        Public Function Valor() As Object
            Dim tipo = U8()
            If tipo = &HE7 Then
                Dim maximo = U16()
                p += 5
                If maximo < &HFFFF Then
                    Dim largo = U16()
                    Return If(largo = &HFFFF, DBNull.Value, Texto(largo))
                End If
                p += 8
                Dim s = ""
                Do
                    p += 4
                    If BitConverter.ToInt32(b, p - 4) = 0 Then Return s
                    s &= Texto(BitConverter.ToInt32(b, p - 4))
                Loop
            End If
            p += 1
            Dim escala = 0
            If tipo = &H6C OrElse tipo = &H6A Then
                p += 1
                escala = U8()
            End If
            Dim n = U8()
            p += n
            If n = 0 Then Return DBNull.Value
            Select Case tipo
                Case &H6C, &H6A
                    ' Decimal parameters are bound as Double and so carry its rounding, where SQL
                    ' Server keeps the exact decimal.
                    Return CDbl(New Decimal(BitConverter.ToInt32(b, p - n + 1), BitConverter.ToInt32(b, p - n + 5), BitConverter.ToInt32(b, p - n + 9), b(p - n) = 0, escala))
                Case &H6D
                    Return If(n = 4, BitConverter.ToSingle(b, p - 4), BitConverter.ToDouble(b, p - 8))
                Case &H6F
                    ' A DATETIME parameter is bound as this text rather than as a date, so
                    ' comparisons and arithmetic on it follow SQLite's handling of strings.
                    Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, p - 8)).AddMilliseconds(BitConverter.ToUInt32(b, p - 4) / 0.3).ToString("yyyy-MM-dd HH:mm:ss.fff", invariante)
            End Select
            Select Case n
                Case 2 : Return BitConverter.ToInt16(b, p - 2)
                Case 4 : Return BitConverter.ToInt32(b, p - 4)
                Case 8 : Return BitConverter.ToInt64(b, p - 8)
            End Select
            Return b(p - 1)
        End Function
    End Class
End Module
