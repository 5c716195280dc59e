' Signs, in place, the XML files of one folder with a certificate the user picks, then renames
' each file to mark it signed. On first activation the form takes the folder from the command line
' and checks that it holds matching files. The user then chooses a certificate from the current
' user's personal store, and the remembered thumbprint is offered first. Each file gets an
' enveloped XML-DSig signature, is saved over itself and is renamed, with progress shown in the
' label and bar. A timer started after the loop ends the program. Option Compare Text makes every
' = and <> string comparison here case-insensitive, thumbprints and extension names included.
Option Compare Text

Imports System.Xml
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports X509Certificate = System.Security.Cryptography.X509Certificates.X509Certificate

Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.IO
Imports System.Xml.Schema
Public Class Form1


	''' <summary>
	''' Activated fires each time the window regains focus, so this flag limits the whole signing
	''' run to the first activation.
	''' </summary>
	Private primera As Boolean = True


	''' <summary>
	''' Command() returns the whole command line as one string, and that string is the folder. The
	''' form is disabled while a certificate is chosen and the files are signed. ComprobarInicio and
	''' a refused certificate both end the process with End, so signing only starts with a valid
	''' folder and a certificate.
	''' </summary>
	Private Sub Form1_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
		If Not primera Then Exit Sub
		primera = False
		Me.Enabled = False
		ComprobarInicio(Command())
		Dim objCertificado As X509Certificate2 = ComprobarFirma()
		If objCertificado Is Nothing Then
			MsgBox("No se han podido firmar los ficheros.", vbExclamation)
			End
		End If
		ComienzaFirma(Command(), objCertificado)
		Me.Enabled = True
	End Sub

	''' <summary>
	''' Reads the last thumbprint again on each attempt, so a retry offers the remembered
	''' certificate first once more. Each Yes to retry adds one level of recursion. A chosen
	''' certificate has its thumbprint stored for the next run.
	''' </summary>
	Private Function ComprobarFirma() As X509Certificate2
		Dim FicheroFirmaHashCertificado As String
		Dim objCertificado As X509Certificate2

		FicheroFirmaHashCertificado = getFicheroHashCertificadoFirma()


		objCertificado = BuscarFirma(FicheroFirmaHashCertificado)
		If objCertificado Is Nothing Then

			If MsgBox("No ha seleccionado ningún certificado. ¿Desea volver a intentar seleccionar un certificado?", MsgBoxStyle.YesNo Or MsgBoxStyle.Information) = MsgBoxResult.Yes Then
				Return ComprobarFirma()
			Else
				Return Nothing
			End If

		End If

		' The Boolean result is ignored, so failing to store the thumbprint does not stop signing.
		setFicheroHashCertificadoFirma(objCertificado.Thumbprint)

		Return objCertificado

	End Function

	''' <summary>
	''' Kept in the folder of the running executable, not in the folder being signed.
	''' </summary>
	Const NombreFicheroHashCertificado As String = "FirmaHashCertificado.txt"

	''' <summary>
	''' Returns the first line, trimmed, as the remembered thumbprint. It returns "" when the file
	''' is missing or unreadable, and also when it is empty: ReadLine then gives Nothing and Trim
	''' throws, which the catch turns into "". BuscarFirma reads "" as no previous certificate.
	''' </summary>
	Public Function getFicheroHashCertificadoFirma() As String

		Try
			'abrir el fichero

			Dim rutaCertificado As String
			rutaCertificado = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\" + NombreFicheroHashCertificado
			If Not System.IO.File.Exists(rutaCertificado) Then
				Return ""
			End If


			Dim objSReader = New System.IO.StreamReader(rutaCertificado)
			Dim sLinea As String


			sLinea = objSReader.ReadLine()
			objSReader.Close()
			Return sLinea.Trim
		Catch ex As Exception
			Return ""
		End Try

	End Function

	''' <summary>
	''' Deletes first because AppendText would otherwise add to the old text, so the file holds only
	''' the latest thumbprint, with no line break. File.Delete on a missing file does nothing. Any
	''' IO error gives False.
	''' </summary>
	Public Function setFicheroHashCertificadoFirma(ByVal HashCertificado As String) As Boolean
		Try
			Dim rutaCertificado As String
			rutaCertificado = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\" + NombreFicheroHashCertificado

			System.IO.File.Delete(rutaCertificado)


			Dim objWriter = System.IO.File.AppendText(rutaCertificado)
			objWriter.Write(HashCertificado)
			objWriter.Flush()
			objWriter.Close()
			Return True
		Catch ex As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Works in two modes. With "" it describes each store certificate in order and returns the
	''' first one the user accepts, or Nothing if all are declined. With a thumbprint it offers only
	''' the certificate that matches it. If that one is declined or absent, it starts over in ""
	''' mode. Example: the store holds A, B, C and the saved thumbprint is B's. B is offered, the
	''' user says No, and BuscarFirma("") then offers A, B and C in turn.
	''' </summary>
	Private Function BuscarFirma(ByVal HashCertificadoAnterior As String) As X509Certificate2
		Try

			'Create a collection object and populate it from the personal store.
			Dim sMensaje As String
			' OpenExistingOnly does not create a missing store. The exception it raises then
			' reaches the outer catch, and the result is Nothing.
			Dim objstore As X509Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)

			objstore.Open(OpenFlags.OpenExistingOnly)

			Dim objCerts As X509Certificate2Collection
			objCerts = objstore.Certificates


			Dim iCert As Integer
			Dim objCert As X509Certificate2
			For iCert = 0 To objCerts.Count - 1
				Try
				sMensaje = "Certificado nº : " + CStr(iCert)
				objCert = objCerts(iCert)

				sMensaje = sMensaje + vbNewLine + "Persona = " + objCert.Subject
				sMensaje = sMensaje + vbNewLine + "Emisor = " + objCert.Issuer
				sMensaje = sMensaje + vbNewLine + "Válido desde = " + objCert.NotBefore.ToString()
				sMensaje = sMensaje + vbNewLine + "Válido hasta = " + objCert.NotAfter.ToString()
				sMensaje = sMensaje + vbNewLine + "Tamaño de la clave = " + objCert.PublicKey.Key.KeySize.ToString()
				sMensaje = sMensaje + vbNewLine + "Número de serie = " + objCert.SerialNumber
				sMensaje = sMensaje + vbNewLine + "Hash = " + objCert.Thumbprint


				Dim x509Extension As X509Extension
				' Each extension adds its friendly name and OID value to the message. Key usage,
				' basic constraints, subject key identifier and enhanced key usage add their
				' decoded values. The casts rely on the framework giving those specific extension
				' types for these OIDs.
				For Each x509Extension In objCerts(iCert).Extensions
					' Mostrar cada extension
					Console.WriteLine((x509Extension.Oid.FriendlyName & "(" & x509Extension.Oid.Value & ")"))
					sMensaje = sMensaje & vbNewLine & (x509Extension.Oid.FriendlyName & "(" & x509Extension.Oid.Value & ")")

					' Mostrar los nombres a amigables
					If x509Extension.Oid.FriendlyName = "Key Usage" Then
						Dim keyUsageExtension As X509KeyUsageExtension = CType(x509Extension, X509KeyUsageExtension)
						Console.WriteLine(keyUsageExtension.KeyUsages)
						sMensaje = sMensaje & vbNewLine & (keyUsageExtension.KeyUsages)
					End If

					If x509Extension.Oid.FriendlyName = "Basic Constraints" Then
						Dim basicConstraintsExtension As X509BasicConstraintsExtension = CType(x509Extension, X509BasicConstraintsExtension)
						Console.WriteLine(basicConstraintsExtension.CertificateAuthority)
						Console.WriteLine(basicConstraintsExtension.HasPathLengthConstraint)
						Console.WriteLine(basicConstraintsExtension.PathLengthConstraint)
						sMensaje = sMensaje & vbNewLine & (basicConstraintsExtension.CertificateAuthority)
						sMensaje = sMensaje & vbNewLine & (basicConstraintsExtension.HasPathLengthConstraint)
						sMensaje = sMensaje & vbNewLine & (basicConstraintsExtension.PathLengthConstraint)
					End If

					If x509Extension.Oid.FriendlyName = "Subject Key Identifier" Then
						Dim subjectKeyIdentifierExt As X509SubjectKeyIdentifierExtension = CType(x509Extension, X509SubjectKeyIdentifierExtension)
						Console.WriteLine(subjectKeyIdentifierExt.SubjectKeyIdentifier)
						sMensaje = sMensaje & vbNewLine & (subjectKeyIdentifierExt.SubjectKeyIdentifier)

					End If

					If x509Extension.Oid.FriendlyName = "Enhanced Key Usage" Then
						Dim enhancedKeyUsageExtension As X509EnhancedKeyUsageExtension = CType(x509Extension, X509EnhancedKeyUsageExtension)
						Dim oidCollection As OidCollection = enhancedKeyUsageExtension.EnhancedKeyUsages

						Dim oid As Oid
						For Each oid In oidCollection
							Console.WriteLine((oid.FriendlyName & "(" & oid.Value & ")"))
							sMensaje = sMensaje & vbNewLine & (oid.FriendlyName & "(" & oid.Value & ")")
						Next oid
					End If
				Next x509Extension

				' Thumbprint comparison ignores case because of Option Compare Text, so a stored
				' value in lower case still matches.
				If HashCertificadoAnterior = "" Then
					If MsgBox("¿Desea utilizar este CERTIFICADO?" + vbNewLine + sMensaje, vbYesNo + vbInformation) = MsgBoxResult.Yes Then
						Return objCert
					End If
				Else
					If HashCertificadoAnterior = objCert.Thumbprint Then
						If MsgBox("Este es el certificado usado la última vez ¿Desea utilizar este CERTIFICADO?" + vbNewLine + sMensaje, vbYesNo + vbInformation) = MsgBoxResult.Yes Then
							Return objCert
						End If
						' Declining the remembered certificate falls back to offering every
						' certificate, including this one again.
						Return BuscarFirma("")
					End If
				End If
				sMensaje = ""
				Catch ex As Exception
					' A certificate that cannot be described, such as one whose public key cannot be
					' read, is skipped and the search goes on with the next one.
					Console.WriteLine("Information could not be written out for this certificate.")
					MsgBox("No se puede obtener información de este certificado.")
				End Try

			Next iCert

			objstore.Close()
			' The loop ends with no choice made. In "" mode that means every certificate was
			' declined. In thumbprint mode the remembered certificate was not found, so the full
			' list is offered.
			If HashCertificadoAnterior = "" Then Return Nothing
			Return BuscarFirma("")
		Catch ex As Exception
			' An exception outside the description of one certificate, such as opening the store,
			' ends the search with Nothing.
			Console.WriteLine("Information could not be written out for this certificate.")
			MsgBox("No se puede obtener información de este certificado.")
		End Try

		Return Nothing

	End Function

	''' <summary>
	''' Arms the one-time run in Form1_Activated.
	''' </summary>
	Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		primera = True
	End Sub

	''' <summary>
	''' Every failure here ends the process with End, which skips any further form events. The
	''' pattern matches file names that contain FIRMAR anywhere before the .xml extension.
	''' </summary>
	Public Sub ComprobarInicio(ByVal Carpeta As String)
		' Quotes are stripped because a path with spaces comes quoted on the command line. For
		' example, "C:\datos\lote 1" becomes C:\datos\lote 1.
		Carpeta = Carpeta.Replace("""", "")
		If Carpeta = "" Then
			MsgBox("Este programa solo funciona si es llamado desde GESTIÓN DUKE", vbExclamation)
			End
		End If

		If System.IO.Directory.Exists(Carpeta) = False Then
			MsgBox("Este programa solo funciona si es llamado desde GESTIÓN DUKE", vbExclamation)
			End
		End If

		Dim aFicheros() As String
		aFicheros = System.IO.Directory.GetFiles(Carpeta, "*" & LITERAL_FIRMAR & "*.xml")
		If aFicheros.GetLength(0) = 0 Then
			MsgBox("No se encuentran ficheros para firmar en esta carpeta : " + Carpeta, vbExclamation)
			End
		End If


	End Sub

	''' <summary>
	''' Text searched for in file names and replaced with LITERAL_FIRMADO once a file is signed.
	''' Matching ignores case.
	''' </summary>
	Const LITERAL_FIRMAR As String = "FIRMAR"
	Const LITERAL_FIRMADO As String = "Firmada"

	''' <summary>
	''' Lists the folder again, so the file set is whatever exists at signing time. The bar value is
	''' set to the index before each file, so with 3 files it shows 0, 1, 2 against a maximum of 3.
	''' DoEvents and Refresh repaint the label and bar because the work runs on the UI thread.
	''' </summary>
	Public Sub ComienzaFirma(ByVal Carpeta As String, ByVal objCertificado As X509Certificate2)
		Carpeta = Carpeta.Replace("""", "")
		Dim aFicheros() As String
		aFicheros = System.IO.Directory.GetFiles(Carpeta, "*" & LITERAL_FIRMAR & "*.xml")
		If aFicheros.GetLength(0) = 0 Then
			MsgBox("No se encuentran ficheros para firmar en esta carpeta : " + Carpeta, vbExclamation)
			End
		End If

		Dim iFic As Integer
		progreso.Value = 0
		progreso.Maximum = aFicheros.GetLength(0)
		lblestado.Text = "Ficheros firmados : " & vbNewLine

		For iFic = 0 To aFicheros.GetLength(0) - 1
			progreso.Value = iFic
			My.Application.DoEvents()
			Me.Refresh()
			Me.Visible = True

			' Errors are caught inside FirmaFichero, so one bad file is logged and the loop goes
			' on with the next.
			FirmaFichero(aFicheros.GetValue(iFic), objCertificado)

		Next iFic


		' The message box below pumps messages, so once the timer interval passes its tick ends
		' the program, even with the box still open.
		temporizador.Start()


		MsgBox("Ficheros firmados", vbInformation)

	End Sub


	''' <summary>
	''' Returns False when no element named exactly Signature exists. Otherwise it checks the first
	''' one. The name match uses the qualified name, so a prefixed element such as ds:Signature is
	''' not found.
	''' </summary>
	Public Function VerificarFirma(ByVal xmlDoc As XmlDocument, objCertificado As X509Certificate2) As Boolean
		Dim nodeList As XmlNodeList

		nodeList = xmlDoc.GetElementsByTagName("Signature")


		If nodeList.Count = 0 Then
			' A document with no Signature element is not signed.
			Return False
		Else
			Return VerificarFirmaConCertificado(xmlDoc, objCertificado)
		End If
	End Function

	''' <summary>
	''' With verifySignatureOnly True, only the signature against the certificate's public key is
	''' checked, not the chain or the validity dates.
	''' </summary>
	Private Function VerificarFirmaConCertificado(ByVal xmlDoc As XmlDocument, objCertificado As X509Certificate2) As Boolean
		Dim nodeList As XmlNodeList

		nodeList = xmlDoc.GetElementsByTagName("Signature")

		Dim signedXml As SignedXml = New SignedXml(xmlDoc)
		signedXml.LoadXml(nodeList(0))
		Return signedXml.CheckSignature(objCertificado, True)
	End Function


	''' <summary>
	''' Builds an enveloped signature over the whole document (Uri "") and adds it to xmlDoc itself,
	''' returning that same object. No KeyInfo is added, so the signed file does not carry the
	''' certificate, and checking it needs the certificate from elsewhere. If the certificate's
	''' private key is not available, the exception goes to the caller.
	''' </summary>
	Public Function Firmar(ByVal xmlDoc As XmlDocument, ByVal objCertificado As X509Certificate2) As XmlDocument


		Dim signerKey As AsymmetricAlgorithm = objCertificado.PrivateKey

		Dim signedXml As New SignedXml(xmlDoc)

		' These fixed Id values appear in every signed file as attributes of the Signature and
		' SignedInfo elements.
		signedXml.Signature.Id = "Signature"

		signedXml.SigningKey = signerKey

		signedXml.SignedInfo.Id = "Signature-SignedInfo"

		'Create a reference to be signed
		Dim reference As New Reference
		reference.Uri = ""

		' Agregar una transformacion al reference.
		Dim xmlDsigC14NTransform As New XmlDsigC14NWithCommentsTransform()
		reference.AddTransform(xmlDsigC14NTransform)

		' Agregar una transformacion al reference.
		Dim env As New XmlDsigEnvelopedSignatureTransform
		reference.AddTransform(env)

		signedXml.AddReference(reference)

		' Cómputo de la firma digital.
		signedXml.ComputeSignature()

		' Get the XML representation the signature and save
		' it to an XmlElement object.
		Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()

		' Append the element to the XML document.
		xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xmlDigitalSignature, True))


		Return xmlDoc
	End Function

	''' <summary>
	''' PreserveWhitespace keeps the file's whitespace as it was hashed, so saving does not alter
	''' the signed content. The file is overwritten before the rename. If the rename fails, for
	''' example because the target name exists, the signed file keeps its old name and the error
	''' lines are shown.
	''' </summary>
	Public Sub FirmaFichero(ByVal fichero As String, ByVal objCertificado As X509Certificate2)

		Try
			lblestado.Text = lblestado.Text + "      Comienza fichero : " + fichero + vbNewLine


			Dim xmlDoc As New XmlDocument()
			xmlDoc.PreserveWhitespace = True
			xmlDoc.Load(fichero)
			Dim xmlFirmado As XmlDocument

			xmlFirmado = Firmar(xmlDoc, objCertificado)
			xmlFirmado.Save(fichero)
			xmlFirmado = Nothing

			Dim nombreNuevo As String
			' Replaces every case-insensitive occurrence in the file name only, so the file stays
			' in its folder whatever the folder names hold.
			nombreNuevo = Path.Combine(Path.GetDirectoryName(fichero), Replace(Path.GetFileName(fichero), LITERAL_FIRMAR, LITERAL_FIRMADO, 1, -1, CompareMethod.Text))

			Rename(fichero, nombreNuevo)
			fichero = nombreNuevo
			lblestado.Text = lblestado.Text + "      ++++ Guardado correcto del fichero  : " + fichero + vbNewLine

		Catch ex As Exception
			lblestado.Text = lblestado.Text + "      ****************** " + vbNewLine
			lblestado.Text = lblestado.Text + "      ************** error con el fichero  : " + fichero + vbNewLine
			Console.WriteLine(ex.Message)
		End Try

	End Sub


	''' <summary>
	''' Signs through the XDocument path: the loaded text is parsed, then SignDocument signs and
	''' verifies it. Saving and renaming then follow as in FirmaFichero.
	''' </summary>
	Public Sub FirmaFicheroOtroModoDaError(ByVal fichero As String, ByVal objCertificado As X509Certificate2)

		Try

			lblestado.Text = lblestado.Text + "      Comienza fichero : " + fichero + vbNewLine

			Dim xmlDoc As New XmlDocument()
			xmlDoc.PreserveWhitespace = True
			xmlDoc.Load(fichero)
			Dim xmlFirmado As XDocument

			xmlFirmado = SignDocument(XDocument.Parse(xmlDoc.OuterXml), objCertificado)
			xmlFirmado.Save(fichero)
			xmlFirmado = Nothing
			Dim nombreNuevo As String
			nombreNuevo = Path.Combine(Path.GetDirectoryName(fichero), Replace(Path.GetFileName(fichero), LITERAL_FIRMAR, LITERAL_FIRMADO, 1, -1, CompareMethod.Text))

			Rename(fichero, nombreNuevo)
			fichero = nombreNuevo
			lblestado.Text = lblestado.Text + "      ++++ Guardado correcto del fichero  : " + fichero + vbNewLine

		Catch ex As Exception
			lblestado.Text = lblestado.Text + "      ****************** " + vbNewLine
			lblestado.Text = lblestado.Text + "      ************** error con el fichero  : " + fichero + vbNewLine
			Console.WriteLine(ex.Message)
		End Try


	End Sub

    ''' <summary>
    ''' Works on copies: it signs an XmlDocument built from the input, then attaches the signature
    ''' to a new XDocument loaded from it. The result is verified before it is returned, so an
    ''' invalid signature throws instead of being saved.
    ''' </summary>
    Public Function SignDocument(originalDocument As XDocument, certificate As X509Certificate2) As XDocument
        If originalDocument.Root Is Nothing Then
            Throw New ArgumentException("Documento XML no Válido; no hay nodo primario.", "originalDocument")
        End If

        Dim signature = GetSignature(originalDocument, certificate)
        Dim signedDocument = GetSignedDocument(originalDocument, signature)

        ' just to be sure, verify the signature we just created
        VerifySignature(signedDocument, certificate)

        Return signedDocument
    End Function

    Private Function GetSignature(originalDocument As XNode, certificate As X509Certificate2) As SignedXml
        Dim xmlDocument = GetXmlDocument(originalDocument)

        If xmlDocument.DocumentElement Is Nothing Then
            Throw New InvalidOperationException("Documento XML no Válido; no hay nodo primario.")
        End If

        Dim signature = New SignedXml(xmlDocument)
        Dim data = New System.Security.Cryptography.Xml.DataObject("message", "", "", xmlDocument.DocumentElement)
        ' The reference uses only the enveloped transform. The X509Data clause embeds the
        ' certificate in KeyInfo, so a reader of the output can take the public key from the
        ' signature itself.
        signature.AddReference(GetSignatureReference())
        signature.SigningKey = certificate.PrivateKey
        signature.KeyInfo = GetCertificateKeyInfo(certificate)

        Try
            signature.ComputeSignature()
        Catch e As System.Exception
            Console.WriteLine(e.Message)
            ' Throw without an argument rethrows the same exception after logging, keeping its
            ' stack trace.
            Throw
        End Try


        Return signature
    End Function

    ''' <summary>
    ''' Serializes without formatting and with whitespace preserved, so the XmlDocument holds the
    ''' same text as the XDocument. The digest computed here then still matches once the signature
    ''' is moved back.
    ''' </summary>
    Private Function GetXmlDocument(originalDocument As XNode) As XmlDocument
        Dim xmlDocument = New XmlDocument()
        xmlDocument.PreserveWhitespace = True
        xmlDocument.LoadXml(originalDocument.ToString(SaveOptions.DisableFormatting))
        Return xmlDocument
    End Function

    Private Function GetSignatureReference() As Reference
        Dim reference = New Reference("")
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())

        Return reference
    End Function

    Private Function GetCertificateKeyInfo(certificate As X509Certificate) As KeyInfo
        Dim keyInfo = New KeyInfo()
        keyInfo.AddClause(New KeyInfoX509Data(certificate))

        Return keyInfo
    End Function

    Const SafeLoadOptions As LoadOptions = LoadOptions.PreserveWhitespace
    Const SafeSaveOptions As SaveOptions = SaveOptions.DisableFormatting
    ''' <summary>
    ''' Parses the signature element into an XElement and adds it as the last child of the root of a
    ''' fresh copy of the original. The input node is left unchanged.
    ''' </summary>
    Private Function GetSignedDocument(originalDocument As XNode, signedXml As SignedXml) As XDocument
        ' Obtengo el nodo de firma del XMlDocument firmado
        Dim signedDocument = signedXml.GetXml()

        ' Cargo la firma de XElement con las opciones de carga adecuadas
        Dim signature = XElement.Parse(signedDocument.OuterXml, SafeLoadOptions)

        ' Cargo el XDocument original con las opciones de carga adecuadas
        Dim originalXDocument = XDocument.Load(originalDocument.CreateReader(), SafeLoadOptions)

        If originalXDocument.Root Is Nothing Then
            Throw New InvalidOperationException("Documento XML no Válido; no hay nodo primario.")
        End If

        ' Añado la nueva firma de XElement al XDocument
        originalXDocument.Root.Add(signature)

        Return originalXDocument
    End Function

    ''' <summary>
    ''' Finds the first Signature element in the XML-DSig namespace, unlike VerificarFirma's
    ''' name-only match. It throws when the check fails. When no such element exists, the Nothing
    ''' passed to LoadXml raises an exception too.
    ''' </summary>
    Private Sub VerifySignature(signedDocument As XNode, certificate As X509Certificate2)
        Dim xmlDocument = New XmlDocument()
        xmlDocument.PreserveWhitespace = True
        xmlDocument.LoadXml(signedDocument.ToString(SaveOptions.DisableFormatting))

        If xmlDocument.DocumentElement Is Nothing Then
            Throw New InvalidOperationException("Documento XML no Válido; no hay nodo primario.")
        End If

        Dim signed = New SignedXml(xmlDocument)

        signed.LoadXml(CType(xmlDocument.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))

        ' Check the signature and return the result.
        If Not signed.CheckSignature(certificate, True) Then
            Throw New InvalidOperationException("La firma no es válida.")
        End If
    End Sub


	''' <summary>
	''' Stops the timer first so the tick cannot repeat, then ends the program.
	''' </summary>
	Private Sub temporizador_Tick(sender As Object, e As EventArgs) Handles temporizador.Tick
		temporizador.Stop()
		End
	End Sub

    Sub PruebaCertificados1()

    End Sub

    ''' <summary>
    ''' Signs with an RSA key held in the named key container rather than with the certificate.
    ''' RSACryptoServiceProvider reuses the key stored under that container name, or creates and
    ''' persists one if none exists. The signed file is then saved and renamed as in FirmaFichero.
    ''' </summary>
    Public Sub FirmaFicheroPruebas(ByVal fichero As String, ByVal objCertificado As X509Certificate2)


        Try
			lblestado.Text = lblestado.Text + "      Comienza fichero : " + fichero + vbNewLine


            ' Create a new CspParameters object to specify a key container.
            Dim cspParams As New CspParameters()
            cspParams.KeyContainerName = "XML_DSIG_RSA_KEY"

            ' Create a new RSA key and save it in the container.
            Dim rsaKey As New RSACryptoServiceProvider(cspParams)

            Dim xmlDoc As New XmlDocument()
            xmlDoc.PreserveWhitespace = True
            xmlDoc.Load(fichero)

            ' Sign the XML document.
            SignXml(xmlDoc, rsaKey)

            Console.WriteLine("XML file signed.")

            xmlDoc.Save(fichero)

            xmlDoc = Nothing

            Dim ficheroNuevo As String
            ficheroNuevo = Path.Combine(Path.GetDirectoryName(fichero), Replace(Path.GetFileName(fichero), LITERAL_FIRMAR, LITERAL_FIRMADO, 1, -1, CompareMethod.Text))

            Rename(fichero, ficheroNuevo)
            fichero = ficheroNuevo

			lblestado.Text = lblestado.Text + "      ++++ Guardado correcto del fichero  : " + fichero + vbNewLine

        Catch ex As Exception
			lblestado.Text = lblestado.Text + "      ****************** " + vbNewLine
			lblestado.Text = lblestado.Text + "      ************** error con el fichero  : " + fichero + vbNewLine

			Console.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same enveloped signature as Firmar but with no canonicalization transform, no Id values and
    ''' no KeyInfo. It throws ArgumentException when either argument is Nothing, and it adds the
    ''' signature to xmlDoc itself.
    ''' </summary>
    Sub SignXml(ByVal xmlDoc As XmlDocument, ByVal Key As RSA)

        ' Check the arguments.
        If xmlDoc Is Nothing Then
            Throw New ArgumentException("xmlDoc")
        End If
        If Key Is Nothing Then
            Throw New ArgumentException("Key")
        End If
        ' Create a SignedXml object.
        Dim signedXml As New SignedXml(xmlDoc)

        ' Add the key to sign the object
        signedXml.SigningKey = Key

        ' Create a reference to be signed
        Dim reference As New Reference
        reference.Uri = ""

        ' Agregar una transformacion al reference.
        Dim env As New XmlDsigEnvelopedSignatureTransform
        reference.AddTransform(env)

        signedXml.AddReference(reference)

        ' Cómputo de la firma digital.
        signedXml.ComputeSignature()

        ' Get the XML representation the signature and save
        ' it to an XmlElement object.
        Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()

        ' Append the element to the XML document.
        xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xmlDigitalSignature, True))


    End Sub

End Class
