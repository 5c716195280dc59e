' Objects are numbered before anything is written: catalog 1, page tree 2, font 3, then page p at
' 4+2p with its content at 5+2p, so the tree can name its kids ahead; offsets recorded while
' appending fill the xref.
Imports System.IO
Imports System.Text

''' <summary>
''' Writes lines of text as a plain PDF: Helvetica 10 pt on A4 pages of 50 lines, in Windows-1252,
''' content streams uncompressed.
''' </summary>
Friend Module Pdf
    Private Const LineasPorPagina As Integer = 50

    Sub Escribir(ruta As String, lineas As List(Of String))
        Dim paginas = Math.Max(1, (lineas.Count + LineasPorPagina - 1) \ LineasPorPagina)
        Dim objetos As New List(Of String) From {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [" & String.Join(" ", Enumerable.Range(0, paginas).Select(Function(p) (4 + 2 * p) & " 0 R")) & "] /Count " & paginas & " >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
        For p = 0 To paginas - 1
            Dim contenido As New StringBuilder("BT /F1 10 Tf 14 TL 40 816 Td" & vbLf)
            For Each linea In lineas.Skip(p * LineasPorPagina).Take(LineasPorPagina)
                contenido.Append("(" & linea.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '" & vbLf)
            Next
            contenido.Append("ET")
            objetos.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * p) & " 0 R >>")
            objetos.Add("<< /Length " & contenido.Length & " >>" & vbLf & "stream" & vbLf & contenido.ToString() & vbLf & "endstream")
        Next

        ' Windows-1252 gives one byte a character, so lengths and offsets count characters.
        Dim texto As New StringBuilder("%PDF-1.4" & vbLf)
        Dim posiciones As New List(Of Integer)
        For i = 0 To objetos.Count - 1
            posiciones.Add(texto.Length)
            texto.Append((i + 1) & " 0 obj" & vbLf & objetos(i) & vbLf & "endobj" & vbLf)
        Next
        Dim tabla = texto.Length
        texto.Append("xref" & vbLf & "0 " & (objetos.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each posicion In posiciones
            texto.Append(posicion.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        texto.Append("trailer" & vbLf & "<< /Size " & (objetos.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & tabla & vbLf & "%%EOF" & vbLf)
        File.WriteAllBytes(ruta, Encoding.GetEncoding(1252).GetBytes(texto.ToString()))
    End Sub
End Module
