' Builds a priced drug table from two delimited files and saves it to a new Access file, while a
' background worker runs a timed progress bar alongside. Button1_Click reads the master file by
' header name and the price file by column position, starts the worker, copies prices onto
' matching master rows, then creates y_.mdb, writes every master row into table y and binds both
' tables to the grids. The worker's ProgressChanged and RunWorkerCompleted handlers drive the bar,
' the label and the buttons, and Button2 asks the worker to stop. Button1 stays disabled from the
' worker's start until its completion.
Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports System.Data.OleDb

''' <summary>
''' Reads the drug master and price files, copies prices onto drug rows, creates y_.mdb with the
''' drug rows in table y and shows both tables. All of this runs on the UI thread; the worker only
''' animates the progress bar.
''' </summary>
Public Class Form4

    Dim dtTableTxt As DataTable = New DataTable

    ''' <summary>
    ''' Cancelling either file dialog ends the handler before anything is read or written. Both
    ''' files are fully loaded before the busy check, so a click while the worker runs reads them
    ''' but changes nothing.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click


        Dim OFD1 As New OpenFileDialog

        OFD1.FileName = "MEDIS20111130.TXT"
        OFD1.InitialDirectory = "C:\"
        OFD1.Filter = "テキストファイル(*.txt)|*.txt|すべてのファイル(*.*)|*.*"
        OFD1.Title = "ＭＥＤＩＳ標準マスターを選択してください"
        OFD1.RestoreDirectory = True
        OFD1.CheckFileExists = True
        OFD1.CheckPathExists = True

        If OFD1.ShowDialog() = DialogResult.OK Then
            Console.WriteLine(OFD1.FileName)
        Else
            Exit Sub
        End If

        ' The Jet text driver needs the folder and the file name separately, so the chosen path is
        ' split here.
        Dim FolderPath As String = Path.GetDirectoryName(OFD1.FileName)
        Dim File_Name As String = Path.GetFileName(OFD1.FileName) 'ファイル名
        ' The Jet text driver opens the folder as the database and the file as a table. HDR=Yes
        ' takes the column names from the first line, as the matching below reads them by name.
        Dim StringConnect As String = "Provider=Microsoft.Jet.OLEDB.4.0;" &
                                    "Data Source=" & FolderPath & ";" &
                                    "Extended Properties=" & Chr(34) &
                                    "text;HDR=Yes;FMT=Delimited" & Chr(34)

        Dim objConnect As New OleDbConnection(StringConnect)
        Dim StrSQL As String = "SELECT * FROM [" & File_Name & "]"
        Dim OleAdapter As New OleDbDataAdapter(StrSQL, objConnect)
        Dim dtTable As New DataTable

        ' Fill opens and closes the connection itself, so no explicit Open or Close is needed.
        OleAdapter.Fill(dtTable)


        ' The new price column starts as DBNull in every row and is filled only for rows that the
        ' matching loop finds.
        dtTable.Columns.Add("薬価")


        Dim OFD2 As New OpenFileDialog

        OFD2.FileName = "y.csv"
        OFD2.InitialDirectory = "C:\"
        OFD2.Filter = "csvファイル(*.csv)|*.csv|すべてのファイル(*.*)|*.*"
        OFD2.Title = "ＭＥＤＩＳ標準マスターを選択してください"
        OFD2.RestoreDirectory = True
        OFD2.CheckFileExists = True
        OFD2.CheckPathExists = True


        If OFD2.ShowDialog() = DialogResult.OK Then
            Console.WriteLine(OFD2.FileName)
        Else
            Exit Sub
        End If

        Dim FolderPath1 As String = Path.GetDirectoryName(OFD2.FileName)
        Dim File_Name1 As String = Path.GetFileName(OFD2.FileName) 'ファイル名
        ' HDR=No keeps the first line as data and gives default column names, which is why the
        ' price rows are read by position (31 and 11) below.
        Dim StringConnect1 As String = "Provider=Microsoft.Jet.OLEDB.4.0;" &
                                    "Data Source=" & FolderPath1 & ";" &
                                    "Extended Properties=" & Chr(34) &
                                    "text;HDR=No;FMT=Delimited" & Chr(34)

        Dim objConnect1 As New OleDbConnection(StringConnect1)
        Dim StrSQL1 As String = "SELECT * FROM [" & File_Name1 & "]"
        Dim OleAdapter1 As New OleDbDataAdapter(StrSQL1, objConnect1)
        Dim dtTable1 As New DataTable

        OleAdapter1.Fill(dtTable1)


        If Me.BackgroundWorker1.IsBusy = False Then

            '非同期実行を開始
            'ボタンを無効化する
            Me.Button1.Enabled = False '実行中にbutton1を押されると、関数がもう1個走る（BackgroundWorker1_DoWorkが２つ同時に走る).
            '中止ボタンを有効化する
            Me.Button2.Enabled = True

            'ProgressBarの最小値と最大値を指定する
            Me.ProgressBar1.Minimum = 0
            ' Ten matches the argument given to RunWorkerAsync, and DoWork reports steps 1 to 10,
            ' so each step is used directly as the bar value.
            Me.ProgressBar1.Maximum = 10
            '値を最小値に設定する
            Me.ProgressBar1.Value = 0

            'ラベル表示を進捗0%の状態にする
            Me.Label1.Text = "0"

            '進捗状況の報告を受け取れるようにする
            Me.BackgroundWorker1.WorkerReportsProgress = True
            'キャンセルを受け付けるようにする
            Me.BackgroundWorker1.WorkerSupportsCancellation = True
            'DoWorkイベントを発生させる
            Me.BackgroundWorker1.RunWorkerAsync(10)


            '仮マスター作成

            Dim s1 As String = ""
            ' s1 and s11 live outside the loops, so a DBNull code cell keeps the code from the
            ' previous row instead of clearing it.
            Dim s11 As String = ""

            ' Each price row carries its drug code in column 31 and its price in column 11.
            For i = 0 To dtTable1.Rows.Count - 1
                If Not System.DBNull.Value.Equals(dtTable1.Rows(i)(31)) Then
                    s11 = CStr(dtTable1.Rows(i)(31))
                End If
                ' Scans the master from the top and stops at the first row whose code equals the
                ' price row's code; the Exit For below ends this scan after that match.
                For j = 0 To dtTable.Rows.Count - 1
                    If Not System.DBNull.Value.Equals(dtTable.Rows(j)("薬価基準収載医薬品コード")) Then
                        s1 = CStr(dtTable.Rows(j)("薬価基準収載医薬品コード"))
                    End If

                    If s1 = s11 Then
                        ' Starting at the match, up to 101 rows (k = 0 to 100) are checked, so
                        ' only rows lying close after the first match can receive the price.
                        ' Example: a match at row 5 with rows 5 to 7 sharing the code prices rows
                        ' 5, 6 and 7; rows 8 onward are checked but left unchanged.
                        For k = 0 To 100
                            ' Stops at the table's end so j + k never indexes past the last row.
                            If j + k > dtTable.Rows.Count - 1 Then
                                Exit For
                            End If
                            ' A null price or a null code in the scanned row ends the run at once.
                            If (Not System.DBNull.Value.Equals(dtTable1.Rows(i)(11))) And (Not System.DBNull.Value.Equals(dtTable.Rows(j + k)("薬価基準収載医薬品コード"))) Then
                                If s11 = dtTable.Rows(j + k)("薬価基準収載医薬品コード") Then
                                    dtTable.Rows(j + k)("薬価") = dtTable1.Rows(i)(11)

                                End If
                            Else
                                Exit For
                            End If
                        Next


                        Exit For
                    End If
                Next

            Next


            'データベース作成
            Dim DBPath As String = "./y_.mdb"
            ' ADOX Catalog.Create raises an error when the file already exists, so the old file
            ' has to be removed first.
            If System.IO.File.Exists(DBPath) = True Then  '既に存在する場合、一度削除してから、新しいファイルを作成する。
                System.IO.File.Delete(DBPath)
            End If

            ' Engine Type 5 creates a Jet 4.0 format database.
            Dim strConn As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath & ";" & "Jet OLEDB:Engine Type=5;"

            Dim objCat = CreateObject("ADOX.Catalog") '大文字

            'mdbを作成する
            objCat.Create(strConn)


            Dim conn = CreateObject("ADODB.Connection")
            Dim cmd = CreateObject("ADODB.Command")

            ' The relative path resolves against the process's current directory, not the folder
            ' of either input file.
            conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=./y_.mdb")
            cmd.ActiveConnection = conn
            ' Creates the table with the columns listed; the drug rows are written into it below.
            cmd.CommandText = "CREATE TABLE y (基準番号（ＨＯＴコード） Text,処方用番号（ＨＯＴ７） Integer, 会社識別用番号 Integer,調剤用番号 Integer,物流用番号 Integer,ＪＡＮコード Text,薬価基準収載医薬品コード Text,個別医薬品コード Text,レセプト電算処理システムコード（１） Integer,レセプト電算処理システムコード（２） Text,告示名称 Text,販売名 Text,レセプト電算処理システム医薬品名 Text,規格単位 Text,包装形態 Text,包装単位数 Integer,包装単位単位 Text,包装総量数 Integer,包装総量単位 Text,区分 Text,製造会社 Text,販売会社 Text,更新区分 Integer,更新年月日 Integer,薬価 Integer)"

            ' The INSERT below names its columns from dtTable, so every header of the master file
            ' plus 薬価 must be a column defined here.
            cmd.Execute()


            'データベース書き込み
            Dim objConnection As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=./y_.mdb")


            Dim objCommand As System.Data.OleDb.OleDbCommand = objConnection.CreateCommand()
            ' One row of y for each drug row: its columns by name, its values as parameters.
            objCommand.CommandText = "INSERT INTO y ([" & String.Join("], [", dtTable.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)) & "]) VALUES (" & String.Join(", ", dtTable.Columns.Cast(Of DataColumn)().Select(Function(c) "?")) & ")"
            For Each dtColumn As DataColumn In dtTable.Columns
                ' Parameters are positional ("?"), so they are added in the same column order as
                ' the INSERT list. All are text, and Jet converts them on insert into the Integer
                ' columns.
                objCommand.Parameters.Add(New OleDbParameter(dtColumn.ColumnName, OleDbType.VarWChar))
            Next

            Dim objAdapter As New System.Data.OleDb.OleDbDataAdapter(objCommand)



            objAdapter.UpdateCommand = objCommand

            ' Both connections are closed even when a write fails, so y_.mdb is not left open.
            Try
                objConnection.Open()

                For i = 0 To dtTable.Rows.Count - 1
                    For j = 0 To dtTable.Columns.Count - 1
                        ' A DBNull cell passes through as the parameter value and is stored as
                        ' NULL.
                        objCommand.Parameters(j).Value = dtTable.Rows(i)(j)
                    Next
                    objCommand.ExecuteNonQuery()
                Next
            Finally
                objAdapter.Dispose()
                objCommand.Dispose()
                objConnection.Dispose()

                conn.Close()
            End Try

            cmd = Nothing


            ' The grids show the in-memory tables, including rows and prices exactly as matched
            ' above.
            DataGridView1.DataSource = dtTable
            DataGridView2.DataSource = dtTable1

        End If

    End Sub

    ''' <summary>
    ''' Only requests a stop; the worker sees it at its next check, up to about one second later,
    ''' and the import in Button1_Click is not affected.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        'ボタンを無効化する
        Me.Button2.Enabled = False
        '中断
        Me.BackgroundWorker1.CancelAsync()

    End Sub



    ''' <summary>
    ''' Counts from 1 to the given maximum, sleeping one second per step and reporting each step.
    ''' Cancellation is checked before every step.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(
        ByVal sender As System.Object,
        ByVal e As System.ComponentModel.DoWorkEventArgs) _
            Handles BackgroundWorker1.DoWork

        'BackgroundWorkerオブジェクトの取得
        Dim bw As System.ComponentModel.BackgroundWorker =
            CType(sender, System.ComponentModel.BackgroundWorker)

        '引数の取得
        Dim max As Integer = CType(e.Argument, Integer)

        'ProgressChangedで処理状況を報告する場合は、
        '(sender, e)を渡す必要がある
        Dim i As Integer
        For i = 1 To max
            '中止するか調べる
            If bw.CancellationPending Then
                ' Setting Cancel makes RunWorkerCompleted report Cancelled instead of reading
                ' Result.
                e.Cancel = True
                'この後何かあっても実行されない
                Return
            End If
            '重い処理を行う
            Thread.Sleep(1000)
            '経過状況を報告する
            bw.ReportProgress(i)
        Next i

        '結果を書き込む
        e.Result = max

    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so the bar and the label can be set directly.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(
        ByVal sender As System.Object,
        ByVal e As System.ComponentModel.ProgressChangedEventArgs) _
            Handles BackgroundWorker1.ProgressChanged

        'ProgressBarの値を変更する
        Me.ProgressBar1.Value = e.ProgressPercentage
        'ラベルを変更する
        Me.Label1.Text = e.ProgressPercentage.ToString()

    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(
        ByVal sender As Object,
        ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) _
            Handles BackgroundWorker1.RunWorkerCompleted

        ' Error is checked first, since reading Result after a failed run would throw.
        If e.Error IsNot Nothing Then
            '例外が発生した時
            Me.Label1.Text = "エラー:" & e.Error.Message
        ElseIf e.Cancelled Then
            'キャンセルされた時
            Me.Label1.Text = "キャンセルされました。"
        Else
            '成功した時
            Dim max As Integer = CType(e.Result, Integer)
            ' Result holds the step count from DoWork, so a full run shows 10.
            Me.Label1.Text = max.ToString() & "回で完了しました。"
        End If

        'ボタンを有効化する
        Button1.Enabled = True
        '中止ボタンを無効化する
        Me.Button2.Enabled = False

    End Sub

    Private Sub Form4_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
