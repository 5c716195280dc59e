Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Each test writes generarpdf.lannetra, and mail.lannetra when given, into a fresh folder and runs
''' the program under mono. It then reads the codes the program leaves in mail_devolver.lannetra.
''' The report and database are built once, in Comun, and shared by every test.
''' </summary>
Public Class EnviarReportPdfEmail2025Tests
    ''' <summary>
    ''' Resolved through Exe, so the program must already be built in the same configuration as the
    ''' test project.
    ''' </summary>
    Private ReadOnly Programa As String = Exe("003_EnviarReportPdfEmail2025", "EnviarReportPdfEmail2025")
    ' An SQLite database with the report's table and the empresas table, and the report file.
    Private Shared ReadOnly Comun As String = PrepararComun()

    ''' <summary>
    ''' Builds the database with python3's sqlite3 module and waits for it to exit, so the file
    ''' exists before any test reads it.
    ''' </summary>
    Private Shared Function PrepararComun() As String
        Dim carpeta = CarpetaNueva()
        Process.Start("/usr/bin/python3", {"-c", "import sqlite3,sys;c=sqlite3.connect(sys.argv[1]);c.executescript(sys.argv[2]);c.commit()", Path.Combine(carpeta, "datos.db"),
            "create table ventas(cliente text, importe real); insert into ventas values('Ana',10.5),('Luis',20);" &
            "create table empresas(AnagramaFactura text, PosYAnagramaF int, PosXAnagramaF int, AnchuraAnagramaF int, LargoAnagramaF int, CabeceraFactura text);" &
            "insert into empresas values('logo.png',200,300,1500,1000,'Empresa SL');"}).WaitForExit()
        ' Lines of the report file that two formulas, two sections, a blob field and a text field
        ' are read from. Both fields are marked OCULTO, yet the cabecera "S" test expects both
        ' with suprimido=False.
        File.WriteAllLines(Path.Combine(carpeta, "informe.rpt"), {"FORMULA Titulo", "FORMULA Pie", "SECCION Encabezado", "SECCION Cabecera", "BLOB AnagramaFacturaImagen OCULTO", "CAMPO CabeceraFactura1 OCULTO"})
        Return carpeta
    End Function

    ''' <summary>
    ''' Writes generarpdf.lannetra (and mail.lannetra when given) into the folder, runs the
    ''' program on it and gives the lines of mail_devolver.lannetra.
    ''' </summary>
    Private Function Generar(carpeta As String, Optional mail As String = Nothing, Optional informe As String = "informe.rpt", Optional cabecera As String = "", Optional argumento As String = Nothing) As String()
        ' Writes six lines: the report, the output PDF, the table, the connection string, the
        ' selection formula and the cabecera flag. The OleDbConnection defined in this build keeps
        ' only Data Source from the connection string and opens that file with SQLite, so the
        ' Provider part has no effect.
        File.WriteAllLines(Path.Combine(carpeta, "generarpdf.lannetra"), {Path.Combine(Comun, informe), Path.Combine(carpeta, "salida.pdf"), "ventas", "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Path.Combine(Comun, "datos.db"), "{ventas.importe} > 15", cabecera})
        If mail IsNot Nothing Then File.WriteAllText(Path.Combine(carpeta, "mail.lannetra"), mail)
        ' When argumento is given, the program is pointed at a different folder than the one the
        ' files were written to. pulsarIntro keeps pressing Return to close the program's message
        ' boxes.
        Ejecutar(Programa, If(argumento, carpeta), pulsarIntro:=True)
        Return File.ReadAllLines(Path.Combine(carpeta, "mail_devolver.lannetra"))
    End Function

    ''' <summary>
    ''' Joins the mail request with LF. It holds host, user, port and "N", then sections opened by
    ''' numbered markers: recipients, sender and subject, body, attachment. The default segundaParte
    ''' closes the request with marker 6; passing "" leaves marker 6 out, which the error test
    ''' expects to yield 6000.
    ''' </summary>
    Private Function Mail(puerto As Integer, adjunto As String, Optional segundaParte As String = "-----6-----" & vbLf & "mitad2") As String
        Return String.Join(vbLf, "mitad1", "127.0.0.1", "usuario", puerto, "N", "-----0-----", "ana@correo.example", "luis@correo.example",
                           "-----1-----", "informes@correo.example", "Informe de ventas", "-----2-----", "Adjunto el informe.", "-----3-----", adjunto, segundaParte)
    End Function

    <Fact>
    Sub InformeAPdfConFilasFormulasYCabecera()
        Dim carpeta = CarpetaNueva()
        File.WriteAllLines(Path.Combine(carpeta, "formulas.txt"), {"Titulo|Ventas", "Pie|Fin|Otro"})
        Dim resultado = Generar(carpeta, cabecera:="S")
        Assert.Equal({"1", "Generado sin datos para enviar"}, {resultado(0), resultado(2)})
        ' The program is expected to delete the request file once it has handled it.
        Assert.False(File.Exists(Path.Combine(carpeta, "generarpdf.lannetra")))
        ' Latin1 maps each byte to one character, so the PDF's text operators can be searched as
        ' plain strings.
        Dim pdf = File.ReadAllText(Path.Combine(carpeta, "salida.pdf"), Encoding.Latin1)
        Assert.StartsWith("%PDF-", pdf)
        ' Both rows are expected even though the formula shown would keep only the row with
        ' importe 20. "Pie|Fin|Otro" has two bars and is expected to print an empty value. The
        ' blob takes its top, left, width and height straight from the empresas row.
        For Each texto In {"(Formula de seleccion: {ventas.importe} > 15) '", "(  cliente=Ana; importe=10.5) '", "(  cliente=Luis; importe=20) '",
                           "(Formula Titulo = 'Ventas') '", "(Formula Pie = ) '",
                           "(  BlobFieldObject AnagramaFacturaImagen: suprimido=False top=200 left=300 width=1500 height=1000) '",
                           "(  FieldObject CabeceraFactura1: suprimido=False top=1300 left=300 width=6000 height=3000) '"}
            Assert.Contains(texto, pdf)
        Next
    End Sub

    <Fact>
    Sub MailSeEnviaPorSmtpConSusDestinatariosYAdjunto()
        ' A free port is taken so the SMTP server does not clash with other services.
        Dim carpeta = CarpetaNueva(), puerto = PuertoLibre()
        ' aiosmtpd's Mailbox handler stores each received message as a file under buzon/new.
        Using servidor = ArrancarServidor(puerto, "aiosmtpd", "-n", "-l", "127.0.0.1:" & puerto, "-c", "aiosmtpd.handlers.Mailbox", Path.Combine(carpeta, "buzon"))
            Try
                Dim resultado = Generar(carpeta, Mail(puerto, Path.Combine(Comun, "informe.rpt")))
                Assert.Equal({"1", "Enviado"}, {resultado(0), resultado(2)})
                Assert.False(File.Exists(Path.Combine(carpeta, "mail.lannetra")))
                ' Single also proves that exactly one message arrived for the two recipients.
                Dim recibido = File.ReadAllText(Directory.GetFiles(Path.Combine(carpeta, "buzon", "new")).Single())
                Assert.Contains("X-RcptTo: ana@correo.example, luis@correo.example", recibido)
                Assert.Contains("Subject: Informe de ventas", recibido)
                Assert.Contains("filename=informe.rpt", recibido)
            Finally
                ' Kill runs in Finally, so the server stops even when an assertion fails.
                servidor.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Sub ErroresDelMailConSuCodigo()
        ' Port 25 has no server here. A request without marker 6 is expected to fail with 6000,
        ' and a missing attachment with 2222.
        Assert.Equal("6000", Generar(CarpetaNueva(), Mail(25, "", segundaParte:=""))(0))
        Assert.Equal("2222", Generar(CarpetaNueva(), Mail(25, "/no/existe.pdf"))(0))
    End Sub

    <Fact>
    Sub InformeQueNoSePuedeHacerDa1749()
        ' A report file that does not exist makes the program return code 1749 instead of
        ' generating a PDF.
        Assert.Equal("1749", Generar(CarpetaNueva(), informe:="no-existe.rpt")(0))
    End Sub

    <Fact>
    Sub DirecsolopruebasLlevaLosFicherosAOtraCarpeta()
        ' carpeta receives only direcsolopruebas.txt, which names otra; Generar writes the request
        ' into otra but passes carpeta as the argument.
        Dim carpeta = CarpetaNueva(), otra = CarpetaNueva()
        File.WriteAllText(Path.Combine(carpeta, "direcsolopruebas.txt"), otra)
        Assert.Equal("1", Generar(otra, argumento:=carpeta)(0))
        ' The PDF must appear in the folder named by direcsolopruebas.txt, showing that both the
        ' request and the output follow it.
        Assert.True(File.Exists(Path.Combine(otra, "salida.pdf")))
    End Sub
End Class
