' This form class keeps a barcode panel in step with a drug search: hits are held in _hits and
' listed in lstRecord, the selected hit's package items are listed in kikaku, and the selected
' item's code is copied into Jancode before JAN is refreshed. A single mode, read from and written
' back to the env data set's first row, decides whether codes are shown as 13-digit JAN or
' 14-digit GTIN. RefreshBarcodeModeUi re-renders both the list text and the barcode when that mode
' changes. A helper also lists the column names of table y through the OleDb schema.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class BarcordPrinter
    Inherits System.Windows.Forms.Form

    ' ==================================================
    '  フィールド変数宣言
    ' ==================================================

    Dim Jancode As String = "0000000000000"
    ''' <summary>
    ''' Only Gtin14DataBarLimited changes behaviour, through IsGtin14Display; any other value is
    ''' handled as JAN-13.
    ''' </summary>
    Private _barcodeMode As BarcodeRenderMode = BarcodeRenderMode.Jan13

    Dim bef As String
    Dim bef2 As String
    Dim JanTable(0 To 100) As String
    Dim Housou(0 To 100) As String
    Dim Seizou(0 To 100) As String
    Dim KCode As String
    Dim dtTable As DataTable
    Dim dtRow As DataRow
    Dim dtColumn As DataColumn
    Dim flag As Integer
    Dim SerchName As String
    Dim Test As String
    Dim Kouhatsu As String
    Dim Kouhatsu2 As String
    Dim Kikaku1 As Double
    Dim Kikaku2 As Double
    Dim HousouKeitai As String
    Dim Koushin As String
    Dim i As Integer
    Dim ii As String
    Dim j As Integer
    Dim jj As String
    Dim eni As Integer
    Dim ex1 As Integer
    Dim ey1 As Integer
    Dim keikasochi As String
    Dim keika As String
    Dim ChuushiFlug As Integer
    Dim CopyTxt As String
    Dim ToolTipText As String
    Dim JanCodeText As String
    Dim TestText As String
    Dim keikaint As Integer
    Dim YJCode As String
    Dim YakkaCode As String
    Dim GS1 As String
    Dim JAN13 As String
    Dim J1 As Integer
    Dim J2 As Integer
    Dim J3 As Integer
    Dim J4 As Integer
    Dim J5 As Integer
    Dim J6 As Integer
    Dim J7 As Integer
    Dim J8 As Integer
    Dim J9 As Integer
    Dim J10 As Integer
    Dim J11 As Integer
    Dim J12 As Integer

    Dim CD1 As Integer
    Dim CD2 As Integer
    Dim CD As Integer

    'URL遅延起動用タイマー
    Private _openUrlTimer As Timer
    Private _pendingOpenUrl As String

    ' ==================================================
    '  定数定義
    ' ==================================================

    Private Const PmdaDocumentKindPackageInsertPdf As String = "package_insert_pdf"
    Private Const PmdaDocumentKindInterviewForm As String = "interview_form"

    ''' <summary>
    ''' Kept index-aligned with lstRecord: ApplyHitsToUi adds one item per hit in order, so
    ''' lstRecord.SelectedIndex doubles as an index into this list. ClearSearchUi empties both
    ''' together.
    ''' </summary>
    Private ReadOnly _hits As New List(Of DrugHit)

    ''' <summary>
    ''' Bit flags in the form the IMM32 functions below take, so they combine with Or (1 Or 8 = 9).
    ''' </summary>
    Private Const IME_CMODE_NATIVE As Integer = 1
    Private Const IME_CMODE_FULLSHAPE As Integer = 8
    Private Const IME_SMODE_NONE As Integer = 0

    Private components As System.ComponentModel.IContainer

    Friend WithEvents ListBox7 As System.Windows.Forms.ListBox
    Friend WithEvents ListBox8 As System.Windows.Forms.ListBox
    Friend WithEvents ListBox9 As System.Windows.Forms.ListBox
    Friend WithEvents 発注先編集HToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 表示VToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GTIN14表示ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents JANコードに変更ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 旧薬価をチップメニューに表示ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ListBox10 As ListBox
    Friend WithEvents ListBox11 As ListBox
    Friend WithEvents YJコードをコピーToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents レセプト電算コードをツールチップに表示ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ListBox12 As ListBox
    Friend WithEvents ListBox13 As ListBox
    Friend WithEvents ToolTip2 As ToolTip
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents 旧薬価をコピーToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents レセプト電算コードをコピーToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HOTコードをコピーToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ContextMenuStrip3 As ContextMenuStrip
    Friend WithEvents 手動作成で編集ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents クリアToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ListBox14 As ListBox
    Friend WithEvents ListBox15 As ListBox
    Friend WithEvents 添付文書を検索ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents PMDAdeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PMDAで添付文書を表示ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PMDAで関連文書を表示ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As ToolStripSeparator
    Friend WithEvents 更新を確認ToolStripMenuItem As ToolStripMenuItem

    ' IMM32 API - 日本語入力システム
    Private Declare Function ImmGetContext Lib "imm32.dll" (hWnd As IntPtr) As IntPtr
    Private Declare Function ImmReleaseContext Lib "imm32.dll" (hWnd As IntPtr, hIMC As IntPtr) As Boolean
    Private Declare Function ImmSetOpenStatus Lib "imm32.dll" (hIMC As IntPtr, fOpen As Boolean) As Boolean
    Private Declare Function ImmSetConversionStatus Lib "imm32.dll" (hIMC As IntPtr, fdwConversion As Integer, fdwSentence As Integer) As Boolean

    ''' <summary>
    ''' Shared by every instance of the form and Nothing until something fills them.
    ''' </summary>
    Private Shared _tsumuraMap As Dictionary(Of String, String) = Nothing
    Private Shared _tsumuraNoByNameKey As Dictionary(Of String, String) = Nothing
    Private Shared _tsumuraNameByNo As Dictionary(Of String, String) = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns a menu that belongs to ctl alone, or Nothing for a missing or disposed control. If
    ''' lstRecord and kikaku point at the same instance, only ctl gets a new, empty menu; the other
    ''' control keeps the old one with its items. That way, items added for one list do not show up
    ''' on the other.
    ''' </summary>
    Private Function EnsureOwnContextMenuStrip(ctl As Control) As ContextMenuStrip
        If ctl Is Nothing OrElse ctl.IsDisposed Then
            Return Nothing
        End If

        If ctl.ContextMenuStrip Is Nothing Then
            ctl.ContextMenuStrip = New ContextMenuStrip()
            Return ctl.ContextMenuStrip
        End If

        ' 既存 ContextMenuStrip が「別コントロール」と共有されている場合は、
        ' その共有先だけ、この場で独立インスタンス化する。
        If ctl Is lstRecord AndAlso kikaku IsNot Nothing Then
            If ReferenceEquals(ctl.ContextMenuStrip, kikaku.ContextMenuStrip) Then
                ctl.ContextMenuStrip = New ContextMenuStrip()
            End If
        ElseIf ctl Is kikaku AndAlso lstRecord IsNot Nothing Then
            If ReferenceEquals(ctl.ContextMenuStrip, lstRecord.ContextMenuStrip) Then
                ctl.ContextMenuStrip = New ContextMenuStrip()
            End If
        End If

        Return ctl.ContextMenuStrip
    End Function

    Private Sub ClearSearchUi()
        lstRecord.Items.Clear()
        kikaku.Items.Clear()
        yakka.Text = ""
        _hits.Clear()
    End Sub

    ''' <summary>
    ''' BeginUpdate/EndUpdate hold off repainting during the bulk add, and the list is rebuilt from
    ''' scratch so item i always corresponds to _hits(i).
    ''' </summary>
    Private Sub ApplyHitsToUi()
        lstRecord.BeginUpdate()
        lstRecord.Items.Clear()

        For i As Integer = 0 To _hits.Count - 1
            lstRecord.Items.Add(_hits(i).DisplayName)
        Next

        lstRecord.EndUpdate()
    End Sub

    ''' <summary>
    ''' Lists hit.Kikaku in its own order, so kikaku.SelectedIndex indexes hit.Kikaku directly.
    ''' Selection falls back to 0 when LatestKikakuIndex is out of range: with 3 items and an index
    ''' of 5 or -1, item 0 is chosen. An empty list is left with no selection.
    ''' </summary>
    Private Sub ApplyKikakuToUi(hit As DrugHit)
        kikaku.BeginUpdate()
        kikaku.Items.Clear()

        For i As Integer = 0 To hit.Kikaku.Count - 1
            kikaku.Items.Add(BuildKikakuDisplayText(hit.Kikaku(i)))
        Next

        kikaku.EndUpdate()

        If kikaku.Items.Count > 0 Then
            If hit.LatestKikakuIndex >= 0 AndAlso hit.LatestKikakuIndex < kikaku.Items.Count Then
                kikaku.SelectedIndex = hit.LatestKikakuIndex
            Else
                kikaku.SelectedIndex = 0
            End If
        End If
    End Sub

    '--- 規格アイテムの表示コード取得 ---
    Public ReadOnly Property IsGtin14Display() As Boolean
        Get
            Return _barcodeMode = BarcodeRenderMode.Gtin14DataBarLimited
        End Get
    End Property

    ''' <summary>
    ''' If(x, fallback) yields the zero string when normalisation returns Nothing, and its length
    ''' (14 or 13) matches the active format.
    ''' </summary>
    Private Function GetKikakuDisplayCode(item As KikakuItem) As String
        If item Is Nothing Then Return ""
        If IsGtin14Display Then
            Return If(GtinUtility.NormalizeGtin14(item.Gtin14), "00000000000000")
        End If

        Return If(GtinUtility.NormalizeJan13(item.Jan13), "0000000000000")
    End Function

    ''' <summary>
    ''' Items without a DisplayTail keep their stored DisplayText whatever the mode; the others get
    ''' the mode's code as a prefix, so a mode switch changes only that prefix.
    ''' </summary>
    Private Function BuildKikakuDisplayText(item As KikakuItem) As String
        If item Is Nothing Then Return ""
        If item.DisplayTail Is Nothing Then Return item.DisplayText

        Return GetKikakuDisplayCode(item) & item.DisplayTail
    End Function

    ''' <summary>
    ''' Each range check covers a case where nothing valid is selected, such as SelectedIndex -1
    ''' after the lists are cleared. In that case the barcode shows the zero code whose length suits
    ''' the mode instead of a stale value.
    ''' </summary>
    Private Sub UpdateSelectedBarcodeDisplay()
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then
            Jancode = If(IsGtin14Display, "00000000000000", "0000000000000")
            JAN.Refresh()
            Return
        End If

        Dim hit = _hits(idx)
        Dim k As Integer = kikaku.SelectedIndex
        If k < 0 OrElse k >= hit.Kikaku.Count Then
            Jancode = If(IsGtin14Display, "00000000000000", "0000000000000")
            JAN.Refresh()
            Return
        End If

        Jancode = GetKikakuDisplayCode(hit.Kikaku(k))
        JAN.Refresh()
    End Sub

    ''' <summary>
    ''' The two menu checks are always set as opposites. The kikaku text embeds the code, so it is
    ''' rebuilt. ApplyKikakuToUi moves the selection to the latest item, so the earlier index is put
    ''' back afterwards when it still fits; for example, 2 stays selected when there are 4 items.
    ''' </summary>
    Private Sub RefreshBarcodeModeUi()
        GTIN14表示ToolStripMenuItem.Checked = IsGtin14Display
        JANコードに変更ToolStripMenuItem.Checked = Not IsGtin14Display

        Dim idx As Integer = lstRecord.SelectedIndex
        Dim keepKikaku = kikaku.SelectedIndex

        If idx >= 0 AndAlso idx < _hits.Count Then
            ApplyKikakuToUi(_hits(idx))
            If keepKikaku >= 0 AndAlso keepKikaku < kikaku.Items.Count Then
                kikaku.SelectedIndex = keepKikaku
            End If
        End If

        UpdateSelectedBarcodeDisplay()
    End Sub

    ''' <summary>
    ''' Starts from JAN-13 and switches only when the first row's BarcodeMode, trimmed, equals
    ''' GTIN14 ignoring case. A missing env, empty table or absent column leaves JAN-13. The barcode
    ''' is then reset to the zero code of the chosen length.
    ''' </summary>
    Private Sub LoadBarcodeDisplayMode()
        _barcodeMode = BarcodeRenderMode.Jan13

        Dim ds As DataSet = Nothing
        If TryLoadEnv(ds) AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            Dim table = ds.Tables(0)
            If table.Columns.Contains("BarcodeMode") AndAlso
               String.Equals(table.Rows(0)("BarcodeMode").ToString().Trim(), "GTIN14", StringComparison.OrdinalIgnoreCase) Then
                _barcodeMode = BarcodeRenderMode.Gtin14DataBarLimited
            End If
        End If

        GTIN14表示ToolStripMenuItem.Checked = IsGtin14Display
        JANコードに変更ToolStripMenuItem.Checked = Not IsGtin14Display
        ' 初期表示（サイズ対応）
        Jancode = If(IsGtin14Display, "00000000000000", "0000000000000")
        JAN.Refresh()
    End Sub

    ''' <summary>
    ''' Returns without saving if the env cannot be loaded or has no table. A missing first row or
    ''' BarcodeMode column is created first, and the value written is GTIN14 or JAN13, which
    ''' LoadBarcodeDisplayMode reads back.
    ''' </summary>
    Private Sub SaveBarcodeDisplayMode()
        Dim ds As DataSet = Nothing
        If Not TryLoadEnv(ds) Then Return
        If ds.Tables.Count = 0 Then Return
        Dim table = ds.Tables(0)
        If table.Rows.Count = 0 Then
            table.Rows.Add(table.NewRow())
        End If
        If Not table.Columns.Contains("BarcodeMode") Then
            table.Columns.Add("BarcodeMode", GetType(System.String))
        End If
        table.Rows(0)("BarcodeMode") = If(IsGtin14Display, "GTIN14", "JAN13")
        TrySaveEnv(ds)
    End Sub


    ''' <summary>
    ''' Builds a case-insensitive set of the trimmed column names that the provider's Columns schema
    ''' reports for table y, matching the table name ignoring case. Blank names are skipped and
    ''' duplicates collapse into one entry.
    ''' </summary>
    Private Function GetYColumnNames(cn As OleDbConnection) As HashSet(Of String)
        Dim cols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Try
            ' The schema collection covers every table, so rows for other tables are filtered out
            ' in the loop below.
            Dim sch As DataTable = cn.GetSchema("Columns")
            For Each r As DataRow In sch.Rows
                Dim tbl As String = ""
                Dim colName As String = ""

                ' Both column checks guard against providers whose schema table lacks these
                ' columns or holds DBNull.
                If sch.Columns.Contains("TABLE_NAME") AndAlso Not IsDBNull(r("TABLE_NAME")) Then
                    tbl = r("TABLE_NAME").ToString()
                End If

                If String.Equals(tbl, "y", StringComparison.OrdinalIgnoreCase) Then
                    If sch.Columns.Contains("COLUMN_NAME") AndAlso Not IsDBNull(r("COLUMN_NAME")) Then
                        colName = r("COLUMN_NAME").ToString().Trim()
                    End If
                    If colName <> "" Then
                        cols.Add(colName)
                    End If
                End If
            Next
        Catch
            ' スキーマ取得に失敗した場合は、それまでに取得できた列名だけを返す
        End Try

        Return cols
    End Function


End Class
