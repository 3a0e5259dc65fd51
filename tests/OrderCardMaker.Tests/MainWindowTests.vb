Imports OrderCardMaker

''' <summary>The main window's jobs that rest on a search of the sample master.</summary>
Public Class MainWindowTests

    ''' <summary>
    ''' Prepare and MakeSampleMaster both run before MainForm, so every test that starts here gets
    ''' its window only after both have run. PmdaTests and PrintTests also start their windows
    ''' through this function.
    ''' </summary>
    Friend Shared Function Start() As BarcordPrinter
        Prepare()
        MakeSampleMaster()
        Return MainForm()
    End Function

    <Fact>
    Public Sub ChoosingADrugShowsPackagesPriceShelfBarcodeAndTooltip()
        Dim f = Start()
        Try
            Choose(f, "ロキソニン")
            ' The chosen drug lists three packages in kikaku, and package 0 is selected, so the
            ' fields checked next describe that package until SelectedIndex changes.
            Assert.Equal(3, f.kikaku.Items.Count)
            Assert.Equal(0, f.kikaku.SelectedIndex)
            ' Each package entry begins with its 13-digit code and also holds its packing text.
            ' The GTIN-14 test expects the same entry to begin with a 14-digit code instead.
            Assert.StartsWith("4987123000017", f.kikaku.Items(0).ToString())
            Assert.Contains("10錠×10PTP", f.kikaku.Items(0).ToString())
            ' yakka shows the price followed by a slash and the unit, as in 10.10/錠.
            Assert.Equal("10.10/錠", f.yakka.Text)
            Assert.True(f.Label4.Visible)
            ' Jancode is a private field read through Field. It follows the selected package:
            ' index 2 gives 4987123000031.
            Assert.Equal("4987123000017", Field(f, "Jancode"))
            f.kikaku.SelectedIndex = 2
            Assert.Equal("4987123000031", Field(f, "Jancode"))

            ' The mouse handler is invoked directly, and the tooltip is read from the ToolTipText
            ' field rather than from a shown tooltip.
            Invoke(f, "lstRecord_MouseMove", f.lstRecord, New MouseEventArgs(MouseButtons.None, 0, 5, 5, 0))
            Dim tip = CStr(Field(f, "ToolTipText"))
            Assert.Contains("個別医薬品コード：1149019F1560", tip)
            ' At first the tooltip has no 旧薬価 line. The two menu items clicked next add the 旧薬価
            ' and レセプト電算コード lines.
            Assert.DoesNotContain("旧薬価", tip)
            f.旧薬価をチップメニューに表示ToolStripMenuItem.PerformClick()
            f.レセプト電算コードをツールチップに表示ToolStripMenuItem.PerformClick()
            ' A second move rebuilds the tooltip after the two menu clicks, and it now holds both
            ' extra lines for the same drug.
            Invoke(f, "lstRecord_MouseMove", f.lstRecord, New MouseEventArgs(MouseButtons.None, 0, 6, 6, 0))
            tip = CStr(Field(f, "ToolTipText"))
            Assert.Contains("旧薬価：10.40/錠", tip)
            Assert.Contains("レセプト電算コード：620098801", tip)
        Finally
            ' CloseMain is in Finally, so a failed assertion still closes the window before the
            ' next test opens one.
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub CopyItemsPutTheValueOnTheClipboardOrSayThereIsNone()
        Dim f = Start()
        Try
            ' Choose is given 1 here. The values below belong to a different product from the one
            ' the plain ロキソニン search gives.
            Choose(f, "ロキソ", 1)
            Dim copies As New List(Of (ToolStripMenuItem, String)) From {
                (f.医薬品名称をコピーToolStripMenuItem, "ロキソプロフェンＮａ錠６０ｍｇ「サワイ」"),
                (f.一般名をコピーToolStripMenuItem, "ロキソプロフェンナトリウム水和物"),
                (f.薬価をコピーToolStripMenuItem, "5.70"),
                (f.YJコードをコピーToolStripMenuItem, "1149019F1609"),
                (f.薬価基準収載医薬品コードをコピーToolStripMenuItem, "1149019F1609"),
                (f.旧薬価をコピーToolStripMenuItem, "6.10"),
                (f.レセプト電算コードをコピーToolStripMenuItem, "621981901")}
            ' The clipboard is cleared before each click, so the text compared is the one that
            ' item just put there and not one left by the item before it.
            For Each c In copies
                Clipboard.Clear()
                c.Item1.PerformClick()
                Assert.Equal(c.Item2, Clipboard.GetText())
            Next
            Clipboard.Clear()
            ' Double-clicking the drug list copies the generic name, the same value that 一般名をコピー
            ' copies.
            Invoke(f, "lstRecord_DoubleClick", f.lstRecord, EventArgs.Empty)
            Assert.Equal("ロキソプロフェンナトリウム水和物", Clipboard.GetText())

            ' A missing value gives a message on ToolTip1 instead of a copy. In the sample master,
            ' 白色ワセリン has no YJ code and プラビックス has no price.
            Choose(f, "白色ワセリン")
            f.YJコードをコピーToolStripMenuItem.PerformClick()
            Assert.Equal("YJコードの情報はありません。", TipText(f.ToolTip1))
            Choose(f, "プラビックス")
            f.薬価をコピーToolStripMenuItem.PerformClick()
            Assert.Equal("薬価の情報はありません。", TipText(f.ToolTip1))
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub GenericNameSearchFromTheDrugMenu()
        Dim f = Start()
        Try
            Choose(f, "カロナール")
            ' The menu search turns on CheckBox2, puts the generic name into SerchText and lists
            ' the single drug in the sample master that has that generic name.
            f.一般名で検索ToolStripMenuItem.PerformClick()
            Assert.True(f.CheckBox2.Checked)
            Assert.Equal("アセトアミノフェン", f.SerchText.Text)
            Assert.Equal({"カロナール錠２００"}, f.lstRecord.Items.Cast(Of String)().ToArray())
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub Gtin14ModeSwitchesCodesAndIsKeptAcrossStarts()
        Dim f = Start()
        Choose(f, "ロキソニン")
        f.GTIN14表示ToolStripMenuItem.PerformClick()
        ' In GTIN-14 mode the code gains a leading 1 and a recomputed check digit, so
        ' 4987123000017 becomes 14987123000014.
        Assert.StartsWith("14987123000014", f.kikaku.Items(0).ToString())
        Assert.Equal("14987123000014", Field(f, "Jancode"))
        ' The mode is written to the settings at once, under BarcodeMode. That saved value is what
        ' the second window reads back.
        Assert.Equal("GTIN14", EnvValue("BarcodeMode"))
        CloseMain()

        ' A new window over the same settings starts with the GTIN-14 item already checked.
        f = MainForm()
        Try
            Assert.True(f.GTIN14表示ToolStripMenuItem.Checked)
            Choose(f, "ロキソニン")
            f.JANコードに変更ToolStripMenuItem.PerformClick()
            Assert.StartsWith("4987123000017", f.kikaku.Items(0).ToString())
            Assert.Equal("JAN13", EnvValue("BarcodeMode"))
        Finally
            CloseMain()
        End Try
        ' This check runs after CloseMain: closing the window leaves JAN13 in the settings, so
        ' later tests start in 13-digit mode.
        Assert.Equal("JAN13", EnvValue("BarcodeMode"))
    End Sub

    <Fact>
    Public Sub PreviewShowsTheCardAndSavesShelfAndBarWidth()
        Dim f = Start()
        Try
            ' With no drug chosen, the preview shows only this message, which Dismiss answers.
            ' WithAnswers returns the texts of the windows it answered.
            Assert.Contains(WithAnswers(Sub() f.Preview.PerformClick(), Dismiss), Function(s) s.Contains("製品を指定して下さい。"))
            Choose(f, "ロキソプロフェンＮａ")
            ' With RadioButton2 set, the card checks below expect the name to be prefixed with （後)
            ' and drawn in red.
            f.RadioButton2.Checked = True
            f.Oroshi.Text = "スズケン"
            f.TextBox1.Text = "C-1"
            ' The card width and the saved BarLen both come out as 200, not the 250 that was
            ' typed.
            f.TextBox2.Text = "250"
            f.Comment.Text = "至急"
            Dim card As Form2 = Nothing
            ' The answer keeps the Form2 that the preview opened and then closes it, so the card's
            ' controls can be read after WithAnswers returns.
            Dim seen = WithAnswers(Sub() f.Preview.PerformClick(), Sub(d)
                                                                      card = CType(d, Form2)
                                                                      d.Close()
                                                                  End Sub)
            Assert.Equal("（後)ロキソプロフェンＮａ錠６０ｍｇ「サワイ」", card.Yakuname.Text)
            Assert.Equal(Color.Red.ToArgb(), card.Yakuname.ForeColor.ToArgb())
            Assert.Equal(12.0F, card.Yakuname.Font.Size)
            Assert.Equal("沢井製薬", card.TSeizou.Text)
            Assert.Equal("スズケン", card.Thattyuu.Text)
            Assert.Equal("10錠×10PTP", card.THousou.Text)
            Assert.Equal("5.70/錠", card.Yakka.Text)
            Assert.Equal("4987654000111", card.JanLabel.Text)
            Assert.Equal("C-1", card.Label1.Text)
            Assert.Equal("至急", card.Comment.Text)
            Assert.Equal("R07 薬価", card.Label2.Text)
            Assert.Equal(200, card.JAN_P.Width)
            Assert.Equal("200", EnvValue("BarLen"))
            ' The shelf text is saved with the drug's YJ code, 1149019F1609, as its key.
            Assert.Equal("C-1", EnvValue("1149019F1609"))

            Choose(f, "白色ワセリン")
            f.GTIN14表示ToolStripMenuItem.PerformClick()
            ' A typed 50 is saved as 100, while 250 gave 200, so in these two cases the width ends
            ' up between 100 and 200.
            f.TextBox2.Text = "50"
            WithAnswers(Sub() f.Preview.PerformClick(), Sub(d)
                                                            card = CType(d, Form2)
                                                            d.Close()
                                                        End Sub)
            ' 白色ワセリン has no package code, so the card shows a text in place of the number.
            Assert.Equal("GTIN情報無し", card.JanLabel.Text)
            Assert.Equal(16.0F, card.Yakuname.Font.Size)
            Assert.Equal("100", EnvValue("BarLen"))
            ' The mode is switched back before closing, because the saved BarcodeMode outlives the
            ' window.
            f.JANコードに変更ToolStripMenuItem.PerformClick()
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub ManualCardChecksTheCodeBeforeThePreview()
        Dim f = Start()
        Try
            ' Form3 is the My.Forms default instance, so the test fills in the same form that the
            ' menu item opens.
            Dim form3 = Global.OrderCardMaker.My.MyProject.Forms.Form3
            Dim tryCode = Function(code As String) As List(Of String)
                              ' Each try opens the manual dialog, fills in a name and a code,
                              ' presses Preview and closes the dialog. The three Dismiss answers
                              ' cover whichever message and preview windows follow.
                              Return WithAnswers(Sub() f.手動作成ToolStripMenuItem.PerformClick(),
                                                 Sub(d)
                                                     form3.TextBox1.Text = "手書き薬"
                                                     form3.TextBox2.Text = code
                                                     form3.Preview.PerformClick()
                                                     d.Close()
                                                 End Sub, Dismiss, Dismiss, Dismiss)
                          End Function
            ' 4987123000010 has a wrong last digit. The program reports the check digit and
            ' previews with the corrected 4987123000017.
            Dim seen = tryCode("4987123000010")
            Assert.Contains(seen, Function(s) s.Contains("チェックデジットが不正だったため"))
            Assert.Contains(seen, Function(s) s.StartsWith("プレビュー:") AndAlso s.Contains("手書き薬") AndAlso s.Contains("4987123000017"))
            ' A 12-digit code is refused for its length, and 49871230000A7 is refused for its
            ' letter.
            Assert.Contains(tryCode("498712300001"), Function(s) s.Contains("13桁で入力してください。"))
            Assert.Contains(tryCode("49871230000A7"), Function(s) s.Contains("数字以外の文字"))
            f.GTIN14表示ToolStripMenuItem.PerformClick()
            ' In GTIN-14 mode a 14-digit code must begin with 0 or 1, so a code beginning with 2
            ' is refused.
            Assert.Contains(tryCode("24987123000018"), Function(s) s.Contains("先頭が0または1"))
            f.JANコードに変更ToolStripMenuItem.PerformClick()
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub ClearEmptiesEverythingFromEachMenu()
        Dim f = Start()
        Try
            ' Each pass fills the form again before clicking, so every clear item starts from the
            ' same filled state.
            For Each item In {f.クリアCToolStripMenuItem1, f.クリアToolStripMenuItem, f.クリアToolStripMenuItem2}
                Choose(f, "ロキソ")
                f.CheckBox1.Checked = True
                f.CheckBox3.Checked = False
                f.Comment.Text = "x"
                item.PerformClick()
                Assert.Equal("", f.SerchText.Text)
                Assert.Empty(f.lstRecord.Items)
                Assert.Empty(f.kikaku.Items)
                Assert.Equal("", f.yakka.Text)
                ' After a clear, Jancode holds thirteen zeros.
                Assert.Equal("0000000000000", Field(f, "Jancode"))
                ' The check boxes are reset whatever their earlier state: CheckBox1 off and
                ' CheckBox3 on.
                Assert.False(f.CheckBox1.Checked)
                Assert.True(f.CheckBox3.Checked)
                Assert.Equal("", f.Comment.Text)
            Next
        Finally
            CloseMain()
        End Try
    End Sub

End Class
