Imports System.IO

Public Class frmProgreso

	''' <summary>
	''' The whole run: the parameter line is folder|zip|download ftp folder|upload ftp folder|response
	''' file. GenerarError ends the process, with 0 when everything went through.
	''' </summary>
	Private Sub frmProgreso_Shown(sender As Object, e As EventArgs) Handles Me.Shown
		Parametros = Command()
		Dim Campos As String() = Parametros.Split("|"c)
		If Campos.Length <> 5 Then GenerarError(1)

		Carpeta = Campos(0)
		FicheroZip = Campos(1)
		CarpetaDescargaFTP = Campos(2)
		CarpetaSubidaFTP = Campos(3)
		FicheroRespuesta = Campos(4)
		FicheroZipLocal = Path.Combine(Carpeta, FicheroZip)
		FicheroZipFtp = CarpetaDescargaFTP & FicheroZip

		If FicheroZip = "" Then
			DescargarCarpetaFTP(CarpetaDescargaFTP, Carpeta, UsuarioFTP, ContraseñaFTP)
		Else
			DescargarFtp(FicheroZipFtp, FicheroZipLocal, UsuarioFTP, ContraseñaFTP)
			ExtraerZip(FicheroZipLocal, Carpeta)
		End If

		If FicheroRespuesta <> "" Then
			Try
				SubirFtp(Path.Combine(Carpeta, FicheroRespuesta), CarpetaSubidaFTP & FicheroRespuesta, UsuarioFTP, ContraseñaFTP)
			Catch ex As Exception
				GenerarError(3, " - " & ex.Message)
			End Try
		End If

		GenerarError(0)
	End Sub

End Class
