' Runs once per call as a batch job: the command line names a folder, a parameter file there
' drives a report export to PDF, and a second file drives sending one email. Main reads
' generarpdf.lannetra through LeerParametrosPDF into module fields and passes them to GenerarPDF,
' which calls Crear_CabeceraInformes only when the sixth parameter line is non-blank. Main then
' reads mail.lannetra through LeerParametrosEMAIL into the shared mail fields and builds the SMTP
' message from them. Each parameter file is deleted after it is read. Apart from the
' missing-argument case, each exit records a code through GenerarError, and since each call
' rewrites mail_devolver.lannetra, the last code written is the one left.
Imports System.Data.OleDb
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Module inicio
    Dim Asunto As String
    ''' <summary>
    ''' Recipient, CC, BCC and attachment arrays each hold indexes 0 to 100, and LeerParametrosEMAIL
    ''' fills them from index 0. The send loops skip empty entries, so unused slots cost nothing,
    ''' but a section with more than 101 lines throws and Main reports it as code 5000.
    ''' </summary>
    Dim Para(100) As String
    Dim Remitente As String = "informes@correo.example"
    Dim CC(100) As String
    Dim CCO(100) As String
    Dim Adjuntos(100) As String
    Dim Mensaje As String = ""
    Dim Fichero As String
    Dim HacerSSL As Boolean = True
    ''' <summary>
    ''' Assigning 587 to a String stores the text "587". It is converted back to an Integer when
    ''' assigned to SmtpClient.Port, so a non-numeric port from the mail file fails there and is
    ''' reported as code 2222.
    ''' </summary>
    Dim Puerto As String = 587
    Dim Servidor As String = "smtp.dondominio.com"
    Dim Usuario As String = "informes@correo.example"
    Dim Contraseña As String = "SMTP_PASSWORD_PLACEHOLDER"
    Dim ficheroRPT As String
    Dim ficheroPDF As String
    Dim tabla As String
    Dim baseDatos As String
    Dim consulta As String
    Dim CarpetaFicheros As String
    Dim infmover As String = ""
    ''' <summary>
    ''' The whole command-line argument text is taken as the working folder.
    ''' </summary>
    Public carpetaejecucion As String = Command()
    ''' <summary>
    ''' When True, numbered checkpoint message boxes show how far GenerarPDF got before a failure.
    ''' </summary>
    Dim ponerMensaje As Boolean = False

    Sub Main()

        ' With no argument there is no folder to report into, so the time is written beside the
        ' executable and the process stops.
        If carpetaejecucion = "" Then
            Dim carpetaExe As String = AppDomain.CurrentDomain.BaseDirectory
            Dim rutaFichero As String = System.IO.Path.Combine(carpetaExe, "sinparametros.txt")
            System.IO.File.WriteAllText(rutaFichero, Now.ToLongTimeString)
            End
        End If

        CarpetaFicheros = carpetaejecucion
        ' If present, the first line of this file replaces the working folder for all parameter
        ' and status files. GenerarPDF still reads formulas.txt from the folder given on the
        ' command line.
        If System.IO.File.Exists(System.IO.Path.Combine(CarpetaFicheros, "direcsolopruebas.txt")) = True Then
            Using sr As New System.IO.StreamReader(System.IO.Path.Combine(CarpetaFicheros, "direcsolopruebas.txt"))
                CarpetaFicheros = sr.ReadLine()
            End Using
        End If


        Try
            Fichero = System.IO.Path.Combine(CarpetaFicheros, "generarpdf.lannetra")
            LeerParametrosPDF(Fichero)
        Catch ex As Exception
            MsgBox("No se pudo encontrar el fichero " & Fichero)

            Try
                System.IO.File.Delete(Fichero)
            Catch ex2 As Exception

            End Try

            ' The parameter file is deleted before the code is written, so the same request is not
            ' processed again.
            GenerarError("6155", ex.Message, ex.ToString)
            Application.Exit()
            End

        End Try
        ' GenerarPDF returns 1 on any failure. Its own code 8111 is then overwritten by 1749 in
        ' the status file.
        If GenerarPDF(ficheroRPT, consulta, tabla, baseDatos, ficheroPDF) > 0 Then
            If ponerMensaje = True Then MsgBox("error generando informe")
            GenerarError("1749", "Error generando el informe", "Error generando el informe")
            Application.Exit()
            End
        End If

        If ponerMensaje = True Then MsgBox("informe generado")

        ' The PDF parameter file is removed only after a successful export. A failure here writes
        ' 9155 but does not stop the mail step.
        Try
            Fichero = System.IO.Path.Combine(CarpetaFicheros, "generarpdf.lannetra")
            System.IO.File.Delete(Fichero)
        Catch ex As Exception
            MsgBox("No se pudo encontrar el fichero " & Fichero)
            GenerarError("9155", ex.Message, ex.ToString)

        End Try

        ' These defaults are overwritten if the mail file has a recipients or BCC section, because
        ' LeerParametrosEMAIL writes from index 0.
        Para(0) = "informes@correo.example"
        CC(0) = ""
        CCO(0) = "informes@correo.example"
        Adjuntos(0) = ""
        Try
            Fichero = System.IO.Path.Combine(CarpetaFicheros, "mail.lannetra")
            ' A missing mail file ends the run with code 1, the same code as a sent mail, and only
            ' the message text tells the two apart.
            If System.IO.File.Exists(Fichero) = False Then
                GenerarError("1", "Generado sin datos para enviar", "")
                Application.Exit()
                End
            End If

            LeerParametrosEMAIL(Fichero)
        Catch ex As Exception
            Try
                System.IO.File.Delete(Fichero)
            Catch ex2 As Exception

            End Try
            GenerarError("5000", ex.Message, ex.ToString)
            Application.Exit()
            Exit Sub
        End Try
        ' The mail file is deleted whether or not sending later succeeds.
        Fichero = System.IO.Path.Combine(CarpetaFicheros, "mail.lannetra")
        Try
            System.IO.File.Delete(Fichero)
        Catch ex As Exception

            GenerarError("5000", ex.Message, ex.ToString)
            Application.Exit()
            Exit Sub
        End Try
        ' LeerParametrosEMAIL clears the password first and sets it only in section 6, so a mail
        ' file without that section ends here with code 6000.
        If Contraseña = "" Then
            GenerarError("6000", "SIN CONTRASEÑA", "")
            Application.Exit()

        Else
            Dim SmtpMail As New SmtpClient

            Try
                SmtpMail.UseDefaultCredentials = False
                SmtpMail.Credentials = New System.Net.NetworkCredential(Usuario, Contraseña)
                SmtpMail.Port = Puerto
                SmtpMail.EnableSsl = HacerSSL
                SmtpMail.Host = Servidor

                Dim Mail As New MailMessage

                Mail.From = New MailAddress(Remitente)
                ' Empty slots are skipped. Any malformed address throws from MailAddress and is
                ' reported as code 2222 without sending.
                For i As Integer = 0 To Para.GetUpperBound(0)
                    If Para(i) <> "" Then Mail.To.Add(New MailAddress(Para(i)))
                Next
                For i As Integer = 0 To CC.GetUpperBound(0)
                    If CC(i) <> "" Then Mail.CC.Add(New MailAddress(CC(i)))
                Next
                For i As Integer = 0 To CCO.GetUpperBound(0)
                    If CCO(i) <> "" Then Mail.Bcc.Add(New MailAddress(CCO(i)))
                Next
                Mail.Subject = Asunto
                Mail.IsBodyHtml = False
                Mail.Body = Mensaje

                ' Each non-empty entry must be a readable file path. The exported PDF is attached
                ' only if the mail file lists it.
                For i As Integer = 0 To Adjuntos.GetUpperBound(0)
                    If Adjuntos(i) <> "" Then Mail.Attachments.Add(New System.Net.Mail.Attachment(Adjuntos(i)))
                Next

                SmtpMail.Send(Mail)
            Catch ex As Exception
                GenerarError("2222", ex.Message, ex.ToString)
                Application.Exit()
                End
            End Try

            ' Success is reported through the same status file as errors, with code 1 and the text
            ' "Enviado".
            GenerarError("1", "Enviado", "")
            Application.Exit()
            End

        End If

    End Sub


    ''' <summary>
    ''' Loads the report layout, fills its first table with every row of one database table, applies
    ''' the selection formula and any formula overrides, then exports to PDF. It returns 0 on
    ''' success and 1 if any step throws. The connection and report are closed in every case.
    ''' </summary>
    Public Function GenerarPDF(ByVal Fichero As String, ByVal Consulta As String, ByVal tablareport As String, ByVal baseDatos As String, ByVal FicheroSalida As String) As Integer
        Dim retorno As Integer = 0
        If ponerMensaje = True Then MsgBox("1")
        Dim report As New ReportDocument
        If ponerMensaje = True Then MsgBox("2")
        Dim cn As New OleDbConnection(baseDatos)
        Dim da As New OleDbDataAdapter
        If ponerMensaje = True Then MsgBox("3")

        Try
            report.Load(Fichero)
            If ponerMensaje = True Then MsgBox("4")
            ' The header is customised only when the sixth line of the PDF parameter file was
            ' non-blank. Its Boolean result is ignored here.
            If infmover <> "" Then
                Crear_CabeceraInformes(report, baseDatos)
            End If
            If ponerMensaje = True Then MsgBox("5")
            ' The adapter's default "Table" name is mapped to the report table name, so the filled
            ' DataTable carries the name the report expects.
            da.TableMappings.Add("Table", tablareport)
            If ponerMensaje = True Then MsgBox("6")
            cn.Open()
            If ponerMensaje = True Then MsgBox("7")
            Dim cm As New OleDbCommand("select * from " & tablareport, cn)
            If ponerMensaje = True Then MsgBox("8")
            cm.CommandType = CommandType.Text
            If ponerMensaje = True Then MsgBox("9")
            da.SelectCommand = cm
            If ponerMensaje = True Then MsgBox("10")

            Dim ds As New DataSet(tablareport)
            da.Fill(ds)
            If ponerMensaje = True Then MsgBox("11")
            ' Only the report's first table receives data. Rows are then filtered by Crystal
            ' through the record selection formula, not by the SQL query.
            report.Database.Tables.Item(0).SetDataSource(ds)

            If ponerMensaje = True Then MsgBox("12")
            report.RecordSelectionFormula = Consulta
            If ponerMensaje = True Then MsgBox("13")
            ' Ruta del archivo de fórmulas
            Dim rutaArchivoFormulas As String = carpetaejecucion & "\formulas.txt"
            If ponerMensaje = True Then MsgBox("14")
            ' Crear un diccionario con las fórmulas del archivo
            Dim formulas As New Dictionary(Of String, String)
            If ponerMensaje = True Then MsgBox("15")
            ' Verificar si el archivo existe
            If System.IO.File.Exists(rutaArchivoFormulas) Then
                ' Leer todas las líneas del archivo
                Dim lineas As String() = System.IO.File.ReadAllLines(rutaArchivoFormulas)

                ' Procesar cada línea del archivo
                For Each linea In lineas
                    ' Dividir cada línea en nombre de fórmula y definición
                    If linea.Contains("|") Then
                        ' A line with more than one "|" splits into more than two parts and is
                        ' ignored. A later line with the same name replaces an earlier one.
                        Dim partes As String() = linea.Split("|"c)
                        If partes.Length = 2 Then
                            Dim nombreFormula As String = partes(0).Trim()
                            Dim definicionFormula As String = partes(1).Trim()

                            ' Agregar la fórmula al diccionario
                            formulas(nombreFormula) = definicionFormula
                        End If
                    End If
                Next

                ' Recorrer las fórmulas del informe
                For Each formula In report.DataDefinition.FormulaFields
                    ' The name is stripped of "{@" and "}" when present, so a file entry can be
                    ' written either with or without them.
                    Debug.Print(formula.Name)
                    ' Verificar si el nombre de la fórmula tiene un valor definido en el diccionario
                    Dim nombreSinCaracteres As String = formula.Name.Replace("{@", "").Replace("}", "").Trim()
                    ' Each value is set as a quoted string literal, its apostrophes doubled, so
                    ' "Titulo|Ventas" gives 'Ventas'. An exception in this loop is thrown on, and
                    ' the report is not exported.
                    If formulas.ContainsKey(nombreSinCaracteres) Then
                        ' Asignar el valor desde el diccionario a la fórmula del informe
                        formula.Text = "'" & formulas(nombreSinCaracteres).Replace("'", "''") & "'"
                    End If
                Next

            End If
            ' The target path comes from the second parameter line. Export runs only after data,
            ' selection and formulas are applied.
            report.ExportToDisk(ExportFormatType.PortableDocFormat, FicheroSalida)
        Catch ex As Exception
            MsgBox("Hay un error con la base de datos, no se puede generar el informe.", MsgBoxStyle.Exclamation)

            retorno = 1
            GenerarError("8111", ex.Message, ex.ToString)
        Finally
            cn.Close()
            report.Close()
        End Try
        Return retorno

    End Function

    ''' <summary>
    ''' Reveals and positions the logo image and header field objects in the report's second
    ''' section, using the first row of the "empresas" table. It returns True when nothing applies
    ''' or the layout succeeds, and False when the layout step throws.
    ''' </summary>
    Public Function Crear_CabeceraInformes(ByVal report As ReportDocument, baseDatos As String) As Boolean
        Dim cn As New OleDbConnection(baseDatos)
        Dim da As New OleDbDataAdapter
        Dim cm As OleDbCommand
        Dim tabla As String = "empresas"

        If infmover = "" Then
            Return True
        End If
        Dim ds As DataSet
        Try
            da.TableMappings.Add("Table", tabla)
            cn.Open()
            cm = New OleDbCommand("select * from " & tabla, cn)
            cm.CommandType = CommandType.Text
            da.SelectCommand = cm

            ds = New DataSet(tabla)
            da.Fill(ds)
            ' With no company row there is nothing to place, so the report keeps its stored
            ' layout.
            If ds.Tables(0).Rows.Count = 0 Then
                Return True
            End If
        Catch ex As Exception
            MsgBox("Hay un error generando la cabecera, no se puede crear el documento.", MsgBoxStyle.Exclamation)

            GenerarError("1274", "Error generando la cabecera   " & ex.Message, ex.ToString)
        Finally
            cn.Close()
        End Try

        Try
            ' If the query above failed, ds is still Nothing, so this line throws and the catch
            ' below reports code 1274 again and returns False.
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim sect As CrystalDecisions.CrystalReports.Engine.Section = report.ReportDefinition.Sections(1)
            If Nz(dr.Item("AnagramaFactura")) <> "" Then
                For Each PObj As ReportObject In sect.ReportObjects
                    If TypeOf PObj Is BlobFieldObject Then
                        Dim Logo As BlobFieldObject = PObj
                        With Logo
                            ' Matching is case-insensitive and by substring, so every image object
                            ' whose name contains this text is shown and given the same position
                            ' and size.
                            If .Name.ToLower.IndexOf("AnagramaFacturaImagen".ToLower) >= 0 Then
                                .ObjectFormat.EnableSuppress = False
                                .Top = NzI(dr.Item("PosYAnagramaF"))
                                .Left = NzI(dr.Item("PosXAnagramaF"))
                                .Width = NzI(dr.Item("AnchuraAnagramaF"))
                                .Height = NzI(dr.Item("LargoAnagramaF"))
                            End If
                        End With
                    End If
                Next
            End If

            If Nz(dr.Item("CabeceraFactura")) <> "" Then
                For Each PObj As ReportObject In sect.ReportObjects
                    If TypeOf PObj Is CrystalDecisions.CrystalReports.Engine.FieldObject Then
                        Dim Cabecera As CrystalDecisions.CrystalReports.Engine.FieldObject = PObj
                        With Cabecera
                            If .Name.ToLower.IndexOf("CabeceraFactura".ToLower) >= 0 Then
                                .ObjectFormat.EnableSuppress = False
                                .Height = 3000
                                .Width = 6000


                                If Nz(dr.Item("AnagramaFactura")) <> "" Then
                                    ' The header is placed 100 units below the logo's bottom edge.
                                    ' For example, PosYAnagramaF 200 and LargoAnagramaF 800 give
                                    ' Top 1100, aligned with the logo's left edge.
                                    .Top = NzI(dr.Item("PosYAnagramaF")) + NzI(dr.Item("LargoAnagramaF")) + 100
                                    .Left = NzI(dr.Item("PosXAnagramaF"))
                                Else
                                    ' Without a logo the header sits at a fixed position of 400
                                    ' across and 100 down.
                                    .Top = 100
                                    .Left = 400

                                End If
                            End If
                        End With
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show("Error al crear cabecera del informe: " + ex.Message)
            GenerarError("1274", "Error generando la cabecera   " & ex.Message, ex.ToString)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Turns database nulls and Nothing into an empty string, so the blank checks on company
    ''' columns treat null and empty alike.
    ''' </summary>
    Public Function Nz(ByVal valor As Object) As String
        If IsDBNull(valor) OrElse valor Is Nothing Then
            Return ""
        Else
            Return valor.ToString
        End If
    End Function

    ''' <summary>
    ''' Returns 0 for null, Nothing, blank or unconvertible values. A Double 12.7 gives 13 through
    ''' Convert.ToInt32, but the string "12.7" throws a FormatException and gives 0.
    ''' </summary>
    Public Function NzI(ByVal valor As Object) As Integer
        Try
            If IsDBNull(valor) = False AndAlso Not valor Is Nothing Then
                If valor.ToString.Trim = "" Then Return 0
                Return Convert.ToInt32(valor)
            End If
            Return 0
        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' The first line of the status file is the bare code, followed by a labelled copy and two
    ''' message lines. StreamWriter with only a path truncates the file, so each call replaces the
    ''' previous status.
    ''' </summary>
    Sub GenerarError(ByVal linea As String, ByVal mensaje1 As String, ByVal mensaje2 As String)
        Dim nombreFichero As String = System.IO.Path.Combine(CarpetaFicheros, "mail_devolver.lannetra")
        Dim sw As New System.IO.StreamWriter(nombreFichero)
        sw.WriteLine(linea)
        sw.WriteLine("Número de Error propio del programa:   " & linea)
        sw.WriteLine(mensaje1)
        sw.WriteLine(mensaje2)
        sw.Close()

    End Sub

    ''' <summary>
    ''' Reads the mail file as a header block followed by sections introduced by marker lines
    ''' "--0--" to "--6--". After a marker the next line is read at once, becomes the first entry of
    ''' that section, and the counter restarts at 0.
    ''' </summary>
    Sub LeerParametrosEMAIL(ByVal Fichero As String)
        Dim Seccion As Integer = -1
        Dim Conta As Integer = 0
        Dim PrimeraParte As String = ""
        Dim SegundaParte As String = ""
        ' Cleared so the password exists only if section 6 is reached.
        Contraseña = ""

        Using sr As New System.IO.StreamReader(Fichero, System.Text.Encoding.GetEncoding(1252))

        While Not sr.EndOfStream
            Dim text As String = sr.ReadLine

            ' A marker is recognised only when it does not start the line, since its position must
            ' be greater than 0. The checks run in ascending order, so a marker directly after
            ' another is caught only if it has a higher number.
            If text.IndexOf("--0--") > 0 Then
                Seccion = 0
                Conta = 0
                text = sr.ReadLine
            End If
            If text.IndexOf("--1--") > 0 Then
                Seccion = 1
                Conta = 0
                text = sr.ReadLine
            End If
            If text.IndexOf("--2--") > 0 Then
                Seccion = 2
                Conta = 0
                text = sr.ReadLine
            End If
            If text.IndexOf("--3--") > 0 Then
                Seccion = 3
                Conta = 0
                text = sr.ReadLine
            End If
            If text.IndexOf("--4--") > 0 Then
                Seccion = 4
                Conta = 0
                text = sr.ReadLine
            End If
            If text.IndexOf("--5--") > 0 Then
                Seccion = 5
                Conta = 0
                text = sr.ReadLine
            End If
            If text.IndexOf("--6--") > 0 Then
                Seccion = 6
                Conta = 0
                text = sr.ReadLine
            End If

            Select Case Seccion
                ' Header lines by position: one credential part, then server, user, port and an
                ' SSL flag that is on only for exactly "S". Later header lines are counted but
                ' ignored.
                Case -1
                    Select Case Conta
                        Case 0
                            PrimeraParte = text
                        Case 1
                            Servidor = text
                        Case 2
                            Usuario = text
                        Case 3
                            Puerto = text
                        Case 4
                            If text = "S" Then
                                HacerSSL = True
                            Else
                                HacerSSL = False
                            End If
                    End Select
                    Conta += 1
                Case 0
                    Para(Conta) = text
                    Conta += 1
                Case 1
                    Select Case Conta
                        Case 0
                            Remitente = text
                        Case 1
                            Asunto = text
                    End Select
                    Conta += 1
                Case 2
                    If Conta = 0 Then
                        ' Body lines are joined with CRLF, so a three-line section gives a
                        ' three-line plain-text body.
                        Mensaje = text
                    Else
                        Mensaje &= vbCrLf & text
                    End If
                    Conta += 1
                Case 3
                    Adjuntos(Conta) = text
                    Conta += 1
                Case 4
                    CC(Conta) = text
                    Conta += 1
                Case 5
                    CCO(Conta) = text
                    Conta += 1
                Case 6
                    ' The password is the section 6 line followed by the first header line. For
                    ' example, "xyz" and "abc" give "xyzabc". Reading stops here, so any later
                    ' lines are never read.
                    SegundaParte = text
                    Contraseña = SegundaParte & PrimeraParte
                    Exit While
            End Select
        End While
        End Using

    End Sub


    ''' <summary>
    ''' Each line is taken by position: report file, PDF output path, table, OLE DB connection
    ''' string, selection formula and header flag. Lines past the sixth are ignored, and missing
    ''' lines leave those fields unchanged.
    ''' </summary>
    Sub LeerParametrosPDF(ByVal Fichero As String)
        Dim Linea As Integer = 0
        Dim sr As New System.IO.StreamReader(Fichero, System.Text.Encoding.GetEncoding(1252))
        While Not sr.EndOfStream
            Dim text As String = sr.ReadLine
            Select Case Linea
                Case 0
                    ficheroRPT = text
                Case 1
                    ficheroPDF = text
                Case 2
                    tabla = text
                Case 3
                    baseDatos = text
                Case 4
                    consulta = text
                Case 5
                    infmover = text
            End Select
            Linea += 1
        End While
        sr.Close()
    End Sub

End Module
