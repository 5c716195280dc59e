' Reads a request folder from the command line, loads a fixed-order parameter file from it, calls
' one REST endpoint chosen by the request type and reports the outcome as files in that same
' folder. Main checks the folder and calls LeerParametros, which fills the shared
' parametrosFichero. Main then calls Generar, which picks the URL, HTTP method, headers and body
' for the request type and sends them through PostApi. GenerarCorrecto, GenerarError and
' GenerarFicheroFactura write the results. LeerParametros must run before Generar, because Generar
' and PostApi read only the module-level state.
Imports System.IO
Imports System.Net
Imports RestSharp

Module ModuloGenerar
    ''' <summary>
    ''' Shared request settings, filled once by LeerParametros and then read by Generar and
    ''' GenerarFicheroFactura.
    ''' </summary>
    Public parametrosFichero As New ParametrosFichero
    ''' <summary>
    ''' Command() returns the whole command-line argument string, and all of it is used as the
    ''' working folder. Every input and output file is resolved against it.
    ''' </summary>
    Public carpetaejecucion As String = Command()
    Public CarpetaDestino As String


    Sub Main()


        ' With no argument there is no folder to write errorSIGN_es.pmg into, so the time is
        ' written to sinparametros.txt beside the executable and the process ends.
        If carpetaejecucion = "" Then
            Dim carpetadirectorio As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim strFilePath As String = Path.Combine(carpetadirectorio, "sinparametros.txt")
            File.WriteAllText(strFilePath, Now.ToLongTimeString())
            End
        End If

        Dim ficherojson As String = ""
        Try
            ficherojson = Path.Combine(carpetaejecucion, "generarSIGN_es.pmg")
            If File.Exists(ficherojson) Then
                LeerParametros(ficherojson)
                Generar()
            Else
                ' A missing request file is reported with code 788, and no HTTP call is made.
                GenerarError("788", "No se puede encontrar el fichero gererarsign_es", "")
            End If
        Catch ex As Exception
            ' Any exception escaping LeerParametros or Generar lands here. The request file is
            ' deleted, and a failed delete is ignored so that the error file is still written with
            ' code 588.
            Try
                File.Delete(ficherojson)
            Catch ex1 As Exception

            End Try
            GenerarError("588", ex.Message, ex.ToString)
            Application.Exit()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Each call overwrites errorSIGN_es.pmg. The first line holds only the code so a caller can
    ''' read it alone, followed by a labelled copy of the code, the short message and the detail.
    ''' </summary>
    Sub GenerarError(linea As String, mensaje1 As String, mensaje2 As String)
        Dim FicherodeError As String = Path.Combine(carpetaejecucion, "errorSIGN_es.pmg")
        Dim SW As New StreamWriter(FicherodeError)
        SW.WriteLine(linea)
        SW.WriteLine("Número de Error propio del programa:   " & linea)
        SW.WriteLine(mensaje1)
        SW.WriteLine(mensaje2)
        SW.Close()
    End Sub

    ''' <summary>
    ''' Writes two files: correctoSIGN_es.pmg gets the summary and correctoSIGN_es_Completo.pmg gets
    ''' the full response. An empty Completo still creates the second file, containing just a line
    ''' break.
    ''' </summary>
    Sub GenerarCorrecto(linea As String, Completo As String)
        Dim FicheroCorrecto As String = Path.Combine(carpetaejecucion, "correctoSIGN_es.pmg")
        Dim FicheroCorrectoCompleto As String = Path.Combine(carpetaejecucion, "correctoSIGN_es_Completo.pmg")

        Dim SW As New StreamWriter(FicheroCorrecto)
        SW.WriteLine(linea)
        SW.Close()

        Dim SW1 As New StreamWriter(FicheroCorrectoCompleto)
        SW1.WriteLine(Completo)
        SW1.Close()
    End Sub

    ''' <summary>
    ''' CarpetaFinal already has carpetaejecucion prefixed by LeerParametros, so the file lands
    ''' under the working folder unless the request file gave a rooted path. Only request type 10
    ''' calls this.
    ''' </summary>
    Sub GenerarFicheroFactura(Completo As String)
        Dim FicheroDestinoJson As String
        FicheroDestinoJson = parametrosFichero.CarpetaFinal & "\" & parametrosFichero.NombreFicheroDestinoJson
        Dim SW As New StreamWriter(FicheroDestinoJson)
        SW.WriteLine(Completo)
        SW.Close()
    End Sub
    ''' <summary>
    ''' Each ReadLine is tied to one field by its position, so the order of lines in the request
    ''' file is fixed: type, JSON file, server, temporary folder, final folder, token, four UUIDs
    ''' interleaved with the destination name, series, two dates and the invoice code.
    ''' </summary>
    Sub LeerParametros(Fichero As String)
        Dim linea As String
        Dim SR As StreamReader = Nothing
        Try
            SR = New StreamReader(Fichero)
            linea = SR.ReadLine  'tipo de llamada
            ' The type word is compared case-insensitively and mapped to codes 1 to 11; for
            ' example, "factura" gives 6.
            If linea.ToUpper = "TOKEN" Then
                parametrosFichero.TipoFichero = 1
            ElseIf linea.ToUpper = "CONTRIBUYENTE" Then
                parametrosFichero.TipoFichero = 2

            ElseIf linea.ToUpper = "FIRMANTE" Then
                parametrosFichero.TipoFichero = 3

            ElseIf linea.ToUpper = "CLIENTE" Then
                parametrosFichero.TipoFichero = 4

            ElseIf linea.ToUpper = "SOFTWARE" Then
                parametrosFichero.TipoFichero = 5

            ElseIf linea.ToUpper = "FACTURA" Then
                parametrosFichero.TipoFichero = 6

            ElseIf linea.ToUpper = "EXPORTACION1" Then
                parametrosFichero.TipoFichero = 7

            ElseIf linea.ToUpper = "EXPORTACION2" Then
                parametrosFichero.TipoFichero = 8
            ElseIf linea.ToUpper = "EXPORTACION3" Then
                parametrosFichero.TipoFichero = 9

            ElseIf linea.ToUpper = "FACTURARETRIEVE" Then
                parametrosFichero.TipoFichero = 10
            ElseIf linea.ToUpper = "FACTURABUSCAR" Then
                parametrosFichero.TipoFichero = 11

            Else
                ' An unknown type shows a dialog, writes an error with code "parametro" and ends
                ' the process at once.
                SR.Close()
                MsgBox("Parámetro desconocido", MsgBoxStyle.Critical)
                GenerarError("parametro", "Parámetro incorrecto", linea.ToUpper)
                Application.Exit()
                End
            End If
            linea = SR.ReadLine  ' Fichero Json
            ' In VB, Nothing compares equal to "", so a missing line also counts as empty. A name
            ' such as "factura.json" has no backslash and becomes carpetaejecucion\factura.json. A
            ' value with a backslash after its first character is kept as given.
            If linea <> "" Then
                'no esta vacio puede ser el nomnbre o la ruta completa
                If linea.IndexOf("\") > 0 Then
                    parametrosFichero.FicheroJson = linea
                Else
                    parametrosFichero.FicheroJson = Path.Combine(carpetaejecucion, linea)
                End If
            Else
                parametrosFichero.FicheroJson = ""
            End If


            linea = SR.ReadLine  'dirección servidor
            parametrosFichero.Servidor = linea

            linea = SR.ReadLine '' CarpetaTemporal
            parametrosFichero.CarpetaTemporal = Path.Combine(carpetaejecucion, linea)

            linea = SR.ReadLine  '' CarpetaFinal
            parametrosFichero.CarpetaFinal = Path.Combine(carpetaejecucion, linea)

            linea = SR.ReadLine ' Token
            parametrosFichero.Token = linea

            linea = SR.ReadLine '' uuid firmante
            parametrosFichero.UuidFirmante = linea
            ' An empty UUID is replaced with a fresh GUID. Generar writes that UUID at the top of
            ' the success file, so the caller learns the generated value.
            If parametrosFichero.UuidFirmante = "" Then parametrosFichero.UuidFirmante = System.Guid.NewGuid.ToString

            linea = SR.ReadLine '' uuid Cliente
            parametrosFichero.UuidCliente = linea
            If parametrosFichero.UuidCliente = "" Then parametrosFichero.UuidCliente = System.Guid.NewGuid.ToString
            linea = SR.ReadLine '' Nombre del Fichero de DEstino
            parametrosFichero.NombreFicheroDestinoJson = linea
            linea = SR.ReadLine '' uuid Factura
            parametrosFichero.UuidFactura = linea
            ' Same rule as the signer UUID: an empty invoice UUID becomes a new GUID.
            If parametrosFichero.UuidFactura = "" Then parametrosFichero.UuidFactura = System.Guid.NewGuid.ToString

            linea = SR.ReadLine '' uuid Exportacion
            parametrosFichero.UuidExportacion = linea
            If parametrosFichero.UuidExportacion = "" Then parametrosFichero.UuidExportacion = System.Guid.NewGuid.ToString
            linea = SR.ReadLine '' serie de las facturas
            parametrosFichero.SerieFacturas = linea
            linea = SR.ReadLine '' Fecha Desde Exportacion
            parametrosFichero.FechaInicio = linea
            linea = SR.ReadLine '' Fecha Hasta Exportacion
            parametrosFichero.FechaFin = linea
            linea = SR.ReadLine '' Codigo de la factura
            ' Trim on a missing line throws, so a request file with fewer than 15 lines ends in
            ' error 333 from the Catch below.
            parametrosFichero.CodigoFactura = linea.Trim
            SR.Close()
        Catch ex As Exception
            If SR IsNot Nothing Then SR.Close()
            GenerarError("333", ex.Message, ex.ToString)
            Application.Exit()
            End
        End Try
    End Sub
    Sub Generar()

        ' The token request is sent without Authorization. Every other call uses headersConToken with
        ' the bearer token from the request file.
        Dim headers As New List(Of Parametro) From {
            New Parametro("Content-Type", "application/json"),
            New Parametro("Connection", "keep-alive"),
            New Parametro("Accept", "application/json")
        }
        Dim headersConToken As New List(Of Parametro) From {
            New Parametro("Content-Type", "application/json"),
            New Parametro("Connection", "keep-alive"),
            New Parametro("Authorization", "Bearer " & parametrosFichero.Token),
            New Parametro("Accept", "application/json")
        }
        Dim parameters As New List(Of Parametro)
        Dim jsonData As String
        ' The request body comes from the JSON file when one was named; otherwise it is empty.
        If parametrosFichero.FicheroJson <> "" Then
            Dim sr As New StreamReader(parametrosFichero.FicheroJson)
            jsonData = sr.ReadToEnd
            sr.Close()
        Else
            jsonData = ""
        End If
        Dim resultado As String
        Dim resumen As String
        Dim partes() As String
        Select Case parametrosFichero.TipoFichero
            Case 1 ' Token + Auntentificación
                resultado = PostApi(parametrosFichero.Servidor, headers, parameters, jsonData, Method.Post)
                ' Success is judged by a substring; a match at index 0 counts as failure. The
                ' Split needs at least two occurrences of the lowercase word "bearer" to produce
                ' partes(2). With only one, the index error goes to Main and is reported as 588.
                If resultado.IndexOf("access_token") > 0 Then
                    partes = resultado.Split({"bearer"}, StringSplitOptions.None)
                    resumen = partes(0) + vbCrLf + partes(1) + vbCrLf + partes(2) + vbCrLf
                    GenerarCorrecto(resumen, resultado)
                Else
                    GenerarError("p:" & parametrosFichero.TipoFichero & "exn", "Error Token", resultado)
                End If

            Case 2  'Contribuyente
                ' The taxpayer data is sent as the body of a PUT to the server URL itself, with no
                ' UUID appended.
                resultado = PostApi(parametrosFichero.Servidor, headersConToken, parameters, jsonData, Method.Put)
                If resultado.IndexOf("territory") > 0 Then
                    GenerarCorrecto(resultado, resultado)
                Else
                    GenerarError("p:" & parametrosFichero.TipoFichero & "exn", "Error Contribuyente", resultado)
                End If
            Case 3 'DAtos_firmante
                ' The signer UUID is appended to the URL and the body is a literal empty object
                ' "{}", so jsonData is ignored here.
                resultado = PostApi(parametrosFichero.Servidor & "/" & parametrosFichero.UuidFirmante, headersConToken, parameters, "{}", Method.Put)
                If resultado.IndexOf("certificate") > 0 Then
                    GenerarCorrecto(parametrosFichero.UuidFirmante + vbCrLf + resultado, resultado)
                Else
                    GenerarError("p:" & parametrosFichero.TipoFichero & "exn", "Error Contribuyente", resultado)
                End If


            Case 4 'datos_cliente
                resultado = PostApi(parametrosFichero.Servidor & "/" & parametrosFichero.UuidCliente, headersConToken, parameters, "{}", Method.Put)
                If resultado.IndexOf("signer") > 0 Then
                    GenerarCorrecto(parametrosFichero.UuidCliente + vbCrLf + resultado, resultado)
                Else
                    GenerarError("p:" & parametrosFichero.TipoFichero & "exn", "Error Contribuyente", resultado)
                End If
            Case 5 'Datos software
                ' This is a GET with no body. The summary file gets the response and the complete
                ' file is left empty.
                resultado = PostApi(parametrosFichero.Servidor, headersConToken, parameters, "", Method.Get)
                If resultado.IndexOf("company") > 0 Then
                    GenerarCorrecto(resultado, "")
                Else
                    GenerarError("p:" & parametrosFichero.TipoFichero & "exn", "Error Contribuyente", resultado)
                End If
            Case 6 'enviar factura
                resultado = PostApi(parametrosFichero.Servidor & "/" & parametrosFichero.UuidFactura, headersConToken, parameters, jsonData, Method.Put)
                If resultado.IndexOf("compliance") > 0 Then
                    GenerarCorrecto(parametrosFichero.UuidFactura + vbCrLf + resultado, resultado)
                Else
                    GenerarError("p:" & parametrosFichero.TipoFichero & "exn", "Error Factura", resultado)
                End If
            Case 7 'Crear exportacion
                ' Date limits go in the query string. Because parameters is not empty, PostApi
                ' also attaches "{}" as a JSON body.
                parameters = New List(Of Parametro) From {
               New Parametro("issued_at_from", parametrosFichero.FechaInicio),
               New Parametro("issued_at_to", parametrosFichero.FechaFin)
                    }
                resultado = PostApi(parametrosFichero.Servidor & "/" & parametrosFichero.UuidExportacion, headersConToken, parameters, "{}", Method.Put)
                If resultado.IndexOf("requested_at") > 0 Then
                    GenerarCorrecto(parametrosFichero.UuidExportacion + vbCrLf + resultado, resultado)
                Else
                    GenerarError("p:" & parametrosFichero.TipoFichero & "exn", "Error creando Exportacion", resultado)
                End If
            Case 8 'descargar exportacion
                ' Passing a zip path makes PostApi fetch the export a second time as bytes and
                ' save it as correctoSIGN_ES.zip in the working folder.
                resultado = PostApi(parametrosFichero.Servidor & "/" & parametrosFichero.UuidExportacion & ".zip", headersConToken, parameters, jsonData, Method.Get, Path.Combine(carpetaejecucion, "correctoSIGN_ES.zip"))
                ' Here success means the case-sensitive text "error" appears nowhere in the
                ' response.
                If resultado.IndexOf("error") < 0 Then
                    GenerarCorrecto(parametrosFichero.UuidExportacion + vbCrLf + resultado, resultado)
                Else
                    GenerarError("p:" & parametrosFichero.TipoFichero & "exn", "Error descargando Exportacion", resultado)
                End If

            Case 10 'cOnsultar Factura uuid
                ' On success the invoice is written both to the result files and to the
                ' destination JSON file in CarpetaFinal.
                resultado = PostApi(parametrosFichero.Servidor & "/" & parametrosFichero.UuidFactura, headersConToken, parameters, "", Method.Get)
                If resultado.IndexOf("compliance") > 0 Then
                    GenerarCorrecto(parametrosFichero.UuidFactura + vbCrLf + resultado, resultado)
                    GenerarFicheroFactura(resultado)
                Else
                    GenerarError("p:" & parametrosFichero.TipoFichero & "exn", "Error Factura", resultado)
                End If
            Case 11
                ' Searches by invoice number and series in the query string. The only success test
                ' is a response longer than 40 characters.
                parameters = New List(Of Parametro) From {
               New Parametro("number", parametrosFichero.CodigoFactura),
               New Parametro("series", parametrosFichero.SerieFacturas)
                   }
                resultado = PostApi(parametrosFichero.Servidor, headersConToken, parameters, "", Method.Get)
                If resultado.Length > 40 Then
                    GenerarCorrecto(resultado, "")
                Else
                    GenerarError("p:" & parametrosFichero.TipoFichero & "exn", "Error Listando Factura", resultado)
                End If

            ' Type 9 (EXPORTACION3) has no Case of its own, so it ends here with code XXXX, as
            ' does any unmapped value.
            Case Else
                GenerarError("XXXX", "El parámetro Tipo de Fichero está mal", "")


        End Select

    End Sub

    ''' <summary>
    ''' Creates a new RestClient for each call and adds every header as given and every parametros
    ''' entry as a query-string value. It returns the response text, and may also save a download
    ''' when DescargarZip is set.
    ''' </summary>
    Function PostApi(url As String, headers As List(Of Parametro), parametros As List(Of Parametro), json As Object, Metodo As Method, Optional DescargarZip As String = "") As String

        Dim client As New RestClient(url)
        Dim request As New RestRequest With {
            .Method = Metodo
        }
        For Each cabecera As Parametro In headers
            request.AddHeader(cabecera.Clave, cabecera.Valor)
        Next
        For Each parametro As Parametro In parametros
            request.AddParameter(parametro.Clave, parametro.Valor, ParameterType.QueryString)
        Next
        ' With no query parameters, a body is added only when json is not empty. With parameters,
        ' it is always added, so the "" passed by type 11 is still attached.
        If parametros.Count = 0 Then
            If json <> "" Then request.AddJsonBody(json)
        Else
            request.AddJsonBody(json)
        End If
        Dim respuesta As String

        respuesta = client.Execute(request).Content.ToString()

        ' The zip is written only when the first response lacks "error". DownloadData repeats the
        ' same request, and the returned string is still the text of the first response.
        If DescargarZip <> "" And respuesta.IndexOf("error") < 0 Then System.IO.File.WriteAllBytes(DescargarZip, client.DownloadData(request))
        Return respuesta
    End Function

End Module

''' <summary>
''' A key/value pair, used both for HTTP headers and for query-string parameters in PostApi.
''' </summary>
Public Class Parametro
    Public Property Clave As String
    Public Property Valor As String
    Public Sub New()
    End Sub
    Public Sub New(_clave As String, _valor As String)
        Clave = _clave
        Valor = _valor
    End Sub
End Class
''' <summary>
''' Holds one field per line of the request file. TipoFichero stores the numeric code 1 to 11 that
''' Generar switches on.
''' </summary>
Public Class ParametrosFichero
    Public Property FicheroJson As String
    Public Property Servidor As String
    Public Property Token As String
    Public Property TipoFichero As Integer
    Public Property UuidFirmante As String
    Public Property UuidCliente As String
    Public Property NombreFicheroDestinoJson As String
    Public Property UuidFactura As String
    Public Property UuidExportacion As String
    Public Property SerieFacturas As String
    Public Property FechaInicio As String
    Public Property FechaFin As String
    Public Property CodigoFactura As String
    Public Property CarpetaTemporal As String
    Public Property CarpetaFinal As String
    Public Sub New()
    End Sub
End Class
