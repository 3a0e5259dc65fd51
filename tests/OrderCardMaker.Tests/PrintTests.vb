Imports System.Text.RegularExpressions
Imports OrderCardMaker

''' <summary>
''' Printing from the preview to the stand-in printer CardPrinter (stubs/printer_setup.sh), whose
''' jobs land as PostScript in the folder that STANDIN_CARDS names (.ci/run exports it). Ghostscript
''' reads a card back: its text, and the barcode image drawn at 200 dpi.
''' </summary>
Public Class PrintTests

    Private Shared ReadOnly Cards As String = Environment.GetEnvironmentVariable("STANDIN_CARDS")

    ''' <summary>Opens the preview and runs withCard on it; returns the job that 印刷する sends, if printed.</summary>
    Private Shared Function Preview(f As BarcordPrinter, withCard As Action(Of Form2), ParamArray dialogs As Action(Of Form)()) As String
        Dim before = Directory.GetFiles(Cards, "job-*.ps"), printed = False
        Dim answer As Action(Of Form) = Sub(d)
                                            ' The card is captured from the screen: let X map and paint the new window first.
                                            For i = 1 To 20
                                                Application.DoEvents()
                                                Threading.Thread.Sleep(25)
                                            Next
                                            d.Refresh()
                                            Dim capture = Field(d, "bitImg")
                                            withCard(CType(d, Form2))
                                            printed = Field(d, "bitImg") IsNot capture
                                            If d.Visible Then d.Close()
                                        End Sub
        WithAnswers(Sub() f.Preview.PerformClick(), {answer}.Concat(dialogs).ToArray())
        Dim until = DateTime.Now.AddSeconds(20)
        While printed AndAlso Not Directory.GetFiles(Cards, "job-*.ps").Except(before).Any() AndAlso DateTime.Now < until
            Threading.Thread.Sleep(250)
        End While
        Return Directory.GetFiles(Cards, "job-*.ps").Except(before).SingleOrDefault()
    End Function

    Private Shared Function Ghostscript(args As String) As String
        Dim p = Process.Start(New ProcessStartInfo("gs", "-q -dNOPAUSE -dBATCH " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    ''' <summary>Where the barcode image's top left corner lands on the page, in points.</summary>
    Private Shared Function BarcodeAt(job As String) As PointF
        Dim m = Regex.Match(File.ReadAllText(job), "\[ ([\d.]+) 0 0 -([\d.]+) ([\d.]+) ([\d.]+) \] concat[^<]*<<\s+/ImageType 1\s+/Width 200\s+/Height 46")
        Assert.True(m.Success, "no 200x46 barcode image on the card")
        Return New PointF(CSng(m.Groups(3).Value), CSng(m.Groups(4).Value) - CSng(m.Groups(2).Value))
    End Function

    ''' <summary>
    ''' The bars that cross a line near the foot of the barcode image (the maker's name reaches into
    ''' its upper part under Mono), with the card drawn at 200 dpi.
    ''' </summary>
    Private Shared Function Bars(job As String) As Integer
        Dim png = job & ".png", at = BarcodeAt(job)
        Ghostscript("-sDEVICE=pnggray -r200 -o """ & png & """ """ & job & """")
        Using card As New Bitmap(png)
            Dim y = CInt((at.Y + 28) * 200 / 72), count = 0, dark = False
            For x = CInt(at.X * 200 / 72) To CInt((at.X + 144) * 200 / 72)
                Dim now = card.GetPixel(x, y).GetBrightness() < 0.5
                If now AndAlso Not dark Then count += 1
                dark = now
            Next
            Return count
        End Using
    End Function

    <Fact>
    Public Sub PrintSendsTheWholeCardToTheChosenPrinterAndRemembersIt()
        Dim f = MainWindowTests.Start()
        Try
            Choose(f, "ロキソプロフェンＮａ")
            f.RadioButton2.Checked = True
            f.Oroshi.Text = "スズケン"
            f.TextBox1.Text = "C-1"
            f.Comment.Text = "至急"
            Dim job = Preview(f, Sub(card)
                                     card.ComboBox1.Text = "CardPrinter"
                                     card.Print.PerformClick()
                                 End Sub)
            Assert.NotNull(job)
            ' A name over 17 characters goes on to a second line.
            Dim text = Ghostscript("-sDEVICE=txtwrite -o - """ & job & """")
            For Each part In {"ロキソプロフェンＮａ錠６０ｍ" & vbCrLf, "ｇ「サワイ」", "沢井製薬", "スズケン", "×10PTP", "5.70/", "4987654000111", "C-1", "至急", "R07 薬価"}
                Assert.Contains(part, text)
            Next
            ' The name alone is red: the PostScript sets red once, for it.
            Assert.Single(Regex.Matches(File.ReadAllText(job), "\b1 0 0 rg\b"))
            ' An EAN-13 has 30 bars.
            Assert.Equal(30, Bars(job))
            Assert.Equal("CardPrinter", EnvValue("Printer"))

            Dim chosen As String = Nothing
            Preview(f, Sub(card) chosen = card.ComboBox1.Text)
            Assert.Equal("CardPrinter", chosen)
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub SettingsMoveTheNextCardCancelKeepsThemAndDstShowsThem()
        Dim f = MainWindowTests.Start()
        Try
            Choose(f, "ロキソニン")
            Dim first = BarcodeAt(Preview(f, Sub(card) card.Print.PerformClick()))

            Dim setOffsets = Function(x As Integer, y As Integer, button As String) As Action(Of Form)
                                 Return Sub(d)
                                            CType(Field(d, "nudX"), NumericUpDown).Value = x
                                            CType(Field(d, "nudY"), NumericUpDown).Value = y
                                            Click(d, button)
                                        End Sub
                             End Function
            Dim grid As DataTable = Nothing
            Dim moved = BarcodeAt(Preview(f, Sub(card)
                                                 card.Button1.PerformClick()
                                                 card.Button1.PerformClick()
                                                 card.Button2.PerformClick()
                                                 grid = CType(card.DataGridView1.DataSource, DataTable)
                                                 card.Print.PerformClick()
                                             End Sub, setOffsets(30, 20, "OK"), setOffsets(99, 99, "キャンセル")))
            Assert.Equal("30", EnvValue("X"))
            Assert.Equal("20", EnvValue("Y"))
            Assert.Equal({"30", "20", "CardPrinter"}, {grid.Rows(0)("X"), grid.Rows(0)("Y"), grid.Rows(0)("Printer")})
            ' One offset unit is 1/100 inch.
            Assert.Equal(30 * 0.72, moved.X - first.X, 1)
            Assert.Equal(20 * 0.72, moved.Y - first.Y, 1)
        Finally
            CloseMain()
        End Try
    End Sub

End Class
