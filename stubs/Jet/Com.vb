' Stand-ins for the COM objects ADOX.Catalog, ADODB.Connection, ADODB.Command and JRO.JetEngine,
' which CreateObject finds here by their ProgId. They work on the SQLite files of the Jet stand-in
' (OleDb.vb), with the members that Form4 and Form5 call.
Imports System.IO
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

Namespace Global.ADOX

    <ProgId("ADOX.Catalog")>
    Public Class Catalog
        ''' <summary>Makes a new, empty database file; an existing file is an error, as in Jet.</summary>
        Public Sub Create(connectionString As String)
            Dim file As String = OleDbConnection.DataSourcePath(connectionString)
            If IO.File.Exists(file) Then Throw New IOException("データベースは既に存在します: " & file)
            SqliteConnection.CreateFile(file)
        End Sub
    End Class

End Namespace

Namespace Global.ADODB

    <ProgId("ADODB.Connection")>
    Public Class Connection
        Friend ReadOnly Inner As New OleDbConnection()

        Public Sub Open(connectionString As String)
            Inner.ConnectionString = connectionString
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    <ProgId("ADODB.Command")>
    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String

        Public Sub Execute()
            Using cmd As New OleDbCommand(CommandText, ActiveConnection.Inner)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

End Namespace

Namespace Global.JRO

    <ProgId("JRO.JetEngine")>
    Public Class JetEngine
        ''' <summary>Writes a compacted copy of the source database into the destination file.</summary>
        Public Sub CompactDatabase(sourceConnection As String, destConnection As String)
            Dim destination As String = OleDbConnection.DataSourcePath(destConnection)
            If File.Exists(destination) Then Throw New IOException("データベースは既に存在します: " & destination)
            Using source As New OleDbConnection(sourceConnection)
                source.Open()
                Using cmd As New SqliteCommand("VACUUM INTO ?", source.Sqlite)
                    cmd.Parameters.Add(New SqliteParameter() With {.Value = destination})
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub
    End Class

End Namespace
