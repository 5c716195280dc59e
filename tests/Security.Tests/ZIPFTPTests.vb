Imports System.IO
Imports System.IO.Compression
Imports Xunit

''' <summary>
''' Runs ZIPFTP against a pyftpdlib server whose root is a temporary folder. Each test passes one
''' bar-separated parameter line and reads the outcome from ResultadoZIP.txt.
''' </summary>
Public Class ZIPFTPTests
    Private ReadOnly ZIPFTP As String = Exe("004_ZIPFTP", "ZIPFTP")

    ''' <summary>
    ''' Runs ZIPFTP against an FTP server on raiz with the parameter line, where {0} is the
    ''' server's ftp:// address and {1} the local folder; gives ResultadoZIP.txt.
    ''' </summary>
    Private Function Transferir(raiz As String, local As String, parametros As String) As String
        Dim puerto = PuertoLibre()
        ' -d sets the server root to raiz, and -w grants write access, which the upload test
        ' needs.
        Using servidor = ArrancarServidor(puerto, "pyftpdlib", "-i", "127.0.0.1", "-p", puerto.ToString(), "-u", "usuarioftp.example", "-P", "CONTRASEÑA_FTP", "-d", raiz, "-w")
            Try
                ' The whole parameter line is quoted as one argument. Its fields are: local
                ' folder, zip name (empty for a folder download), two FTP addresses, and a file to
                ' upload.
                Ejecutar(ZIPFTP, """" & String.Format(parametros, "ftp://127.0.0.1:" & puerto & "/", local) & """")
            Finally
                servidor.Kill()
            End Try
        End Using
        ' ResultadoZIP.txt is written beside the exe, so each run replaces the previous result.
        Return File.ReadAllText(Path.Combine(Path.GetDirectoryName(ZIPFTP), "ResultadoZIP.txt"))
    End Function

    Private Sub Escribir(carpeta As String, fichero As String, texto As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(carpeta, fichero)))
        File.WriteAllText(Path.Combine(carpeta, fichero), texto)
    End Sub

    <Fact>
    Sub ZipSeDescargaYSeExtrae()
        Dim raiz = CarpetaNueva(), local = CarpetaNueva(), contenido = CarpetaNueva()
        Escribir(contenido, "sub/a.txt", "hola")
        ZipFile.CreateFromDirectory(contenido, Path.Combine(raiz, "paquete.zip"))
        ' The zip is fetched from the server root and unpacked into the local folder with its sub
        ' folder intact.
        Assert.Equal("0-Sin errores", Transferir(raiz, local, "{1}|paquete.zip|{0}|{0}|"))
        Assert.Equal("hola", File.ReadAllText(Path.Combine(local, "sub", "a.txt")))
    End Sub

    <Fact>
    Sub CarpetaFtpSeDescargaConSusSubcarpetas()
        Dim raiz = CarpetaNueva(), local = CarpetaNueva()
        Escribir(raiz, "bajar/a.txt", "a")
        Escribir(raiz, "bajar/sub/b.txt", "b")
        ' With no zip name, the bajar folder is copied down recursively, subfolders included.
        Assert.Equal("0-Sin errores", Transferir(raiz, local, "{1}||{0}bajar/|{0}|"))
        Assert.Equal("a", File.ReadAllText(Path.Combine(local, "a.txt")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(local, "sub", "b.txt")))
    End Sub

    <Fact>
    Sub RespuestaSeSube()
        Dim raiz = CarpetaNueva(), local = CarpetaNueva()
        Directory.CreateDirectory(Path.Combine(raiz, "subir"))
        Escribir(local, "respuesta.txt", "respuesta")
        ' respuesta.txt goes from the local folder up to subir on the server.
        Assert.Equal("0-Sin errores", Transferir(raiz, local, "{1}||{0}subir/|{0}subir/|respuesta.txt"))
        Assert.Equal("respuesta", File.ReadAllText(Path.Combine(raiz, "subir", "respuesta.txt")))
    End Sub

    ''' <summary>
    ''' Cases: three fields give 1, a zip absent from the server gives 3, a file that is not a zip
    ''' gives 2, and uploading a missing local file gives 3. StartsWith allows text after each
    ''' prefix.
    ''' </summary>
    <Theory>
    <InlineData("{1}|paquete.zip|{0}", "1-Parametros incorrectos")>
    <InlineData("{1}|no-existe.zip|{0}|{0}|", "3-Error en FTP - Error FTP")>
    <InlineData("{1}|malo.zip|{0}|{0}|", "2-Error en ZIP")>
    <InlineData("{1}||{0}vacia/|{0}|no-existe.txt", "3-Error en FTP - ")>
    Sub ErroresConSuCodigo(parametros As String, esperado As String)
        Dim raiz = CarpetaNueva()
        ' Every case gets the bad zip and the empty folder, whichever one it uses.
        Escribir(raiz, "malo.zip", "no es un zip")
        Directory.CreateDirectory(Path.Combine(raiz, "vacia"))
        Assert.StartsWith(esperado, Transferir(raiz, CarpetaNueva(), parametros))
    End Sub
End Class
