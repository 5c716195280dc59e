Imports System.IO
Imports Xunit

Public Class SignESTests
    Private ReadOnly SignES As String = Exe("001_SignES", "SignES")

    Private Function PrimeraLinea(carpeta As String, fichero As String) As String
        Return File.ReadLines(Path.Combine(carpeta, fichero)).First()
    End Function

    <Fact>
    Sub SinArgumentoEscribeSinParametros()
        Dim marca = Path.Combine(Path.GetDirectoryName(SignES), "sinparametros.txt")
        File.Delete(marca)
        Ejecutar(SignES, "")
        Assert.True(File.Exists(marca))
    End Sub

    <Fact>
    Sub SinFicheroDePeticionDa788()
        Dim carpeta = CarpetaNueva()
        Ejecutar(SignES, carpeta)
        Assert.Equal("788", PrimeraLinea(carpeta, "errorSIGN_es.pmg"))
    End Sub

    <Fact>
    Sub PeticionCortadaTrasLaTerceraLineaDa333()
        Dim carpeta = CarpetaNueva()
        File.WriteAllLines(Path.Combine(carpeta, "generarSIGN_es.pmg"), {"TOKEN", "", "http://127.0.0.1:9/token"})
        Ejecutar(SignES, carpeta)
        Assert.Equal("333", PrimeraLinea(carpeta, "errorSIGN_es.pmg"))
    End Sub
End Class
