' Does the caller's part: ejemplo.exe <job> [its arguments...] calls that job of ActualizacionPrecio
' in the es-PY culture and prints what it returns (for contar, the count its reader gives).
Module Ejemplo
    Sub Main(ByVal args() As String)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-PY")
        Dim argumentos(args.Length - 2) As Object
        Array.Copy(args, 1, argumentos, 0, argumentos.Length)
        Dim resultado = CallByName(New ActualizacionPrecio, args(0), CallType.Method, argumentos)
        If TypeOf resultado Is IDataReader AndAlso resultado.Read() Then resultado = resultado(0)
        Console.WriteLine(resultado)
    End Sub
End Module
