Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json
Imports Xunit

''' <summary>
''' Runs SignES against ApiFirmaES.ServidorApi, which is started inside this test process. Each
''' request is a generarSIGN_es.pmg file in a new folder, and results come back as
''' correctoSIGN_es.pmg or errorSIGN_es.pmg. One token is shared by all tests that need one.
''' </summary>
Public Class SignESTests
    Private ReadOnly SignES As String = Exe("001_SignES", "SignES")
    ''' <summary>
    ''' Shared and read-only, so the server starts once, when the class is first used, on a port
    ''' PuertoLibre found free.
    ''' </summary>
    Private Shared ReadOnly Api As String = ArrancarApi()
    ''' <summary>
    ''' Filled lazily by Token and reused by later tests in the same run.
    ''' </summary>
    Private Shared TokenEmitido As String

    ''' <summary>
    ''' The API stand-in, on a free loopback port, in this process.
    ''' </summary>
    Private Shared Function ArrancarApi() As String
        Dim direccion = "http://127.0.0.1:" & PuertoLibre() & "/"
        Call New ApiFirmaES.ServidorApi(direccion).Iniciar()
        Return direccion
    End Function

    ''' <summary>
    ''' Writes the request file, with the same uuid on every uuid line and the lines from the
    ''' series on in extra, runs SignES on it and gives the folder.
    ''' </summary>
    Private Function Pedir(tipo As String, ruta As String, json As String, token As String, uuid As String, ParamArray extra As String()) As String
        Dim carpeta = CarpetaNueva()
        If json IsNot Nothing Then File.WriteAllText(Path.Combine(carpeta, "peticion.json"), json)
        ' The fixed lines are: type, JSON file name or empty, full URL, two blanks, token, then
        ' uuid twice. After that comes the target file factura.json, which FACTURARETRIEVE writes,
        ' and uuid twice more.
        Dim lineas = {tipo, If(json Is Nothing, "", "peticion.json"), Api & ruta, "", "", token, uuid, uuid, "factura.json", uuid, uuid}
        ' extra is padded with blanks to four lines. FACTURABUSCAR and EXPORTACION1 pass all four;
        ' more than four would give Repeat a negative count, which throws.
        File.WriteAllLines(Path.Combine(carpeta, "generarSIGN_es.pmg"), lineas.Concat(extra).Concat(Enumerable.Repeat("", 4 - extra.Length)))
        Ejecutar(SignES, carpeta)
        Return carpeta
    End Function

    Private Function Leer(carpeta As String, fichero As String) As String
        Return File.ReadAllText(Path.Combine(carpeta, fichero))
    End Function

    Private Function PrimeraLinea(carpeta As String, fichero As String) As String
        ' The first line carries either the error code or the echoed uuid.
        Return File.ReadLines(Path.Combine(carpeta, fichero)).First()
    End Function

    Private Function Token() As String
        ' The first call registers a client to get a token. Its value is read from the full JSON
        ' in correctoSIGN_es_Completo.pmg.
        If TokenEmitido Is Nothing Then
            Dim carpeta = Pedir("TOKEN", "token", "{""client_id"":""lannetra"",""client_secret"":""secreto""}", "", "")
            TokenEmitido = JsonDocument.Parse(Leer(carpeta, "correctoSIGN_es_Completo.pmg")).RootElement.GetProperty("access_token").GetString()
        End If
        Return TokenEmitido
    End Function

    Private Function EnviarFactura(uuid As String, numero As String, fecha As String) As String
        ' Doubled braces give literal JSON braces. For example, F1 becomes
        ' {"number":"F1","series":"S","issued_at":"2026-01-10"}.
        Return Pedir("FACTURA", "invoices", $"{{""number"":""{numero}"",""series"":""S"",""issued_at"":""{fecha}""}}", Token(), uuid)
    End Function

    <Fact>
    Sub SinFicheroDePeticionDa788()
        Dim carpeta = CarpetaNueva()
        ' An empty folder has no request file, which gives 788.
        Ejecutar(SignES, carpeta)
        Assert.Equal("788", PrimeraLinea(carpeta, "errorSIGN_es.pmg"))
    End Sub

    <Fact>
    Sub PeticionCortadaTrasLaTerceraLineaDa333()
        Dim carpeta = CarpetaNueva()
        ' The request stops after its third line, the URL, which gives 333.
        File.WriteAllLines(Path.Combine(carpeta, "generarSIGN_es.pmg"), {"TOKEN", "", Api & "token"})
        Ejecutar(SignES, carpeta)
        Assert.Equal("333", PrimeraLinea(carpeta, "errorSIGN_es.pmg"))
    End Sub

    <Fact>
    Sub TokenDaSusTresTrozos()
        ' correctoSIGN_es.pmg splits the token answer over lines: the first opens the JSON with
        ' access_token, and the second holds expires_in.
        Dim trozos = File.ReadAllLines(Path.Combine(Pedir("TOKEN", "token", "{""client_id"":""a"",""client_secret"":""b""}", "", ""), "correctoSIGN_es.pmg"))
        Assert.StartsWith("{""access_token"":""", trozos(0))
        Assert.Contains("expires_in", trozos(1))
    End Sub

    <Fact>
    Sub TokenNuncaEmitidoDaError()
        Dim carpeta = Pedir("CONTRIBUYENTE", "taxpayer", "{""name"":""X""}", "nunca-emitido", "")
        ' A token the server never issued gives code p:2exn, with the server's unauthorized text
        ' after it.
        Assert.Equal("p:2exn", PrimeraLinea(carpeta, "errorSIGN_es.pmg"))
        Assert.Contains("unauthorized", Leer(carpeta, "errorSIGN_es.pmg"))
    End Sub

    <Fact>
    Sub ContribuyenteConSuTerritorioYSoftwareConSuEmpresa()
        Dim nombre = Guid.NewGuid.ToString
        ' A GUID name keeps this taxpayer unique. Postal code 48001 is expected to map to bizkaia,
        ' and the later SOFTWARE answer must carry the same name.
        Assert.Contains("""territory"":""bizkaia""", Leer(Pedir("CONTRIBUYENTE", "taxpayer", $"{{""name"":""{nombre}"",""postal_code"":""48001""}}", Token(), ""), "correctoSIGN_es.pmg"))
        Assert.Contains(nombre, Leer(Pedir("SOFTWARE", "software", Nothing, Token(), ""), "correctoSIGN_es.pmg"))
    End Sub

    <Theory>
    <InlineData("FIRMANTE", "signers", "certificate")>
    <InlineData("CLIENTE", "clients", "signer")>
    Sub FirmanteYClienteSeCreanConSuUuid(tipo As String, ruta As String, marca As String)
        Dim uuid = Guid.NewGuid.ToString
        ' No JSON is sent; the first result line must echo the uuid, and marca checks the body.
        Dim carpeta = Pedir(tipo, ruta, Nothing, Token(), uuid)
        Assert.Equal(uuid, PrimeraLinea(carpeta, "correctoSIGN_es.pmg"))
        Assert.Contains(marca, Leer(carpeta, "correctoSIGN_es.pmg"))
    End Sub

    <Fact>
    Sub FacturaDevuelveSuCumplimiento()
        Dim uuid = Guid.NewGuid.ToString
        Dim carpeta = EnviarFactura(uuid, "F1", "2026-01-10")
        Assert.Equal(uuid, PrimeraLinea(carpeta, "correctoSIGN_es.pmg"))
        Assert.Contains("""compliance"":{", Leer(carpeta, "correctoSIGN_es.pmg"))
    End Sub

    <Fact>
    Sub FacturaRetrieveEscribeElFicheroDestino()
        Dim uuid = Guid.NewGuid.ToString
        ' The invoice is created first, so the retrieve by the same uuid finds it and writes the
        ' body to factura.json.
        EnviarFactura(uuid, "F2", "2026-01-11")
        Dim carpeta = Pedir("FACTURARETRIEVE", "invoices", Nothing, Token(), uuid)
        Assert.Equal(uuid, PrimeraLinea(carpeta, "correctoSIGN_es.pmg"))
        Assert.Contains("compliance", Leer(carpeta, "factura.json"))
    End Sub

    <Fact>
    Sub FacturaBuscarHallaPorNumeroYSerie()
        Dim uuid = Guid.NewGuid.ToString
        ' The first eight characters of the uuid serve as a unique invoice number. The search
        ' passes series S, two blanks and that number as its four extra lines.
        EnviarFactura(uuid, uuid.Substring(0, 8), "2026-01-12")
        Assert.Contains(uuid, Leer(Pedir("FACTURABUSCAR", "invoices", Nothing, Token(), "", "S", "", "", uuid.Substring(0, 8)), "correctoSIGN_es.pmg"))
    End Sub

    <Fact>
    Sub ExportacionSePideYSeDescargaComoZip()
        Dim factura = Guid.NewGuid.ToString, exportacion = Guid.NewGuid.ToString
        ' Only this invoice's date falls inside the export's date range. The downloaded zip is
        ' therefore expected to hold exactly its JSON.
        EnviarFactura(factura, "F3", "2031-05-15")
        Dim carpeta = Pedir("EXPORTACION1", "exports", Nothing, Token(), exportacion, "", "2031-05-01", "2031-05-31", "")
        Assert.Equal(exportacion, PrimeraLinea(carpeta, "correctoSIGN_es.pmg"))
        Assert.Contains("requested_at", Leer(carpeta, "correctoSIGN_es.pmg"))

        carpeta = Pedir("EXPORTACION2", "exports", Nothing, Token(), exportacion)
        Assert.Equal(exportacion, PrimeraLinea(carpeta, "correctoSIGN_es.pmg"))
        ' The export arrives as correctoSIGN_ES.zip, with uppercase ES in the name.
        Using zip = ZipFile.OpenRead(Path.Combine(carpeta, "correctoSIGN_ES.zip"))
            Assert.Equal({factura & ".json"}, zip.Entries.Select(Function(e) e.Name))
        End Using

        ' An export uuid the server does not know gives p:8exn.
        Assert.Equal("p:8exn", PrimeraLinea(Pedir("EXPORTACION2", "exports", Nothing, Token(), "desconocida"), "errorSIGN_es.pmg"))
    End Sub
End Class
