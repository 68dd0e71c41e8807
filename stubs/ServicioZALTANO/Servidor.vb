' Stand-in for the student-records SOAP service: answers the SOAP 1.2 calls of cServicioZALTANO from
' the data in datos.xml, whose changes live in memory for as long as the process runs.
Public Class Servidor

    Private Shared ReadOnly soap As XNamespace = "http://www.w3.org/2003/05/soap-envelope"
    Private Shared ReadOnly servicio As XNamespace = "http://servicios.example/"
    Private Shared ReadOnly rutas As String() = {"/swprocesos/swProcesos.asmx", "/swprocesosprueba/swProcesos.asmx"}

    Private ReadOnly listener As New HttpListener()
    Private ReadOnly datos As XElement = XElement.Load(Path.Combine(AppContext.BaseDirectory, "datos.xml"))

    Public Sub New(prefijo As String)
        listener.Prefixes.Add(prefijo)
    End Sub

    ''' <summary>
    ''' Starts listening and serves one request at a time on a background thread.
    ''' </summary>
    Public Sub Iniciar()
        listener.Start()
        Dim hilo As New Thread(AddressOf Servir) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Private Sub Servir()
        Do
            Dim contexto As HttpListenerContext = listener.GetContext()
            Dim respuesta As HttpListenerResponse = contexto.Response
            If contexto.Request.HttpMethod <> "POST" OrElse Not rutas.Contains(contexto.Request.Url.AbsolutePath) Then
                respuesta.StatusCode = 404
            Else
                Dim contenido As XElement
                Try
                    Dim llamada As XElement = XDocument.Load(contexto.Request.InputStream).Root.Element(soap + "Body").Elements().First()
                    Dim metodo As String = llamada.Name.LocalName
                    Dim parametros = llamada.Elements().ToDictionary(Function(e) e.Name.LocalName, Function(e) e.Value)
                    contenido = New XElement(servicio + (metodo & "Response"), New XElement(servicio + (metodo & "Result"), Atender(metodo, parametros)))
                Catch ex As Exception
                    respuesta.StatusCode = 500
                    contenido = New XElement(soap + "Fault",
                        New XElement(soap + "Code", New XElement(soap + "Value", "soap12:Sender")),
                        New XElement(soap + "Reason", New XElement(soap + "Text", New XAttribute(XNamespace.Xml + "lang", "es"), ex.Message)))
                End Try
                respuesta.ContentType = "text/xml; charset=utf-8"
                Dim sobre As New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap12", soap.NamespaceName), New XElement(soap + "Body", contenido))
                sobre.Save(respuesta.OutputStream)
            End If
            respuesta.Close()
        Loop
    End Sub

    ''' <summary>
    ''' Carries out one call and returns its result text: XML, OK, or ERROR: and the reason. An
    ''' unknown method or a missing parameter throws, and the caller answers a fault.
    ''' </summary>
    Private Function Atender(metodo As String, p As Dictionary(Of String, String)) As String
        Dim cveUnica As String = p.GetValueOrDefault("cve_unica")
        Dim alumno As XElement = datos.<alumnos>.<alumno>.FirstOrDefault(Function(a) a.@cve_unica = cveUnica AndAlso a.@facultad = p("facultad"))
        Dim inscripciones = datos.<inscripciones>.<inscripcion>.Where(Function(i) i.@cve_unica = cveUnica)
        Select Case metodo
            Case "EstatusAlumno"
                If alumno Is Nothing Then Return NoEncontrado(p)
                Return <alumno><%= Campos(alumno) %><grupos><%= From i In inscripciones Select <idGrupo><%= i.@idGrupo %></idGrupo> %></grupos></alumno>.ToString()
            Case "AltaAlumno"
                Dim grupo As XElement = datos.<grupos>.<grupo>.FirstOrDefault(Function(g) g.@idGrupo = p("idGrupo") AndAlso g.@facultad = p("facultad"))
                If alumno Is Nothing Then Return NoEncontrado(p)
                If grupo Is Nothing Then Return "ERROR: el grupo " & p("idGrupo") & " no es de la facultad " & p("facultad")
                If inscripciones.Any(Function(i) i.@idGrupo = p("idGrupo")) Then Return "ERROR: el alumno ya está inscrito en el grupo " & p("idGrupo")
                If Lugares(grupo) = 0 Then Return "ERROR: el grupo " & p("idGrupo") & " está lleno"
                datos.<inscripciones>.First().Add(<inscripcion cve_unica=<%= p("cve_unica") %> idGrupo=<%= p("idGrupo") %>/>)
                Return "OK"
            Case "BajaAlumno"
                Dim inscripcion As XElement = inscripciones.FirstOrDefault(Function(i) i.@idGrupo = p("idGrupo"))
                If inscripcion Is Nothing Then Return "ERROR: el alumno no está inscrito en el grupo " & p("idGrupo")
                inscripcion.Remove()
                Return "OK"
            Case "GruposDisponibles"
                If alumno Is Nothing Then Return NoEncontrado(p)
                Return <grupos><%= From g In datos.<grupos>.<grupo> Let libres = Lugares(g)
                                   Where g.@facultad = p("facultad") AndAlso libres > 0 AndAlso Not inscripciones.Any(Function(i) i.@idGrupo = g.@idGrupo)
                                   Select <grupo><idGrupo><%= g.@idGrupo %></idGrupo><cve_mat><%= g.@cve_mat %></cve_mat><lugares><%= libres %></lugares></grupo> %></grupos>.ToString()
            Case "Kardex"
                Return <Kardex><%= From r In datos.<kardex>.<registro>
                                   Where r.@facultad = p("facultad") AndAlso r.@cic_esc = p("ciclo") AndAlso (cveUnica Is Nothing OrElse r.@cve_unica = cveUnica)
                                   Select <registro><%= Campos(r) %></registro> %></Kardex>.ToString()
        End Select
        Throw New ArgumentException("Método desconocido: " & metodo)
    End Function

    Private Function Lugares(grupo As XElement) As Integer
        Return CInt(grupo.@cupo) - datos.<inscripciones>.<inscripcion>.Count(Function(i) i.@idGrupo = grupo.@idGrupo)
    End Function

    Private Shared Function Campos(elemento As XElement) As IEnumerable(Of XElement)
        Return elemento.Attributes().Select(Function(a) New XElement(a.Name, a.Value))
    End Function

    Private Shared Function NoEncontrado(p As Dictionary(Of String, String)) As String
        Return "ERROR: el alumno " & p("cve_unica") & " no existe en la facultad " & p("facultad")
    End Function
End Class
