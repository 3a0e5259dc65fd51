Imports OrderCardMaker

''' <summary>The drug master through the Jet stand-in: MDB作成, Form4's y_.mdb, the search, start-up validation.</summary>
Public Class JetTests

    <Fact>
    Public Sub MdbCreationBuildsTheMasterAndListsTheBadRow()
        Prepare()
        ' With the era file deleted first, the era offered at the end can only be the one entered
        ' in this run.
        Dim eraFile = Path.Combine(Application.StartupPath, "Env", "YakkaEra.txt")
        If File.Exists(eraFile) Then File.Delete(eraFile)
        Dim seen = MakeSampleMaster(again:=True)
        Assert.Contains(seen, Function(s) s.StartsWith("エラー行の一覧") AndAlso s.Contains("プラビックス錠７５ｍｇ ｜ 薬価=不明"))
        Assert.Contains(seen, Function(s) s.Contains("MDB 作成が完了しました。"))
        ' The sample gives 15 rows in y; the row whose price is unknown is still in y with a NULL
        ' 薬価 and is the only row of y_error.
        Assert.Equal(15L, Scalar("SELECT COUNT(*) FROM y"))
        Assert.Equal(DBNull.Value, Scalar("SELECT 薬価 FROM y WHERE 販売名 = 'プラビックス錠７５ｍｇ'"))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM y_error"))
        Assert.Equal("R07", Scalar("SELECT 値 FROM meta WHERE キー = 'YakkaEra'"))
        ' The compacted copy must not be left behind after creation.
        Assert.False(File.Exists("y_compact.mdb"))
        ' The era entered is offered the next time.
        Dim offered As String = Nothing
        Dim f5 = Global.OrderCardMaker.My.MyProject.Forms.Form5
        f5.Show()
        WithAnswers(Sub() f5.Button1.PerformClick(),
                    Fill(Path.GetFullPath("MEDIS_sample.csv"), "Open"),
                    Sub(f)
                        ' The first TextBox of the era dialog holds the value offered as its
                        ' default.
                        offered = Descendants(f).OfType(Of TextBox)().First().Text
                        Click(f, "OK")
                    End Sub, Dismiss, Dismiss)
        f5.Close()
        Assert.Equal("R07", offered)
    End Sub

    <Fact>
    Public Sub SearchFindsDrugsByNameReadingNumberAndWords()
        Prepare(False)
        MakeSampleMaster()
        Dim f = MainForm()
        Try
            ' Results come back in this order; the "ロキソ サワイ" search below shows that
            ' space-separated words must all match, narrowing two names to one.
            Assert.Equal({"ロキソニン錠６０ｍｇ", "（後)ロキソプロフェンＮａ錠６０ｍｇ「サワイ」"}, Search(f, "ロキソ"))
            f.lstRecord.SelectedIndex = 0
            ' Selecting the first result gives three entries in kikaku, and the price is shown
            ' with two decimals and its unit, as in "10.10/錠".
            Assert.Equal(3, f.kikaku.Items.Count)
            Assert.Equal("10.10/錠", f.yakka.Text)
            Assert.Equal({"（後)ロキソプロフェンＮａ錠６０ｍｇ「サワイ」"}, Search(f, "ロキソ サワイ"))
            Assert.Contains("ツムラ葛根湯エキス顆粒（医療用）", Search(f, "1"))
            Assert.Equal({"ツムラ葛根湯エキス顆粒（医療用）"}, Search(f, "かっこん"))
            Assert.Equal({"（後)ｱｾﾄｱﾐﾉﾌｪﾝ錠200mg｢ﾃﾞｼﾞﾀﾙ｣"}, Search(f, "ｱｾﾄ"))
            ' CheckBox2 changes which names a search matches; it is cleared again so the rest of
            ' the test searches as before.
            f.CheckBox2.Checked = True
            Assert.Equal({"カロナール錠２００"}, Search(f, "アセトアミノフェン"))
            f.CheckBox2.Checked = False
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub CheckBoxesChooseEnifGenericMarkAndDiscontinued()
        Prepare(False)
        MakeSampleMaster()
        Dim f = MainForm()
        Try
            Search(f, "ムコスタ")
            f.lstRecord.SelectedIndex = 0
            ' Unchecked, one entry for the first result; with CheckBox1 checked the same search
            ' gives two.
            Assert.Equal(1, f.kikaku.Items.Count)
            f.CheckBox1.Checked = True
            Search(f, "ムコスタ")
            f.lstRecord.SelectedIndex = 0
            Assert.Equal(2, f.kikaku.Items.Count)
            Assert.Contains("（後)ロキソプロフェンＮａ錠６０ｍｇ「サワイ」", Search(f, "ロキソ"))
            ' Unchecking CheckBox3 drops the "（後)" mark from the name; unchecking CheckBox4 turns
            ' an empty search into one that lists the discontinued drug under a "[中止]" prefix.
            f.CheckBox3.Checked = False
            Assert.Contains("ロキソプロフェンＮａ錠６０ｍｇ「サワイ」", Search(f, "ロキソ"))
            Assert.Empty(Search(f, "カプトリル"))
            f.CheckBox4.Checked = False
            Assert.Equal({"[中止]カプトリル錠１２．５ｍｇ"}, Search(f, "カプトリル"))
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub TransitionalDrugRowIsRed()
        Prepare(False)
        MakeSampleMaster()
        Dim f = MainForm()
        Try
            Assert.Equal({"[経]アダラート錠１０ｍｇ"}, Search(f, "アダラート"))
            ' Clearing the selection keeps the highlight colour from covering the row's red text.
            f.lstRecord.ClearSelected()
            Using bmp As New Bitmap(f.lstRecord.Width, f.lstRecord.Height)
                f.lstRecord.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                ' Each index i is the pixel at x = i Mod width, y = i \ width, so the scan covers
                ' the top 12 pixel rows of the list's image.
                Assert.Contains(Enumerable.Range(0, bmp.Width * 12), Function(i) IsRed(bmp.GetPixel(i Mod bmp.Width, i \ bmp.Width)))
            End Using
        Finally
            CloseMain()
        End Try
    End Sub

    Private Shared Function IsRed(c As Color) As Boolean
        Return c.R > 150 AndAlso c.G < 100 AndAlso c.B < 100
    End Function

    <Fact>
    Public Sub StartUpValidationAcceptsAGoodMasterOnly()
        Prepare(False)
        MakeSampleMaster()
        Dim f = MainForm()
        Try
            Assert.True(Invoke(f, "ValidateYMaster", Path.GetFullPath("y.mdb")))
            ' broken.mdb is 8192 copies of one byte value, and small.mdb is only the first 2048
            ' bytes of a good y.mdb; both must be rejected.
            File.WriteAllBytes("broken.mdb", Enumerable.Repeat(CByte(7), 8192).ToArray())
            Assert.False(Invoke(f, "ValidateYMaster", Path.GetFullPath("broken.mdb")))
            File.WriteAllBytes("small.mdb", File.ReadAllBytes("y.mdb").Take(2048).ToArray())
            Assert.False(Invoke(f, "ValidateYMaster", Path.GetFullPath("small.mdb")))
        Finally
            CloseMain()
        End Try
    End Sub

    Private Shared ReadOnly ShiftJis As Text.Encoding = Text.Encoding.GetEncoding("Shift_Jis")

    ''' <summary>
    ''' The sample master in the layout of MEDIS's HOT code file (its first 24 columns), and a price
    ''' file without a header line: each price code in column 31 and its price in column 11.
    ''' </summary>
    Private Shared Function HotAndPriceFiles() As String()
        Dim dir = Path.GetFullPath("form4")
        Directory.CreateDirectory(dir)
        ' The first line is kept in MEDIS.TXT but skipped for prices; a row is priced only when
        ' column 6 is non-empty and column 24 is numeric.
        Dim rows = File.ReadAllLines("MEDIS_sample.csv", ShiftJis).Select(Function(l) l.Split(","c)).ToList()
        File.WriteAllLines(Path.Combine(dir, "MEDIS.TXT"), rows.Select(Function(r) String.Join(",", r.Take(24))), ShiftJis)
        Dim priced = rows.Skip(1).Where(Function(r) r(6) <> "" AndAlso IsNumeric(r(24))).GroupBy(Function(r) r(6))
        ' Each price-file line has 32 fields, all "x" except the price at 11 and the code at 31,
        ' so a code K priced 10.1 gives "x,…,x,10.1,x,…,x,K"; grouping writes each code once with
        ' its first row's price.
        File.WriteAllLines(Path.Combine(dir, "y.csv"), priced.Select(Function(g) String.Join(",", Enumerable.Range(0, 32).Select(Function(i) If(i = 11, g.First()(24), If(i = 31, g.Key, "x"))))), ShiftJis)
        Return {Path.Combine(dir, "MEDIS.TXT"), Path.Combine(dir, "y.csv")}
    End Function

    <Fact>
    Public Sub MdbCreationFromAFileOfAnotherLayoutStopsWithAMessage()
        Prepare()
        Dim f5 = Global.OrderCardMaker.My.MyProject.Forms.Form5
        f5.Show()
        Try
            ' The HOT-layout file offered to Form5 must end with the failure message and never the
            ' completion message.
            Dim seen = WithAnswers(Sub() f5.Button1.PerformClick(), Fill(HotAndPriceFiles()(0), "Open"), Fill("R07", "OK"), Dismiss)
            Assert.Contains(seen, Function(s) s.StartsWith("エラー") AndAlso s.Contains("MDB 作成に失敗しました。"))
            Assert.DoesNotContain(seen, Function(s) s.Contains("MDB 作成が完了しました。"))
        Finally
            f5.Close()
            ' MakeSampleMaster runs again in Finally, whether or not the asserts pass.
            MakeSampleMaster(again:=True)
        End Try
    End Sub

    ''' <summary>Form4: the prices matched onto the HOT code file's rows go into y_.mdb and both grids.</summary>
    <Fact>
    Public Sub Form4WritesTheMatchedPricesIntoTheNewDatabase()
        Prepare()
        Dim files = HotAndPriceFiles()
        Dim f4 = Global.OrderCardMaker.My.MyProject.Forms.Form4
        f4.Show()
        Try
            ' Cancelling either file dialog stops the run before anything is made.
            If File.Exists("y_.mdb") Then File.Delete("y_.mdb")
            WithAnswers(Sub() f4.Button1.PerformClick(), Dismiss)
            WithAnswers(Sub() f4.Button1.PerformClick(), Fill(files(0), "Open"), Dismiss)
            Assert.False(File.Exists("y_.mdb"))
            Assert.True(f4.Button1.Enabled)

            WithAnswers(Sub() f4.Button1.PerformClick(), Fill(files(0), "Open"), Fill(files(1), "Open"))
            Assert.Equal(15L, Scalar("SELECT COUNT(*) FROM y", "y_.mdb"))
            ' y's 薬価 column is an Integer.
            Assert.Equal(10L, Scalar("SELECT 薬価 FROM y WHERE ＪＡＮコード = '4987123000031'", "y_.mdb"))
            Assert.Equal("ロキソニン錠６０ｍｇ", Scalar("SELECT 販売名 FROM y WHERE ＪＡＮコード = '4987123000031'", "y_.mdb"))
            Dim drugs = CType(f4.DataGridView1.DataSource, DataTable)
            Assert.Equal(15, drugs.Rows.Count)
            Assert.Equal("10.1", drugs.Rows(2)("薬価"))
            Assert.Equal(9, CType(f4.DataGridView2.DataSource, DataTable).Rows.Count)
        Finally
            f4.Button2.PerformClick()
            ' Waits up to five seconds, pumping messages every 20 ms, for Button1 to be enabled
            ' again before closing; the loop gives up when the time is over.
            Dim until = DateTime.Now.AddSeconds(5)
            While Not f4.Button1.Enabled AndAlso DateTime.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
            f4.Close()
        End Try
    End Sub

End Class
