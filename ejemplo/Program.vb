' Calls one method of cServicioZALTANO on the test endpoint and prints what it returns:
' dotnet run --project ejemplo -- <Método> <arguments>
Module Program
    Sub Main(args As String())
        Dim servicio As New cServicioZALTANO(True)
        Select Case args(0)
            Case "EstatusAlumno" : Console.WriteLine(servicio.EstatusAlumno(args(1), args(2)))
            Case "AltaAlumno" : Console.WriteLine(servicio.AltaAlumno(args(1), args(2), CLng(args(3))))
            Case "BajaAlumno" : Console.WriteLine(servicio.BajaAlumno(args(1), args(2), CLng(args(3))))
            Case "GruposDisponibles" : Console.WriteLine(servicio.GruposDisponibles(args(1), args(2)))
            Case "KardexV1" : Console.WriteLine(servicio.KardexV1(args(1), args(2), If(args.Length > 3, args(3), Nothing)))
        End Select
    End Sub
End Module
