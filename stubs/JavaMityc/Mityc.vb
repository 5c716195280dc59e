' Stand-in for the MITyC XAdES library (es.mityc.*), which no registry serves here. Only the
' types and members that FirmadorXML calls. It signs with plain XML-DSig, not XAdES-BES: an
' enveloped signature over the whole document, with the certificate in KeyInfo and, for each
' object to sign, a signed ds:Object holding its description and MIME type. The XAdES format,
' schema and Facturae policy it is given are not applied; the trust and policy types are plain
' holders.
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports java.security
Imports java.security.cert

Namespace es.mityc.javasign.pkstore
    ''' <summary>
    ''' Where a key store asks for the password that opens a certificate's private key.
    ''' </summary>
    Public Interface IPassStoreKS
        Function getPassword(certificado As X509Certificate) As Char()
    End Interface

    Public Interface IPKStoreManager
        Function getSignCertificates() As java.util.List
        Function getPrivateKey(certificado As X509Certificate) As PrivateKey
        Function getProvider(certificado As X509Certificate) As Provider
    End Interface
End Namespace

Namespace es.mityc.javasign.pkstore.keystore
    Public Class KSStore
        Implements IPKStoreManager
        Private ReadOnly Almacen As java.security.KeyStore
        Private ReadOnly Contraseñas As IPassStoreKS

        Public Sub New(almacen As java.security.KeyStore, contraseñas As IPassStoreKS)
            Me.Almacen = almacen
            Me.Contraseñas = contraseñas
        End Sub

        ''' <summary>
        ''' The certificates of the store that have a private key.
        ''' </summary>
        Public Function getSignCertificates() As java.util.List Implements IPKStoreManager.getSignCertificates
            Dim lista As New java.util.Lista
            For Each certificado In Almacen.Certificados
                If certificado.HasPrivateKey Then lista.Elementos.Add(New X509Certificate(certificado))
            Next
            Return lista
        End Function

        ''' <summary>
        ''' Opens the store again with the password its IPassStoreKS gives for this certificate.
        ''' </summary>
        Public Function getPrivateKey(certificado As X509Certificate) As PrivateKey Implements IPKStoreManager.getPrivateKey
            Dim abiertos As New System.Security.Cryptography.X509Certificates.X509Certificate2Collection
            abiertos.Import(Almacen.Datos, New String(Contraseñas.getPassword(certificado)), System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable)
            For Each abierto In abiertos
                If abierto.Thumbprint = certificado.Certificado.Thumbprint AndAlso abierto.HasPrivateKey Then Return New ClavePrivada(abierto.PrivateKey)
            Next
            Return Nothing
        End Function

        Public Function getProvider(certificado As X509Certificate) As Provider Implements IPKStoreManager.getProvider
            Return New Provider
        End Function
    End Class
End Namespace

Namespace es.mityc.javasign.trust
    Public Class TrustFactory
        Public Shared instance As TrustFactory
        Public Shared truster As PropsTruster

        Public Shared Function newInstance() As TrustFactory
            Return New TrustFactory
        End Function
    End Class

    Public Class PropsTruster
        Private Shared ReadOnly Unico As New PropsTruster

        Public Shared Function getInstance() As PropsTruster
            Return Unico
        End Function
    End Class
End Namespace

Namespace es.mityc.javasign.xml.xades.policy
    Public Class PoliciesManager
        Public Shared POLICY_SIGN As facturae.Facturae31Manager
        Public Shared POLICY_VALIDATION As facturae.Facturae31Manager
    End Class
End Namespace

Namespace es.mityc.javasign.xml.xades.policy.facturae
    Public Class Facturae31Manager
    End Class
End Namespace

Namespace es.mityc.javasign.xml.refs
    ''' <summary>
    ''' The reference that covers the whole XML document.
    ''' </summary>
    Public Class AllXMLToSign
    End Class

    Public Class ObjectToSign
        Friend ReadOnly Referencia As AllXMLToSign
        Friend ReadOnly Descripcion As String
        Friend ReadOnly TipoMime As String

        Public Sub New(referencia As AllXMLToSign, descripcion As String, identificador As Object, tipoMime As String, codificacion As Object)
            Me.Referencia = referencia
            Me.Descripcion = descripcion
            Me.TipoMime = tipoMime
        End Sub
    End Class
