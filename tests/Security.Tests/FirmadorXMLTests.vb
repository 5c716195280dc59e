Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports Xunit

''' <summary>
''' Runs FirmadorXML in two modes. In automatic mode it takes a parameter file with a p12 file and
''' password. In interactive mode it chooses a certificate from Mono's user store. Every signed file
''' is checked with SignedXml against the same in-process certificate.
''' </summary>
Public Class FirmadorXMLTests
    Private ReadOnly Firmador As String = Exe("002_FirmadorXML", "FirmadorXML")
    ''' <summary>
    ''' A self-signed RSA certificate built once per test run. Its expiry date is what the code 4
    ''' case expects back in day/month/year form.
    ''' </summary>
    Private Shared ReadOnly Certificado As X509Certificate2 = New CertificateRequest("CN=Firmante de prueba", RSA.Create(2048), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1).CreateSelfSigned(New DateTimeOffset(2026, 1, 1, 0, 0, 0, TimeSpan.Zero), New DateTimeOffset(2031, 7, 15, 12, 0, 0, TimeSpan.Zero))

    ''' <summary>
    ''' A folder with the certificate as c.p12 (password "clave") and c.cer, an empty folder
    ''' vacia, and the given XML files in the folder xml.
    ''' </summary>
    Private Function Preparar(ParamArray ficheros As String()) As String
        Dim carpeta = CarpetaNueva()
        ' The p12 is protected with password "clave", which the parameter lines pass as their
        ' third field.
        File.WriteAllBytes(Path.Combine(carpeta, "c.p12"), Certificado.ExportPkcs12(Pkcs12ExportPbeParameters.Pkcs12TripleDesSha1, "clave"))
        File.WriteAllBytes(Path.Combine(carpeta, "c.cer"), Certificado.Export(X509ContentType.Cert))
        Directory.CreateDirectory(Path.Combine(carpeta, "vacia"))
        Directory.CreateDirectory(Path.Combine(carpeta, "xml"))
        For Each fichero In ficheros
            ' Each file carries its own name in Numero, so every signed document differs.
            File.WriteAllText(Path.Combine(carpeta, "xml", fichero), "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<Factura xmlns=""urn:factura"">" & vbLf & "  <Numero>" & fichero & "</Numero>" & vbLf & "</Factura>" & vbLf)
        Next
        Return carpeta
    End Function

    Private Function Automatico(carpeta As String, parametros As String) As String
        ' {0} becomes the folder. The bar-separated fields are the XML folder, the p12 file and
        ' its password.
        File.WriteAllText(Path.Combine(carpeta, "parametros.lannetra"), String.Format(parametros, carpeta))
        Ejecutar(Firmador, carpeta)
        ' ErrorFirmar.txt lies beside the exe, not in the test folder, so every run overwrites it.
        ' This works only because Programas turns off parallel tests.
        Return File.ReadAllText(Path.Combine(Path.GetDirectoryName(Firmador), "ErrorFirmar.txt"))
    End Function

    Private Sub AssertFirmadoYRenombrado(carpeta As String, fichero As String)
        ' The unsigned original must be gone after renaming.
        Assert.False(File.Exists(Path.Combine(carpeta, "xml", fichero)))
        Dim documento As New XmlDocument With {.PreserveWhitespace = True}
        ' Replace is case-sensitive: only the uppercase FIRMAR in the file name becomes Firmada.
        documento.Load(Path.Combine(carpeta, "xml", fichero.Replace("FIRMAR", "Firmada")))
        Dim firma As New SignedXml(documento)
        firma.LoadXml(CType(documento.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        ' verifySignatureOnly is True, so the self-signed certificate passes without any chain
        ' check.
        Assert.True(firma.CheckSignature(Certificado, True))
    End Sub

    <Fact>
    Sub AutomaticoFirmaCadaFicheroConElP12()
        Dim carpeta = Preparar("A_FIRMAR_1.xml", "B_FIRMAR_2.xml")
        ' Both files are signed in one run, and the result file reports no errors.
        Assert.Equal("0-Sin errores al firmar", Automatico(carpeta, "{0}/xml|{0}/c.p12|clave"))
        AssertFirmadoYRenombrado(carpeta, "A_FIRMAR_1.xml")
        AssertFirmadoYRenombrado(carpeta, "B_FIRMAR_2.xml")
    End Sub

    <Fact>
    Sub AutomaticoSigueTrasUnFicheroQueNoSeFirmaYDa5()
        Dim carpeta = Preparar("A_FIRMAR.xml")
        ' The Numero element is never closed, so this file cannot be parsed. Code 5 names it while
        ' the valid file is still signed.
        File.WriteAllText(Path.Combine(carpeta, "xml", "B_FIRMAR.xml"), "<Factura><Numero>B</Factura>")
        Assert.Equal("5-Error al firmar|" & Path.Combine(carpeta, "xml", "B_FIRMAR.xml"), Automatico(carpeta, "{0}/xml|{0}/c.p12|clave"))
        AssertFirmadoYRenombrado(carpeta, "A_FIRMAR.xml")
    End Sub

    ''' <summary>
    ''' Cases: a missing password gives 1, a wrong password 2, a folder with no files 3, and an
    ''' empty XML folder field 4 with the certificate's expiry date.
    ''' </summary>
    <Theory>
    <InlineData("{0}/xml|{0}/c.p12", "1-Parametros incorrectos")>
    <InlineData("{0}/xml|{0}/c.p12|mala", "2-Certificado o contraseña incorrectos")>
    <InlineData("{0}/vacia|{0}/c.p12|clave", "3-No hay ficheros para firmar")>
    <InlineData("|{0}/c.p12|clave", "4-Correcto|15/07/2031")>
    Sub AutomaticoDaSuCodigo(parametros As String, esperado As String)
        Assert.Equal(esperado, Automatico(Preparar("A_FIRMAR.xml"), parametros))
    End Sub

    <Fact>
    Sub InteractivoFirmaConElCertificadoDelAlmacen()
        ' The folder's own name holds "firmar" too: only the file's name is to change.
        Dim carpeta = Preparar("X_FIRMAR.xml")
        ' The folder is renamed to contain lowercase "firmar", so the check covers renaming only
        ' the file.
        Directory.Move(carpeta, carpeta & "-porfirmar")
        carpeta &= "-porfirmar"
        ' HOME points at the test folder, so certmgr and the program share a user store under
        ' .config/.mono/certs.
        Dim entorno As New Dictionary(Of String, String) From {{"HOME", carpeta}}
        Ejecutar("/usr/lib/mono/4.5/certmgr.exe", "-add -c My " & carpeta & "/c.cer", entorno:=entorno)
        Ejecutar("/usr/lib/mono/4.5/certmgr.exe", "-importKey -c -p clave My " & carpeta & "/c.p12", entorno:=entorno)
        ' An EC certificate, whose public key Mono can't read, under a name that the store lists first.
        Dim almacen = Path.Combine(carpeta, ".config", ".mono", "certs", "My")
        Dim certificadoEC = New CertificateRequest("CN=Certificado EC", ECDsa.Create(), HashAlgorithmName.SHA256).CreateSelfSigned(Date.Now, Date.Now.AddYears(1)).Export(X509ContentType.Cert)
        ' Writes ec<i>.cer until it is the first name GetFiles lists, and deletes each name that
        ' is not. If no name in range comes first, no EC file is left behind.
        For i = 0 To 100000
            Dim nombre = Path.Combine(almacen, "ec" & i & ".cer")
            File.WriteAllBytes(nombre, certificadoEC)
            If Directory.GetFiles(almacen)(0) = nombre Then Exit For
            File.Delete(nombre)
        Next
        Dim recordado = Path.Combine(Path.GetDirectoryName(Firmador), "FirmaHashCertificado.txt")
        ' Removing the remembered thumbprint makes the program pick from the store. Afterwards the
        ' file must hold the imported certificate's thumbprint.
        File.Delete(recordado)

        ' In interactive mode the argument is the XML folder itself, and Return answers the
        ' certificate dialogs.
        Ejecutar(Firmador, carpeta & "/xml", pulsarIntro:=True, entorno:=entorno)
        AssertFirmadoYRenombrado(carpeta, "X_FIRMAR.xml")
        Assert.Equal(Certificado.Thumbprint, File.ReadAllText(recordado))
    End Sub
End Class
