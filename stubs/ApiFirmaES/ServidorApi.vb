' Stand-in for the e-invoicing signing REST API that SignES calls, which can't be had here.
' It answers only the calls SignES makes, on the routes listed in the README, and keeps what it
' is sent in memory while it runs.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Threading

Module Programa
    ''' <summary>
    ''' The argument is the address to listen on, ending in "/", e.g. http://127.0.0.1:8090/
    ''' </summary>
    Sub Main(args As String())
        Dim servidor As New ServidorApi(args(0))
        servidor.Iniciar()
        Console.WriteLine("ApiFirmaES escuchando en " & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

Public Class ServidorApi
    Private ReadOnly Escucha As New HttpListener
    Private ReadOnly Tokens As New HashSet(Of String)
    Private Contribuyente As JsonObject
    Private UltimoFirmante As String
    Private ReadOnly Firmantes As New Dictionary(Of String, JsonObject)
    Private ReadOnly Clientes As New Dictionary(Of String, JsonObject)
    ' In the order received: each invoice's hash is chained on the previous one's.
    Private ReadOnly Facturas As New List(Of JsonObject)
    Private ReadOnly Exportaciones As New Dictionary(Of String, JsonObject)

    Public Sub New(prefijo As String)
        Escucha.Prefixes.Add(prefijo)
    End Sub

    Public Sub Iniciar()
        Escucha.Start()
        Dim hilo As New Thread(AddressOf Atender) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Private Sub Atender()
        While Escucha.IsListening
            Dim contexto = Escucha.GetContext()
            Try
                Responder(contexto)
            Catch ex As Exception
                Enviar(contexto, 500, Errores(ex.Message))
            End Try
        End While
    End Sub

    Private Sub Responder(c As HttpListenerContext)
        Dim cuerpo = New StreamReader(c.Request.InputStream).ReadToEnd()
        Dim partes = c.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim recurso = c.Request.HttpMethod & " " & partes(0)
        Dim id = If(partes.Length > 1, partes(1), "")
        Dim consulta = c.Request.QueryString

        If recurso = "POST token" Then
            Dim credenciales = LeerObjeto(cuerpo)
            If credenciales Is Nothing OrElse Texto(credenciales, "client_id") = "" OrElse Texto(credenciales, "client_secret") = "" Then
                Enviar(c, 400, Errores("client_id and client_secret required"))
                Return
            End If
            Dim token = Convert.ToHexString(RandomNumberGenerator.GetBytes(24)).ToLower()
            Tokens.Add(token)
            Enviar(c, 200, New JsonObject From {{"access_token", token}, {"token_type", "bearer"}, {"expires_in", 3600}, {"scheme", "bearer"}})
            Return
        End If

        Dim autorizacion = c.Request.Headers("Authorization")
        If autorizacion Is Nothing OrElse Not autorizacion.StartsWith("Bearer ") OrElse Not Tokens.Contains(autorizacion.Substring(7)) Then
            Enviar(c, 401, Errores("unauthorized"))
            Return
        End If

        Dim enviado = LeerObjeto(cuerpo)
        Select Case recurso
            Case "PUT taxpayer"
                If enviado Is Nothing Then Enviar(c, 400, Errores("taxpayer required")) : Return
                enviado("territory") = Territorio(Texto(enviado, "postal_code"))
                Contribuyente = enviado
                Enviar(c, 200, Contribuyente)
            Case "PUT signers"
                Firmantes(id) = New JsonObject From {{"id", id}, {"certificate", Nothing}, {"created_at", Date.UtcNow.ToString("o")}}
                UltimoFirmante = id
                Enviar(c, 200, Firmantes(id))
            Case "PUT clients"
                Clientes(id) = New JsonObject From {{"id", id}, {"signer", UltimoFirmante}, {"created_at", Date.UtcNow.ToString("o")}}
                Enviar(c, 200, Clientes(id))
            Case "GET software"
                Enviar(c, 200, New JsonObject From {{"name", "ApiFirmaES"}, {"version", "1.0"}, {"company", Contribuyente?.DeepClone()}})
            Case "PUT invoices"
                If enviado Is Nothing Then Enviar(c, 400, Errores("invoice required")) : Return
                Facturas.RemoveAll(Function(f) Texto(f, "id") = id)
                Dim anterior = If(Facturas.Count = 0, "", Texto(Facturas.Last()("compliance").AsObject(), "hash"))
                Dim huella = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(anterior & cuerpo))).ToLower()
                enviado("id") = id
                enviado("compliance") = New JsonObject From {{"previous_hash", anterior}, {"hash", huella}, {"registered_at", Date.UtcNow.ToString("o")}}
                Facturas.Add(enviado)
                Enviar(c, 200, enviado)
            Case "GET invoices"
                If id = "" Then
                    Dim halladas As New JsonArray
                    For Each f In Facturas.Where(Function(x) (consulta("number") = "" OrElse Texto(x, "number") = consulta("number")) AndAlso (consulta("series") = "" OrElse Texto(x, "series") = consulta("series")))
                        halladas.Add(f.DeepClone())
                    Next
                    Enviar(c, 200, New JsonObject From {{"invoices", halladas}})
                Else
                    Dim factura = Facturas.Find(Function(f) Texto(f, "id") = id)
                    If factura Is Nothing Then Enviar(c, 404, Errores("invoice not found")) Else Enviar(c, 200, factura)
                End If
            Case "PUT exports"
                Dim desde = If(consulta("issued_at_from"), ""), hasta = If(consulta("issued_at_to"), "")
                Dim incluidas As New JsonArray
                For Each f In Facturas.Where(Function(x) (desde = "" OrElse String.CompareOrdinal(Texto(x, "issued_at"), desde) >= 0) AndAlso (hasta = "" OrElse String.CompareOrdinal(Texto(x, "issued_at"), hasta) <= 0))
                    incluidas.Add(Texto(f, "id"))
                Next
                Exportaciones(id) = New JsonObject From {{"id", id}, {"issued_at_from", desde}, {"issued_at_to", hasta}, {"requested_at", Date.UtcNow.ToString("o")}, {"invoices", incluidas}}
                Enviar(c, 200, Exportaciones(id))
            Case "GET exports"
                Dim exportacion As JsonObject = Nothing
                If Not id.EndsWith(".zip") OrElse Not Exportaciones.TryGetValue(id.Substring(0, id.Length - 4), exportacion) Then
                    Enviar(c, 404, Errores("export not found"))
                    Return
                End If
                Dim memoria As New MemoryStream
                Using zip As New ZipArchive(memoria, ZipArchiveMode.Create, True)
                    For Each idFactura In exportacion("invoices").AsArray()
                        Dim factura = Facturas.Find(Function(f) Texto(f, "id") = idFactura.ToString())
                        If factura Is Nothing Then Continue For
                        Using escritor As New StreamWriter(zip.CreateEntry(idFactura.ToString() & ".json").Open())
                            escritor.Write(factura.ToJsonString())
                        End Using
                    Next
                End Using
                Enviar(c, 200, memoria.ToArray(), "application/zip")
            Case Else
                Enviar(c, 404, Errores("no such route"))
        End Select
    End Sub

    ''' <summary>
    ''' The territory follows the province of the postal code: the three foral ones, else common.
    ''' </summary>
    Private Shared Function Territorio(codigoPostal As String) As String
        Select Case Left(codigoPostal, 2)
            Case "01" : Return "araba"
            Case "20" : Return "gipuzkoa"
            Case "48" : Return "bizkaia"
            Case Else : Return "comun"
        End Select
    End Function

    Private Shared Function LeerObjeto(cuerpo As String) As JsonObject
        Try
            Return TryCast(JsonNode.Parse(cuerpo), JsonObject)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function Texto(objeto As JsonObject, campo As String) As String
        Return If(objeto(campo)?.ToString(), "")
    End Function

    Private Shared Function Errores(mensaje As String) As JsonObject
        Return New JsonObject From {{"error", mensaje}}
    End Function

    Private Shared Sub Enviar(c As HttpListenerContext, estado As Integer, respuesta As JsonNode)
        Enviar(c, estado, Encoding.UTF8.GetBytes(respuesta.ToJsonString()), "application/json")
    End Sub

    Private Shared Sub Enviar(c As HttpListenerContext, estado As Integer, datos As Byte(), tipo As String)
        c.Response.StatusCode = estado
        c.Response.ContentType = tipo
        c.Response.OutputStream.Write(datos, 0, datos.Length)
        c.Response.Close()
    End Sub
End Class
