Imports System.IO
Imports Xunit

''' <summary>
''' Each program run with an empty argument must leave sinparametros.txt beside its exe. The file is
''' deleted first, so an earlier run cannot satisfy the check.
''' </summary>
Public Class SinArgumentoTests
    <Theory>
    <InlineData("001_SignES", "SignES")>
    <InlineData("002_FirmadorXML", "FirmadorXML")>
    <InlineData("003_EnviarReportPdfEmail2025", "EnviarReportPdfEmail2025")>
    Sub SinArgumentoEscribeSinParametrosJuntoAlExe(parte As String, nombre As String)
        Dim programa = Exe(parte, nombre)
        Dim marca = Path.Combine(Path.GetDirectoryName(programa), "sinparametros.txt")
        File.Delete(marca)
        Ejecutar(programa, "")
        Assert.True(File.Exists(marca))
    End Sub
End Class
