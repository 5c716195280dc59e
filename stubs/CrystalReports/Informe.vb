' Stand-in for the Crystal Reports renderer (CrystalDecisions.*), which runs only on Windows and
' can't be had here. Only the types and members that EnviarReportPdfEmail2025 calls. Its report
' file is a plain text file of its own, one item a line:
'   FORMULA name     a formula field of the report
'   SECCION name     starts a section; the objects below it belong to it
'   BLOB name        a blob field object (an image) of the current section
'   CAMPO name       a field object of the current section
' An object line may end in OCULTO: the object starts suppressed. The report has one table.
' ExportToDisk writes a PDF that lists what the report holds: the bound rows (the selection
' formula is listed, not evaluated), each formula field's text and each object's suppress state,
' position and size.
Imports System.IO

Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        PortableDocFormat
    End Enum
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportDocument
        Private Fichero As String
        Public Property RecordSelectionFormula As String = ""
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property ReportDefinition As New ReportDefinition

        Public Sub Load(ruta As String)
            For Each linea In File.ReadAllLines(ruta)
                Dim partes = linea.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If partes.Length = 0 Then Continue For
                Dim objeto As ReportObject = Nothing
                Select Case partes(0).ToUpper()
                    Case "FORMULA" : DataDefinition.FormulaFields.Add(New FormulaFieldDefinition With {.Name = partes(1)})
                    Case "SECCION" : ReportDefinition.Sections.Add(New Section With {.Name = partes(1)})
                    Case "BLOB" : objeto = New BlobFieldObject
                    Case "CAMPO" : objeto = New FieldObject
                    Case Else : Throw New FormatException("Línea de informe desconocida: " & linea)
                End Select
                If objeto IsNot Nothing Then
                    objeto.Name = partes(1)
                    objeto.ObjectFormat.EnableSuppress = partes.Length > 2 AndAlso partes(2).ToUpper() = "OCULTO"
                    ReportDefinition.Sections.Last().ReportObjects.Add(objeto)
                End If
            Next
            Fichero = ruta
        End Sub

        ''' <summary>
        ''' The report file is read whole at Load, so closing only forgets which file it was.
        ''' </summary>
        Public Sub Close()
            Fichero = Nothing
        End Sub

        Public Sub ExportToDisk(formato As CrystalDecisions.Shared.ExportFormatType, ruta As String)
            If formato <> CrystalDecisions.Shared.ExportFormatType.PortableDocFormat Then Throw New NotSupportedException(formato.ToString())
            Dim lineas As New List(Of String) From {"Informe: " & Path.GetFileName(Fichero), "Formula de seleccion: " & RecordSelectionFormula}
            For Each tabla As DataTable In Database.Tables(0).Datos.Tables
                lineas.Add("Tabla " & tabla.TableName & ": " & tabla.Rows.Count & " filas")
                For Each fila As DataRow In tabla.Rows
                    lineas.Add("  " & String.Join("; ", tabla.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & "=" & fila(c).ToString())))
                Next
            Next
            For Each formula In DataDefinition.FormulaFields
                lineas.Add("Formula " & formula.Name & " = " & formula.Text)
            Next
            For i = 0 To ReportDefinition.Sections.Count - 1
                lineas.Add("Seccion " & i & " " & ReportDefinition.Sections(i).Name)
                For Each objeto In ReportDefinition.Sections(i).ReportObjects
                    lineas.Add($"  {objeto.GetType().Name} {objeto.Name}: suprimido={objeto.ObjectFormat.EnableSuppress} top={objeto.Top} left={objeto.Left} width={objeto.Width} height={objeto.Height}")
                Next
            Next
            Pdf.Escribir(ruta, lineas)
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New List(Of Table) From {New Table}
    End Class

    Public Class Table
        Friend Datos As New DataSet

        Public Sub SetDataSource(datos As DataSet)
            Me.Datos = datos
        End Sub
    End Class

    Public Class DataDefinition
        Public ReadOnly Property FormulaFields As New List(Of FormulaFieldDefinition)
    End Class

    Public Class FormulaFieldDefinition
        Public Property Name As String
        Public Property Text As String = ""
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property Sections As New List(Of Section)
    End Class

    Public Class Section
        Public Property Name As String
        Public ReadOnly Property ReportObjects As New List(Of ReportObject)
    End Class

    Public MustInherit Class ReportObject
        Public Property Name As String
        Public ReadOnly Property ObjectFormat As New ObjectFormat
        Public Property Top As Integer
        Public Property Left As Integer
        Public Property Width As Integer
        Public Property Height As Integer
    End Class

    Public Class ObjectFormat
        Public Property EnableSuppress As Boolean
    End Class

    Public Class BlobFieldObject
        Inherits ReportObject
    End Class

    Public Class FieldObject
        Inherits ReportObject
    End Class
End Namespace
