Imports OrderCardMaker

''' <summary>Dialog1 (バージョン情報), Form6 (発注先編集) and 手動作成で編集, from the main window's menus.</summary>
Public Class FormTests

    ''' <summary>
    ''' Reads Env/system.xml with the same Shift_JIS encoding the tests use to write it, through a
    ''' DataSet; the tests index row 0 of the first table and its named columns.
    ''' </summary>
    Private Shared Function ReadEnv() As DataTable
        Dim ds As New DataSet()
        Using sr As New StreamReader("Env/system.xml", Text.Encoding.GetEncoding("Shift_Jis"))
            ds.ReadXml(sr)
        End Using
        Return ds.Tables(0)
    End Function

    <Fact>
    Public Sub SupplierEditedInForm6ReachesTheListAndKeepsOtherColumns()
        Prepare()
        Dim f = MainForm()
        Try
            ' A shelf number stored under a YJ code, as the preview stores it.
            Dim env = ReadEnv()
            ' The added column and the BarLen value are not supplier fields, so the asserts after
            ' the dialog can show that saving from Form6 keeps columns it does not edit.
            env.Columns.Add("1149019F1560")
            env.Rows(0)("1149019F1560") = "A-12"
            env.Rows(0)("BarLen") = "150"
            ' The file is overwritten, not appended to, so the menu click below starts from this
            ' edited content.
            Using sw As New StreamWriter("Env/system.xml", False, Text.Encoding.GetEncoding("Shift_Jis"))
                env.DataSet.WriteXml(sw)
            End Using

            WithAnswers(Sub() f.発注先編集HToolStripMenuItem.PerformClick(),
                        Sub(d)
                            ' The stored value is checked before it is changed, so the later
                            ' asserts show a real edit.
                            Assert.Equal("京葉東和", d.Controls("Oroshi2").Text)
                            d.Controls("Oroshi2").Text = "新星薬品"
                            d.Controls("Oroshi20").Text = "末尾卸"
                            Click(d, "OK")
                        End Sub)
            ' Oroshi2 must land at index 1 and Oroshi20 last in the main form's list, so the list
            ' follows the field numbers in order.
            Dim items = f.Oroshi.Items.Cast(Of String)().ToList()
            Assert.Equal("新星薬品", items(1))
            Assert.Equal("末尾卸", items.Last())
            env = ReadEnv()
            Assert.Equal("A-12", env.Rows(0)("1149019F1560"))
            Assert.Equal("150", env.Rows(0)("BarLen"))
            Assert.Equal("アルフレッサ", env.Rows(0)("Oroshi1"))
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub CancelInForm6LeavesTheFileAsItWas()
        Prepare()
        Dim f = MainForm()
        Try
            ' A byte-for-byte snapshot: after キャンセル, even rewriting the same data in another
            ' layout would fail the comparison.
            Dim before = File.ReadAllBytes("Env/system.xml")
            WithAnswers(Sub() f.発注先編集HToolStripMenuItem.PerformClick(),
                        Sub(d)
                            d.Controls("Oroshi1").Text = "変更"
                            Click(d, "キャンセル")
                        End Sub)
            Assert.Equal(before, File.ReadAllBytes("Env/system.xml"))
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub VersionDialogShowsTheAssemblyVersion()
        Prepare()
        Dim f = MainForm()
        Try
            ' Passes when any collected text starts with the dialog's title and contains the
            ' version of the assembly that defines BarcordPrinter.
            Dim seen = WithAnswers(Sub() f.バージョン情報VToolStripMenuItem.PerformClick(), Sub(d) Click(d, "OK"))
            Dim version = GetType(BarcordPrinter).Assembly.GetName().Version.ToString()
            Assert.Contains(seen, Function(s) s.StartsWith("バージョン情報") AndAlso s.Contains(version))
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub EditByHandFillsPackageAsUnitAndMakerAsSeller()
        Prepare(False)
        MakeSampleMaster()
        Dim f = MainForm()
        Try
            Search(f, "ロキソニン")
            f.lstRecord.SelectedIndex = 0
            f.kikaku.SelectedIndex = 0
            Dim unit As String = Nothing, seller As String = Nothing
            WithAnswers(Sub() f.手動作成で編集ToolStripMenuItem.PerformClick(),
                        Sub(d)
                            ' Form3's boxes are read into locals before d.Close(), and the asserts
                            ' after the call check that the package went to TextBox5 and the maker
                            ' to TextBox6.
                            unit = Global.OrderCardMaker.My.MyProject.Forms.Form3.TextBox5.Text
                            seller = Global.OrderCardMaker.My.MyProject.Forms.Form3.TextBox6.Text
                            d.Close()
                        End Sub)
            Assert.Equal("10錠×10PTP", unit)
            Assert.Equal("第一三共", seller)
        Finally
            CloseMain()
        End Try
    End Sub

End Class
