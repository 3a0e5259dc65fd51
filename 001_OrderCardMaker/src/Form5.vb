' Builds an Access (Jet) database from a CSV master file the user picks, then compacts it.
' Button1_Click picks the file, asks for a price-year value (kept in Env/YakkaEra.txt as the next
' default), then calls CreateMdbFromCsv and afterwards CompactMdbSafe. CreateMdbFromCsv creates
' the tables and loads every CSV value as text into y_raw. It copies rows whose numeric columns
' hold non-numbers into y_error, converts y_raw into the typed table y, and drops y_raw.
' Compaction comes only after CreateMdbFromCsv has closed its connections and forced a garbage
' collection, so the file is no longer held open.
Option Explicit On

Imports System.IO
Imports System.Data.OleDb
Imports System.Text

Public Class Form5
    ''' <summary>
    ''' Nothing happens if the dialog is cancelled; an error while building ends the handler before
    ''' compaction, while a compaction error is only warned about and the completion message still
    ''' shows.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim ofd As OpenFileDialog = New OpenFileDialog With {
            .FileName = "MEDIS.CSV",
            .InitialDirectory = Application.StartupPath,
            .Filter = "CSVファイル(*.csv)|*.csv|テキストファイル(*.txt)|*.txt|すべてのファイル(*.*)|*.*",
            .Title = "ＭＥＤＩＳ標準マスターを選択してください",
            .RestoreDirectory = True,
            .CheckFileExists = True,
            .CheckPathExists = True
        }
        If ofd.ShowDialog() = DialogResult.OK Then
            ' The relative path resolves against the process's current directory, not
            ' Application.StartupPath where Env lives; RestoreDirectory=True keeps the dialog from
            ' moving that directory.
            Dim strDatabase As String = "./y.mdb"
            Dim txtDir As String = Path.GetDirectoryName(ofd.FileName)
            Dim txtFileName As String = Path.GetFileName(ofd.FileName)

            Dim envDir As String = Path.Combine(Application.StartupPath, "Env")
            Dim yakkaEraFile As String = Path.Combine(envDir, "YakkaEra.txt")

            ' 前回入力した薬価年度があれば初期値としてファイルから読み出す
            Dim previous As String = ""
            ' Any failure creating Env or reading the file is swallowed, leaving previous as "" so
            ' the box simply opens empty.
            Try
                If Not Directory.Exists(envDir) Then
                    Directory.CreateDirectory(envDir)
                End If
                If File.Exists(yakkaEraFile) Then
                    previous = File.ReadAllText(yakkaEraFile).Trim()
                End If
            Catch
            End Try

            ' 薬価年度の入力（空欄の OK = 従来どおり。入力されれば以後のラベルカスタマイズに使う）
            Dim yakkaEraInput As String = InputBox(
                "薬価年度（例：R07）を入力してください。" & vbCrLf &
                "空欄のまま OK を押すと、ラベルは従来どおりになります。" & vbCrLf &
                "（入力した値は次回の初期値として保存されます）",
                "薬価年度の指定",
                previous
            )
            ' 入力された値は次回分として保存（空の場合は消さずに残す）
            Try
                ' InputBox returns an empty string both for Cancel and for a blank OK, so neither
                ' overwrites the saved value; " R07 " is stored as "R07".
                If yakkaEraInput IsNot Nothing AndAlso yakkaEraInput.Trim() <> "" Then
                    File.WriteAllText(yakkaEraFile, yakkaEraInput.Trim())
                End If
            Catch
            End Try

            ' A failure (the old file cannot be removed, or the CSV cannot be read in) ends the run here.
            Try
                ' The untrimmed input is passed on; CreateMdbFromCsv does its own trimming and
                ' blank check.
                CreateMdbFromCsv(strDatabase, txtDir, txtFileName, yakkaEraInput)
            Catch ex As Exception
                MessageBox.Show("MDB 作成に失敗しました。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            ' CompactMdbSafe catches its own errors, so reaching the completion message does not
            ' prove the file was compacted.
            CompactMdbSafe(strDatabase)

            MessageBox.Show("MDB 作成が完了しました。", "完了", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the database from nothing on every run; any exception other than the ones handled
    ''' inside propagates to Button1_Click, which reports it and skips compaction.
    ''' </summary>
    Private Sub CreateMdbFromCsv(strDatabase As String, txtDir As String, txtFileName As String, yakkaEra As String)
        ' 計算された文字列
        Dim strJetDb As String

        ' 既存の y.mdb があれば先に削除（失敗したら例外で中断）
        If File.Exists(strDatabase) Then
            Try
                File.Delete(strDatabase)
            Catch ex As Exception
                MessageBox.Show("既存の y.mdb を削除できませんでした。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Rethrowing after the message also stops the caller, so a locked old file never
                ' gets half-rebuilt.
                Throw
            End Try
        End If
        ' Engine Type=5 selects the Jet 4 file format; CompactMdbSafe uses the same setting so the
        ' compacted copy keeps that format.
        strJetDb = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDatabase & ";" _
        & "Jet OLEDB:Engine Type=5;"
        Dim cat = CreateObject("ADOX.Catalog")
        cat.Create(strJetDb)
        ' Released here, so that the collection at the end can finalize the catalog.
        cat = Nothing

        Dim cnt As Object = Nothing
        Dim cmd As Object = Nothing
        cnt = CreateObject("ADODB.Connection")
        cnt.Open("Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & strDatabase)
        cmd = CreateObject("ADODB.Command")
        cmd.ActiveConnection = cnt
        ' Every column is Text so any CSV value, numeric or not, can be loaded without a
        ' conversion error; checking and typing happen later in SQL.
        cmd.CommandText = "CREATE TABLE y_raw (" &
                "基準番号（ＨＯＴコード） Text," &
                "処方用番号（ＨＯＴ７） Text," &
                "会社識別用番号 Text," &
                "調剤用番号 Text," &
                "物流用番号 Text," &
                "ＪＡＮコード Text," &
                "薬価基準収載医薬品コード Text," &
                "個別医薬品コード Text," &
                "レセプト電算処理システムコード（１） Text," &
                "レセプト電算処理システムコード（２） Text," &
                "告示名称 Text," &
                "販売名 Text," &
                "レセプト電算処理システム医薬品名 Text," &
                "規格単位 Text," &
                "包装形態 Text," &
                "包装単位数 Text," &
                "包装単位単位 Text," &
                "包装総量数 Text," &
                "包装総量単位 Text," &
                "区分 Text," &
                "製造会社 Text," &
                "販売会社 Text," &
                "更新区分 Text," &
                "更新年月日 Text," &
                "薬価 Text," &
                "後発 Text," &
                "一般名 Text," &
                "経過措置 Text," &
                "先発区分 Text," &
                "旧薬価 Text," &
                "選定療養費 Text)"
        cmd.Execute()
        ' Same column names and order as y_raw, but typed; the Integer and Double columns are
        ' filled by the CLng and CDbl conversions in step 3, while code columns such as JAN stay
        ' Text and keep leading zeros.
        cmd.CommandText = "CREATE TABLE y (" &
                "基準番号（ＨＯＴコード） Text," &
                "処方用番号（ＨＯＴ７） Integer," &
                "会社識別用番号 Integer," &
                "調剤用番号 Integer," &
                "物流用番号 Integer," &
                "ＪＡＮコード Text," &
                "薬価基準収載医薬品コード Text," &
                "個別医薬品コード Text," &
                "レセプト電算処理システムコード（１） Integer," &
                "レセプト電算処理システムコード（２） Text," &
                "告示名称 Text," &
                "販売名 Text," &
                "レセプト電算処理システム医薬品名 Text," &
                "規格単位 Text," &
                "包装形態 Text," &
                "包装単位数 Double," &
                "包装単位単位 Text," &
                "包装総量数 Double," &
                "包装総量単位 Text," &
                "区分 Text," &
                "製造会社 Text," &
                "販売会社 Text," &
                "更新区分 Integer," &
                "更新年月日 Integer," &
                "薬価 Double," &
                "後発 Integer," &
                "一般名 Text," &
                "経過措置 Text," &
                "先発区分 Text," &
                "旧薬価 Double," &
                "選定療養費 Text)"
        cmd.Execute()
        ' エラー行を記録するための一時テーブル（y_errorには数値型を設けない：すべてテキスト）
        cmd.CommandText = "CREATE TABLE y_error (" &
                "販売名 Text," &
                "処方用番号（ＨＯＴ７） Text," &
                "会社識別用番号 Text," &
                "調剤用番号 Text," &
                "物流用番号 Text," &
                "レセプト電算処理システムコード（１） Text," &
                "包装単位数 Text," &
                "包装総量数 Text," &
                "更新区分 Text," &
                "更新年月日 Text," &
                "薬価 Text," &
                "後発 Text," &
                "旧薬価 Text)"
        cmd.Execute()
        ' メタ情報テーブル（薬価年度などの指定値を保存）
        cmd.CommandText = "CREATE TABLE meta (キー TEXT(50),値 TEXT(50))"
        cmd.Execute()
        ' The row is written only for a non-blank value; single quotes are doubled for the SQL
        ' literal, so R'07 becomes 'R''07'.
        If yakkaEra IsNot Nothing AndAlso yakkaEra.Trim() <> "" Then
            Dim yakkaEraDb As String = yakkaEra.Trim().Replace("'", "''")
            cmd.CommandText = "INSERT INTO meta (キー, 値) VALUES ('YakkaEra', '" & yakkaEraDb & "')"
            cmd.Execute()
        End If
        ' The ADO connection is closed before the OleDb connection below opens the same file.
        cmd = Nothing
        cnt.Close()
        cnt = Nothing

        ' CSVの取り込みは、必ずSELECT句を書く。
        Dim accessCnt As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDatabase)
        Dim accessCmd As OleDbCommand = accessCnt.CreateCommand()
        accessCnt.Open()

        ' 1) CSVを y_raw へ全件取り込み（スキーマはすべてテキスト）
        ' Without a schema.ini, the text driver types each column from its first rows and reads a
        ' later value that does not fit as Null. A copy of the file is read beside a schema.ini that
        ' makes every column Text, so such values reach y_error.
        Dim importDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(importDir)
        File.Copy(Path.Combine(txtDir, txtFileName), Path.Combine(importDir, txtFileName))
        ' ColNameHeader=True makes the first line a header; the Col entries then rename the
        ' columns F1, F2, … and force each to Text.
        Dim schema As New StringBuilder("[" & txtFileName & "]" & vbCrLf & "ColNameHeader=True" & vbCrLf & "Format=CSVDelimited" & vbCrLf)
        ' The column count comes from splitting the header line on commas, e.g. 31 names give
        ' Col1=F1 Text through Col31=F31 Text; an empty file makes First throw, which ends the
        ' run.
        For i As Integer = 1 To File.ReadLines(Path.Combine(importDir, txtFileName), Encoding.GetEncoding("Shift_Jis")).First().Split(","c).Length
            schema.AppendLine("Col" & i & "=F" & i & " Text")
        Next
        File.WriteAllText(Path.Combine(importDir, "schema.ini"), schema.ToString(), Encoding.GetEncoding("Shift_Jis"))
        ' The text driver reads the copied file as a table named after the file inside the folder
        ' given as Database.
        accessCmd.CommandText = "INSERT INTO [y_raw] " &
            "SELECT * FROM [Text;" &
            "Database=" & importDir & "].[" & txtFileName & "]"
        ' The Finally removes the temporary folder whether or not the import succeeded.
        Try
            accessCmd.ExecuteNonQuery()
        Finally
            Directory.Delete(importDir, True)
        End Try

        ' 2) 数値項目のいずれかが「値があるのに数値に変換できない」行を検出し、y_error へ退避
        Dim errCond As String =
            "(([処方用番号（ＨＯＴ７）] <> '' AND IsNumeric([処方用番号（ＨＯＴ７）]) = False) OR " &
            " ([会社識別用番号] <> '' AND IsNumeric([会社識別用番号]) = False) OR " &
            " ([調剤用番号] <> '' AND IsNumeric([調剤用番号]) = False) OR " &
            " ([物流用番号] <> '' AND IsNumeric([物流用番号]) = False) OR " &
            " ([レセプト電算処理システムコード（１）] <> '' AND IsNumeric([レセプト電算処理システムコード（１）]) = False) OR " &
            " ([包装単位数] <> '' AND IsNumeric([包装単位数]) = False) OR " &
            " ([包装総量数] <> '' AND IsNumeric([包装総量数]) = False) OR " &
            " ([更新区分] <> '' AND IsNumeric([更新区分]) = False) OR " &
            " ([更新年月日] <> '' AND IsNumeric([更新年月日]) = False) OR " &
            " ([薬価] <> '' AND IsNumeric([薬価]) = False) OR " &
            " ([後発] <> '' AND IsNumeric([後発]) = False) OR " &
            " ([旧薬価] <> '' AND IsNumeric([旧薬価]) = False))"

        accessCmd.CommandText = "INSERT INTO [y_error] " &
            "(販売名, [処方用番号（ＨＯＴ７）], [会社識別用番号], [調剤用番号], [物流用番号], " &
            "[レセプト電算処理システムコード（１）], [包装単位数], [包装総量数], [更新区分], [更新年月日], 薬価, 後発, 旧薬価) " &
            "SELECT 販売名, [処方用番号（ＨＯＴ７）], [会社識別用番号], [調剤用番号], [物流用番号], " &
            "[レセプト電算処理システムコード（１）], [包装単位数], [包装総量数], [更新区分], [更新年月日], 薬価, 後発, 旧薬価 " &
            "FROM [y_raw] WHERE " & errCond
        accessCmd.ExecuteNonQuery()

        ' 2.5) y_error にてはじき出された行を取得して表示用に整形
        accessCmd.CommandText = "SELECT 販売名, [薬価], [旧薬価], [更新年月日], [処方用番号（ＨＯＴ７）], [会社識別用番号], [調剤用番号], [物流用番号], [レセプト電算処理システムコード（１）], [包装単位数], [包装総量数], [更新区分], [後発] FROM [y_error]"
        ' Every flagged row is counted, but only the first showMax are formatted, keeping the
        ' message box readable.
        Dim errReader As OleDbDataReader = accessCmd.ExecuteReader()
        Dim sb As New StringBuilder()
        Dim total As Integer = 0
        Dim showMax As Integer = 50
        While errReader.Read()
            total += 1
            If total <= showMax Then
                sb.Append("販売名: ")
                sb.Append(NullToEmpty(errReader("販売名")))
                sb.Append(" ｜ 薬価=")
                sb.Append(NullToEmpty(errReader("薬価")))
                sb.Append(" ｜ 旧薬価=")
                sb.Append(NullToEmpty(errReader("旧薬価")))
                sb.Append(" ｜ 更新年月日=")
                sb.Append(NullToEmpty(errReader("更新年月日")))
                sb.AppendLine()
            End If
        End While
        errReader.Close()

        If total > 0 Then
            If total > showMax Then
                ' For example, 73 flagged rows show 50 lines followed by "… ほか 23 行".
                sb.AppendLine("… ほか " & (total - showMax).ToString() & " 行")
            End If
            ' The summary goes at the front only now, because the total is known only after the
            ' reader is finished.
            sb.Insert(0, "数値項目に不正なデータがある行が " & total.ToString() & " 件見つかりました。" & vbCrLf &
                         "詳細は y_error テーブルを Access で確認できます。" & vbCrLf & vbCrLf)
            MessageBox.Show(sb.ToString(), "エラー行の一覧", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        ' 3) y_raw の行を y へ変換して取り込み（数値に変換できない値は Null）
        accessCmd.CommandText = "INSERT INTO [y] " &
            "([基準番号（ＨＯＴコード）], [処方用番号（ＨＯＴ７）], [会社識別用番号], [調剤用番号], [物流用番号], " &
            "[ＪＡＮコード], [薬価基準収載医薬品コード], [個別医薬品コード], [レセプト電算処理システムコード（１）], " &
            "[レセプト電算処理システムコード（２）], [告示名称], [販売名], [レセプト電算処理システム医薬品名], " &
            "[規格単位], [包装形態], [包装単位数], [包装単位単位], [包装総量数], [包装総量単位], " &
            "[区分], [製造会社], [販売会社], [更新区分], [更新年月日], [薬価], [後発], [一般名], [経過措置], " &
            "[先発区分], [旧薬価], [選定療養費]) " &
            "SELECT " &
            "y_raw.[基準番号（ＨＯＴコード）], " &
            "IIf(IsNumeric(y_raw.[処方用番号（ＨＯＴ７）]), CLng(y_raw.[処方用番号（ＨＯＴ７）]), Null), " &
            "IIf(IsNumeric(y_raw.[会社識別用番号]), CLng(y_raw.[会社識別用番号]), Null), " &
            "IIf(IsNumeric(y_raw.[調剤用番号]), CLng(y_raw.[調剤用番号]), Null), " &
            "IIf(IsNumeric(y_raw.[物流用番号]), CLng(y_raw.[物流用番号]), Null), " &
            "y_raw.[ＪＡＮコード], y_raw.[薬価基準収載医薬品コード], y_raw.[個別医薬品コード], " &
            "IIf(IsNumeric(y_raw.[レセプト電算処理システムコード（１）]), CLng(y_raw.[レセプト電算処理システムコード（１）]), Null), " &
            "y_raw.[レセプト電算処理システムコード（２）], y_raw.[告示名称], y_raw.[販売名], y_raw.[レセプト電算処理システム医薬品名], " &
            "y_raw.[規格単位], y_raw.[包装形態], " &
            "IIf(IsNumeric(y_raw.[包装単位数]), CDbl(y_raw.[包装単位数]), Null), y_raw.[包装単位単位], " &
            "IIf(IsNumeric(y_raw.[包装総量数]), CDbl(y_raw.[包装総量数]), Null), y_raw.[包装総量単位], " &
            "y_raw.[区分], y_raw.[製造会社], y_raw.[販売会社], " &
            "IIf(IsNumeric(y_raw.[更新区分]), CLng(y_raw.[更新区分]), Null), " &
            "IIf(IsNumeric(y_raw.[更新年月日]), CLng(y_raw.[更新年月日]), Null), " &
            "IIf(IsNumeric(y_raw.[薬価]), CDbl(y_raw.[薬価]), Null), " &
            "IIf(IsNumeric(y_raw.[後発]), CLng(y_raw.[後発]), Null), " &
            "y_raw.[一般名], y_raw.[経過措置], y_raw.[先発区分], " &
            "IIf(IsNumeric(y_raw.[旧薬価]), CDbl(y_raw.[旧薬価]), Null), " &
            "y_raw.[選定療養費] " &
            "FROM [y_raw]"
        accessCmd.ExecuteNonQuery()

        ' 4) 一時テーブルの削除
        accessCmd.CommandText = "DROP TABLE [y_raw]"
        ' Only y_raw is dropped; y_error and meta stay in the file for inspection.
        accessCmd.ExecuteNonQuery()

        accessCmd.Dispose()
        accessCmd = Nothing
        accessCnt.Close()
        accessCnt.Dispose()
        accessCnt = Nothing
        ' Collecting and waiting for finalizers lets the released COM objects let go of the file
        ' before CompactMdbSafe opens it.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ' JRO を使って MDB を安全に圧縮するメソッド
    ' - 元ファイルと同じディレクトリに y_compact.mdb を作成してから置き換える
    Private Sub CompactMdbSafe(strDatabase As String)
        ' Failures are shown as a warning and not rethrown, so the uncompacted database is left as
        ' the result.
        Try
            Dim sourceConnStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDatabase & ";" _
                & "Jet OLEDB:Engine Type=5;"

            ' 同じディレクトリに一時ファイルを作成する
            Dim tempPath = Path.Combine(Path.GetDirectoryName(strDatabase), "y_compact.mdb")

            Dim destConnStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & tempPath & ";" _
                & "Jet OLEDB:Engine Type=5;"

            ' A leftover copy from an earlier run is removed first, because CompactDatabase writes
            ' to a new file and fails if the target already exists.
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If

            ' JRO compacts from the source connection string into the destination one, leaving the
            ' source unchanged.
            Dim jro = CreateObject("JRO.JetEngine")
            jro.CompactDatabase(sourceConnStr, destConnStr)

            ' 元ファイルを圧縮後の一時ファイルで置き換える
            File.Delete(strDatabase)
            ' The original is deleted before the move because File.Move does not overwrite an
            ' existing file.
            File.Move(tempPath, strDatabase)

        Catch ex As Exception
            MessageBox.Show("MDB の圧縮に失敗しました：" & ex.Message,
                            "圧縮エラー", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the DBNull that empty CSV fields become into "", so the error list prints blanks
    ''' instead of failing on a null value.
    ''' </summary>
    Private Function NullToEmpty(value As Object) As String
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            Return ""
        End If
        Return value.ToString()
    End Function
End Class