End Namespace

Namespace es.mityc.firmaJava.libreria.xades
    Public Enum EnumFormatoFirma
        XAdES_BES
    End Enum

    Public Enum XAdESSchemas
        XAdES_132
    End Enum

    Public Class DataToSign
        Friend Documento As org.w3c.dom.Document
        Friend Codificacion As String = "UTF-8"
        Friend Envuelta As Boolean
        Friend ReadOnly Objetos As New List(Of es.mityc.javasign.xml.refs.ObjectToSign)

        ' Format, schema and policy belong to XAdES, which this stand-in does not apply.
        Public Sub setXadesFormat(formato As EnumFormatoFirma)
        End Sub

        Public Sub setEsquema(esquema As XAdESSchemas)
        End Sub

        Public Sub setPolicyKey(clave As String)
        End Sub

        Public Sub setAddPolicy(añadir As Boolean)
        End Sub

        Public Sub setXMLEncoding(codificacion As String)
            Me.Codificacion = codificacion
        End Sub

        Public Sub setEnveloped(envuelta As Boolean)
            Me.Envuelta = envuelta
        End Sub

        Public Sub addObject(objeto As es.mityc.javasign.xml.refs.ObjectToSign)
            Objetos.Add(objeto)
        End Sub

        Public Sub setDocument(documento As org.w3c.dom.Document)
            Me.Documento = documento
        End Sub
    End Class

    Public Class FirmaXML
        ''' <summary>
        ''' Signs the document in place and gives it as the first element.
        ''' </summary>
        Public Function signFile(certificado As X509Certificate, datos As DataToSign, clave As PrivateKey, proveedor As Provider) As Object()
            If Not datos.Envuelta Then Throw New NotSupportedException("Solo firma envuelta")
            Dim documento = datos.Documento.Xml
            Dim declaracion = TryCast(documento.FirstChild, XmlDeclaration)
            If declaracion Is Nothing Then
                documento.InsertBefore(documento.CreateXmlDeclaration("1.0", datos.Codificacion, Nothing), documento.FirstChild)
            Else
                declaracion.Encoding = datos.Codificacion
            End If

            Dim firma As New SignedXml(documento) With {.SigningKey = CType(clave, ClavePrivada).Clave, .KeyInfo = New KeyInfo}
            firma.KeyInfo.AddClause(New KeyInfoX509Data(certificado.Certificado))
            For i = 0 To datos.Objetos.Count - 1
                Dim todo As New Reference("")
                todo.AddTransform(New XmlDsigEnvelopedSignatureTransform)
                firma.AddReference(todo)

                Dim descripcion = documento.CreateElement("Description")
                descripcion.InnerText = datos.Objetos(i).Descripcion
                firma.AddObject(New DataObject("Object-" & i, datos.Objetos(i).TipoMime, "", descripcion))
                firma.AddReference(New Reference("#Object-" & i))
            Next
            firma.ComputeSignature()
            documento.DocumentElement.AppendChild(documento.ImportNode(firma.GetXml(), True))
            Return {datos.Documento}
        End Function
    End Class
End Namespace

Namespace es.mityc.firmaJava.libreria.utilidades
    Public Class UtilidadTratarNodo
        ''' <summary>
        ''' Writes the document as it is, whitespace included, so that its signature holds; the
        ''' flag is accepted and has no other effect here.
        ''' </summary>
        Public Shared Sub saveDocumentToOutputStream(documento As org.w3c.dom.Document, salida As java.io.OutputStream, opcion As Boolean)
            documento.Xml.Save(salida.Flujo)
        End Sub
    End Class
End Namespace
