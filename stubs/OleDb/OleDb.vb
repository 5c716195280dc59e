' Stand-in for OLE DB, which Mono does not implement (its OleDbConnection throws, even from its
' finalizer). It is compiled into EnviarReportPdfEmail2025 as source, so that Visual Basic
' prefers these types to System.Data's. Only the members inicio.vb uses; the work is handed on to
' SQLite through Mono.Data.Sqlite: the connection string's Data Source names an SQLite file.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend ReadOnly Conexion As SqliteConnection

        Public Sub New(cadena As String)
            Dim partes As New DbConnectionStringBuilder With {.ConnectionString = cadena}
            Conexion = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = partes("Data Source").ToString()}.ConnectionString)
        End Sub

        Public Sub Open()
            Conexion.Open()
        End Sub

        Public Sub Close()
            Conexion.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Comando As SqliteCommand

        Public Sub New(sql As String, conexion As OleDbConnection)
            Comando = New SqliteCommand(sql, conexion.Conexion)
        End Sub

        Public Property CommandType As CommandType
            Get
                Return Comando.CommandType
            End Get
            Set(valor As CommandType)
                Comando.CommandType = valor
            End Set
        End Property
    End Class

    Public Class OleDbDataAdapter
        Public ReadOnly Property TableMappings As New DataTableMappingCollection
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(datos As DataSet) As Integer
            Using adaptador As New SqliteDataAdapter(SelectCommand.Comando)
                For Each mapeo As DataTableMapping In TableMappings
                    adaptador.TableMappings.Add(mapeo.SourceTable, mapeo.DataSetTable)
                Next
                Return adaptador.Fill(datos)
            End Using
        End Function
    End Class
End Namespace
