' Calls operations of a SOAP 1.2 web service over HTTP POST and returns each operation's result as
' raw text. Every public operation follows the same path: it sets process-wide TLS 1.2 and turns
' off Expect: 100-continue, then gets a prepared request from CreateSOAPWebRequest. It fills a
' fixed envelope with escaped arguments, sends it, reads the whole response and cuts out the
' Result element's content by string search. The constructor's flag picks the test or production
' endpoint for every call, and network failures reach the caller as exceptions.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class cServicioZALTANO

    ''' <summary>
    ''' GetServiceResult is only a read-only view of this public field, which starts as "Not
    ''' defined" and can also be overwritten directly by callers.
    ''' </summary>
    Public ServiceResult As String = "Not defined"
    Public ReadOnly Property GetServiceResult() As String
        Get
            Return ServiceResult
        End Get
    End Property

    ''' <summary>
    ''' Set once in the constructor and read by CreateSOAPWebRequest on each request: True targets
    ''' the swprocesosprueba path, False the swprocesos path, on the same server.
    ''' </summary>
    Private prueba As Boolean

    Public Sub New(ByVal _prueba As Boolean)
        prueba = _prueba

    End Sub
    ''' <summary>
    ''' Builds but does not send the request; the caller writes the body to its request stream and
    ''' then calls GetResponse. metodo is appended to the service namespace for the SOAPAction
    ''' header, so it must match the envelope's operation element, e.g. "AltaAlumno".
    ''' </summary>
    Public Function CreateSOAPWebRequest(ByVal metodo As String) As HttpWebRequest
        'Making Web Request
        Dim Req As HttpWebRequest
        ' ZALTANO_SERVIDOR (scheme, host and port), when set, takes the place of the service's host.
        Dim servidor As String = If(Environment.GetEnvironmentVariable("ZALTANO_SERVIDOR"), "https://servicios.example")
        ' If() uses the default only when the variable is unset (Nothing); a set value is prefixed
        ' verbatim, so a trailing slash yields a double slash in the path.
        If prueba = True Then
            Req = DirectCast(WebRequest.Create(servidor & "/swprocesosprueba/swProcesos.asmx"), HttpWebRequest)
        Else
            Req = DirectCast(WebRequest.Create(servidor & "/swprocesos/swProcesos.asmx"), HttpWebRequest)
        End If

        Req.Headers.Add("SOAPAction:http://servicios.example/" & metodo)
        Req.ContentType = "text/xml;charset=""utf-8"" "
        Req.Accept = "text/xml"
        Req.Method = "POST"
        Return Req

    End Function
    ''' <summary>
    ''' Removes, rather than replaces, each character outside the allowed set: "a" &amp; ChrW(1)
    ''' &amp; "b" becomes "ab", and ChrW(&amp;HFFFE) disappears, while tab, line feed and carriage
    ''' return stay. Nothing makes Regex.Replace throw ArgumentNullException.
    ''' </summary>
    Public Shared Function CleanInvalidXmlChars(Text As String) As String
        ' From xml spec valid chars: 
        ' #x9 | #xA | #xD | [#x20-#xD7FF] | [#xE000-#xFFFD] | [#x10000-#x10FFFF] 
        ' any Unicode character, excluding the surrogate blocks, FFFE, and FFFF. 
        ' In a .NET string, [#x10000-#x10FFFF] stands as surrogate pairs, hence \uD800-\uDFFF.
        Dim re As String = "[^\x09\x0A\x0D\x20-\uD7FF\uE000-\uFFFD\uD800-\uDFFF]"
        Return System.Text.RegularExpressions.Regex.Replace(Text, re, "")
    End Function
    ''' <summary>
    ''' Returns the text between the EstatusAlumnoResult tags without XML-unescaping it, so entities
    ''' such as &amp;lt; come back as written.
    ''' </summary>
    Public Function EstatusAlumno(cve_unica As String, facultad As String) As String


        ' These ServicePointManager settings are global to the application domain and affect every
        ' later HttpWebRequest. They are set before the request is created so its connection uses
        ' them.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        System.Net.ServicePointManager.Expect100Continue = False

        Dim metodoSOP As String = "EstatusAlumno"
        Dim soapRequest As HttpWebRequest = CreateSOAPWebRequest(metodoSOP)
        Dim SOAPReqBody As New XmlDocument()

        ' SecurityElement.Escape turns <, >, &, quotes and apostrophes into entities, so argument
        ' text cannot alter the envelope; LoadXml throws XmlException if the result is not well
        ' formed.
        SOAPReqBody.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?>
