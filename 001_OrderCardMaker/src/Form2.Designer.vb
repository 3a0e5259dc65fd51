<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form2))
        Me.Yakuname = New System.Windows.Forms.Label()
        Me.JAN_P = New System.Windows.Forms.Panel()
        Me.Print = New System.Windows.Forms.Button()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.Thattyuu = New System.Windows.Forms.Label()
        Me.TSeizou = New System.Windows.Forms.Label()
        Me.THousou = New System.Windows.Forms.Label()
        Me.PrintPreviewDialog1 = New System.Windows.Forms.PrintPreviewDialog()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.PageSetupDialog1 = New System.Windows.Forms.PageSetupDialog()
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog()
        Me.Yakka = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.JanLabel = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Comment = New System.Windows.Forms.Label()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Yakuname
        '
        Me.Yakuname.Font = New System.Drawing.Font("ＭＳ ゴシック", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Yakuname.Location = New System.Drawing.Point(27, 25)
        Me.Yakuname.Name = "Yakuname"
        Me.Yakuname.Size = New System.Drawing.Size(299, 40)
        Me.Yakuname.TabIndex = 0
        Me.Yakuname.UseCompatibleTextRendering = True
        '
        'JAN_P
        '
        Me.JAN_P.Location = New System.Drawing.Point(72, 129)
        Me.JAN_P.Name = "JAN_P"
        Me.JAN_P.Size = New System.Drawing.Size(200, 46)
        Me.JAN_P.TabIndex = 1
        '
        'Print
        '
        Me.Print.Location = New System.Drawing.Point(-1, -1)
        Me.Print.Name = "Print"
        Me.Print.Size = New System.Drawing.Size(75, 23)
        Me.Print.TabIndex = 2
        Me.Print.Text = "印刷する"
        Me.Print.UseVisualStyleBackColor = True
        '
        'PrintDocument1
        '
        '
        'Thattyuu
        '
        Me.Thattyuu.Font = New System.Drawing.Font("ＭＳ Ｐ明朝", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Thattyuu.Location = New System.Drawing.Point(218, 97)
        Me.Thattyuu.Name = "Thattyuu"
        Me.Thattyuu.Size = New System.Drawing.Size(105, 24)
        Me.Thattyuu.TabIndex = 3
        Me.Thattyuu.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.Thattyuu.UseCompatibleTextRendering = True
        '
        'TSeizou
        '
        Me.TSeizou.Font = New System.Drawing.Font("ＭＳ Ｐ明朝", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TSeizou.Location = New System.Drawing.Point(21, 97)
        Me.TSeizou.Name = "TSeizou"
        Me.TSeizou.Size = New System.Drawing.Size(197, 24)
        Me.TSeizou.TabIndex = 4
        Me.TSeizou.UseCompatibleTextRendering = True
        '
        'THousou
        '
        Me.THousou.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.THousou.AutoSize = True
        Me.THousou.Font = New System.Drawing.Font("ＭＳ Ｐ明朝", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.THousou.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.THousou.Location = New System.Drawing.Point(312, 197)
        Me.THousou.Name = "THousou"
        Me.THousou.Size = New System.Drawing.Size(0, 17)
        Me.THousou.TabIndex = 5
        Me.THousou.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.THousou.UseCompatibleTextRendering = True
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
        'ComboBox1
        '
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(84, 0)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(190, 20)
        Me.ComboBox1.TabIndex = 6
        '
        'PageSetupDialog1
        '
        '
        'PrintDialog1
        '
        Me.PrintDialog1.UseEXDialog = True
        '
        'Yakka
        '
        Me.Yakka.Font = New System.Drawing.Font("ＭＳ Ｐ明朝", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Yakka.Location = New System.Drawing.Point(10, 197)
        Me.Yakka.Name = "Yakka"
        Me.Yakka.Size = New System.Drawing.Size(93, 16)
        Me.Yakka.TabIndex = 7
        Me.Yakka.UseCompatibleTextRendering = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("ＭＳ Ｐ明朝", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(3, 167)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "R07 薬価"
        '
        'JanLabel
        '
        Me.JanLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.JanLabel.Location = New System.Drawing.Point(72, 176)
        Me.JanLabel.Name = "JanLabel"
        Me.JanLabel.Size = New System.Drawing.Size(200, 18)
        Me.JanLabel.TabIndex = 9
        Me.JanLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.JanLabel.UseCompatibleTextRendering = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(296, 0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(39, 23)
        Me.Button1.TabIndex = 10
        Me.Button1.Text = "設定"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(-1, 268)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(39, 23)
        Me.Button2.TabIndex = 11
        Me.Button2.Text = "Dst"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToOrderColumns = True
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(42, 225)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowTemplate.Height = 21
        Me.DataGridView1.Size = New System.Drawing.Size(284, 145)
        Me.DataGridView1.TabIndex = 12
        Me.DataGridView1.Tag = "261"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("ＭＳ Ｐ明朝", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label10.Location = New System.Drawing.Point(280, 137)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(42, 16)
        Me.Label10.TabIndex = 13
        Me.Label10.Text = "棚番"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("ＭＳ Ｐ明朝", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(276, 167)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(46, 16)
        Me.Label1.TabIndex = 14
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Comment
        '
        Me.Comment.Font = New System.Drawing.Font("ＭＳ Ｐ明朝", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Comment.Location = New System.Drawing.Point(27, 67)
        Me.Comment.Name = "Comment"
        Me.Comment.Size = New System.Drawing.Size(285, 14)
        Me.Comment.TabIndex = 15
        Me.Comment.UseCompatibleTextRendering = True
        '
        'Form2
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(338, 220)
        Me.Controls.Add(Me.Comment)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.JanLabel)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Yakka)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.THousou)
        Me.Controls.Add(Me.TSeizou)
        Me.Controls.Add(Me.Thattyuu)
        Me.Controls.Add(Me.Print)
        Me.Controls.Add(Me.JAN_P)
        Me.Controls.Add(Me.Yakuname)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form2"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "プレビュー"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Yakuname As Label
    Friend WithEvents JAN_P As Panel
    Friend WithEvents Print As Button
    Friend WithEvents PrintDocument1 As Printing.PrintDocument
    Friend WithEvents Thattyuu As Label
    Friend WithEvents TSeizou As Label
    Friend WithEvents THousou As Label
    Friend WithEvents PrintPreviewDialog1 As PrintPreviewDialog
    Friend WithEvents PageSetupDialog1 As PageSetupDialog
    Friend WithEvents PrintDialog1 As PrintDialog
    Friend WithEvents Yakka As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents JanLabel As Label
    Friend WithEvents ComboBox1 As ComboBox
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents Label10 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents Comment As Label
End Class
