' Stand-in for the Jet 4.0 OLE DB provider (Microsoft.Jet.OLEDB.4.0) behind System.Data.OleDb,
' compiled into the program off Windows only. The work is handed to SQLite through
' Mono.Data.Sqlite: a ".mdb" file is a SQLite file here, the project's Jet SQL runs as written,
' and a [Text;Database=<folder>].[<file>] source, or [<file>] on a connection to a folder whose
' Extended Properties say text, reads that CSV file as Jet's text driver does.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        VarWChar = 202
    End Enum

    Public Class OleDbConnection
        Implements IDisposable

        Friend Sqlite As SqliteConnection

        Shared Sub New()
            ' Jet's own functions that the project's SQL calls, with Visual Basic's meaning.
            SqliteFunction.RegisterFunction(GetType(JetIsNumeric))
            SqliteFunction.RegisterFunction(GetType(JetCLng))
            SqliteFunction.RegisterFunction(GetType(JetCDbl))
            SqliteFunction.RegisterFunction(GetType(JetLike))
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Sqlite Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        ''' <summary>The file that "Data Source=" names, with backslashes taken as folder separators.</summary>
        Friend Shared Function DataSourcePath(connectionString As String) As String
            Dim m As Match = Regex.Match(If(connectionString, ""), "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ArgumentException("Data Source がありません。")
            Return m.Groups(1).Value.Trim().Trim(""""c).Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        ''' <summary>The folder of a text-driver connection, whose files are its tables; else Nothing.</summary>
        Friend TextFolder As String
        ''' <summary>HDR: whether a text file's first line names its columns.</summary>
        Friend TextHeader As Boolean = True

        ''' <summary>
        ''' As Jet, opening a file that does not exist fails and creates nothing. With "Extended
        ''' Properties" text, Data Source is a folder that must exist.
        ''' </summary>
        Public Sub Open()
            Dim file As String = DataSourcePath(ConnectionString)
            If Regex.IsMatch(ConnectionString, "Extended Properties\s*=\s*""?text", RegexOptions.IgnoreCase) Then
                If Not Directory.Exists(file) Then Throw New DirectoryNotFoundException("'" & file & "' は有効なパスではありません。")
                TextFolder = file
                TextHeader = Not Regex.IsMatch(ConnectionString, "HDR\s*=\s*No", RegexOptions.IgnoreCase)
                file = ":memory:"
            ElseIf Not IO.File.Exists(file) Then
                Throw New FileNotFoundException("ファイル '" & file & "' が見つかりませんでした。", file)
            End If
            Dim c As New SqliteConnection("Data Source=" & file)
            c.Open()
            Sqlite = c
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then
                Sqlite.Close()
                Sqlite.Dispose()
                Sqlite = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        ''' <summary>"Columns": a TABLE_NAME and COLUMN_NAME row for every column of every table.</summary>
        Public Function GetSchema(collectionName As String) As DataTable
            Dim result As New DataTable(collectionName)
            result.Columns.Add("TABLE_NAME", GetType(String))
            result.Columns.Add("COLUMN_NAME", GetType(String))
            Dim tables As New List(Of String)
            Using cmd As New SqliteCommand("SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name", Sqlite)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        tables.Add(r.GetString(0))
                    End While
                End Using
            End Using
            For Each t As String In tables
                Using cmd As New SqliteCommand("PRAGMA table_info(""" & t.Replace("""", """""") & """)", Sqlite)
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            result.Rows.Add(t, r("name").ToString())
                        End While
                    End Using
                End Using
            Next
            Return result
        End Function

    End Class

    Public Class OleDbParameter
        Public Sub New(name As String, dataType As OleDbType)
            ParameterName = name
        End Sub
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)
        Public Shadows Function Add(p As OleDbParameter) As OleDbParameter
            MyBase.Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(commandText As String, connection As OleDbConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection()

        ''' <summary>
        ''' Jet's SQL in SQLite's words: SELECT TOP n becomes LIMIT n, a text-driver source becomes a
        ''' temporary table filled from the CSV file, and the ? marks are bound by position.
        ''' </summary>
        Private Function Prepare() As SqliteCommand
            Dim sql As String = CommandText
            Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
            sql = Regex.Replace(sql, "\[Text;\s*Database=([^\]]*)\]\.\[([^\]]*)\]",
                                Function(m) TextSource.Load(Connection.Sqlite, Path.Combine(m.Groups(1).Value.Replace("\"c, Path.DirectorySeparatorChar), m.Groups(2).Value)),
                                RegexOptions.IgnoreCase)
            If Connection.TextFolder IsNot Nothing Then
                sql = Regex.Replace(sql, "FROM\s+\[([^\]]*)\]",
                                    Function(m) "FROM " & TextSource.Load(Connection.Sqlite, Path.Combine(Connection.TextFolder, m.Groups(1).Value), Connection.TextHeader),
                                    RegexOptions.IgnoreCase)
            End If
            Dim cmd As New SqliteCommand(sql, Connection.Sqlite)
            For Each p As OleDbParameter In Parameters
                cmd.Parameters.Add(New SqliteParameter() With {.Value = If(p.Value, DBNull.Value)})
            Next
            Return cmd
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Dim cmd As SqliteCommand = Prepare()
            Return New OleDbDataReader(cmd, cmd.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = Prepare()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The first column of the first row, or Nothing when there is no row.</summary>
        Public Function ExecuteScalar() As Object
            Using r As OleDbDataReader = ExecuteReader()
                If Not r.Read() Then Return Nothing
                Return r.Inner.GetValue(0)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly _command As SqliteCommand
        Friend ReadOnly Inner As SqliteDataReader

        Friend Sub New(command As SqliteCommand, inner As SqliteDataReader)
            _command = command
            Me.Inner = inner
        End Sub

        Public Function Read() As Boolean
            Return Inner.Read()
        End Function

        ''' <summary>NULL reads as DBNull; an unknown name throws.</summary>
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Inner.GetValue(Inner.GetOrdinal(name))
            End Get
        End Property

        Public Sub Close()
            Inner.Close()
            _command.Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Public Sub New(selectCommandText As String, connection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, connection)
        End Sub

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Property SelectCommand As OleDbCommand
        Public Property UpdateCommand As OleDbCommand

        ''' <summary>Opens the connection for the fill when it is closed, and closes it again.</summary>
        Public Function Fill(table As DataTable) As Integer
            Dim connection As OleDbConnection = SelectCommand.Connection
            Dim opened As Boolean = connection.State = ConnectionState.Closed
            If opened Then connection.Open()
            Try
                Using r As OleDbDataReader = SelectCommand.ExecuteReader()
                    table.Load(r.Inner)
                End Using
                Return table.Rows.Count
            Finally
                If opened Then connection.Close()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>Jet's text driver: a CSV file read as a table.</summary>
    Friend NotInheritable Class TextSource

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Fills a temporary table from the file and returns its name. The first line names the
        ''' columns, or with hasHeader False (HDR=No) is data and the columns are F1, F2, …; every
        ''' value is text, an empty field is NULL, and the file is read as Shift_JIS.
        ''' </summary>
        Friend Shared Function Load(db As SqliteConnection, file As String, Optional hasHeader As Boolean = True) As String
            Dim lines As String() = IO.File.ReadAllLines(file, Encoding.GetEncoding("Shift_Jis"))
            Dim header As List(Of String) = SplitCsvLine(lines(0))
            If Not hasHeader Then lines = {""}.Concat(lines).ToArray()
            Dim table As String = "temp.""text_" & Guid.NewGuid().ToString("N") & """"
            Dim quoted = header.Select(Function(h, i) """" & If(h = "" OrElse Not hasHeader, "F" & (i + 1).ToString(), h).Replace("""", """""") & """ TEXT")
            Using cmd As New SqliteCommand("CREATE TABLE " & table & " (" & String.Join(",", quoted) & ")", db)
                cmd.ExecuteNonQuery()
            End Using
            Using tx As SqliteTransaction = db.BeginTransaction()
                Using cmd As New SqliteCommand("INSERT INTO " & table & " VALUES (" & String.Join(",", header.Select(Function(h) "?")) & ")", db)
                    For Each h As String In header
                        cmd.Parameters.Add(New SqliteParameter())
                    Next
                    For n As Integer = 1 To lines.Length - 1
                        If lines(n).Trim() = "" Then Continue For
                        Dim fields As List(Of String) = SplitCsvLine(lines(n))
                        For c As Integer = 0 To header.Count - 1
                            cmd.Parameters(c).Value = If(c < fields.Count AndAlso fields(c) <> "", CObj(fields(c)), DBNull.Value)
                        Next
                        cmd.ExecuteNonQuery()
                    Next
                End Using
                tx.Commit()
            End Using
            Return table
        End Function

        ''' <summary>Comma-separated fields, each possibly in double quotes with "" for a quote.</summary>
        Friend Shared Function SplitCsvLine(line As String) As List(Of String)
            Dim fields As New List(Of String)
            Dim sb As New StringBuilder()
            Dim inQuotes As Boolean = False
            For i As Integer = 0 To line.Length - 1
                Dim ch As Char = line(i)
                If inQuotes Then
                    If ch = """"c AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        sb.Append(""""c)
                        i += 1
                    ElseIf ch = """"c Then
                        inQuotes = False
                    Else
                        sb.Append(ch)
                    End If
                ElseIf ch = """"c Then
                    inQuotes = True
                ElseIf ch = ","c Then
                    fields.Add(sb.ToString())
                    sb.Clear()
                Else
                    sb.Append(ch)
                End If
            Next
            fields.Add(sb.ToString())
            Return fields
        End Function

    End Class

    <SqliteFunction(Name:="IsNumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetIsNumeric
        Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            Return If(Microsoft.VisualBasic.Information.IsNumeric(args(0)), 1, 0)
        End Function
    End Class

    <SqliteFunction(Name:="CLng", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetCLng
        Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            Return Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(args(0))
        End Function
    End Class

    <SqliteFunction(Name:="CDbl", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetCDbl
        Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            Return Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(args(0))
        End Function
    End Class

    ''' <summary>
    ''' Jet's LIKE with % and _, compared as text: case, width and kana type are ignored, as Visual
    ''' Basic's Like does under Option Compare Text.
    ''' </summary>
    <SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetLike
        Inherits SqliteFunction
        Public Overrides Function Invoke(args As Object()) As Object
            If Convert.IsDBNull(args(0)) OrElse Convert.IsDBNull(args(1)) Then Return DBNull.Value
            Dim pattern As String = Regex.Replace(CStr(args(0)), "[\[\]#*?%_]", Function(m) If(m.Value = "%", "*", If(m.Value = "_", "?", "[" & m.Value & "]")))
            Return If(Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(CStr(args(1)), pattern, Microsoft.VisualBasic.CompareMethod.Text), 1, 0)
        End Function
    End Class

End Namespace
