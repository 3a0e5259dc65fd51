Partial Class BarcordPrinter
    Inherits System.Windows.Forms.Form

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BarcordPrinter))
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog()
        Me.Serch = New System.Windows.Forms.Button()
        Me.lstRecord = New System.Windows.Forms.ListBox()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.医薬品名称をコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.一般名をコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.薬価をコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.YJコードをコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.薬価基準収載医薬品コードをコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.旧薬価をコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.レセプト電算コードをコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HOTコードをコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.一般名で検索ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.添付文書を検索ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PMDAdeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.クリアToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.kikaku = New System.Windows.Forms.ListBox()
        Me.ContextMenuStrip3 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.手動作成で編集ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.PMDAで添付文書を表示ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PMDAで関連文書を表示ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.クリアToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SerchText = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.yakka = New System.Windows.Forms.Label()
        Me.JAN = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Preview = New System.Windows.Forms.Button()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.PrintPreviewDialog1 = New System.Windows.Forms.PrintPreviewDialog()
        Me.Oroshi = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FairuToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MDB作成ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.更新を確認ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.編集EToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.クリアCToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.手動作成ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.発注先編集HToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.表示VToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GTIN14表示ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.JANコードに変更ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.旧薬価をチップメニューに表示ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.レセプト電算コードをツールチップに表示ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.バージョン情報VToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.KakushiJan = New System.Windows.Forms.Label()
        Me.Comment = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.RadioButton3 = New System.Windows.Forms.RadioButton()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Me.KakushiKouhatsu = New System.Windows.Forms.Label()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ListBox2 = New System.Windows.Forms.ListBox()
        Me.ListBox3 = New System.Windows.Forms.ListBox()
        Me.CheckBox4 = New System.Windows.Forms.CheckBox()
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.クリアToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListBox4 = New System.Windows.Forms.ListBox()
        Me.ListBox5 = New System.Windows.Forms.ListBox()
        Me.ListBox6 = New System.Windows.Forms.ListBox()
        Me.ListBox7 = New System.Windows.Forms.ListBox()
        Me.ListBox8 = New System.Windows.Forms.ListBox()
        Me.ListBox9 = New System.Windows.Forms.ListBox()
        Me.ListBox10 = New System.Windows.Forms.ListBox()
        Me.ListBox11 = New System.Windows.Forms.ListBox()
        Me.ListBox12 = New System.Windows.Forms.ListBox()
        Me.ListBox13 = New System.Windows.Forms.ListBox()
        Me.ToolTip2 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ListBox14 = New System.Windows.Forms.ListBox()
        Me.ListBox15 = New System.Windows.Forms.ListBox()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ContextMenuStrip3.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.ContextMenuStrip2.SuspendLayout()
        Me.SuspendLayout()
        '
        'PrintDialog1
        '
        Me.PrintDialog1.UseEXDialog = True
        '
        'Serch
        '
        Me.Serch.Location = New System.Drawing.Point(212, 22)
        Me.Serch.Name = "Serch"
        Me.Serch.Size = New System.Drawing.Size(75, 23)
        Me.Serch.TabIndex = 2
        Me.Serch.Text = "検索"
        Me.Serch.UseVisualStyleBackColor = True
        '
        'lstRecord
        '
        Me.lstRecord.ContextMenuStrip = Me.ContextMenuStrip1
        Me.lstRecord.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lstRecord.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstRecord.FormattingEnabled = True
        Me.lstRecord.HorizontalScrollbar = True
        Me.lstRecord.ItemHeight = 12
        Me.lstRecord.Location = New System.Drawing.Point(12, 53)
        Me.lstRecord.Name = "lstRecord"
        Me.lstRecord.Size = New System.Drawing.Size(277, 244)
        Me.lstRecord.TabIndex = 3
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.医薬品名称をコピーToolStripMenuItem, Me.一般名をコピーToolStripMenuItem, Me.薬価をコピーToolStripMenuItem, Me.YJコードをコピーToolStripMenuItem, Me.薬価基準収載医薬品コードをコピーToolStripMenuItem, Me.ToolStripSeparator4, Me.旧薬価をコピーToolStripMenuItem, Me.レセプト電算コードをコピーToolStripMenuItem, Me.HOTコードをコピーToolStripMenuItem, Me.ToolStripSeparator1, Me.一般名で検索ToolStripMenuItem, Me.ToolStripSeparator2, Me.添付文書を検索ToolStripMenuItem, Me.PMDAdeToolStripMenuItem, Me.ToolStripSeparator6, Me.クリアToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(241, 292)
        '
        '医薬品名称をコピーToolStripMenuItem
        '
        Me.医薬品名称をコピーToolStripMenuItem.Name = "医薬品名称をコピーToolStripMenuItem"
        Me.医薬品名称をコピーToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.医薬品名称をコピーToolStripMenuItem.Text = "医薬品名称をコピー"
        '
        '一般名をコピーToolStripMenuItem
        '
        Me.一般名をコピーToolStripMenuItem.Name = "一般名をコピーToolStripMenuItem"
        Me.一般名をコピーToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.一般名をコピーToolStripMenuItem.Text = "一般名をコピー"
        '
        '薬価をコピーToolStripMenuItem
        '
        Me.薬価をコピーToolStripMenuItem.Name = "薬価をコピーToolStripMenuItem"
        Me.薬価をコピーToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.薬価をコピーToolStripMenuItem.Text = "薬価をコピー"
        '
        'YJコードをコピーToolStripMenuItem
        '
        Me.YJコードをコピーToolStripMenuItem.Name = "YJコードをコピーToolStripMenuItem"
        Me.YJコードをコピーToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.YJコードをコピーToolStripMenuItem.Text = "YJコードをコピー"
        '
        '薬価基準収載医薬品コードをコピーToolStripMenuItem
        '
        Me.薬価基準収載医薬品コードをコピーToolStripMenuItem.Name = "薬価基準収載医薬品コードをコピーToolStripMenuItem"
        Me.薬価基準収載医薬品コードをコピーToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.薬価基準収載医薬品コードをコピーToolStripMenuItem.Text = "薬価基準収載医薬品コードをコピー"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(237, 6)
        '
        '旧薬価をコピーToolStripMenuItem
        '
        Me.旧薬価をコピーToolStripMenuItem.Name = "旧薬価をコピーToolStripMenuItem"
        Me.旧薬価をコピーToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.旧薬価をコピーToolStripMenuItem.Text = "旧薬価をコピー"
        Me.旧薬価をコピーToolStripMenuItem.Visible = False
        '
        'レセプト電算コードをコピーToolStripMenuItem
        '
        Me.レセプト電算コードをコピーToolStripMenuItem.Name = "レセプト電算コードをコピーToolStripMenuItem"
        Me.レセプト電算コードをコピーToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.レセプト電算コードをコピーToolStripMenuItem.Text = "レセプト電算コードをコピー"
        Me.レセプト電算コードをコピーToolStripMenuItem.Visible = False
        '
        'HOTコードをコピーToolStripMenuItem
        '
        Me.HOTコードをコピーToolStripMenuItem.Name = "HOTコードをコピーToolStripMenuItem"
        Me.HOTコードをコピーToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.HOTコードをコピーToolStripMenuItem.Text = "HOTコードをコピー"
        Me.HOTコードをコピーToolStripMenuItem.Visible = False
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(237, 6)
        '
        '一般名で検索ToolStripMenuItem
        '
        Me.一般名で検索ToolStripMenuItem.Name = "一般名で検索ToolStripMenuItem"
        Me.一般名で検索ToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.一般名で検索ToolStripMenuItem.Text = "一般名で検索"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(237, 6)
        '
        '添付文書を検索ToolStripMenuItem
        '
        Me.添付文書を検索ToolStripMenuItem.Name = "添付文書を検索ToolStripMenuItem"
        Me.添付文書を検索ToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.添付文書を検索ToolStripMenuItem.Text = "PMDAで添付文書を表示"
        '
        'PMDAdeToolStripMenuItem
        '
        Me.PMDAdeToolStripMenuItem.Name = "PMDAdeToolStripMenuItem"
        Me.PMDAdeToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.PMDAdeToolStripMenuItem.Text = "PMDAで関連文書を表示"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(237, 6)
        '
        'クリアToolStripMenuItem
        '
        Me.クリアToolStripMenuItem.Name = "クリアToolStripMenuItem"
        Me.クリアToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.クリアToolStripMenuItem.Text = "クリア"
        '
        'kikaku
        '
        Me.kikaku.ContextMenuStrip = Me.ContextMenuStrip3
        Me.kikaku.FormattingEnabled = True
        Me.kikaku.HorizontalScrollbar = True
        Me.kikaku.ItemHeight = 12
        Me.kikaku.Location = New System.Drawing.Point(295, 53)
        Me.kikaku.Name = "kikaku"
        Me.kikaku.Size = New System.Drawing.Size(473, 160)
        Me.kikaku.TabIndex = 4
        '
        'ContextMenuStrip3
        '
        Me.ContextMenuStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.手動作成で編集ToolStripMenuItem, Me.ToolStripSeparator3, Me.PMDAで添付文書を表示ToolStripMenuItem, Me.PMDAで関連文書を表示ToolStripMenuItem, Me.ToolStripSeparator7, Me.クリアToolStripMenuItem2})
        Me.ContextMenuStrip3.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip3.Size = New System.Drawing.Size(200, 104)
        '
        '手動作成で編集ToolStripMenuItem
        '
        Me.手動作成で編集ToolStripMenuItem.Name = "手動作成で編集ToolStripMenuItem"
        Me.手動作成で編集ToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.手動作成で編集ToolStripMenuItem.Text = "手動作成で編集"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(196, 6)
        '
        'PMDAで添付文書を表示ToolStripMenuItem
        '
        Me.PMDAで添付文書を表示ToolStripMenuItem.Name = "PMDAで添付文書を表示ToolStripMenuItem"
        Me.PMDAで添付文書を表示ToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.PMDAで添付文書を表示ToolStripMenuItem.Text = "PMDAで添付文書を表示"
        '
        'PMDAで関連文書を表示ToolStripMenuItem
        '
        Me.PMDAで関連文書を表示ToolStripMenuItem.Name = "PMDAで関連文書を表示ToolStripMenuItem"
        Me.PMDAで関連文書を表示ToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.PMDAで関連文書を表示ToolStripMenuItem.Text = "PMDAで関連文書を表示"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(196, 6)
        '
        'クリアToolStripMenuItem2
        '
        Me.クリアToolStripMenuItem2.Name = "クリアToolStripMenuItem2"
        Me.クリアToolStripMenuItem2.Size = New System.Drawing.Size(199, 22)
        Me.クリアToolStripMenuItem2.Text = "クリア"
        '
        'SerchText
        '
        Me.SerchText.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.SerchText.Location = New System.Drawing.Point(24, 25)
        Me.SerchText.Name = "SerchText"
        Me.SerchText.Size = New System.Drawing.Size(182, 19)
        Me.SerchText.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(658, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 12)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "薬価"
        '
        'yakka
        '
        Me.yakka.AutoSize = True
        Me.yakka.Location = New System.Drawing.Point(689, 32)
        Me.yakka.Name = "yakka"
        Me.yakka.Size = New System.Drawing.Size(0, 12)
        Me.yakka.TabIndex = 4
        '
        'JAN
        '
        Me.JAN.BackColor = System.Drawing.Color.White
        Me.JAN.Location = New System.Drawing.Point(295, 219)
        Me.JAN.Name = "JAN"
        Me.JAN.Size = New System.Drawing.Size(473, 78)
        Me.JAN.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(49, 310)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 12)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "発注先"
        '
        'Preview
        '
        Me.Preview.Location = New System.Drawing.Point(295, 313)
        Me.Preview.Name = "Preview"
        Me.Preview.Size = New System.Drawing.Size(75, 23)
        Me.Preview.TabIndex = 10
        Me.Preview.Text = "プレビュー"
        Me.Preview.UseVisualStyleBackColor = True
        '
        'PrintDocument1
        '
        '
        'PrintPreviewDialog1
        '
        Me.PrintPreviewDialog1.AutoScrollMargin = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog1.AutoScrollMinSize = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog1.ClientSize = New System.Drawing.Size(400, 300)
        Me.PrintPreviewDialog1.Enabled = True
        Me.PrintPreviewDialog1.Icon = CType(resources.GetObject("PrintPreviewDialog1.Icon"), System.Drawing.Icon)
        Me.PrintPreviewDialog1.Name = "PrintPreviewDialog1"
        Me.PrintPreviewDialog1.Visible = False
        '
        'Oroshi
        '
        Me.Oroshi.FormattingEnabled = True
        Me.Oroshi.Location = New System.Drawing.Point(93, 307)
        Me.Oroshi.Name = "Oroshi"
        Me.Oroshi.Size = New System.Drawing.Size(162, 20)
        Me.Oroshi.TabIndex = 9
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(61, 341)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(29, 12)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "棚番"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(93, 339)
        Me.TextBox1.MaxLength = 3
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(67, 19)
        Me.TextBox1.TabIndex = 13
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FairuToolStripMenuItem, Me.編集EToolStripMenuItem, Me.表示VToolStripMenuItem, Me.バージョン情報VToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(810, 24)
        Me.MenuStrip1.TabIndex = 16
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FairuToolStripMenuItem
        '
        Me.FairuToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MDB作成ToolStripMenuItem, Me.更新を確認ToolStripMenuItem})
        Me.FairuToolStripMenuItem.Name = "FairuToolStripMenuItem"
        Me.FairuToolStripMenuItem.Size = New System.Drawing.Size(67, 20)
        Me.FairuToolStripMenuItem.Text = "ファイル(&F)"
        '
        'MDB作成ToolStripMenuItem
        '
        Me.MDB作成ToolStripMenuItem.Name = "MDB作成ToolStripMenuItem"
        Me.MDB作成ToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.MDB作成ToolStripMenuItem.Text = "MDB作成(&M)"
        Me.MDB作成ToolStripMenuItem.Visible = False
        '
        '更新を確認ToolStripMenuItem
        '
        Me.更新を確認ToolStripMenuItem.Name = "更新を確認ToolStripMenuItem"
        Me.更新を確認ToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.更新を確認ToolStripMenuItem.Text = "更新を確認(&V)"
        '
        '編集EToolStripMenuItem
        '
        Me.編集EToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.クリアCToolStripMenuItem1, Me.手動作成ToolStripMenuItem, Me.発注先編集HToolStripMenuItem})
        Me.編集EToolStripMenuItem.Name = "編集EToolStripMenuItem"
        Me.編集EToolStripMenuItem.Size = New System.Drawing.Size(57, 20)
        Me.編集EToolStripMenuItem.Text = "編集(&E)"
        '
        'クリアCToolStripMenuItem1
        '
        Me.クリアCToolStripMenuItem1.Name = "クリアCToolStripMenuItem1"
        Me.クリアCToolStripMenuItem1.Size = New System.Drawing.Size(151, 22)
        Me.クリアCToolStripMenuItem1.Text = "クリア(&C)"
        '
        '手動作成ToolStripMenuItem
        '
        Me.手動作成ToolStripMenuItem.Name = "手動作成ToolStripMenuItem"
        Me.手動作成ToolStripMenuItem.Size = New System.Drawing.Size(151, 22)
        Me.手動作成ToolStripMenuItem.Text = "手動作成(&M)"
        '
        '発注先編集HToolStripMenuItem
        '
        Me.発注先編集HToolStripMenuItem.Name = "発注先編集HToolStripMenuItem"
        Me.発注先編集HToolStripMenuItem.Size = New System.Drawing.Size(151, 22)
        Me.発注先編集HToolStripMenuItem.Text = "発注先編集(&H)"
        '
        '表示VToolStripMenuItem
        '
        Me.表示VToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GTIN14表示ToolStripMenuItem, Me.JANコードに変更ToolStripMenuItem, Me.旧薬価をチップメニューに表示ToolStripMenuItem, Me.レセプト電算コードをツールチップに表示ToolStripMenuItem})
        Me.表示VToolStripMenuItem.Name = "表示VToolStripMenuItem"
        Me.表示VToolStripMenuItem.Size = New System.Drawing.Size(58, 20)
        Me.表示VToolStripMenuItem.Text = "表示(&V)"
        '
        'GTIN14表示ToolStripMenuItem
        '
        Me.GTIN14表示ToolStripMenuItem.Name = "GTIN14表示ToolStripMenuItem"
        Me.GTIN14表示ToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.GTIN14表示ToolStripMenuItem.Text = "GTIN14に変更"
        '
        'JANコードに変更ToolStripMenuItem
        '
        Me.JANコードに変更ToolStripMenuItem.Name = "JANコードに変更ToolStripMenuItem"
        Me.JANコードに変更ToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.JANコードに変更ToolStripMenuItem.Text = "JANコードに変更"
        '
        '旧薬価をチップメニューに表示ToolStripMenuItem
        '
        Me.旧薬価をチップメニューに表示ToolStripMenuItem.Name = "旧薬価をチップメニューに表示ToolStripMenuItem"
        Me.旧薬価をチップメニューに表示ToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.旧薬価をチップメニューに表示ToolStripMenuItem.Text = "旧薬価をツールチップに表示"
        '
        'レセプト電算コードをツールチップに表示ToolStripMenuItem
        '
        Me.レセプト電算コードをツールチップに表示ToolStripMenuItem.Name = "レセプト電算コードをツールチップに表示ToolStripMenuItem"
        Me.レセプト電算コードをツールチップに表示ToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.レセプト電算コードをツールチップに表示ToolStripMenuItem.Text = "レセプト電算コードをツールチップに表示"
        '
        'バージョン情報VToolStripMenuItem
        '
        Me.バージョン情報VToolStripMenuItem.Name = "バージョン情報VToolStripMenuItem"
        Me.バージョン情報VToolStripMenuItem.Size = New System.Drawing.Size(104, 20)
        Me.バージョン情報VToolStripMenuItem.Text = "バージョン情報(&H)"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(163, 343)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(41, 12)
        Me.Label4.TabIndex = 18
        Me.Label4.Text = "未登録"
        Me.Label4.Visible = False
        '
        'KakushiJan
        '
        Me.KakushiJan.Location = New System.Drawing.Point(194, 406)
        Me.KakushiJan.Name = "KakushiJan"
        Me.KakushiJan.Size = New System.Drawing.Size(217, 18)
        Me.KakushiJan.TabIndex = 19
        Me.KakushiJan.Visible = False
        '
        'Comment
        '
        Me.Comment.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Comment.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.Comment.Location = New System.Drawing.Point(391, 339)
        Me.Comment.MaxLength = 60
        Me.Comment.Name = "Comment"
        Me.Comment.Size = New System.Drawing.Size(377, 19)
        Me.Comment.TabIndex = 20
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(389, 318)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(38, 12)
        Me.Label5.TabIndex = 21
        Me.Label5.Text = "コメント"
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(294, 26)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(89, 16)
        Me.CheckBox1.TabIndex = 22
        Me.CheckBox1.Text = "ENIFを含める"
        Me.CheckBox1.UseVisualStyleBackColor = True
        Me.CheckBox1.Visible = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(13, 369)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(74, 12)
        Me.Label6.TabIndex = 23
        Me.Label6.Text = "バーコードの幅"
        '
        'TextBox2
        '
        Me.TextBox2.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TextBox2.Location = New System.Drawing.Point(93, 366)
        Me.TextBox2.MaxLength = 3
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(39, 19)
        Me.TextBox2.TabIndex = 24
        Me.TextBox2.Text = "200"
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Location = New System.Drawing.Point(774, 53)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(35, 16)
        Me.RadioButton1.TabIndex = 25
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "黒"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(774, 75)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(35, 16)
        Me.RadioButton2.TabIndex = 26
        Me.RadioButton2.TabStop = True
        Me.RadioButton2.Text = "赤"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'RadioButton3
        '
        Me.RadioButton3.AutoSize = True
        Me.RadioButton3.Location = New System.Drawing.Point(774, 97)
        Me.RadioButton3.Name = "RadioButton3"
        Me.RadioButton3.Size = New System.Drawing.Size(35, 16)
        Me.RadioButton3.TabIndex = 27
        Me.RadioButton3.TabStop = True
        Me.RadioButton3.Text = "青"
        Me.RadioButton3.UseVisualStyleBackColor = True
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Location = New System.Drawing.Point(382, 26)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(94, 16)
        Me.CheckBox2.TabIndex = 28
        Me.CheckBox2.Text = "一般名で検索"
        Me.CheckBox2.UseVisualStyleBackColor = True
        '
        'CheckBox3
        '
        Me.CheckBox3.AutoSize = True
        Me.CheckBox3.Checked = True
        Me.CheckBox3.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox3.Location = New System.Drawing.Point(476, 26)
        Me.CheckBox3.Name = "CheckBox3"
        Me.CheckBox3.Size = New System.Drawing.Size(81, 16)
        Me.CheckBox3.TabIndex = 29
        Me.CheckBox3.Text = "（後）を表示"
        Me.CheckBox3.UseVisualStyleBackColor = True
        '
        'KakushiKouhatsu
        '
        Me.KakushiKouhatsu.AutoSize = True
        Me.KakushiKouhatsu.Location = New System.Drawing.Point(22, 427)
        Me.KakushiKouhatsu.Name = "KakushiKouhatsu"
        Me.KakushiKouhatsu.Size = New System.Drawing.Size(50, 12)
        Me.KakushiKouhatsu.TabIndex = 31
        Me.KakushiKouhatsu.Text = "用途無し"
        '
        'ListBox1
        '
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.ItemHeight = 12
        Me.ListBox1.Location = New System.Drawing.Point(836, 53)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(82, 244)
        Me.ListBox1.TabIndex = 32
        Me.ListBox1.TabStop = False
        '
        'ListBox2
        '
        Me.ListBox2.FormattingEnabled = True
        Me.ListBox2.ItemHeight = 12
        Me.ListBox2.Location = New System.Drawing.Point(924, 53)
        Me.ListBox2.Name = "ListBox2"
        Me.ListBox2.Size = New System.Drawing.Size(122, 244)
        Me.ListBox2.TabIndex = 33
        Me.ListBox2.TabStop = False
        '
        'ListBox3
        '
        Me.ListBox3.FormattingEnabled = True
        Me.ListBox3.ItemHeight = 12
        Me.ListBox3.Location = New System.Drawing.Point(1043, 53)
        Me.ListBox3.Name = "ListBox3"
        Me.ListBox3.Size = New System.Drawing.Size(63, 244)
        Me.ListBox3.TabIndex = 34
        Me.ListBox3.TabStop = False
        '
        'CheckBox4
        '
        Me.CheckBox4.AutoSize = True
        Me.CheckBox4.Checked = True
        Me.CheckBox4.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox4.Location = New System.Drawing.Point(558, 26)
        Me.CheckBox4.Name = "CheckBox4"
        Me.CheckBox4.Size = New System.Drawing.Size(93, 16)
        Me.CheckBox4.TabIndex = 35
        Me.CheckBox4.Text = "中止を非表示"
        Me.CheckBox4.UseVisualStyleBackColor = True
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.クリアToolStripMenuItem1})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip2"
        Me.ContextMenuStrip2.Size = New System.Drawing.Size(101, 26)
        '
        'クリアToolStripMenuItem1
        '
        Me.クリアToolStripMenuItem1.Name = "クリアToolStripMenuItem1"
        Me.クリアToolStripMenuItem1.Size = New System.Drawing.Size(100, 22)
        Me.クリアToolStripMenuItem1.Text = "クリア"
        '
        'ListBox4
        '
        Me.ListBox4.FormattingEnabled = True
        Me.ListBox4.ItemHeight = 12
        Me.ListBox4.Location = New System.Drawing.Point(1102, 53)
        Me.ListBox4.Name = "ListBox4"
        Me.ListBox4.Size = New System.Drawing.Size(52, 244)
        Me.ListBox4.TabIndex = 36
        Me.ListBox4.TabStop = False
        '
        'ListBox5
        '
        Me.ListBox5.FormattingEnabled = True
        Me.ListBox5.ItemHeight = 12
        Me.ListBox5.Location = New System.Drawing.Point(1160, 53)
        Me.ListBox5.Name = "ListBox5"
        Me.ListBox5.Size = New System.Drawing.Size(63, 244)
        Me.ListBox5.TabIndex = 37
        Me.ListBox5.TabStop = False
        '
        'ListBox6
        '
        Me.ListBox6.FormattingEnabled = True
        Me.ListBox6.HorizontalScrollbar = True
        Me.ListBox6.ItemHeight = 12
        Me.ListBox6.Location = New System.Drawing.Point(836, 318)
        Me.ListBox6.Name = "ListBox6"
        Me.ListBox6.Size = New System.Drawing.Size(211, 328)
        Me.ListBox6.TabIndex = 38
        Me.ListBox6.TabStop = False
        '
        'ListBox7
        '
        Me.ListBox7.FormattingEnabled = True
        Me.ListBox7.HorizontalScrollbar = True
        Me.ListBox7.ItemHeight = 12
        Me.ListBox7.Location = New System.Drawing.Point(1053, 318)
        Me.ListBox7.Name = "ListBox7"
        Me.ListBox7.Size = New System.Drawing.Size(200, 328)
        Me.ListBox7.TabIndex = 39
        Me.ListBox7.TabStop = False
        '
        'ListBox8
        '
        Me.ListBox8.FormattingEnabled = True
        Me.ListBox8.HorizontalScrollbar = True
        Me.ListBox8.ItemHeight = 12
        Me.ListBox8.Location = New System.Drawing.Point(1255, 318)
        Me.ListBox8.Name = "ListBox8"
        Me.ListBox8.Size = New System.Drawing.Size(77, 328)
        Me.ListBox8.TabIndex = 40
        Me.ListBox8.TabStop = False
        '
        'ListBox9
        '
        Me.ListBox9.FormattingEnabled = True
        Me.ListBox9.HorizontalScrollbar = True
        Me.ListBox9.ItemHeight = 12
        Me.ListBox9.Location = New System.Drawing.Point(1338, 318)
        Me.ListBox9.Name = "ListBox9"
        Me.ListBox9.Size = New System.Drawing.Size(77, 328)
        Me.ListBox9.TabIndex = 41
        Me.ListBox9.TabStop = False
        '
        'ListBox10
        '
        Me.ListBox10.FormattingEnabled = True
        Me.ListBox10.ItemHeight = 12
        Me.ListBox10.Location = New System.Drawing.Point(1225, 53)
        Me.ListBox10.Name = "ListBox10"
        Me.ListBox10.Size = New System.Drawing.Size(65, 244)
        Me.ListBox10.TabIndex = 42
        Me.ListBox10.TabStop = False
        '
        'ListBox11
        '
        Me.ListBox11.FormattingEnabled = True
        Me.ListBox11.ItemHeight = 12
        Me.ListBox11.Location = New System.Drawing.Point(1296, 53)
        Me.ListBox11.Name = "ListBox11"
        Me.ListBox11.Size = New System.Drawing.Size(97, 244)
        Me.ListBox11.TabIndex = 43
        Me.ListBox11.TabStop = False
        '
        'ListBox12
        '
        Me.ListBox12.FormattingEnabled = True
        Me.ListBox12.ItemHeight = 12
        Me.ListBox12.Location = New System.Drawing.Point(1390, 53)
        Me.ListBox12.Name = "ListBox12"
        Me.ListBox12.Size = New System.Drawing.Size(65, 244)
        Me.ListBox12.TabIndex = 44
        Me.ListBox12.TabStop = False
        '
        'ListBox13
        '
        Me.ListBox13.FormattingEnabled = True
        Me.ListBox13.ItemHeight = 12
        Me.ListBox13.Location = New System.Drawing.Point(1452, 53)
        Me.ListBox13.Name = "ListBox13"
        Me.ListBox13.Size = New System.Drawing.Size(62, 244)
        Me.ListBox13.TabIndex = 45
        Me.ListBox13.TabStop = False
        '
        'ListBox14
        '
        Me.ListBox14.FormattingEnabled = True
        Me.ListBox14.HorizontalScrollbar = True
        Me.ListBox14.ItemHeight = 12
        Me.ListBox14.Location = New System.Drawing.Point(1421, 318)
        Me.ListBox14.Name = "ListBox14"
        Me.ListBox14.Size = New System.Drawing.Size(61, 328)
        Me.ListBox14.TabIndex = 46
        Me.ListBox14.TabStop = False
        '
        'ListBox15
        '
        Me.ListBox15.FormattingEnabled = True
        Me.ListBox15.HorizontalScrollbar = True
        Me.ListBox15.ItemHeight = 12
        Me.ListBox15.Location = New System.Drawing.Point(1477, 318)
        Me.ListBox15.Name = "ListBox15"
        Me.ListBox15.Size = New System.Drawing.Size(65, 328)
        Me.ListBox15.TabIndex = 47
        Me.ListBox15.TabStop = False
        '
        'BarcordPrinter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(810, 392)
        Me.ContextMenuStrip = Me.ContextMenuStrip2
        Me.Controls.Add(Me.ListBox15)
        Me.Controls.Add(Me.ListBox14)
        Me.Controls.Add(Me.ListBox13)
        Me.Controls.Add(Me.ListBox12)
        Me.Controls.Add(Me.ListBox11)
        Me.Controls.Add(Me.ListBox9)
        Me.Controls.Add(Me.ListBox8)
        Me.Controls.Add(Me.ListBox10)
        Me.Controls.Add(Me.ListBox7)
        Me.Controls.Add(Me.ListBox6)
        Me.Controls.Add(Me.CheckBox4)
        Me.Controls.Add(Me.KakushiKouhatsu)
        Me.Controls.Add(Me.ListBox5)
        Me.Controls.Add(Me.ListBox4)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.CheckBox3)
        Me.Controls.Add(Me.CheckBox2)
        Me.Controls.Add(Me.ListBox3)
        Me.Controls.Add(Me.RadioButton3)
        Me.Controls.Add(Me.ListBox2)
        Me.Controls.Add(Me.RadioButton2)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Comment)
        Me.Controls.Add(Me.KakushiJan)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Oroshi)
        Me.Controls.Add(Me.Preview)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.JAN)
        Me.Controls.Add(Me.yakka)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.SerchText)
        Me.Controls.Add(Me.kikaku)
        Me.Controls.Add(Me.lstRecord)
        Me.Controls.Add(Me.Serch)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "BarcordPrinter"
        Me.Text = "医療用医薬品 発注カードメーカー"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ContextMenuStrip3.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ContextMenuStrip2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
