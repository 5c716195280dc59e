Imports System.IO
Imports System.IO.Compression
Imports System.Net

''' <summary>
''' Groups the FTP download and upload, ZIP extraction, error reporting and progress display
''' routines, and its public fields are state that any part of the program can read or change.
''' </summary>
Public Module Funciones
    ''' <summary>
    ''' Holds only a file name, which GenerarError puts in the folder of the running executable.
    ''' </summary>
    Public FicheroResultadoAutomaticoError As String = "ResultadoZIP.txt"
    Public Const UsuarioFTP As String = "usuarioftp.example"
    Public Const ContraseñaFTP As String = "CONTRASEÑA_FTP"
    Public Carpeta As String
    Public FicheroZip As String
    Public Parametros As String
    Public FicheroZipLocal As String
    Public FicheroZipFtp As String
    Public FicheroRespuesta As String
    Public EjecutarDespuesDeDescomprimir As Boolean
    Public CarpetaDescargaFTP As String
    Public CarpetaSubidaFTP As String
    ''' <summary>
    ''' Copies a remote FTP folder into rutaLocal recursively: it lists rutaRemota in detail form,
    ''' calls itself for each directory entry and downloads every other entry. rutaRemota must end
    ''' with "/" because entry names are appended to it directly, and subfolder URIs get a trailing
    ''' "/" to keep that rule. Errors go to GenerarError with code 4, which ends the process, so
    ''' entries after a failure are not fetched.
    ''' </summary>
    Public Sub DescargarCarpetaFTP(rutaRemota As String, rutaLocal As String, usuario As String, contraseña As String)
        ' The local folder is created first so that File.Create for the files inside it has a
        ' directory to write to.
        If Not Directory.Exists(rutaLocal) Then
            Try
                Directory.CreateDirectory(rutaLocal)
            Catch ex As Exception
                GenerarError(4, " - Error al crear carpeta local '" & rutaLocal & "': " & ex.Message)
                Exit Sub
            End Try
        End If

        Try
            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(rutaRemota), FtpWebRequest)
            ' The detail listing gives one text line per entry, and the parsing below expects the
            ' Unix long-listing layout.
            request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            request.Credentials = New NetworkCredential(usuario, contraseña)
            request.UsePassive = True
            request.UseBinary = True
            request.KeepAlive = False

            Using response = DirectCast(request.GetResponse(), FtpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream())
                    While Not reader.EndOfStream
                        Dim linea As String = reader.ReadLine()
                        ' The first eight space-separated fields are treated as metadata, and
                        ' everything from the ninth field on is the name, rejoined with single
                        ' spaces. For example, a ten-field line made of permissions, links, owner,
                        ' group, size, three date/time fields, "my" and "file" gives "my file".
                        Dim datos = linea.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim nombre As String = String.Join(" ", datos.Skip(8))

                        ' Skips the self and parent entries that some servers list; following them
                        ' would loop the recursion.
                        If nombre <> "." And nombre <> ".." Then
                            ' A leading "d" in the permission field marks a directory.
                            If linea.StartsWith("d") Then
                                Try
                                    Dim subRemota As String = rutaRemota & nombre & "/"
                                    Dim subLocal As String = Path.Combine(rutaLocal, nombre)
                                    DescargarCarpetaFTP(subRemota, subLocal, usuario, contraseña)
                                Catch ex As Exception
                                    GenerarError(4, " - Error al procesar subcarpeta '" & nombre & "': " & ex.Message)
                                    Continue While
                                End Try
                            Else
                                Try
                                    Dim archivoUri As String = rutaRemota & nombre
                                    Dim reqArchivo As FtpWebRequest = DirectCast(WebRequest.Create(archivoUri), FtpWebRequest)
                                    reqArchivo.Method = WebRequestMethods.Ftp.DownloadFile
                                    reqArchivo.Credentials = New NetworkCredential(usuario, contraseña)
                                    reqArchivo.UsePassive = True
                                    reqArchivo.UseBinary = True
                                    reqArchivo.KeepAlive = False
                                    Textolblprogreso("Descargando archivo " & nombre)
                                    Using r = DirectCast(reqArchivo.GetResponse(), FtpWebResponse)
                                        Using stream = r.GetResponseStream()
                                            ' File.Create truncates any local file that already
                                            ' has this name.
                                            Using fs = File.Create(Path.Combine(rutaLocal, nombre))
                                                stream.CopyTo(fs)
                                            End Using
                                        End Using
                                    End Using
                                Catch ex As Exception
                                    GenerarError(4, " - Error al descargar archivo '" & nombre & "': " & ex.Message)
                                End Try
                            End If
                        End If
                    End While
                End Using
            End Using

        Catch ex As Exception
            GenerarError(4, " - Error al listar carpeta FTP: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Downloads a single remote file to rutaLocal, and every failure is reported with code 3, with
    ''' the text chosen by exception type.
    ''' </summary>
    Public Sub DescargarFtp(rutaRemota As String, rutaLocal As String, usuario As String, contraseña As String)
        Try

            ' This ArgumentException is not one of the specific types below, so it reaches the
            ' last handler and is reported as an unexpected error.
            If String.IsNullOrWhiteSpace(rutaRemota) OrElse String.IsNullOrWhiteSpace(rutaLocal) Then
                Throw New ArgumentException("Ruta remota o local vacía.")
            End If
            Textolblprogreso("Descargando fichero " & rutaLocal)
            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(rutaRemota), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.DownloadFile
            request.Credentials = New NetworkCredential(usuario, contraseña)
            request.UsePassive = True
            request.UseBinary = True
            request.KeepAlive = False
            Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                Using responseStream As Stream = response.GetResponseStream()
                    Using fileStream As FileStream = File.Create(rutaLocal)
                        responseStream.CopyTo(fileStream)
                    End Using
                End Using
            End Using

        Catch ex As UriFormatException
            GenerarError(3, " - URL mal formada: " & ex.Message)
        Catch ex As WebException
            ' When the server answered, its FTP status code and text are more precise than the
            ' exception message; failures with no response, such as name resolution errors, only
            ' give the network message.
            Dim response As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
            If response IsNot Nothing Then
                ' Trimming removes the line break that ends the status text, so the result file
                ' keeps the message on one line.
                GenerarError(3, " - " & String.Format("Error FTP ({0}): {1}", response.StatusCode, response.StatusDescription.Trim()))
            Else
                GenerarError(3, " - Error de red: " & ex.Message)
            End If
        Catch ex As UnauthorizedAccessException
            GenerarError(3, " - Acceso denegado al guardar el archivo: " & ex.Message)
        Catch ex As IOException
            GenerarError(3, " - Error de E/S: " & ex.Message)
        Catch ex As Exception
            GenerarError(3, " - Error inesperado: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Has no error handling, so failures reading the file or talking to the server go back to the
    ''' caller. Passive, binary and keep-alive settings are left at the FtpWebRequest defaults.
    ''' </summary>
    Public Sub SubirFtp(rutaLocal As String, rutaRemota As String, usuario As String, contraseña As String)
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(rutaRemota), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.UploadFile
        request.Credentials = New NetworkCredential(usuario, contraseña)
        ' The whole file is loaded into memory, and ContentLength is set to its exact byte count
        ' before the request stream is opened.
        Dim fileData As Byte() = File.ReadAllBytes(rutaLocal)
        request.ContentLength = fileData.Length
        Textolblprogreso("Enviando fichero " & rutaLocal)
        Using stream As Stream = request.GetRequestStream()
            stream.Write(fileData, 0, fileData.Length)
        End Using
        ' The server's final answer: GetResponse throws when the upload did not go through.
        Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
        End Using
    End Sub
    ''' <summary>
    ''' ExtractToDirectory throws IOException when a file it would write already exists, so
    ''' extracting twice into the same folder is reported as code 2. Exception types not listed
    ''' here, such as ArgumentException for a bad path, reach the caller.
    ''' </summary>
    Public Sub ExtraerZip(rutaZip As String, carpetaDestino As String)
        If Not Directory.Exists(carpetaDestino) Then
            Directory.CreateDirectory(carpetaDestino)
        End If
        Try
            Textolblprogreso("Descomprimiendo fichero " & carpetaDestino)
            ZipFile.ExtractToDirectory(rutaZip, carpetaDestino)
        Catch ex As InvalidDataException
            GenerarError(2, " - El archivo ZIP está corrupto o no es válido.")
        Catch ex As IOException
            GenerarError(2, " - Error de E/S al extraer el archivo ZIP.")
        Catch ex As UnauthorizedAccessException
            GenerarError(2, " - No se tienen los permisos necesarios para acceder al archivo o carpeta.")
        End Try

    End Sub
    ''' <summary>
    ''' Escribe un error y finaliza la aplicación
    ''' </summary>
    ''' <param name="Errorcito">Código numérico del error</param>
    ''' <param name="TextoOpcional">Texto que se mostrará al lado del error en el fichero</param>
    Public Sub GenerarError(Errorcito As Integer, Optional TextoOpcional As String = "")
        Dim Errores As String = ""
        ' An unlisted code leaves Errores empty, so only TextoOpcional is written. Code 0 writes
        ' its success text and ends the process the same way.
        Select Case Errorcito
            Case 1
                Errores = "1-Parametros incorrectos"
            Case 2
                Errores = "2-Error en ZIP"
            Case 3
                Errores = "3-Error en FTP"
            Case 4
                Errores = "4-Error en FTP Directorio"
            Case 0
                Errores = "0-Sin errores"
        End Select
        Textolblprogreso("Error: " & Errores)
        Dim Ejecutablecompleto, FicheroResultados As String
        Ejecutablecompleto = Reflection.Assembly.GetExecutingAssembly.Location
        ' The path is built from the executable's folder, not the working directory, so the result
        ' file is always found beside the program.
        FicheroResultados = Path.GetDirectoryName(Ejecutablecompleto) & "\" & FicheroResultadoAutomaticoError
        Try
            ' Deleting before appending means the file holds only this message. A failed write is
            ' ignored by the empty handler, and the End statement still stops the process at once,
            ' so no code after the call in the caller runs.
            File.Delete(FicheroResultados)
            Dim sw As StreamWriter = File.AppendText(FicheroResultados)
            sw.Write(Errores & TextoOpcional)
            sw.Flush()
            sw.Close()
        Catch ex As Exception

        End Try
        End
    End Sub
    ''' <summary>
    ''' Finds the open frmProgreso form, if any, and shows the text in its label; it does nothing
    ''' when no such form is open.
    ''' </summary>
    Public Sub Textolblprogreso(Texto As String)
        Dim Formu As frmProgreso
        Formu = Application.OpenForms.OfType(Of frmProgreso).FirstOrDefault
        If Not IsNothing(Formu) Then
            Formu.lblprogreso.Text = Texto
            Formu.Refresh()
            ' Refresh and DoEvents let the form repaint while long synchronous transfers or
            ' extraction keep the UI thread busy.
            My.Application.DoEvents()
        End If
    End Sub
End Module
