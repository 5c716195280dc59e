Imports es.mityc.javasign.pkstore

Namespace sviudes.blogspot.com
    ''' <summary>
    ''' Hands the key store the password of the .p12 file that it was built with.
    ''' </summary>
    Public Class PassStoreKS
        Implements IPassStoreKS

        Private ReadOnly Contraseña As String

        Public Sub New(contraseñaAlmacen As String)
            Contraseña = contraseñaAlmacen
        End Sub

        Public Function getPassword(certificado As java.security.cert.X509Certificate) As Char() Implements IPassStoreKS.getPassword
            Return Contraseña.ToCharArray()
        End Function
    End Class
End Namespace
