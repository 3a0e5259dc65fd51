' Adds right-click search commands to the drug list and the package list, plus helpers that turn
' PMDA result pages into plain text, PDF links or a user-chosen candidate. A menu click reads the
' selected lstRecord row and strips its leading status tags. For PMDA and the drug guide, it
' copies the name to the clipboard and opens the site after a one-second timer. For KEGG MEDICUS,
' it normalizes full-width characters and opens a search at once. OpenUrlWithSmallDelay and its
' Tick handler share _pendingOpenUrl and _openUrlTimer, and each setup method checks for its own
' item text, so repeated calls add nothing.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Partial Public Class BarcordPrinter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Turns an HTML page into one line of text: script and style blocks go first so their contents
    ''' don't survive tag stripping, every remaining tag becomes a space, entities are decoded,
    ''' U+00A0 becomes a plain space, and whitespace runs collapse before NormalizePmdaText
    ''' finishes. Null or empty input returns "". For "&lt;p&gt;A&amp;amp;B&lt;/p&gt;" the steps
    ''' give " A&amp;amp;B ", then " A&amp;B ".
    ''' </summary>
    Private Shared Function BuildPmdaDetailPlainText(htmlText As String) As String
        Dim plain As String = If(htmlText, String.Empty)
        If plain = "" Then Return ""

        ' "[\s\S]*?" lets the lazy match cross line breaks without Singleline, and stops at the
        ' first closing tag so text between two script blocks is kept.
        plain = Regex.Replace(plain, "<script\b[^>]*>[\s\S]*?</script>", " ", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        plain = Regex.Replace(plain, "<style\b[^>]*>[\s\S]*?</style>", " ", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        ' Replacing with a space rather than nothing keeps adjacent cells such as
        ' "<td>a</td><td>b</td>" from running together as "ab".
        plain = Regex.Replace(plain, "<[^>]+>", " ", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        ' Entities are decoded only after tags are gone, so an encoded "&lt;" becomes literal text
        ' and is not stripped as a tag.
        plain = WebUtility.HtmlDecode(plain).Replace(ChrW(160), " "c)
        ' Newlines and tabs collapse too, since \s covers them.
        plain = Regex.Replace(plain, "\s+", " ")
        Return NormalizePmdaText(plain)
    End Function

    ''' <summary>
    ''' Returns Nothing for a null or empty list and returns the sole entry of a one-item list
    ''' without showing anything; otherwise shows a modal picker and returns the chosen candidate,
    ''' or Nothing on cancel. documentDisplayName is only inserted into the prompt text.
    ''' </summary>
    Private Function SelectPmdaDetailCandidate(documentDisplayName As String, candidates As List(Of PmdaDetailCandidate)) As PmdaDetailCandidate
        If candidates Is Nothing OrElse candidates.Count <= 0 Then Return Nothing
        If candidates.Count = 1 Then Return candidates(0)

        Using dialog As New Form()
            dialog.Text = "PMDA品目選択"
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.Size = New Size(760, 330)
            dialog.MinimumSize = New Size(620, 260)
            dialog.ShowInTaskbar = False

            ' Any failure copying the owner's icon is ignored; the dialog still opens with its
            ' default icon.
            Try
                dialog.Icon = Me.Icon
            Catch
            End Try

            Dim lblMessage As New Label()
            lblMessage.AutoSize = True
            lblMessage.Dock = DockStyle.Top
            lblMessage.Padding = New Padding(8)
            lblMessage.Text = "併売品等が見つかりました。" & documentDisplayName & "を開く品目を選択してください。"

            Dim list As New ListBox()
            list.Dock = DockStyle.Fill
            list.HorizontalScrollbar = True

            ' The ListBox shows each candidate through its ToString, since no DisplayMember is
            ' set.
            For Each candidate As PmdaDetailCandidate In candidates
                list.Items.Add(candidate)
            Next
            ' Preselecting the first row means pressing Enter right away returns candidates(0)
            ' rather than Nothing.
            If list.Items.Count > 0 Then list.SelectedIndex = 0

            Dim buttonPanel As New FlowLayoutPanel()
            buttonPanel.Dock = DockStyle.Bottom
            buttonPanel.FlowDirection = FlowDirection.RightToLeft
            buttonPanel.AutoSize = True
            buttonPanel.Padding = New Padding(8)

            Dim btnOpen As New Button()
            btnOpen.Text = "開く"
            btnOpen.DialogResult = DialogResult.OK
            btnOpen.AutoSize = True

            Dim btnCancel As New Button()
            btnCancel.Text = "キャンセル"
            btnCancel.DialogResult = DialogResult.Cancel
            btnCancel.AutoSize = True

            buttonPanel.Controls.Add(btnOpen)
            buttonPanel.Controls.Add(btnCancel)

            ' WinForms docks controls in reverse z-order, so the Fill list is added first and
            ' docked last, taking only the space left by the bottom button panel and the top
            ' label.
            dialog.Controls.Add(list)
            dialog.Controls.Add(buttonPanel)
            dialog.Controls.Add(lblMessage)
            dialog.AcceptButton = btnOpen
            dialog.CancelButton = btnCancel

            ' Closing with the window's X button also yields Cancel, so it returns Nothing as
            ' well.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            ' TryCast gives Nothing if no row is selected.
            Return TryCast(list.SelectedItem, PmdaDetailCandidate)
        End Using
    End Function

    Private Shared Function ExtractPmdaPackageInsertPdfUrl(htmlText As String) As String
        Dim html As String = If(htmlText, String.Empty)
        If html = "" Then Return ""

        Dim patterns = {
            "(https://www\.pmda\.go\.jp/PmdaSearch/iyakuDetail/ResultDataSetPDF/[A-Za-z0-9_\-]+)",
            "(/PmdaSearch/iyakuDetail/ResultDataSetPDF/[A-Za-z0-9_\-]+)"
        }

        ' Only the first match of the first pattern that matches is used; later links in the page
        ' are ignored.
        For Each pattern In patterns
            Dim m As Match = Regex.Match(html, pattern, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If m.Success Then
                Dim value As String = WebUtility.HtmlDecode(m.Groups(1).Value.Trim())
                If value.StartsWith("/", StringComparison.Ordinal) Then
                    Return "https://www.pmda.go.jp" & value
                End If
                Return value
            End If
        Next

        Return ""
    End Function


    ''' <summary>
    ''' Same approach for the interview-form PDF on the info.pmda.go.jp host, accepting http or
    ''' https. The path runs until a quote, angle bracket or space and must end in ".pdf"; the
    ''' greedy class backtracks to the last ".pdf" before that stop.
    ''' </summary>
    Private Shared Function ExtractPmdaInterviewFormUrl(htmlText As String) As String
        Dim html As String = If(htmlText, String.Empty)
        If html = "" Then Return ""

        Dim patterns = {
            "(https?://www\.info\.pmda\.go\.jp/go/interview/[^""'<> ]+\.pdf)",
            "(/go/interview/[^""'<> ]+\.pdf)"
        }

        For Each pattern In patterns
            Dim m As Match = Regex.Match(html, pattern, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If m.Success Then
                ' The path can carry encoded entities such as "&amp;", which are decoded to "&"
                ' here.
                Dim value As String = WebUtility.HtmlDecode(m.Groups(1).Value.Trim())
                If value.StartsWith("/", StringComparison.Ordinal) Then
                    ' Relative paths always get the https host, even though the absolute pattern
                    ' also accepts plain http.
                    Return "https://www.info.pmda.go.jp" & value
                End If
                Return value
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Appends a separator plus PMDA and drug-guide search items to the drug list's own context
    ''' menu. Once "PMDAで検索" is present, later calls return before adding a second separator or
    ''' duplicate items.
    ''' </summary>
    Private Sub SetupLstRecordRightClickMenu_Pmda()
        If lstRecord Is Nothing OrElse lstRecord.IsDisposed Then Return
        ' If the helper gives no menu, nothing is added.
        Dim menu As ContextMenuStrip = EnsureOwnContextMenuStrip(lstRecord)
        If menu Is Nothing Then Return

        For Each existing As ToolStripItem In menu.Items
            If existing IsNot Nothing AndAlso existing.Text = "PMDAで検索" Then
                Return
            End If
        Next

        menu.Items.Add(New ToolStripSeparator())

        Dim itemPmda As New ToolStripMenuItem("PMDAで検索")
        AddHandler itemPmda.Click, AddressOf LstRecordContext_PmdaSearch_Click
        menu.Items.Add(itemPmda)

        Dim itemSiori As New ToolStripMenuItem("くすりのしおりで検索")
        AddHandler itemSiori.Click, AddressOf LstRecordContext_SioriSearch_Click
        menu.Items.Add(itemSiori)
    End Sub

    ''' <summary>
    ''' Takes the selected row's display text and strips leading tags repeatedly, in any order,
    ''' until none match. For example, "[中止][経]ABC錠" loses "[中止]" on the first pass and "[経]" on the
    ''' second, leaving "ABC錠". Both the half-width and full-width closing-parenthesis forms of the
    ''' "（後" tag are removed.
    ''' </summary>
    Private Sub LstRecordContext_PmdaSearch_Click(sender As Object, e As EventArgs)
        Dim idx As Integer = lstRecord.SelectedIndex
        ' Also covers no selection, where SelectedIndex is -1.
        If idx < 0 OrElse idx >= lstRecord.Items.Count Then Return

        Dim drugName As String = lstRecord.Items(idx).ToString()
        Do
            If drugName.Length >= 3 AndAlso drugName.Substring(0, 3) = "[経]" Then
                drugName = drugName.Substring(3)
            ElseIf drugName.Length >= 4 AndAlso drugName.Substring(0, 4) = "[中止]" Then
                drugName = drugName.Substring(4)
            ElseIf drugName.Length >= 3 AndAlso (drugName.Substring(0, 3) = "（後)" OrElse drugName.Substring(0, 3) = "（後）") Then
                drugName = drugName.Substring(3)
            Else
                Exit Do
            End If
        Loop

        ' The remaining text is passed on untrimmed; the callee trims it.
        OpenPmdaAndCopyDrugName(drugName)
    End Sub

    ''' <summary>
    ''' Same tag stripping as the PMDA handler, then hands the name to the drug-guide opener.
    ''' </summary>
    Private Sub LstRecordContext_SioriSearch_Click(sender As Object, e As EventArgs)
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= lstRecord.Items.Count Then Return

        Dim drugName As String = lstRecord.Items(idx).ToString()
        Do
            If drugName.Length >= 3 AndAlso drugName.Substring(0, 3) = "[経]" Then
                drugName = drugName.Substring(3)
            ElseIf drugName.Length >= 4 AndAlso drugName.Substring(0, 4) = "[中止]" Then
                drugName = drugName.Substring(4)
            ElseIf drugName.Length >= 3 AndAlso (drugName.Substring(0, 3) = "（後)" OrElse drugName.Substring(0, 3) = "（後）") Then
                drugName = drugName.Substring(3)
            Else
                Exit Do
            End If
        Loop

        OpenSioriAndCopyDrugName(drugName)
    End Sub

    ''' <summary>
    ''' Wired to the package list's menu, but the name still comes from the selected lstRecord row,
    ''' with the same tag stripping.
    ''' </summary>
    Private Sub KikakuContext_SioriSearch_Click(sender As Object, e As EventArgs)
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= lstRecord.Items.Count Then Return

        Dim drugName As String = lstRecord.Items(idx).ToString()
        Do
            If drugName.Length >= 3 AndAlso drugName.Substring(0, 3) = "[経]" Then
                drugName = drugName.Substring(3)
            ElseIf drugName.Length >= 4 AndAlso drugName.Substring(0, 4) = "[中止]" Then
                drugName = drugName.Substring(4)
            ElseIf drugName.Length >= 3 AndAlso (drugName.Substring(0, 3) = "（後)" OrElse drugName.Substring(0, 3) = "（後）") Then
                drugName = drugName.Substring(3)
            Else
                Exit Do
            End If
        Loop

        OpenSioriAndCopyDrugName(drugName)
    End Sub

    ''' <summary>
    ''' Copies the trimmed name to the clipboard, shows a 3-second confirmation near the mouse, then
    ''' schedules the drug-guide home page to open after the timer delay. The name is not part of
    ''' the URL. An empty name skips the clipboard and tooltip but still opens the site.
    ''' </summary>
    Private Sub OpenSioriAndCopyDrugName(drugName As String)
        Dim url As String = "https://www.rad-ar.or.jp/siori/"

        If drugName Is Nothing Then drugName = ""
        drugName = drugName.Trim()

        Try
            ' Clipboard.SetText throws on an empty string, so this check also keeps an empty name
            ' from reaching the catch.
            If drugName <> "" Then
                Clipboard.SetText(drugName)
                ' ToolTip2 is hidden first so the two tooltips don't show at once; Cursor.Position
                ' is in screen coordinates and is converted to form client coordinates for Show.
                ToolTip2.Hide(Me)
                ToolTip1.Show(drugName & "をクリップボードにコピーしました。", Me, Me.PointToClient(Cursor.Position), 3000)
            End If
            ' Only scheduling happens here; the browser launch runs later in OpenUrlTimer_Tick, so
            ' this catch sees clipboard and tooltip errors, not launch errors.
            OpenUrlWithSmallDelay(url)
        Catch ex As Exception
            MessageBox.Show("くすりのしおり起動またはクリップボード転送に失敗しました：" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as the drug-guide opener, but for the PMDA drug search page.
    ''' </summary>
    Private Sub OpenPmdaAndCopyDrugName(drugName As String)
        Dim url As String = "https://www.pmda.go.jp/PmdaSearch/iyakuSearch/"

        If drugName Is Nothing Then drugName = ""
        drugName = drugName.Trim()

        Try
            If drugName <> "" Then
                Clipboard.SetText(drugName)
                ToolTip2.Hide(Me)
                ToolTip1.Show(drugName & "をクリップボードにコピーしました。", Me, Me.PointToClient(Cursor.Position), 3000)
            End If
            OpenUrlWithSmallDelay(url)
        Catch ex As Exception
            MessageBox.Show("PMDA起動またはクリップボード転送に失敗しました：" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the URL and restarts a one-second timer, which is created on first use and reused
    ''' afterward. Stop then Start resets the countdown, so several calls within a second open only
    ''' the last URL, one second after the last call.
    ''' </summary>
    Private Sub OpenUrlWithSmallDelay(url As String)
        _pendingOpenUrl = url
        If _openUrlTimer Is Nothing Then
            _openUrlTimer = New Timer()
            _openUrlTimer.Interval = 1000
            AddHandler _openUrlTimer.Tick, AddressOf OpenUrlTimer_Tick
        End If
        _openUrlTimer.Stop()
        _openUrlTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops the timer first so it fires once per scheduling, then takes and clears the pending URL
    ''' so a later tick with nothing pending opens nothing.
    ''' </summary>
    Private Sub OpenUrlTimer_Tick(sender As Object, e As EventArgs)
        _openUrlTimer.Stop()

        Dim url As String = _pendingOpenUrl
        _pendingOpenUrl = Nothing

        ' Null or blank URLs are skipped, and any launch exception is ignored with no message.
        If url IsNot Nothing AndAlso url.Trim() <> "" Then
            Try
                Process.Start(url)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same setup as for the drug list, applied to kikaku's own menu, with the same text check
    ''' preventing duplicates.
    ''' </summary>
    Private Sub SetupKikakuRightClickMenu_Pmda()
        If kikaku Is Nothing OrElse kikaku.IsDisposed Then Return
        Dim menu As ContextMenuStrip = EnsureOwnContextMenuStrip(kikaku)
        If menu Is Nothing Then Return

        For Each existing As ToolStripItem In menu.Items
            If existing IsNot Nothing AndAlso existing.Text = "PMDAで検索" Then Return
        Next

        menu.Items.Add(New ToolStripSeparator())

        Dim itemPmda As New ToolStripMenuItem("PMDAで検索")
        AddHandler itemPmda.Click, AddressOf KikakuContext_PmdaSearch_Click
        menu.Items.Add(itemPmda)

        Dim itemSiori As New ToolStripMenuItem("くすりのしおりで検索")
        AddHandler itemSiori.Click, AddressOf KikakuContext_SioriSearch_Click
        menu.Items.Add(itemSiori)
    End Sub

    ''' <summary>
    ''' Also reads the drug name from the selected lstRecord row, not from kikaku, and strips tags
    ''' as the other handlers do.
    ''' </summary>
    Private Sub KikakuContext_PmdaSearch_Click(sender As Object, e As EventArgs)
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= lstRecord.Items.Count Then Return

        Dim drugName As String = lstRecord.Items(idx).ToString()
        Do
            If drugName.Length >= 3 AndAlso drugName.Substring(0, 3) = "[経]" Then
                drugName = drugName.Substring(3)
            ElseIf drugName.Length >= 4 AndAlso drugName.Substring(0, 4) = "[中止]" Then
                drugName = drugName.Substring(4)
            ElseIf drugName.Length >= 3 AndAlso (drugName.Substring(0, 3) = "（後)" OrElse drugName.Substring(0, 3) = "（後）") Then
                drugName = drugName.Substring(3)
            Else
                Exit Do
            End If
        Loop

        OpenPmdaAndCopyDrugName(drugName)
    End Sub

    ''' <summary>
    ''' Returns the GTIN14 for the package selected in kikaku under the drug selected in lstRecord.
    ''' It returns "" if either selection is missing or GetPmdaGtin14 gives "". Row i is taken as
    ''' _hits(i), with bounds checked against _hits. With showError False, all three failures return
    ''' "" silently.
    ''' </summary>
    Private Function GetPmdaGtin14ForSelectedPackage(Optional showError As Boolean = True) As String
        Dim index As Integer = lstRecord.SelectedIndex
        If index < 0 OrElse index >= _hits.Count Then
            If showError Then
                MessageBox.Show("医薬品が選択されていません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return ""
        End If

        Dim hit As DrugHit = _hits(index)
        Dim kikakuIndex As Integer = kikaku.SelectedIndex
        ' A Nothing hit is reported with the package message, not the drug message.
        If hit Is Nothing OrElse kikakuIndex < 0 OrElse kikakuIndex >= hit.Kikaku.Count Then
            If showError Then
                MessageBox.Show("包装情報が選択されていません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return ""
        End If

        Dim result As String = GetPmdaGtin14(hit.Kikaku(kikakuIndex))
        If result = "" Then
            If showError Then
                MessageBox.Show("PMDA検索に使用できる販売包装GTIN14がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Trims and normalizes the name and returns with no message if nothing remains. Otherwise it
    ''' opens the KEGG MEDICUS drug search at once with the keyword as the query; nothing goes to
    ''' the clipboard and no timer is used.
    ''' </summary>
    Private Sub OpenKeggMedicusAndCopyDrugName(drugName As String)
        If drugName Is Nothing Then drugName = ""
        drugName = drugName.Trim()

        Dim keyword As String = NormalizeForKeggKeyword(drugName)
        If keyword = "" Then Return

        Try
            ' EscapeDataString percent-encodes spaces and non-ASCII characters as UTF-8, so "A
            ' 5mg" becomes "A%205mg" and Japanese names keep their meaning in the query string.
            Dim kw As String = Uri.EscapeDataString(keyword)
            Dim url As String = "https://www.kegg.jp/medicus-bin/search_drug?search_keyword=" & kw
            Process.Start(url)
        Catch ex As Exception
            MessageBox.Show("KEGG MEDICUSの起動に失敗しました：" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same selection check and tag stripping as the menu handlers; both KEGG menu items end here.
    ''' </summary>
    Private Sub OpenKeggMedicusSearchFromSelected()
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= lstRecord.Items.Count Then Return

        Dim drugName As String = lstRecord.Items(idx).ToString()
        Do
            If drugName.Length >= 3 AndAlso drugName.Substring(0, 3) = "[経]" Then
                drugName = drugName.Substring(3)
            ElseIf drugName.Length >= 4 AndAlso drugName.Substring(0, 4) = "[中止]" Then
                drugName = drugName.Substring(4)
            ElseIf drugName.Length >= 3 AndAlso (drugName.Substring(0, 3) = "（後)" OrElse drugName.Substring(0, 3) = "（後）") Then
                drugName = drugName.Substring(3)
            Else
                Exit Do
            End If
        Loop

        OpenKeggMedicusAndCopyDrugName(drugName)
    End Sub

    ''' <summary>
    ''' Adds a separator and the KEGG item to the drug list menu, adding nothing if an item with
    ''' that text already exists.
    ''' </summary>
    Private Sub SetupLstRecordRightClickMenu_KeggMedicus()
        If lstRecord Is Nothing OrElse lstRecord.IsDisposed Then Return
        Dim menu As ContextMenuStrip = EnsureOwnContextMenuStrip(lstRecord)
        If menu Is Nothing Then Return

        For Each existing As ToolStripItem In menu.Items
            If existing IsNot Nothing AndAlso existing.Text = "KEGG MEDICUSで検索" Then Return
        Next

        menu.Items.Add(New ToolStripSeparator())

        Dim itemKegg As New ToolStripMenuItem("KEGG MEDICUSで検索")
        AddHandler itemKegg.Click, AddressOf LstRecordContext_KeggMedicusSearch_Click
        menu.Items.Add(itemKegg)
    End Sub

    Private Sub LstRecordContext_KeggMedicusSearch_Click(sender As Object, e As EventArgs)
        OpenKeggMedicusSearchFromSelected()
    End Sub

    ''' <summary>
    ''' Mirror of the drug-list KEGG setup, for the package list's menu.
    ''' </summary>
    Private Sub SetupKikakuRightClickMenu_KeggMedicus()
        If kikaku Is Nothing OrElse kikaku.IsDisposed Then Return
        Dim menu As ContextMenuStrip = EnsureOwnContextMenuStrip(kikaku)
        If menu Is Nothing Then Return

        For Each existing As ToolStripItem In menu.Items
            If existing IsNot Nothing AndAlso existing.Text = "KEGG MEDICUSで検索" Then Return
        Next

        menu.Items.Add(New ToolStripSeparator())

        Dim itemKegg As New ToolStripMenuItem("KEGG MEDICUSで検索")
        AddHandler itemKegg.Click, AddressOf KikakuContext_KeggMedicusSearch_Click
        menu.Items.Add(itemKegg)
    End Sub

    Private Sub KikakuContext_KeggMedicusSearch_Click(sender As Object, e As EventArgs)
        OpenKeggMedicusSearchFromSelected()
    End Sub

    ''' <summary>
    ''' Converts full-width digits, full-width Latin letters and a few full-width symbols to ASCII;
    ''' everything else, including kana and kanji, is copied unchanged. Null returns "".
    ''' </summary>
    Private Function NormalizeForKeggKeyword(s As String) As String
        If s Is Nothing Then Return ""
        Dim t As String = s.Trim()

        Dim sb As New StringBuilder(t.Length)
        For i As Integer = 0 To t.Length - 1
            Dim c As Char = t(i)
            Dim code As Integer = AscW(c)

            ' 全角数字 ０-９ → 半角 0-9
            If code >= &HFF10 AndAlso code <= &HFF19 Then
                sb.Append(ChrW(code - &HFF10 + AscW("0"c)))
                Continue For
            End If

            ' 全角英字 Ａ-Ｚ / ａ-ｚ → 半角 A-Z / a-z
            If (code >= &HFF21 AndAlso code <= &HFF3A) OrElse
               (code >= &HFF41 AndAlso code <= &HFF5A) Then
                ' One offset serves both ranges because lowercase sits 0x20 above uppercase in
                ' both blocks: "Ｂ" U+FF22 gives 1 + 65 = 66, "B", and "ｂ" U+FF42 gives 33 + 65 =
                ' 98, "b".
                sb.Append(ChrW(code - &HFF21 + AscW("A"c)))
                Continue For
            End If

            ' Handles full-width punctuation outside the two ranges, such as "％" and "／".
            Select Case c
                Case "ｍ"c : sb.Append("m"c)
                Case "ｇ"c : sb.Append("g"c)
                Case "％"c : sb.Append("%"c)
                Case "／"c : sb.Append("/"c)
                Case "．"c : sb.Append("."c)
                Case "，"c : sb.Append(","c)
                Case Else : sb.Append(c)
            End Select
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' BeginInvoke queues SetSerchTextImeToHiragana to run after the Enter event finishes, instead
    ''' of inside it.
    ''' </summary>
    Private Sub SerchText_Enter(sender As Object, e As EventArgs) Handles SerchText.Enter
        Me.BeginInvoke(New MethodInvoker(AddressOf SetSerchTextImeToHiragana))
    End Sub

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
