''' <summary>
''' Starts the stand-in of the service on a free loopback port and points the library at it.
''' </summary>
Public Class ServicioFixture
    Public ReadOnly Direccion As String

    Public Sub New()
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Direccion = "http://127.0.0.1:" & CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        ' HttpListener prefixes must end with a slash, while Direccion keeps none so that the
        ' tests can append paths to it.
        Call New Servidor(Direccion & "/").Iniciar()
        Environment.SetEnvironmentVariable("ZALTANO_SERVIDOR", Direccion)
    End Sub
End Class

''' <summary>
''' Each call through cServicioZALTANO against the stand-in. Tests that change enrolments use
''' students of their own.
''' </summary>
Public Class cServicioZALTANOTests
    Implements IClassFixture(Of ServicioFixture)

    Private ReadOnly fixture As ServicioFixture
    Private ReadOnly servicio As New cServicioZALTANO(True)

    Public Sub New(fixture As ServicioFixture)
        Me.fixture = fixture
    End Sub

    ' The result text arrives entity-encoded; this reads it as XML.
    Private Shared Function Leer(resultado As String) As XElement
        Return XElement.Parse(WebUtility.HtmlDecode(resultado))
    End Function

    <Fact>
    Public Sub EstatusAlumnoDaElEstatusYLosGrupos()
        Dim alumno As XElement = Leer(servicio.EstatusAlumno("200001", "ING"))
        Assert.Equal("INSCRITO", alumno.<estatus>.Value)
        Assert.Equal({"501"}, alumno.<grupos>.<idGrupo>.Select(Function(g) g.Value))
    End Sub

    <Fact>
    Public Sub AltaAlumnoInscribeEnElGrupo()
        Assert.Equal("OK", servicio.AltaAlumno("200002", "ING", 502))
        Assert.Contains("502", Leer(servicio.EstatusAlumno("200002", "ING")).<grupos>.<idGrupo>.Select(Function(g) g.Value))
    End Sub

    <Fact>
    Public Sub BajaAlumnoQuitaDelGrupo()
        Assert.Equal("OK", servicio.BajaAlumno("200003", "ING", 502))
        Assert.Empty(Leer(servicio.EstatusAlumno("200003", "ING")).<grupos>.<idGrupo>)
    End Sub

    <Fact>
    Public Sub GruposDisponiblesDaLosGruposConLugar()
        ' Only the faculty's groups with a free place that 200001 has not joined are listed, and
        ' the Alta and Baja tests may change group 502's count before this runs.
        Assert.Equal({"502"}, Leer(servicio.GruposDisponibles("200001", "ING")).<grupo>.<idGrupo>.Select(Function(g) g.Value))
    End Sub

    <Fact>
    Public Sub KardexV1DaElCicloDeTodosODeUnAlumno()
        Assert.Equal({"200001", "200001", "200002"}, Leer(servicio.KardexV1("ING", "2025-1", Nothing)).<registro>.<cve_unica>.Select(Function(c) c.Value))
        Assert.Equal({"200001", "200001"}, Leer(servicio.KardexV1("ING", "2025-1", "200001")).<registro>.<cve_unica>.Select(Function(c) c.Value))
    End Sub

    <Fact>
    Public Sub PruebaEligeElEndpoint()
        Dim produccion As New cServicioZALTANO(False)
        Assert.Equal(fixture.Direccion & "/swprocesosprueba/swProcesos.asmx", servicio.CreateSOAPWebRequest("EstatusAlumno").RequestUri.AbsoluteUri)
        Assert.Equal(fixture.Direccion & "/swprocesos/swProcesos.asmx", produccion.CreateSOAPWebRequest("EstatusAlumno").RequestUri.AbsoluteUri)
        Assert.Equal("INSCRITO", Leer(produccion.EstatusAlumno("200001", "ING")).<estatus>.Value)
    End Sub

    <Fact>
    Public Sub UnEstadoHttpDeErrorLlegaComoWebException()
        Environment.SetEnvironmentVariable("ZALTANO_SERVIDOR", fixture.Direccion & "/otro")
        Try
            Dim ex As WebException = Assert.Throws(Of WebException)(Function() servicio.EstatusAlumno("200001", "ING"))
            Assert.Equal(HttpStatusCode.NotFound, CType(ex.Response, HttpWebResponse).StatusCode)
        Finally
            Environment.SetEnvironmentVariable("ZALTANO_SERVIDOR", fixture.Direccion)
        End Try
    End Sub
End Class

Public Class CleanInvalidXmlCharsTests
    <Fact>
    Public Sub GuardaLoQueXmlPermiteYQuitaLoDemas()
        ' ChrW(&H201C) is the opening quotation mark, which VB would read as the end of a string.
        Dim validos As String = vbTab & "Año €ő" & ChrW(&H201C) & Char.ConvertFromUtf32(&H1F600)
        ' U+0001 and U+0010 are outside the characters XML 1.0 allows, while the tab, the letters
        ' and the surrogate pair of U+1F600 are allowed and must stay.
        Assert.Equal(validos, cServicioZALTANO.CleanInvalidXmlChars(ChrW(1) & validos & ChrW(&H10)))
    End Sub
End Class