<soap12:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope"">
                                  <soap12:Body>
                                    <EstatusAlumno xmlns = ""http://servicios.example/"">
                                      <cve_unica>" & System.Security.SecurityElement.Escape(cve_unica) & "</cve_unica>
                                      <facultad>" & System.Security.SecurityElement.Escape(facultad) & "</facultad>
                                    </EstatusAlumno>
                                  </soap12:Body>
                                </soap12:Envelope>")


        ' Disposing the stream completes the body, so GetResponse must come after this block; it
        ' throws WebException for a non-success status such as HTTP 500.
        Using SOAPReqStream As Stream = soapRequest.GetRequestStream()
            SOAPReqBody.Save(SOAPReqStream)
        End Using

        Using SOAPResponse As WebResponse = soapRequest.GetResponse()

            Using SOAPResStream As StreamReader = New StreamReader(SOAPResponse.GetResponseStream())
                Dim SOAPResult As String = SOAPResStream.ReadToEnd()

                Dim start As Integer = SOAPResult.IndexOf("EstatusAlumnoResult")
                Dim fin As Integer = SOAPResult.IndexOf("/EstatusAlumnoResult")

                ' The tag name has 19 characters, so start + 20 skips it and the >; fin points at
                ' the slash, so the length stops before the <. For
                ' "<EstatusAlumnoResult>OK</EstatusAlumnoResult>", start = 1 and fin = 24, giving
                ' Substring(21, 2) = "OK". A missing tag leaves both at -1 and Substring throws
                ' ArgumentOutOfRangeException.
                SOAPResult = SOAPResult.Substring(start + 20, fin - (start + 21))


                Return SOAPResult
            End Using
        End Using

    End Function
    ''' <summary>
    ''' Same request and extraction path as EstatusAlumno, with idGrupo added as its Long.ToString
    ''' text.
    ''' </summary>
    Public Function AltaAlumno(cve_unica As String, facultad As String, idGrupo As Long) As String


        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        System.Net.ServicePointManager.Expect100Continue = False

        Dim metodoSOP As String = "AltaAlumno"
        Dim soapRequest As HttpWebRequest = CreateSOAPWebRequest(metodoSOP)
        Dim SOAPReqBody As New XmlDocument()

        SOAPReqBody.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?>
                            <soap12:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope"">
                              <soap12:Body>
                                <AltaAlumno xmlns=""http://servicios.example/"">
                                  <cve_unica>" & System.Security.SecurityElement.Escape(cve_unica) & "</cve_unica>
                                  <facultad>" & System.Security.SecurityElement.Escape(facultad) & "</facultad>
                                  <idGrupo>" & idGrupo.ToString & "</idGrupo>
                                </AltaAlumno>
                              </soap12:Body>
                            </soap12:Envelope>")


        Using SOAPReqStream As Stream = soapRequest.GetRequestStream()
            SOAPReqBody.Save(SOAPReqStream)
        End Using

        Using SOAPResponse As WebResponse = soapRequest.GetResponse()

            Using SOAPResStream As StreamReader = New StreamReader(SOAPResponse.GetResponseStream())
                Dim SOAPResult As String = SOAPResStream.ReadToEnd()

                Dim start As Integer = SOAPResult.IndexOf("AltaAlumnoResult")
                Dim fin As Integer = SOAPResult.IndexOf("/AltaAlumnoResult")

                ' AltaAlumnoResult has 16 characters, hence offsets 17 and 18: start + 17 is the
                ' first content character and fin - 1 is the closing tag's <.
                SOAPResult = SOAPResult.Substring(start + 17, fin - (start + 18))


                Return SOAPResult
            End Using
        End Using

    End Function
    ''' <summary>
    ''' Mirrors AltaAlumno for the BajaAlumno operation, with the same three elements.
    ''' </summary>
    Public Function BajaAlumno(cve_unica As String, facultad As String, idGrupo As Long) As String


        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        System.Net.ServicePointManager.Expect100Continue = False

        Dim metodoSOP As String = "BajaAlumno"
        Dim soapRequest As HttpWebRequest = CreateSOAPWebRequest(metodoSOP)
        Dim SOAPReqBody As New XmlDocument()

        SOAPReqBody.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?>
                                <soap12:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope"">
                                  <soap12:Body>
                                    <BajaAlumno xmlns = ""http://servicios.example/"">
                                      <cve_unica>" & System.Security.SecurityElement.Escape(cve_unica) & "</cve_unica>
                                      <facultad>" & System.Security.SecurityElement.Escape(facultad) & "</facultad>
                                      <idGrupo>" & idGrupo.ToString() & "</idGrupo>
                                    </BajaAlumno>
                                  </soap12:Body>
                                </soap12:Envelope>")


        Using SOAPReqStream As Stream = soapRequest.GetRequestStream()
            SOAPReqBody.Save(SOAPReqStream)
        End Using

        Using SOAPResponse As WebResponse = soapRequest.GetResponse()

            Using SOAPResStream As StreamReader = New StreamReader(SOAPResponse.GetResponseStream())
                Dim SOAPResult As String = SOAPResStream.ReadToEnd()

                Dim start As Integer = SOAPResult.IndexOf("BajaAlumnoResult")
                Dim fin As Integer = SOAPResult.IndexOf("/BajaAlumnoResult")

                SOAPResult = SOAPResult.Substring(start + 17, fin - (start + 18))


                Return SOAPResult
            End Using
        End Using

    End Function
    ''' <summary>
    ''' Same path as EstatusAlumno for the GruposDisponibles operation.
    ''' </summary>
    Public Function GruposDisponibles(cve_unica As String, facultad As String) As String


        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        System.Net.ServicePointManager.Expect100Continue = False

        Dim metodoSOP As String = "GruposDisponibles"
        Dim soapRequest As HttpWebRequest = CreateSOAPWebRequest(metodoSOP)
        Dim SOAPReqBody As New XmlDocument()

        SOAPReqBody.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?>
                                    <soap12:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope"" >
                                      <soap12:Body>
                                        <GruposDisponibles xmlns = ""http://servicios.example/"">
                                          <cve_unica>" & System.Security.SecurityElement.Escape(cve_unica) & "</cve_unica>
                                          <facultad>" & System.Security.SecurityElement.Escape(facultad) & "</facultad>
                                        </GruposDisponibles>
                                      </soap12:Body>
                                    </soap12:Envelope>")


        Using SOAPReqStream As Stream = soapRequest.GetRequestStream()
            SOAPReqBody.Save(SOAPReqStream)
        End Using

        Using SOAPResponse As WebResponse = soapRequest.GetResponse()

            Using SOAPResStream As StreamReader = New StreamReader(SOAPResponse.GetResponseStream())
                Dim SOAPResult As String = SOAPResStream.ReadToEnd()

                Dim start As Integer = SOAPResult.IndexOf("GruposDisponiblesResult")
                Dim fin As Integer = SOAPResult.IndexOf("/GruposDisponiblesResult")

                ' GruposDisponiblesResult has 23 characters, so content starts at start + 24 and
                ' the length fin - (start + 25) ends just before the <.
                SOAPResult = SOAPResult.Substring(start + 24, fin - (start + 25))


                Return SOAPResult
            End Using
        End Using

    End Function
    ''' <summary>
    ''' Calls the operation Kardex, not KardexV1, so both the SOAPAction and the searched Result tag
    ''' are Kardex-based; cve_unica is sent only when claveUnica is non-empty.
    ''' </summary>
    Public Function KardexV1(facultad As String, ciclo As String, claveUnica As String) As String
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        System.Net.ServicePointManager.Expect100Continue = False

        Dim metodoSOP As String = "Kardex"
        Dim soapRequest As HttpWebRequest = CreateSOAPWebRequest(metodoSOP)
        Dim SOAPReqBody As New XmlDocument()
        Try
            ' VB's = treats Nothing as equal to "", so Nothing also takes this branch and the
            ' envelope carries only facultad and ciclo.
            If claveUnica = "" Then
                SOAPReqBody.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & _
                     " <soap12:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchemainstance""" & _
                     " xmlns:xsd=""http://www.w3.org/2001/XMLSchema""" & _
                     "  xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope"" >" & vbLf & _
                     " <soap12:Body>" & vbLf & _
                     " <Kardex xmlns = ""http://servicios.example/"">" & vbLf & _
                     " <facultad>" & System.Security.SecurityElement.Escape(facultad) & "</facultad>" & vbLf & _
                     " <ciclo>" & System.Security.SecurityElement.Escape(ciclo) & "</ciclo>" & vbLf & _
                     " </Kardex>" & vbLf & _
                     "  </soap12:Body>" & vbLf & _
                     "  </soap12:Envelope>")
            Else
                SOAPReqBody.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & _
                    " <soap12:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchemainstance""" & _
                    " xmlns:xsd=""http://www.w3.org/2001/XMLSchema""" & _
                    "  xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope"" >" & vbLf & _
                    " <soap12:Body>" & vbLf & _
                    " <Kardex xmlns = ""http://servicios.example/"">" & vbLf & _
                    " <facultad>" & System.Security.SecurityElement.Escape(facultad) & "</facultad>" & vbLf & _
                    " <cve_unica>" & System.Security.SecurityElement.Escape(claveUnica) & "</cve_unica>" & vbLf & _
                    " <ciclo>" & System.Security.SecurityElement.Escape(ciclo) & "</ciclo>" & vbLf & _
                    " </Kardex>" & vbLf & _
                    "  </soap12:Body>" & vbLf & _
                    "  </soap12:Envelope>")
            End If


        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its stack trace, so a
            ' LoadXml failure reaches the caller unchanged.
            Throw
        End Try

        Using SOAPReqStream As Stream = soapRequest.GetRequestStream()
            SOAPReqBody.Save(SOAPReqStream)

        End Using

        Using SOAPResponse As WebResponse = soapRequest.GetResponse()

            Using SOAPResStream As StreamReader = New StreamReader(SOAPResponse.GetResponseStream())
                Dim SOAPResult As String = SOAPResStream.ReadToEnd()
                Dim start As Integer = SOAPResult.IndexOf("KardexResult")
                Dim fin As Integer = SOAPResult.IndexOf("/KardexResult")
                ' KardexResult has 12 characters: start + 13 skips the name and >, and fin -
                ' (start + 14) stops before the <; a missing tag makes Substring throw.
                SOAPResult = SOAPResult.Substring(start + 13, fin - (start + 14))
                Return SOAPResult
            End Using
        End Using
    End Function

End Class
