' Stand-in for the student-records SOAP service, so that the library can be run and tested here.
' Start: dotnet run --project stubs/ServicioZALTANO -- http://127.0.0.1:8089/
Module Program
    Sub Main(args As String())
        Dim prefijo As String = If(args.Length > 0, args(0), "http://127.0.0.1:8089/")
        Dim servidor As New Servidor(prefijo)
        servidor.Iniciar()
        Console.WriteLine("Servicio de prueba escuchando en " & prefijo)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
