' Signs invoice XML files in a batch. Main reads a pipe-separated parameters file from the folder
' given on the command line and loads a PKCS#12 certificate. Firmar then passes each matching file
' in the target folder to FirmaFichero, which signs it in place as enveloped XAdES-BES under the
' Facturae 3.1 policy and renames it. LoadCertificate and LoadXML supply the key material and the
' parsed document. Every outcome goes through GenerarError, which writes a numbered result line to
' ErrorFirmar.txt beside the executable and then ends the process, so each call to it is a final
' exit. Without a parameters file containing a pipe, a Form1 dialog is shown instead.
Option Compare Text

Imports System.Drawing
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Linq
Imports java.io
Imports java.security
Imports java.security.cert
Imports java.util
Imports javax.xml.parsers

Imports es.mityc.firmaJava.libreria.utilidades
Imports es.mityc.firmaJava.libreria.xades
Imports es.mityc.firmaJava.libreria.xades.elementos.xades
Imports es.mityc.javasign.pkstore
Imports es.mityc.javasign.xml.refs

Imports org.w3c.dom


Module IniciarApp

    Private Const LITERAL_FIRMAR As String = "FIRMAR"
    Private Const LITERAL_FIRMADO As String = "Firmada"
    Private Const FicheroResultadoAutomaticoError As String = "ErrorFirmar.txt"

    Const SafeLoadOptions As LoadOptions = LoadOptions.PreserveWhitespace
    Const SafeSaveOptions As SaveOptions = SaveOptions.DisableFormatting

    Private ficheroFirma As String
    Private objCertificadoFirma As java.security.cert.X509Certificate
    Private objPrivateKey As java.security.PrivateKey
    Private objProvider As java.security.Provider

    ''' <summary>
    ''' Holds the whole command-line argument text as one string, which Main uses as the folder
    ''' where it looks for the parameters file.
    ''' </summary>
    Public carpetaejecucion As String = Microsoft.VisualBasic.Command()

    Dim Carpeta As String
    Dim Certificado As String
    Dim Pass As String
    Dim Parametros As String
    Dim FicherosConError As String = ""

    Sub Main()
        ' With no arguments, only the current time is written to sinparametros.txt in the base
        ' directory, and the program stops without writing a result file.
        If carpetaejecucion = "" Then
            Dim baseFolder As String = AppDomain.CurrentDomain.BaseDirectory
            ' Ejemplo para crear un archivo de registro en la carpeta base
            Dim outputFile As String = Path.Combine(baseFolder, "sinparametros.txt")
            IO.File.WriteAllText(outputFile, Now.ToLongTimeString)
            End
        End If


        Dim Fichero As String = Path.Combine(carpetaejecucion, "parametros.lannetra")
        Parametros = ""
        If IO.File.Exists(Fichero) Then
            Parametros = IO.File.ReadAllText(Fichero)
        End If

        ' A missing or empty file, or one without a pipe, falls through to the interactive form
        ' rather than to an error code.
        If Parametros.Contains("|") And Parametros <> "" Then
            'Miramos primero si contamos los de los parametros
            If Parametros.Split("|").Count <> 3 Then
                GenerarError(GenerarErrores.ParametrosMal)
            Else
                Carpeta = Parametros.Split("|")(0)
                Certificado = Parametros.Split("|")(1)
                Pass = Parametros.Split("|")(2)
                '------------------------------ FIRMA
                objCertificadoFirma = Nothing
                objCertificadoFirma = LoadCertificate(Certificado, Pass, objPrivateKey, objProvider)

                ' GenerarError ends the process, so the expiry read below never runs on a null
                ' certificate.
                If objCertificadoFirma Is Nothing Then
                    GenerarError(GenerarErrores.CertificadoPassMal)
                End If
                If Carpeta = "" Then
                    Dim fechaCaducidad As java.util.Date = objCertificadoFirma.getNotAfter
                    ' Java dates count milliseconds from 1970, and each millisecond is 10,000 .NET
                    ' ticks. For example, 86,400,000 ms becomes 864,000,000,000 ticks, one day,
                    ' giving 02/01/1970.
                    Dim ticks = fechaCaducidad.getTime() * TimeSpan.TicksPerMillisecond
                    Dim fechanormal = New Date(1970, 1, 1).AddTicks(ticks)
                    ' The quoted slashes keep "/" as the separator whatever the current culture.
                    GenerarError(GenerarErrores.Caducado, fechanormal.ToString("dd'/'MM'/'yyyy"))
                End If
                Firmar()
                ' Reaching result 0 on the next line therefore means that no file failed.
                If FicherosConError <> "" Then GenerarError(GenerarErrores.ErrorAlFirmar, FicherosConError)
                GenerarError(GenerarErrores.TodoCorrecto)

            End If
        Else
            Dim Formulario = New Form1
            Formulario.ShowDialog()
        End If


    End Sub

    Sub Firmar()
        'Carga carpetas
        Carpeta = Carpeta.Replace("""", "")
        ' Renamed output contains "Firmada", not "FIRMAR", so files signed on an earlier run are
        ' not picked up again.
        Dim ListaFicheros As String() = Directory.GetFiles(Carpeta, "*FIRMAR*.xml")
        'No hay ficheros a tratar
        If ListaFicheros.GetLength(0) = 0 Then
            GenerarError(GenerarErrores.SinFicheros)
        End If

        For i As Integer = 0 To ListaFicheros.GetLength(0) - 1
            FirmaFichero(ListaFicheros.GetValue(i))
        Next
    End Sub

    Sub FirmaFichero(fichero As String)

        ' The replacement runs over the full path, ignoring case. Only the file-name part of the
        ' result is used by the rename below.
        Dim ficheroFirmado As String = Replace(fichero, LITERAL_FIRMAR, LITERAL_FIRMADO, 1, -1, CompareMethod.Text)

        Try

            ' These library-wide static settings are reset for every file: the trust source, and
            ' the Facturae 3.1 manager for both signing and validation.
            es.mityc.javasign.trust.TrustFactory.instance = es.mityc.javasign.trust.TrustFactory.newInstance()
            es.mityc.javasign.trust.TrustFactory.truster = es.mityc.javasign.trust.PropsTruster.getInstance()

            es.mityc.javasign.xml.xades.policy.PoliciesManager.POLICY_SIGN = New es.mityc.javasign.xml.xades.policy.facturae.Facturae31Manager()
            es.mityc.javasign.xml.xades.policy.PoliciesManager.POLICY_VALIDATION = New es.mityc.javasign.xml.xades.policy.facturae.Facturae31Manager()

            Dim dtsFirma As New DataToSign

            dtsFirma.setXadesFormat(EnumFormatoFirma.XAdES_BES)
            dtsFirma.setEsquema(XAdESSchemas.XAdES_132)
            dtsFirma.setPolicyKey("facturae31")
            dtsFirma.setAddPolicy(True)

            dtsFirma.setXMLEncoding("UTF-8")
            dtsFirma.setEnveloped(True)
            ' AllXMLToSign makes the signature cover the whole document, with the given
            ' description and MIME type attached to the signed object.
            dtsFirma.addObject(New ObjectToSign(New AllXMLToSign(), "FACTURA GENERADA POR DKWIN Y FIRMADA CON FIRMADORXML DE LANNETRA", Nothing, "text/xml", Nothing))

            dtsFirma.setDocument(LoadXML(fichero))


            ' The keystore is read again for each file, which refreshes the shared private key and
            ' provider through the ByRef arguments.
            objCertificadoFirma = LoadCertificate(Certificado, Pass, objPrivateKey, objProvider)

            Dim AFirmar = New FirmaXML
            ' signFile returns an array whose first element is the signed DOM document written out
            ' below.
            Dim docFirmado = AFirmar.signFile(objCertificadoFirma, dtsFirma, objPrivateKey, objProvider)

            ' The signed output overwrites the source file before the rename, so signing and
            ' saving must both succeed before the name changes.
            Dim output As New FileOutputStream(fichero)
            Try
                UtilidadTratarNodo.saveDocumentToOutputStream(docFirmado(0), output, True)
            Finally
                output.close()
            End Try

            ' RenameFile takes only a new name, so the file stays in its folder.
            My.Computer.FileSystem.RenameFile(fichero, My.Computer.FileSystem.GetFileInfo(ficheroFirmado).Name)
            fichero = ficheroFirmado

        Catch e As Exception

            ' A failure is written to the console and the file noted; the loop goes on with the
            ' next file and the result is then 5 with the files that failed.
            Console.WriteLine(e.Message)
            ' Each failure adds a leading pipe, so two failures give "|a.xml|b.xml", appended
            ' after "5-Error al firmar".
            FicherosConError &= "|" & fichero

        End Try
    End Sub

    Private Function LoadXML(path As String) As org.w3c.dom.Document

        Dim factory As DocumentBuilderFactory = DocumentBuilderFactory.newInstance()
        ' Namespace awareness is required for the XML signature elements to be found. The three
        ' features below stop external entities and external DTDs from being fetched during
        ' parsing.
        factory.setNamespaceAware(True)
        factory.setFeature("http://xml.org/sax/features/external-general-entities", False)
        factory.setFeature("http://xml.org/sax/features/external-parameter-entities", False)
        factory.setFeature("http://apache.org/xml/features/nonvalidating/load-external-dtd", False)
        Dim builder = factory.newDocumentBuilder()

        Return builder.parse(New BufferedInputStream(New FileInputStream(path)))
    End Function


    ''' <summary>
    ''' Returns Nothing when the store cannot be opened or does not hold exactly one signing
    ''' certificate. The key and provider are assigned only in the single-certificate case.
    ''' </summary>
    Private Function LoadCertificate(path As String, password As String, ByRef privateKey As java.security.PrivateKey, ByRef provider As java.security.Provider) As java.security.cert.X509Certificate
        ' Carga del almacen de claves desde el sistema de archivos
        Dim objCertificadoFirma As X509Certificate = Nothing

        Dim almacenClaves As KeyStore = KeyStore.getInstance("PKCS12")
        Try

            ' Any failure here, such as a wrong password or a missing file, becomes a Nothing
            ' result, which Main reports as code 2.
            almacenClaves.load(New BufferedInputStream(New FileInputStream(path)), password.ToCharArray())
        Catch ex As Exception

            Return Nothing
        End Try

        ' seleccion del certificado a traves de la libreria MiTyC
        Dim ksStore As es.mityc.javasign.pkstore.IPKStoreManager = New es.mityc.javasign.pkstore.keystore.KSStore(almacenClaves, New sviudes.blogspot.com.PassStoreKS(password))

        Dim certs As List = ksStore.getSignCertificates()
        ' Zero or several signing certificates are both treated as unusable.
        If (certs.size() = 1) Then
            objCertificadoFirma = CType(certs.get(0), java.security.cert.X509Certificate)
            privateKey = ksStore.getPrivateKey(objCertificadoFirma)
            provider = ksStore.getProvider(objCertificadoFirma)
        End If

        Return objCertificadoFirma

    End Function

    ''' <summary>
    ''' Each value is also the leading digit of the text written to the result file.
    ''' </summary>
    Enum GenerarErrores

        TodoCorrecto = 0
        ParametrosMal = 1
        CertificadoPassMal = 2
        SinFicheros = 3
        Caducado = 4
        ErrorAlFirmar = 5

    End Enum


    ''' <summary>
    ''' An Integer outside the enumeration leaves Literal empty, so only the optional text is
    ''' written.
    ''' </summary>
    Public Sub GenerarError(ByVal Errorcito As Integer, Optional ByVal TextoOpcional As String = "")
        Dim Literal = ""
        Select Case Errorcito
            Case GenerarErrores.ParametrosMal : Literal = "1-Parametros incorrectos"
            Case GenerarErrores.CertificadoPassMal : Literal = "2-Certificado o contraseña incorrectos"
            Case GenerarErrores.SinFicheros : Literal = "3-No hay ficheros para firmar"
            ' Code 4 is followed by the certificate expiry date passed in TextoOpcional.
            Case GenerarErrores.Caducado : Literal = "4-Correcto|"
            Case GenerarErrores.TodoCorrecto : Literal = "0-Sin errores al firmar"
            Case GenerarErrores.ErrorAlFirmar : Literal = "5-Error al firmar"
        End Select
        'Si existe el fichero de resultados lo elimino
        ' Obtener la ruta del directorio del ejecutable
        Dim FicheroResultados As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\" & FicheroResultadoAutomaticoError
        ' Combinar la ruta del directorio con el nombre del archivo

        Try
            ' Deleting first and then appending leaves only this run's result in the file.
            ' File.Delete does not fail when the file is absent.
            IO.File.Delete(FicheroResultados)
            Dim SW As IO.StreamWriter = IO.File.AppendText(FicheroResultados)
            SW.Write(Literal + TextoOpcional)
            SW.Flush()
            SW.Close()
        Catch ex As Exception

            ' The result could not be written: the process ends with code 1 instead of 0.
            Console.WriteLine(ex.Message)
            Environment.Exit(1)
        End Try


        End

    End Sub


End Module
