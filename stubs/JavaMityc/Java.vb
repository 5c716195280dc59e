' Stand-in for the Java class library as .NET code converted from Java sees it (java.io,
' java.security, java.util, javax.xml.parsers, org.w3c.dom), which no registry serves here.
' Only the types and members that FirmadorXML calls, doing the work with .NET.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

Namespace java.io
    Public MustInherit Class InputStream
        Friend Flujo As Stream
    End Class

    Public Class FileInputStream
        Inherits InputStream
        Public Sub New(ruta As String)
            Flujo = File.OpenRead(ruta)
        End Sub
    End Class

    Public Class BufferedInputStream
        Inherits InputStream
        Public Sub New(origen As InputStream)
            Flujo = New BufferedStream(origen.Flujo)
        End Sub
    End Class

    Public MustInherit Class OutputStream
        Friend Flujo As Stream
        Public Sub close()
            Flujo.Dispose()
        End Sub
    End Class

    Public Class FileOutputStream
        Inherits OutputStream
        Public Sub New(ruta As String)
            Flujo = File.Create(ruta)
        End Sub
    End Class
End Namespace

Namespace java.security
    Public Interface PrivateKey
    End Interface

    Friend Class ClavePrivada
        Implements PrivateKey
        Friend ReadOnly Clave As AsymmetricAlgorithm
        Friend Sub New(clave As AsymmetricAlgorithm)
            Me.Clave = clave
        End Sub
    End Class

    Public Class Provider
    End Class

    ''' <summary>
    ''' A PKCS#12 key store: load reads the whole file and opens it with the password, which
    ''' throws when the password or the file is wrong.
    ''' </summary>
    Public Class KeyStore
        Friend Datos As Byte()
        Friend Certificados As New X509Certificate2Collection

        Public Shared Function getInstance(tipo As String) As KeyStore
            If tipo <> "PKCS12" Then Throw New NotSupportedException(tipo)
            Return New KeyStore
        End Function

        Public Sub load(flujo As java.io.InputStream, contraseña As Char())
            Using memoria As New MemoryStream
                flujo.Flujo.CopyTo(memoria)
                Datos = memoria.ToArray()
            End Using
            flujo.Flujo.Dispose()
            Certificados.Import(Datos, New String(contraseña), X509KeyStorageFlags.Exportable)
        End Sub
    End Class
End Namespace

Namespace java.security.cert
    Public Class X509Certificate
        Friend ReadOnly Certificado As X509Certificate2
        Friend Sub New(certificado As X509Certificate2)
            Me.Certificado = certificado
        End Sub

        Public Function getNotAfter() As java.util.Date
            Return New java.util.Date(New DateTimeOffset(Certificado.NotAfter.ToUniversalTime()).ToUnixTimeMilliseconds())
        End Function
    End Class
End Namespace

Namespace java.util
    Public Interface List
        Function size() As Integer
        Function [get](indice As Integer) As Object
    End Interface

    Friend Class Lista
        Implements List
        Friend ReadOnly Elementos As New Collections.Generic.List(Of Object)

        Public Function size() As Integer Implements List.size
            Return Elementos.Count
        End Function

        Public Function [get](indice As Integer) As Object Implements List.get
            Return Elementos(indice)
        End Function
    End Class

    ''' <summary>
    ''' A moment as milliseconds since 1970-01-01 UTC.
    ''' </summary>
    Public Class [Date]
        Private ReadOnly Milisegundos As Long
        Friend Sub New(milisegundos As Long)
            Me.Milisegundos = milisegundos
        End Sub

        Public Function getTime() As Long
            Return Milisegundos
        End Function
    End Class
End Namespace

Namespace javax.xml.parsers
    Public Class DocumentBuilderFactory
        Private ConEspaciosDeNombres As Boolean
        Private LeerExternos As Boolean = True

        Public Shared Function newInstance() As DocumentBuilderFactory
            Return New DocumentBuilderFactory
        End Function

        Public Sub setNamespaceAware(valor As Boolean)
            ConEspaciosDeNombres = valor
        End Sub

        ''' <summary>
        ''' The features FirmadorXML sets are about reading outside the file (entities, DTDs):
        ''' any of them set False leaves the parser without a resolver.
        ''' </summary>
        Public Sub setFeature(nombre As String, valor As Boolean)
            If nombre.Contains("external") AndAlso Not valor Then LeerExternos = False
        End Sub

        Public Function newDocumentBuilder() As DocumentBuilder
            Return New DocumentBuilder(ConEspaciosDeNombres, LeerExternos)
        End Function
    End Class

    Public Class DocumentBuilder
        Private ReadOnly ConEspaciosDeNombres As Boolean
        Private ReadOnly LeerExternos As Boolean
        Friend Sub New(conEspaciosDeNombres As Boolean, leerExternos As Boolean)
            Me.ConEspaciosDeNombres = conEspaciosDeNombres
            Me.LeerExternos = leerExternos
        End Sub

        ''' <summary>
        ''' Reads the whole stream, keeping its whitespace, and closes it.
        ''' </summary>
        Public Function parse(flujo As java.io.InputStream) As org.w3c.dom.Document
            Dim documento As New XmlDocument With {.PreserveWhitespace = True}
            Using lector As New XmlTextReader(flujo.Flujo)
                lector.Namespaces = ConEspaciosDeNombres
                lector.XmlResolver = If(LeerExternos, New XmlUrlResolver, Nothing)
                documento.Load(lector)
            End Using
            Return New org.w3c.dom.Document(documento)
        End Function
    End Class
End Namespace

Namespace org.w3c.dom
    Public Class Document
        Friend ReadOnly Xml As XmlDocument
        Friend Sub New(xml As XmlDocument)
            Me.Xml = xml
        End Sub
    End Class
End Namespace
