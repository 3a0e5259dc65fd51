' Holds helpers for the order-card form: quoting SQL column names, reading OleDb reader values
' without throwing, loading and saving the Shift_JIS settings file Env/system.xml, and folding
' search text. It also holds the event handlers for the drug list, the kikaku list and the copy
' menu. The handlers assume that row N of lstRecord and entry N of _hits describe the same drug.
' Selecting a drug shows that DrugHit's data and looks up a saved value for its YjCode in the
' settings file. Selecting a kikaku row sets Jancode and repaints JAN, whose Paint handler draws
' the barcode. Each copy handler puts one field of the selected hit on the clipboard and confirms
' it through ToolTip1 at the cursor.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Globalization

Partial Public Class BarcordPrinter
    Inherits System.Windows.Forms.Form

#Region "変　　数"

#End Region

#Region "関　　数"
    ''' <summary>
    ''' Wraps a name in square brackets and doubles every closing bracket inside it, so the name
    ''' cannot end the quoted identifier early; "a]b" becomes "[a]]b]". Nothing yields an empty
    ''' string, not a quoted name.
    ''' </summary>
    Private Function EscapeYIdentifier(name As String) As String
        ' [] で囲って "]" を "]]" にエスケープ
        If name Is Nothing Then Return ""
        Return "[" & name.Replace("]", "]]") & "]"
    End Function
    ''' <summary>
    ''' Builds one entry of a SELECT list. A column present in the set is selected by its quoted
    ''' name. A missing column becomes "NULL AS [name]", so the result still has a field of that
    ''' name and later reads by name return the default value instead of failing.
    ''' </summary>
    Private Function BuildSafeYSelectColumn(
    columns As HashSet(Of String),
    columnName As String) As String

        ' A Nothing set is handled like a set that lacks the column, so every column is emitted as
        ' NULL.
        If columns IsNot Nothing AndAlso columns.Contains(columnName) Then
            Return EscapeYIdentifier(columnName)
        Else
            Return "NULL AS " & EscapeYIdentifier(columnName)
        End If
    End Function
    ''' <summary>
    ''' Returns the first candidate, in the listed order, that the column set contains; that name is
    ''' the one used for the sales-package GTIN. Returns an empty string when the set is Nothing or
    ''' no candidate matches.
    ''' </summary>
    Private Function FindSalesGtinColumn(columns As HashSet(Of String)) As String
        Dim candidates As String() = {
        "販売包装単位コード",
        "販売包装GTIN",
        "販売包装単位GTIN",
        "販売包装単位コード（GTIN）",
        "販売包装単位コード(GTIN)"
    }

        If columns Is Nothing Then Return ""

        For Each col In candidates
            If columns.Contains(col) Then Return col
        Next

        Return ""
    End Function
    ''' <summary>
    ''' Returns the column as text in the current culture. It returns an empty string for DBNull and
    ''' for any exception from the lookup or conversion, such as a column name the reader does not
    ''' have.
    ''' </summary>
    Private Function SafeReaderString(reader As OleDbDataReader, columnName As String) As String
        Try
            Dim value = reader(columnName)
            If value Is Nothing OrElse Convert.IsDBNull(value) Then Return ""
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Integer and Short values are returned directly. A Long is returned only when it fits in
    ''' Integer; otherwise the default is returned without trying a text parse. Any other type is
    ''' parsed as text, first with the current culture and then with the invariant culture.
    ''' NumberStyles.Integer rejects fractions, so a value that reads "12.5" falls through to the
    ''' default.
    ''' </summary>
    Private Function SafeReaderInteger(reader As OleDbDataReader, columnName As String, Optional defaultValue As Integer = 0) As Integer
        Dim parsed As Integer

        Try
            Dim value = reader(columnName)
            If value Is Nothing OrElse Convert.IsDBNull(value) Then Return defaultValue

            If TypeOf value Is Integer Then Return CInt(value)
            If TypeOf value Is Short Then Return CInt(value)
            If TypeOf value Is Long Then
                Dim longValue = CLng(value)
                If longValue >= Integer.MinValue AndAlso longValue <= Integer.MaxValue Then
                    Return CInt(longValue)
                End If
                Return defaultValue
            End If

            If Integer.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), NumberStyles.Integer, CultureInfo.CurrentCulture, parsed) Then
                Return parsed
            End If

            If Integer.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
                Return parsed
            End If
        Catch
        End Try

        Return defaultValue
    End Function

    ''' <summary>
    ''' Double, Single and Decimal values convert directly; anything else is parsed as text.
    ''' NumberStyles.Any accepts group separators, currency symbols and exponents, so "1,234.5"
    ''' gives 1234.5 under a culture that groups with commas. DBNull, unparsable text and any
    ''' exception give defaultValue.
    ''' </summary>
    Private Function SafeReaderDouble(reader As OleDbDataReader, columnName As String, Optional defaultValue As Double = 0.0R) As Double
        Dim parsed As Double

        Try
            Dim value = reader(columnName)
            If value Is Nothing OrElse Convert.IsDBNull(value) Then Return defaultValue

            If TypeOf value Is Double Then Return CDbl(value)
            If TypeOf value Is Single Then Return CDbl(value)
            If TypeOf value Is Decimal Then Return CDbl(value)

            If Double.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), NumberStyles.Any, CultureInfo.CurrentCulture, parsed) Then
                Return parsed
            End If

            If Double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, parsed) Then
                Return parsed
            End If
        Catch
        End Try

        Return defaultValue
    End Function


    ''' <summary>
    ''' Reports success through the return value rather than a default, so callers can tell a stored
    ''' 0 from a missing value. A Decimal is taken as is; other types are parsed as text, first with
    ''' the current culture and then with the invariant culture.
    ''' </summary>
    Private Function TrySafeReaderDecimal(reader As OleDbDataReader, columnName As String, ByRef result As Decimal) As Boolean
        result = 0D
        Try
            Dim value = reader(columnName)
            If value Is Nothing OrElse Convert.IsDBNull(value) Then Return False

            If TypeOf value Is Decimal Then
                result = CDec(value)
                Return True
            End If

            If Decimal.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), _
                                NumberStyles.Any, CultureInfo.CurrentCulture, result) Then
                Return True
            End If

            If Decimal.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), _
                                NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return True
            End If
        Catch
        End Try

        ' Resets result to 0 on every failure path, because a failed TryParse or an exception may
        ' have left it changed.
        result = 0D
        Return False
    End Function

    ''' <summary>
    ''' Keeps only the characters that Char.IsDigit accepts, so "4 987-12" becomes "498712".
    ''' Full-width digits also count as digits, so they pass through unchanged rather than being
    ''' turned into ASCII digits.
    ''' </summary>
    Private Function DigitsOnly(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""

        Dim sb As New StringBuilder()
        For Each ch In value
            If Char.IsDigit(ch) Then
                sb.Append(ch)
            End If
        Next

        Return sb.ToString()
    End Function

    '======================================================================
    '   関　数：ForceImeHiragana
    '   概　要：ひらがな優先のIME設定
    '======================================================================
    Private Sub ForceImeHiragana(ctl As Control)
        If ctl Is Nothing OrElse ctl.IsDisposed Then Exit Sub
        ' Opens the window's IME context through the Win32 IMM calls. The Finally block always
        ' releases a context it obtained, even if setting the status throws. A zero context means
        ' the control has no IME, and the step is skipped.
        Dim ctx = ImmGetContext(ctl.Handle)
        If ctx <> IntPtr.Zero Then
            Try
                ImmSetOpenStatus(ctx, True) ' True = ひらがな優先
            Finally
                ImmReleaseContext(ctl.Handle, ctx)
            End Try
        End If
    End Sub

    '======================================================================
    '   関　数：SetSerchTextImeToHiragana
    '   概　要：検索テキストボックスのIMEを日本語(既定/最後に使う)にする
    '======================================================================
    Private Sub SetSerchTextImeToHiragana()
        ' Makes the first installed ja-JP input language the current one, so the ImeMode and IMM
        ' settings below act on a Japanese IME. Without a ja-JP language the current language
        ' stays as it is.
        For Each lang As InputLanguage In InputLanguage.InstalledInputLanguages
            If lang.Culture.Name = "ja-JP" Then
                InputLanguage.CurrentInputLanguage = lang
                Exit For
            End If
        Next
        ' Sets the managed ImeMode first and then opens the IME directly, so the box takes
        ' Japanese input at once.
        SerchText.ImeMode = ImeMode.Hiragana
        ForceImeHiragana(SerchText)

    End Sub

    ''' <summary>
    ''' Reads the relative path ./Env/system.xml, which resolves against the process working
    ''' directory, as Shift_JIS. The read succeeds only when the XML gives at least one table with
    ''' at least one row, because callers read Rows(0) of Tables(0). Each failure shows an error box
    ''' and returns False; on a False return dtSet may already hold a new, partly filled DataSet.
    ''' </summary>
    Friend Function TryLoadEnv(ByRef dtSet As System.Data.DataSet) As Boolean
        Try
            Const path As String = "./Env/system.xml"
            If Not File.Exists(path) Then
                MessageBox.Show("Env\system.xml が見つかりません。初期設定を確認してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            dtSet = New System.Data.DataSet()
            Using sr As New StreamReader(path, Encoding.GetEncoding("Shift_Jis"))
                dtSet.ReadXml(sr)
            End Using

            If dtSet.Tables.Count = 0 OrElse dtSet.Tables(0).Rows.Count = 0 Then
                MessageBox.Show("Env\system.xml の形式が不正です。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("Env\system.xml の読み込みに失敗しました：" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the same Shift_JIS file with the whole DataSet, since append is False. Errors are
    ''' shown to the user and reported as False, not thrown.
    ''' </summary>
    Friend Function TrySaveEnv(dtSet As System.Data.DataSet) As Boolean
        Try
            Const path As String = "./Env/system.xml"
            Using sw As New StreamWriter(path, False, Encoding.GetEncoding("Shift_Jis"))
                dtSet.WriteXml(sw)
            End Using
            Return True
        Catch ex As Exception
            MessageBox.Show("Env\system.xml の書き込みに失敗しました：" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

#End Region


    Private Sub Serch_Click(sender As Object, e As EventArgs) Handles Serch.Click
        ' Runs the search.
        CSerch()
    End Sub

    '一般名をコピー
    Private Sub lstRecord_DoubleClick(sender As Object, e As EventArgs) Handles lstRecord.DoubleClick
        ' Double-clicking a row copies its generic name, the same as the context-menu entry.
        IppanmeiCopy()
    End Sub

    Private Sub 医薬品名称をコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 医薬品名称をコピーToolStripMenuItem.Click
        ' Bounds are checked against the list items, not _hits, because this handler copies the
        ' displayed row text.
        If lstRecord.SelectedIndex < 0 OrElse lstRecord.SelectedIndex >= lstRecord.Items.Count Then Return

        i = lstRecord.SelectedIndex
        Dim txt As String = lstRecord.Items(i).ToString()
        CopyTxt = txt

        '前置記号を取り除く（[経], [中止], （後）, （後) などを何重でも除去）
        Do
            ' Strips the listed prefixes in any order and any number of times until none matches.
            ' For example "[中止][経]アムロジン" becomes "アムロジン". Each Continue Do starts the checks again
            ' on the shortened text.
            If CopyTxt.Length >= 3 AndAlso CopyTxt.Substring(0, 3) = "[経]" Then
                CopyTxt = CopyTxt.Substring(3)
                Continue Do
            End If
            If CopyTxt.Length >= 4 AndAlso CopyTxt.Substring(0, 4) = "[中止]" Then
                CopyTxt = CopyTxt.Substring(4)
                Continue Do
            End If
            If CopyTxt.Length >= 3 AndAlso (CopyTxt.Substring(0, 3) = "（後)" OrElse CopyTxt.Substring(0, 3) = "（後）") Then
                CopyTxt = CopyTxt.Substring(3)
                Continue Do
            End If
            Exit Do
        Loop

        ' Every copy handler first hides ToolTip2 so the two tips never overlap, then shows
        ' ToolTip1 for 3000 ms at the cursor, converted to form coordinates.
        ToolTip2.Hide(Me)
        ToolTip1.Show(CopyTxt & "をクリップボードにコピーしました。", Me, Me.PointToClient(Cursor.Position), 3000)
        Clipboard.SetText(CopyTxt)
    End Sub

    Private Sub 一般名をコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 一般名をコピーToolStripMenuItem.Click
        IppanmeiCopy()
    End Sub

    Private Sub 薬価をコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 薬価をコピーToolStripMenuItem.Click
        If lstRecord.SelectedIndex < 0 OrElse lstRecord.SelectedIndex >= lstRecord.Items.Count Then Return

        i = lstRecord.SelectedIndex
        ' Reads the price from the yakka label on screen rather than from _hits. Mid is 1-based,
        ' so Mid(text, 1, IndexOf("/")) keeps exactly the characters before the first slash:
        ' "10.10/錠" copies "10.10".
        Dim s As String = yakka.Text
        If s.IndexOf("/") >= 0 Then
            Dim right As String = Mid(yakka.Text, 1, yakka.Text.IndexOf("/"))
            ToolTip2.Hide(Me)
            ToolTip1.Show(lstRecord.Items(i).ToString() & "の薬価" & right & "をクリップボードにコピーしました。",
                          Me, Me.PointToClient(Cursor.Position), 3000)
            ' --- クリップボードへコピー ---
            Clipboard.SetText(right)
        Else
            ToolTip2.Hide(Me)
            ToolTip1.Show("薬価の情報はありません。",
                          Me, Me.PointToClient(Cursor.Position), 3000)
        End If
    End Sub
    '======================================================================
    '   関　数：薬価基準収載医薬品コードをコピーToolStripMenuItem_Click
    '   概　要：薬価基準収載医薬品コードをコピーToolStripMenuItem_Click
    '======================================================================
    Private Sub 薬価基準収載医薬品コードをコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 薬価基準収載医薬品コードをコピーToolStripMenuItem.Click
        Dim idx As Integer = lstRecord.SelectedIndex

        ' Checks the index against _hits because the code is read from the hit, not from the list
        ' text.
        If idx < 0 OrElse idx >= _hits.Count Then Exit Sub

        Dim kijunCode As String = _hits(idx).YakkaCode

        ' The empty and "無し" values are treated as no data, and this early return keeps
        ' Clipboard.SetText from receiving empty text, which it rejects.
        If kijunCode Is Nothing OrElse kijunCode = "" OrElse kijunCode = "無し" Then
            ToolTip2.Hide(Me)
            ToolTip1.Show("薬価基準収載医薬品コードの情報はありません。",
                           Me, Me.PointToClient(Cursor.Position), 3000)
            Return
        End If

        ToolTip2.Hide(Me)
        ToolTip1.Show(lstRecord.Items(idx).ToString() & "の薬価基準収載医薬品コード " & kijunCode & " をクリップボードにコピーしました。",
                      Me, Me.PointToClient(Cursor.Position), 3000)

        Clipboard.SetText(kijunCode)
    End Sub

    '======================================================================
    '   関　数：YJコードをコピーToolStripMenuItem_Click
    '   概　要：YJコードをコピーToolStripMenuItem_Click
    '======================================================================
    Private Sub YJコードをコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles YJコードをコピーToolStripMenuItem.Click
        Dim idx As Integer = lstRecord.SelectedIndex

        If idx < 0 OrElse idx >= _hits.Count Then Exit Sub

        Dim yjCode As String = _hits(idx).YjCode

        ' Uses the same no-data rule as the other copy handlers: Nothing, empty or "無し" shows a
        ' tooltip and copies nothing.
        If yjCode Is Nothing OrElse yjCode = "" OrElse yjCode = "無し" Then
            ToolTip2.Hide(Me)
            ToolTip1.Show("YJコードの情報はありません。",
                           Me, Me.PointToClient(Cursor.Position), 3000)
            Return
        End If

        ToolTip2.Hide(Me)
        ToolTip1.Show(lstRecord.Items(idx).ToString() & "のYJコード " & yjCode & " をクリップボードにコピーしました。",
                      Me, Me.PointToClient(Cursor.Position), 3000)

        Clipboard.SetText(yjCode)
    End Sub


    '======================================================================
    '   関　数：IppanmeiCopy
    '   概　要：lstRecord選択行の一般名をクリップボードへコピー
    '   　　　：該当なし（無し）の場合もカーソル位置にツールチップを表示
    '======================================================================
    Private Sub IppanmeiCopy()
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then Exit Sub

        ' The generic name comes from the DrugHit, so this works the same from a double-click and
        ' from the menu.
        Dim ippanName As String = _hits(idx).IppanName
        If ippanName Is Nothing OrElse ippanName = "" OrElse ippanName = "無し" Then
            ToolTip2.Hide(Me)
            ToolTip1.Show("一般名の情報はありません。",
                           Me, Me.PointToClient(Cursor.Position), 3000)
            Return
        End If

        ToolTip2.Hide(Me)
        ToolTip1.Show(ippanName & "をクリップボードにコピーしました。",
                      Me, Me.PointToClient(Cursor.Position), 3000)

        Clipboard.SetText(ippanName)
    End Sub
    '======================================================================
    '   関　数：旧薬価をコピーToolStripMenuItem_Click
    '   概　要：lstRecord選択行の旧薬価（「/」より前）をコピー
    '======================================================================
    Private Sub 旧薬価をコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 旧薬価をコピーToolStripMenuItem.Click
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then Exit Sub

        Dim oldYakka As String = _hits(idx).OldYakkaText

        ' 旧薬価情報が無い場合の処理
        If oldYakka Is Nothing OrElse oldYakka = "" OrElse oldYakka = "無し" Then
            ToolTip2.Hide(Me)
            ToolTip1.Show("薬価の情報はありません。",
                           Me, Me.PointToClient(Cursor.Position), 3000)
            Exit Sub
        End If

        ' 「/」より前の部分だけを抽出
        Dim slashPos As Integer = oldYakka.IndexOf("/")
        Dim oldYakkaValue As String
        If slashPos > 0 Then
            oldYakkaValue = oldYakka.Substring(0, slashPos)
        Else
            oldYakkaValue = oldYakka
        End If

        ' ツールチップとクリップボードコピー
        ToolTip2.Hide(Me)
        ToolTip1.Show(lstRecord.Items(idx).ToString() & "の薬価 " & oldYakkaValue & " をクリップボードにコピーしました。",
                      Me, Me.PointToClient(Cursor.Position), 3000)
        Clipboard.SetText(oldYakkaValue)
    End Sub


    '======================================================================
    '   関　数：レセプト電算コードをコピーToolStripMenuItem_Click
    '   概　要：lstRecord選択行のレセプト電算コードをコピー
    '======================================================================
    Private Sub レセプト電算コードをコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles レセプト電算コードをコピーToolStripMenuItem.Click
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then Exit Sub

        ' Only the code itself goes into the tooltip, without the drug name, unlike the YJ and
        ' price handlers.
        Dim receiptCode As String = _hits(idx).ReceiptCode

        If receiptCode Is Nothing OrElse receiptCode = "" OrElse receiptCode = "無し" Then
            ToolTip2.Hide(Me)
            ToolTip1.Show("レセプト電算コードの情報はありません。",
                          Me, Me.PointToClient(Cursor.Position), 3000)
            Return
        End If

        ToolTip2.Hide(Me)
        ToolTip1.Show(receiptCode & "をクリップボードにコピーしました。",
                      Me, Me.PointToClient(Cursor.Position), 3000)
        Clipboard.SetText(receiptCode)
    End Sub

    '======================================================================
    '   関　数：HOTコードをコピーToolStripMenuItem_Click
    '   概　要：lstRecord選択行のHOTコードをコピー
    '======================================================================
    Private Sub HOTコードをコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HOTコードをコピーToolStripMenuItem.Click
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then Exit Sub

        Dim hotCode As String = _hits(idx).HotCode

        ' Same no-data rule as the other copy handlers.
        If hotCode Is Nothing OrElse hotCode = "" OrElse hotCode = "無し" Then
            ToolTip2.Hide(Me)
            ToolTip1.Show("HOTコードの情報はありません。",
                          Me, Me.PointToClient(Cursor.Position), 3000)
            Return
        End If

        ToolTip2.Hide(Me)
        ToolTip1.Show(hotCode & "をクリップボードにコピーしました。",
                      Me, Me.PointToClient(Cursor.Position), 3000)
        Clipboard.SetText(hotCode)
    End Sub

    Private Sub lstRecord_MouseUp(sender As Object, e As MouseEventArgs) Handles lstRecord.MouseUp
        ' A right-click selects the row under the pointer, so the context menu acts on that row;
        ' IndexFromPoint returns -1 over empty space, and the selection then stays as it was.
        ' Changing the selection raises SelectedIndexChanged.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim idx As Integer = lstRecord.IndexFromPoint(e.Location)
            If idx <> -1 AndAlso idx >= 0 AndAlso idx < lstRecord.Items.Count Then
                lstRecord.SelectedItem = lstRecord.Items(idx)
            End If
        End If
    End Sub

    '======================================================================
    '   関　数：lstRecord_SelectedIndexChanged
    '   概　要：_hits(idx) を主ソースにして画面表示を更新する
    '======================================================================
    Private Sub lstRecord_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstRecord.SelectedIndexChanged
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then Exit Sub
        ' The title shows a searching marker while the hit is applied and the settings file is
        ' read, and every exit path below restores it.
        Me.Text = "医療用医薬品 発注カードメーカー　(検索中)"
        Dim hit As DrugHit = _hits(idx)

        ApplyKikakuToUi(hit)

        yakka.Text = hit.YakkaText

        ' KCode holds the selected hit's YJ code and is the column name looked up in the settings
        ' table.
        KCode = hit.YjCode

        Dim dtSet As System.Data.DataSet = Nothing
        ' The settings file is read from disk again on each selection, so edits saved by
        ' TrySaveEnv are seen the next time a row is picked.
        If Not TryLoadEnv(dtSet) Then
            Me.Text = "医療用医薬品 発注カードメーカー"
            Return
        End If

        Dim envTable As System.Data.DataTable = dtSet.Tables(0)
        ' The settings table keeps one value per drug as a column named by the YJ code in its
        ' first row. When that column exists its value is shown and Label4 is hidden; otherwise
        ' the box is cleared and Label4 is shown.
        If envTable.Columns.Contains(KCode) Then
            TextBox1.Text = envTable.Rows(0).Item(KCode).ToString()
            Label4.Visible = False
        Else
            TextBox1.Text = ""
            Label4.Visible = True
        End If
        Me.Text = "医療用医薬品 発注カードメーカー"
    End Sub
    ' 規格リストボックスのマウスクリックイベント
    Private Sub kikaku_MouseUp(sender As Object, e As MouseEventArgs) Handles kikaku.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' 右クリックであれば
            Dim idx As Integer = kikaku.IndexFromPoint(e.Location)  ' 座標にある項目のインデックスを返す
            ' Same right-click selection rule as lstRecord, applied to the kikaku list.
            If idx <> -1 AndAlso idx >= 0 AndAlso idx < kikaku.Items.Count Then
                kikaku.SelectedItem = kikaku.Items(idx)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The kikaku row is looked up inside the hit currently selected in lstRecord, so both indexes
    ''' must be valid before anything changes.
    ''' </summary>
    Private Sub kikaku_SelectedIndexChanged(sender As Object, e As EventArgs) Handles kikaku.SelectedIndexChanged
        Dim drugIdx As Integer = lstRecord.SelectedIndex
        If drugIdx < 0 OrElse drugIdx >= _hits.Count Then Exit Sub

        Dim hit As DrugHit = _hits(drugIdx)

        Dim kikakuIdx As Integer = kikaku.SelectedIndex
        If kikakuIdx < 0 OrElse kikakuIdx >= hit.Kikaku.Count Then Exit Sub

        Dim k As KikakuItem = hit.Kikaku(kikakuIdx)

        ' Refresh repaints JAN at once, so JAN_Paint draws the new Jancode before the price label
        ' changes.
        Jancode = GetKikakuDisplayCode(k)
        JAN.Refresh()

        yakka.Text = k.YakkaText
    End Sub
    '======================================================================
    '    関数：JAN_Paint
    '    概要：設定値に基づき、GS1 DataBar Limited バーコードを描画
    '         DataBar → IsGtin14Display=True /EAN-13 → False
    '======================================================================
    Private Sub JAN_Paint(sender As Object, e As PaintEventArgs) Handles JAN.Paint
        ' Nothing is drawn while Jancode is empty. IsGtin14Display selects GS1 DataBar Limited
        ' when True and EAN-13 when False, drawn over the whole client area. Exceptions are caught
        ' so that a code a renderer cannot draw leaves the panel blank instead of breaking
        ' painting.
        If String.IsNullOrEmpty(Jancode) Then Exit Sub
        Try
            Dim rect As New Rectangle(0, 0, JAN.ClientSize.Width, JAN.ClientSize.Height)
            If IsGtin14Display Then
                Gs1DataBarLimitedRenderer.Draw(Jancode, e.Graphics, rect, True)
            Else
                Ean13BarcodeRenderer.Draw(Jancode, e.Graphics, rect, True)
            End If
        Catch
        End Try
    End Sub

    Private Function NormalizeKanaForSearch(s As String) As String
        If s Is Nothing Then Return ""
        Dim t As String = s

        ' まず記号削除
        t = t.Replace("・", "")
        t = t.Replace("･", "")
        t = t.Replace("・", "")
        t = t.Replace(" ", "")
        t = t.Replace("　", "")

        ' かなを全てひらがなに寄せる（カタカナだけ）
        Dim sb As New System.Text.StringBuilder(t.Length)
        For i As Integer = 0 To t.Length - 1
            Dim ch As Char = t(i)
            Dim code As Integer = AscW(ch)

            ' カタカナ（U+30A1〜U+30F6）はひらがなに変換、それ以外はそのまま
            If code >= &H30A1 AndAlso code <= &H30F6 Then
                ch = ChrW(code - &H60)   ' カタカナ→ひらがな
            End If
            sb.Append(ch)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Folds text for matching by removing dots, spaces, dashes, slashes and round and square
    ''' brackets in both widths. It then turns katakana into hiragana, narrows full-width characters
    ''' under the Japanese locale (&amp;H411), and upper-cases the result. For example "５ｍｇ（錠）"
    ''' becomes "5MG錠".
    ''' </summary>
    Private Function NormalizeForSearch(s As String) As String
        If s Is Nothing Then Return ""
        Dim t As String = s

        t = t.Replace("・","").Replace("･","").Replace(" ","").Replace("　","").Replace("-","").Replace("－","").Replace("／","").Replace("/","")

        t = t.Replace("(", "").Replace(")", "").Replace("（", "").Replace("）", "").Replace("[", "").Replace("]", "").Replace("［", "").Replace("］", "")

        t = StrConv(t, VbStrConv.Hiragana, &H411)
        t = StrConv(t, VbStrConv.Narrow, &H411)
        Return t.ToUpperInvariant()
    End Function
    ''' <summary>
    ''' A lighter fold for database LIKE patterns: it trims, narrows, and removes only dots and
    ''' spaces, then upper-cases the text. Katakana and brackets are kept, unlike in
    ''' NormalizeForSearch.
    ''' </summary>
    Private Function NormalizeForDbLike(s As String) As String
        If s Is Nothing Then Return ""

        Dim t As String = s.Trim()

        ' 全角 → 半角へ統一
        t = StrConv(t, VbStrConv.Narrow, &H411)  ' ← これだけで全角記号もASCII化

        ' 必要なら記号除去だけ残しておく
        t = t.Replace("・", "").Replace("･", "").Replace(" ", "").Replace("　", "")

        Return t.ToUpperInvariant()
    End Function
    Private Function SplitQueryTerms(raw As String) As List(Of String)
        Dim result As New List(Of String)
        If raw Is Nothing Then Return result

        ' 全角・半角スペースを両方半角スペースに変換してから分割
        Dim splitTarget = raw.Replace("　", " ")   ' 全角スペース → 半角スペース

        Dim parts = splitTarget.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        For Each p In parts
            Dim t = p.Trim()
            If t <> "" Then result.Add(t)
        Next

        Return result
    End Function


End Class
