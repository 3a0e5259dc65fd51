' Handles the main form's startup, menus and PMDA lookups. On load it refreshes the master data,
' swaps in and launches the updater, reads the supplier list and barcode length from the
' environment data, and adds the PMDA and drug-information right-click menu entries. The drug list
' (lstRecord) and the parallel _hits collection are read by index throughout, so each list row
' must match the hit at the same position. A PMDA lookup picks a GTIN14 from the selected drug's
' packages, falls back to the drug's YJ code, and opens the resulting page in the default browser.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class BarcordPrinter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Installs any staged updater, then starts it hidden with /silent. Compatibility-layer
    ''' settings are cleared for both executables before the development-folder check, so they are
    ''' cleared even when the update is skipped.
    ''' </summary>
    Private Sub StartAutoUpdaterSilent()
        Dim dir As String = Application.StartupPath
        Dim updaterExe As String = Path.Combine(dir, "AutoUpdater.exe")

        Dim updaterTmpExe As String = updaterExe & ".tmp"
        Dim updaterBakExe As String = updaterExe & ".bak"

        ClearCompatibilityLayer(Application.ExecutablePath)
        ClearCompatibilityLayer(updaterExe)

        If IsDevelopmentBuildFolder() Then
            Return
        End If

        ' ステージング済みの更新ファイルが現在の実行ファイルより新しくない場合は破棄する
        If File.Exists(updaterTmpExe) AndAlso File.Exists(updaterExe) AndAlso Not IsStagedUpdaterNewer(updaterTmpExe, updaterExe) Then
            Try
                File.Delete(updaterTmpExe)
            Catch
            End Try
        End If

        If File.Exists(updaterTmpExe) Then
            ' ステージング済みの更新ファイルがあれば、AutoUpdater.exeのロックを安全に解除する必要があります。
            ' AutoUpdater.exeと同名のプロセスがあればkillする
            Try
                ' A running updater holds its executable open, so each process with the same name
                ' is asked to close and given 2 seconds, then killed and given 2 more seconds.
                ' Errors for a single process are ignored so the rest are still handled.
                For Each proc As Process In Process.GetProcessesByName(Path.GetFileNameWithoutExtension(updaterExe))
                    Try
                        proc.CloseMainWindow()
                        proc.WaitForExit(2000)
                        If Not proc.HasExited Then
                            proc.Kill()
                            proc.WaitForExit(2000)
                        End If
                    Catch
                    End Try
                Next
            Catch
            End Try
            ' ファイルがロック解除されるまで最大10回リトライ
            For i As Integer = 1 To 10
                ' With no installed updater the staged file is simply renamed. Otherwise
                ' File.Replace swaps it in and leaves a backup, which is then removed. An
                ' IOException (file still locked) waits 300 ms and retries, so ten tries wait
                ' about 3 seconds in all; any other error stops retrying.
                Try
                    If Not File.Exists(updaterExe) Then
                        File.Move(updaterTmpExe, updaterExe)
                    Else
                        File.Replace(updaterTmpExe, updaterExe, updaterBakExe, True)
                        Try
                            If File.Exists(updaterBakExe) Then
                                File.Delete(updaterBakExe)
                            End If
                        Catch
                        End Try
                    End If
                    Exit For
                Catch ioex As IOException
                    System.Threading.Thread.Sleep(300)
                Catch
                    Exit For
                End Try
            Next
        End If

        ' The launch uses the installed path, so it runs whichever file the swap left in place. A
        ' failed start is ignored so form loading goes on.
        Try
            If File.Exists(updaterExe) Then
                ClearCompatibilityLayer(updaterExe)
                Dim psi As New ProcessStartInfo() With {
                .FileName = updaterExe,
                .Arguments = "/silent",
                .WorkingDirectory = dir,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden
            }
                Process.Start(psi)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The master update and the updater start run before the environment is read. The menu setup
    ''' calls come last because they insert items next to menu entries that already exist.
    ''' </summary>
    Private Sub BarcordPrinter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        UpdateYMasterAtStartupSilent()

        StartAutoUpdaterSilent()

        Call EnvInitialize()
        LoadBarcodeDisplayMode()
        Call OroshiLoad()

        SerchText.ImeMode = ImeMode.Hiragana
        SerchText.ImeMode = ImeMode.Hiragana

        ' 起動時にPMDA関連右クリックメニューを初期化
        SetupKikakuRightClickMenu_Pmda()
        SetupLstRecordRightClickMenu_Pmda()
        SetupPmdaDocumentMenuItems()

        ' 起動時にKEGG Medicus関連右クリックメニューを初期化
        SetupKikakuRightClickMenu_KeggMedicus()
        SetupLstRecordRightClickMenu_KeggMedicus()

        ToolTip1.ShowAlways = True
        ToolTip2.ShowAlways = True
    End Sub


    ''' <summary>
    ''' Uses only the first row of the environment table. Columns Oroshi1 to Oroshi20 fill the
    ''' supplier combo box in order, skipping missing columns and blank cells; for example, if only
    ''' Oroshi1 and Oroshi3 hold text, the combo box gets two items. BarLen overwrites TextBox2 only
    ''' when it is not blank. Nothing changes if TryLoadEnv returns False.
    ''' </summary>
    Public Sub OroshiLoad()
        Dim ds As DataSet = Nothing
        If TryLoadEnv(ds) Then
            dtTable = ds.Tables(0)
            Oroshi.Items.Clear()
            Dim dtRow As DataRow = dtTable.Rows(0)
            For c As Integer = 1 To 20
                Dim sColname As String = "Oroshi" & c.ToString()
                If dtTable.Columns.Contains(sColname) Then
                    Dim sCellvalue As String = dtRow(sColname).ToString
                    If sCellvalue <> "" Then
                        Oroshi.Items.Add(sCellvalue)
                    End If
                End If
            Next

            If dtTable.Columns.Contains("BarLen") Then
                Dim sBarLen As String = dtRow("BarLen").ToString
                If sBarLen <> "" Then
                    TextBox2.Text = sBarLen
                End If
            End If

            dtColumn = dtTable.Columns(0)
            flag = 0
        End If
    End Sub


    Private Sub MDB作成ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MDB作成ToolStripMenuItem.Click
        Form5.ShowDialog()
    End Sub

    Private Sub バージョン情報VToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles バージョン情報VToolStripMenuItem.Click
        Dialog1.ShowDialog()
    End Sub

    Private Sub 手動作成ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 手動作成ToolStripMenuItem.Click
        Form3.ShowDialog()
    End Sub

    Private Sub クリアCToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles クリアCToolStripMenuItem1.Click
        ContentClear()
    End Sub

    ''' <summary>
    ''' Resets the search screen to its initial state. The three clear menu items all call this.
    ''' </summary>
    Public Sub ContentClear()
        SerchText.Text = ""
        Oroshi.Text = ""
        TextBox1.Text = ""
        yakka.Text = ""
        kikaku.Items.Clear()
        lstRecord.Items.Clear()
        KakushiJan.Text = ""
        ' The barcode resets to all zeros, 14 digits in GTIN14 display mode or 13 in JAN mode, and
        ' JAN is redrawn so the old bars disappear.
        Jancode = If(IsGtin14Display, "00000000000000", "0000000000000")
        JAN.Refresh()
        ' _hits is cleared together with lstRecord so that indexes in the two lists still match.
        _hits.Clear()
        CheckBox1.Checked = False
        CheckBox2.Checked = False
        CheckBox3.Checked = True
        CheckBox4.Checked = True
        Comment.Text = ""

        SerchText.Select()
    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged

    End Sub


    '   数字以外を入力できなくする
    Private Sub TextBox2_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox2.KeyPress
        ' Control characters such as Backspace are still allowed so the field can be edited; any
        ' other key that is not a digit from 0 to 9 is discarded.
        If Not Char.IsControl(e.KeyChar) AndAlso (e.KeyChar < "0"c Or e.KeyChar > "9"c) Then
            e.Handled = True
        End If
    End Sub

    Private Sub CheckBox3_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox3.CheckedChanged
        If CheckBox3.Checked Then
            KakushiKouhatsu.Text = "（後)"
        Else
            KakushiKouhatsu.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' The list is drawn by this handler. The index check skips the call made with index -1 when
    ''' the list is empty.
    ''' </summary>
    Private Sub lstRecord_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs) Handles lstRecord.DrawItem
        If e.Index >= 0 AndAlso e.Index < lstRecord.Items.Count Then
            e.DrawBackground()
            Dim itemIndex As Integer = e.Index
            Dim textBrush As Brush
            ' Selected rows get a blue background with white text. Other rows are black only when
            ' their hit has KeikaInt 0; a nonzero value, or a row with no hit at that index, is
            ' drawn in red.
            If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                e.Graphics.FillRectangle(Brushes.DodgerBlue, e.Bounds)
                textBrush = Brushes.White
            Else
                If itemIndex < _hits.Count AndAlso _hits(itemIndex).KeikaInt = 0 Then
                    textBrush = Brushes.Black
                Else
                    textBrush = Brushes.Red
                End If
            End If
            Dim sText As String = lstRecord.Items(itemIndex).ToString()
            e.Graphics.DrawString(sText, e.Font, textBrush, e.Bounds)
            e.DrawFocusRectangle()
        End If
    End Sub

    Private Sub クリアToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles クリアToolStripMenuItem.Click
        ContentClear()
    End Sub

    Private Sub クリアToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles クリアToolStripMenuItem1.Click
        ContentClear()
    End Sub


    '医薬品一覧のツールチップ
    Private Sub lstRecord_MouseMove(sender As Object, e As MouseEventArgs) Handles lstRecord.MouseMove
        ' IndexFromPoint returns -1 below the last item, and the range check below hides the
        ' tooltip in that case.
        Dim i As Integer = lstRecord.IndexFromPoint(e.Location) 'マウスカーソルがあるアイテムのインデックスを返す
        ' The tooltip is rebuilt only when the pointer has actually moved, which avoids redrawing
        ' it on repeated move events at the same point.
        If (ex1 <> e.X OrElse ey1 <> e.Y) Then 'マウスの座標が変わったかどうか調べる
            ex1 = e.X : ey1 = e.Y
            If i < 0 OrElse i >= _hits.Count Then
                ToolTip2.Hide(Me)
                Exit Sub
            End If
            Dim hit As DrugHit = _hits(i)
            Dim 経過措置満了 As String = ""
            ' The expiry line is added only when KeikaInt is greater than 1 and the two codes are
            ' equal; for example, KeikaInt 1 never adds it.
            If hit.KeikaInt > 1 AndAlso hit.YjCode = hit.YakkaCode Then
                経過措置満了 = vbCrLf & hit.KeikaInt.ToString() & "経過措置満了"
            End If
            ToolTipText = hit.DisplayName & vbCrLf & hit.IppanName & vbCrLf & "薬価：" & hit.YakkaText & vbCrLf & "個別医薬品コード：" & hit.YjCode & vbCrLf & "薬価基準収載医薬品コード：" & hit.YakkaCode & vbCrLf & hit.SenpatsuKubun & 経過措置満了
            ' The optional lines follow the Checked state of the view menu items, so toggling
            ' those menus changes the next tooltip. A receipt code of "無し" is treated as absent.
            If 旧薬価をチップメニューに表示ToolStripMenuItem.Checked Then
                ToolTipText &= vbCrLf & "旧薬価：" & hit.OldYakkaText
            End If
            If レセプト電算コードをツールチップに表示ToolStripMenuItem.Checked Then
                If hit.ReceiptCode IsNot Nothing AndAlso hit.ReceiptCode <> "" AndAlso hit.ReceiptCode <> "無し" Then
                    ToolTipText &= vbCrLf & "レセプト電算コード：" & hit.ReceiptCode
                End If
            End If
            If hit.SenteiRyouyouhi IsNot Nothing AndAlso hit.SenteiRyouyouhi.Trim() <> "" AndAlso hit.SenteiRyouyouhi <> "0" Then
                ToolTipText &= vbCrLf & "選定療養対象医薬品：" & hit.SenteiRyouyouhi
            End If
            Dim tsumuraHint As String = GetTsumuraNoLabelIfExactMatch(hit.HanbaiName)
            If tsumuraHint <> "" Then
                ToolTipText &= vbCrLf & tsumuraHint
            End If
            ' The tooltip is placed 30 px right of and 20 px above the cursor, converted from
            ' screen to form coordinates.
            ToolTip2.Show(ToolTipText, Me, PointToClient(New Point(System.Windows.Forms.Cursor.Position.X + 30, System.Windows.Forms.Cursor.Position.Y - 20)))
        End If
    End Sub


    Private Sub lstRecord_MouseLeave(sender As Object, e As EventArgs) Handles lstRecord.MouseLeave
        ToolTip2.Hide(Me)
    End Sub

    ''' <summary>
    ''' Manual update check: unlike the startup path it runs the updater without /silent and with a
    ''' window, and shows any failure to the user. It is blocked in the build output folder.
    ''' </summary>
    Private Sub 更新を確認ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 更新を確認ToolStripMenuItem.Click
        Try
            If IsDevelopmentBuildFolder() Then
                MessageBox.Show(
                    "Visual Studio の Debug / Release 出力フォルダでは、配布版でビルド結果を上書きしないため更新処理を無効にしています。" & vbCrLf &
                    "配布用フォルダへコピーしてから更新確認を実行してください。",
                    "更新確認",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Return
            End If

            Dim dir As String = Application.StartupPath
            Dim updaterExe As String = Path.Combine(dir, "AutoUpdater.exe")
            If File.Exists(updaterExe) Then
                ClearCompatibilityLayer(Application.ExecutablePath)
                ClearCompatibilityLayer(updaterExe)
                Dim psi As New ProcessStartInfo() With {
                        .FileName = updaterExe,
                        .WorkingDirectory = dir,
                        .UseShellExecute = False
                    }
                Process.Start(psi)
            Else
                MessageBox.Show("AutoUpdater.exe が見つかりませんでした。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("アップデーターの起動に失敗しました：" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Replaces the search text with the selected drug's generic name, checks CheckBox2 and reruns
    ''' the search. A missing name or "無し" only shows a 3-second tooltip at the mouse.
    ''' </summary>
    Private Sub 一般名で検索ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 一般名で検索ToolStripMenuItem.Click
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then Exit Sub
        Dim ippanName As String = _hits(idx).IppanName
        If ippanName Is Nothing OrElse ippanName = "" OrElse ippanName = "無し" Then
            ToolTip1.Show("一般名の情報はありません。", Me, System.Windows.Forms.Control.MousePosition, 3000)
        Else
            SerchText.Text = ippanName
            CheckBox2.Checked = True
            Call CSerch()
        End If
    End Sub

    Private Sub 発注先編集HToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 発注先編集HToolStripMenuItem.Click
        Form6.ShowDialog()
    End Sub

    ''' <summary>
    ''' Flips the tooltip option and shows or hides the matching copy menu item at the same time, so
    ''' both always agree.
    ''' </summary>
    Private Sub 旧薬価をチップメニューに表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 旧薬価をチップメニューに表示ToolStripMenuItem.Click
        If 旧薬価をチップメニューに表示ToolStripMenuItem.Checked = True Then
            旧薬価をチップメニューに表示ToolStripMenuItem.Checked = False
            旧薬価をコピーToolStripMenuItem.Visible = False
        Else
            旧薬価をチップメニューに表示ToolStripMenuItem.Checked = True
            旧薬価をコピーToolStripMenuItem.Visible = True
        End If
    End Sub

    Private Sub レセプト電算コードをツールチップに表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles レセプト電算コードをツールチップに表示ToolStripMenuItem.Click
        If レセプト電算コードをツールチップに表示ToolStripMenuItem.Checked = True Then
            レセプト電算コードをツールチップに表示ToolStripMenuItem.Checked = False
            レセプト電算コードをコピーToolStripMenuItem.Visible = False
        Else
            レセプト電算コードをツールチップに表示ToolStripMenuItem.Checked = True
            レセプト電算コードをコピーToolStripMenuItem.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' The mode is saved right away as well as on close, so a crash does not lose the choice.
    ''' </summary>
    Private Sub GTIN14表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GTIN14表示ToolStripMenuItem.Click
        _barcodeMode = BarcodeRenderMode.Gtin14DataBarLimited
        SaveBarcodeDisplayMode()
        RefreshBarcodeModeUi()
    End Sub

    Private Sub JANコードに変更ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles JANコードに変更ToolStripMenuItem.Click
        _barcodeMode = BarcodeRenderMode.Jan13
        SaveBarcodeDisplayMode()
        RefreshBarcodeModeUi()
    End Sub

    Private Sub BarcordPrinter_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveBarcodeDisplayMode()
    End Sub

    ''' <summary>
    ''' Needs both a drug and a package selected, and returns without effect if either is missing.
    ''' The fields of the manual-entry form are filled from the hit, the chosen package and the
    ''' current screen values before it opens.
    ''' </summary>
    Private Sub 手動作成で編集ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 手動作成で編集ToolStripMenuItem.Click
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then Exit Sub
        Dim hit As DrugHit = _hits(idx)
        Dim kIdx As Integer = kikaku.SelectedIndex
        If kIdx < 0 OrElse kIdx >= hit.Kikaku.Count Then Exit Sub
        Dim k As KikakuItem = hit.Kikaku(kIdx)
        Form3.TextBox1.Text = hit.DisplayName
        Form3.TextBox2.Text = GetKikakuDisplayCode(k)
        Form3.TextBox3.Text = yakka.Text
        Form3.TextBox4.Text = Oroshi.Text
        Form3.TextBox5.Text = k.HousouText
        Form3.TextBox6.Text = k.Seizou
        Form3.TextBox7.Text = TextBox1.Text
        Form3.TextBox8.Text = Comment.Text
        Form3.ShowDialog()
    End Sub

    Private Sub クリアToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles クリアToolStripMenuItem2.Click
        ContentClear()
    End Sub

    Private Sub PMDAdeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PMDAdeToolStripMenuItem.Click
        ' Passing False suppresses the error dialogs, so when no GTIN14 is found the YJ-code
        ' fallback in OpenPmdaRelatedDocumentsForSelectedDrug is tried before anything is shown.
        OpenPmdaRelatedDocumentsForSelectedDrug(GetPmdaGtin14ForSelectedDrug(False))
    End Sub

    ''' <summary>
    ''' Prefers the package's own normalized GTIN14. If that is missing or all zeros, it derives a
    ''' sales-package GTIN14 from the JAN13; an empty result means neither worked.
    ''' </summary>
    Private Function GetPmdaGtin14(item As KikakuItem) As String
        If item Is Nothing Then Return ""

        Dim gtin14 = GtinUtility.NormalizeGtin14(item.Gtin14)
        If gtin14 IsNot Nothing AndAlso gtin14 <> "00000000000000" Then
            Return gtin14
        End If

        Dim saleGtin14 = GtinUtility.ToSalesPackageGtin14(item.Jan13)
        If saleGtin14 IsNot Nothing AndAlso saleGtin14 <> "00000000000000" Then
            Return saleGtin14
        End If

        Return ""
    End Function


    ''' <summary>
    ''' PMDA関連文書検索に使うGTIN14を選定する分岐関数。
    ''' </summary>
    ''' <param name="showError">失敗時にMessageBoxへ表示するかどうか</param>
    ''' <returns>外部検索に使う販売包装GTIN14文字列。失敗時は空文字</returns>
    Private Function GetPmdaGtin14ForSelectedDrug(Optional showError As Boolean = True) As String
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then
            If showError Then MessageBox.Show("医薬品が選択されていません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If

        Dim hit As DrugHit = _hits(idx)
        If hit Is Nothing OrElse hit.Kikaku Is Nothing OrElse hit.Kikaku.Count = 0 Then
            If showError Then MessageBox.Show("包装情報がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If

        ' The package selected in kikaku is tried first. If it has no usable code, the packages
        ' are checked in list order and the first one that yields a GTIN14 wins.
        Dim selectedIndex As Integer = kikaku.SelectedIndex
        If selectedIndex >= 0 AndAlso selectedIndex < hit.Kikaku.Count Then
            Dim selectedGtin14 As String = GetPmdaGtin14(hit.Kikaku(selectedIndex))
            If selectedGtin14 <> "" Then
                Return selectedGtin14
            End If
        End If

        For Each item As KikakuItem In hit.Kikaku
            Dim firstGtin14 As String = GetPmdaGtin14(item)
            If firstGtin14 <> "" Then
                Return firstGtin14
            End If
        Next

        If showError Then MessageBox.Show("PMDA検索に使用できる販売包装GTIN14がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return ""
    End Function

    Private Sub PMDAで関連文書を表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PMDAで関連文書を表示ToolStripMenuItem.Click
        OpenPmdaRelatedDocumentsForSelectedDrug(GetPmdaGtin14ForSelectedPackage(False))
    End Sub

    Private Sub SetupPmdaDocumentMenuItems()
        AddPmdaInterviewMenuItem(ContextMenuStrip1, 添付文書を検索ToolStripMenuItem)
        AddPmdaInterviewMenuItem(ContextMenuStrip3, PMDAで添付文書を表示ToolStripMenuItem)
    End Sub

    ''' <summary>
    ''' Inserts the interview-form item right after insertAfter, or at the end if that item is
    ''' missing. An existing item with the same text makes the call do nothing, so calling it again
    ''' never adds duplicates.
    ''' </summary>
    Private Sub AddPmdaInterviewMenuItem(cms As ContextMenuStrip, insertAfter As ToolStripItem)
        If cms Is Nothing OrElse cms.IsDisposed Then Exit Sub

        For Each existingItem As ToolStripItem In cms.Items
            If existingItem IsNot Nothing AndAlso existingItem.Text = "インタビューフォームを開く" Then
                Exit Sub
            End If
        Next

        Dim mi As New ToolStripMenuItem("インタビューフォームを開く")
        AddHandler mi.Click, AddressOf PmdaInterviewFormMenuItem_Click

        Dim insertIndex As Integer = cms.Items.Count
        If insertAfter IsNot Nothing Then
            Dim idx As Integer = cms.Items.IndexOf(insertAfter)
            If idx >= 0 Then
                insertIndex = idx + 1
            End If
        End If
        cms.Items.Insert(insertIndex, mi)
    End Sub

    Private Function GetSelectedPmdaYjCode() As String
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then Return ""
        Return NormalizePmdaYjCode(_hits(idx).YjCode)
    End Function

    ''' <summary>
    ''' Turns non-breaking spaces (U+00A0), which often appear in pasted or scraped text, into
    ''' normal spaces before trimming.
    ''' </summary>
    Private Shared Function NormalizePmdaText(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace(ChrW(&HA0), " "c).Trim()
    End Function

    ''' <summary>
    ''' NFKC turns full-width letters and digits into ASCII; for example "１２３４ａ５６７８９０１" becomes
    ''' "1234A5678901" once the spaces are removed and the text is uppercased. A failing
    ''' normalization is ignored and the text is used as it is.
    ''' </summary>
    Private Shared Function NormalizePmdaYjCode(value As String) As String
        Dim normalized = NormalizePmdaText(value)
        If normalized = "" Then Return ""

        Try
            normalized = normalized.Normalize(System.Text.NormalizationForm.FormKC)
        Catch
        End Try

        normalized = normalized.Replace("　", "").Replace(" ", "").ToUpperInvariant().Trim()
        Return normalized
    End Function

    ''' <summary>
    ''' Accepts only 12 uppercase letters or digits that start with a digit, end with four digits
    ''' and contain at least one letter. For example "1234A5678901" passes, while "123456789012"
    ''' fails because it has no letter.
    ''' </summary>
    Private Shared Function IsLikelyPmdaYjCode(value As String) As Boolean
        Dim normalized = NormalizePmdaYjCode(value)
        If normalized.Length <> 12 Then Return False
        If Not System.Text.RegularExpressions.Regex.IsMatch(normalized, "^[A-Z0-9]{12}$", System.Text.RegularExpressions.RegexOptions.CultureInvariant) Then Return False
        If Not Char.IsDigit(normalized(0)) Then Return False
        If Not System.Text.RegularExpressions.Regex.IsMatch(normalized.Substring(8, 4), "^\d{4}$", System.Text.RegularExpressions.RegexOptions.CultureInvariant) Then Return False
        If Not System.Text.RegularExpressions.Regex.IsMatch(normalized, "[A-Z]", System.Text.RegularExpressions.RegexOptions.CultureInvariant) Then Return False
        Return True
    End Function

    Private Shared Function BuildPmdaRedirectUrl(yjCode As String, userKind As Integer) As String
        Dim normalized = NormalizePmdaYjCode(yjCode)
        If Not IsLikelyPmdaYjCode(normalized) Then Return ""
        ' Any user kind other than 2 becomes 1; for example 0 or 3 both give user=1.
        If userKind <> 2 Then userKind = 1
        Return "https://www.pmda.go.jp/PmdaSearch/rdSearch/02/" & Uri.EscapeDataString(normalized) & "?user=" & userKind.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A usable GTIN14 builds the GTIN search address; otherwise the selected drug's YJ code goes
    ''' through BuildPmdaRedirectUrl, which returns empty unless the code passes IsLikelyPmdaYjCode.
    ''' Only when both fail is the information dialog shown.
    ''' </summary>
    Private Sub OpenPmdaRelatedDocumentsForSelectedDrug(gtin14 As String)
        ' https://www.pmda.go.jp/PmdaSearch/rdSearch/01/4987291304420
        Dim targetUrl As String = ""

        Dim normalizedGtin14 = GtinUtility.NormalizeGtin14(NormalizePmdaText(gtin14))
        If normalizedGtin14 IsNot Nothing AndAlso normalizedGtin14 <> "00000000000000" Then
            targetUrl = "https://www.pmda.go.jp/PmdaSearch/rdSearch/01/" & normalizedGtin14 & "?user=1"
        Else
            targetUrl = BuildPmdaRedirectUrl(GetSelectedPmdaYjCode(), 1)
        End If

        If targetUrl = "" Then
            MessageBox.Show("PMDA検索に使用できる販売包装GTIN14またはYJコードがありません。", "PMDA関連文書", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        OpenExternalUrl(targetUrl)
    End Sub

    Private Shared Sub OpenExternalUrl(url As String)
        Dim normalizedUrl = NormalizePmdaText(url)
        If normalizedUrl = "" Then Exit Sub
        ' UseShellExecute must be True so the address opens in the default browser rather than
        ' being started as a program.
        Process.Start(New ProcessStartInfo() With {.FileName = normalizedUrl, .UseShellExecute = True})
    End Sub

    ''' <summary>
    ''' Chooses the extractor by the trimmed document kind; an unknown kind returns an empty string.
    ''' </summary>
    Private Shared Function ExtractPmdaDocumentUrlFromMedicalHtml(htmlText As String, documentKind As String) As String
        Select Case NormalizePmdaText(documentKind)
            Case PmdaDocumentKindPackageInsertPdf
                Return ExtractPmdaPackageInsertPdfUrl(htmlText)
            Case PmdaDocumentKindInterviewForm
                Return ExtractPmdaInterviewFormUrl(htmlText)
            Case Else
                Return ""
        End Select
    End Function

    Private Shared Function ExtractPmdaDetailPageUrls(htmlText As String) As List(Of String)
        Dim urls As New List(Of String)()
        Dim found As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim safeHtml = If(htmlText, String.Empty)
        If safeHtml = "" Then Return urls

        ' The relative pattern also matches the path part of every absolute link. Both forms
        ' normalize to the same address, and the case-insensitive set keeps only the first, so
        ' each page appears once, in the order first seen.
        Dim patterns = New String() {
            "(https://www\.pmda\.go\.jp/PmdaSearch/rdDetail/iyaku/[^""'<> ]+)",
            "(/PmdaSearch/rdDetail/iyaku/[^""'<> ]+)"
        }

        For Each pattern In patterns
            For Each m As Match In Regex.Matches(safeHtml, pattern, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
                If m Is Nothing OrElse Not m.Success Then Continue For
                Dim detailUrl = NormalizePmdaDetailPageUrl(m.Groups(1).Value)
                If detailUrl <> "" AndAlso found.Add(detailUrl) Then
                    urls.Add(detailUrl)
                End If
            Next
        Next

        Return urls
    End Function

    ''' <summary>
    ''' HTML entities such as &amp;amp; are decoded first. A relative path gets the site origin
    ''' prepended, and user=1 is appended with ? or &amp; unless a user parameter is already there.
    ''' Anything outside the site returns an empty string.
    ''' </summary>
    Private Shared Function NormalizePmdaDetailPageUrl(value As String) As String
        Dim normalized = System.Net.WebUtility.HtmlDecode(NormalizePmdaText(value))
        If normalized = "" Then Return ""
        If normalized.StartsWith("/", StringComparison.Ordinal) Then
            normalized = "https://www.pmda.go.jp" & normalized
        End If
        If normalized.StartsWith("https://www.pmda.go.jp/", StringComparison.OrdinalIgnoreCase) Then
            If normalized.IndexOf("?user=", StringComparison.OrdinalIgnoreCase) < 0 Then
                If normalized.IndexOf("?", StringComparison.Ordinal) >= 0 Then
                    normalized &= "&user=1"
                Else
                    normalized &= "?user=1"
                End If
            End If
            Return normalized
        End If
        Return ""
    End Function

    Private Shared Function ExtractPmdaDetailProductName(htmlText As String) As String
        Dim plain = BuildPmdaDetailPlainText(htmlText)
        If plain = "" Then Return ""

        ' The lazy capture takes the text between the page heading and the first generic-name
        ' label, so the name stops at that label even if the label appears again later.
        Dim m = Regex.Match(plain, "医療用医薬品情報\s*医療関係者向け\s*(.+?)\s*一般名\s*[／/]\s*成分名", RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
        If m.Success Then
            Return NormalizePmdaText(m.Groups(1).Value)
        End If

        Return ""
    End Function

    Private Shared Function ExtractPmdaDetailManufacturerText(htmlText As String) As String
        Dim plain = BuildPmdaDetailPlainText(htmlText)
        If plain = "" Then Return ""

        ' Captures the manufacturer text up to the first following document-type label, and
        ' returns empty when the label or any end label is missing.
        Dim m = Regex.Match(plain, "製造販売業者等\s*[:：]\s*(.+?)\s*(添付文書|患者向医薬品ガイド|インタビューフォーム|リスク管理計画)", RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
        If m.Success Then
            Return NormalizePmdaText(m.Groups(1).Value)
        End If

        Return ""
    End Function

End Class
