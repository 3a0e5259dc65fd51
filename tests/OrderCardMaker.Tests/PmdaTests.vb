Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports OrderCardMaker

''' <summary>
''' 添付文書 and インタビューフォーム from the menus, against the stand-in www.pmda.go.jp of
''' stubs/standin_server.py (STANDIN_STATE, STANDIN_PROXY). Mono 6.8 starts no browser for a URL
''' (mono/mono#19836): each job ends with 「…を開けませんでした。」, and the URL it handed over is read
''' from Mono's process log ("Couldn't find executable &lt;url&gt;"), turned on in this process.
''' </summary>
Public Class PmdaTests

    ''' <summary>
    ''' Run reads requests.log in this folder. Each line starts with a host, and its third
    ''' space-separated field is the path that was asked for.
    ''' </summary>
    Private Shared ReadOnly State As String = Environment.GetEnvironmentVariable("STANDIN_STATE")

    ''' <summary>
    ''' This is the shape of Mono's log handler. The message arrives as a native ANSI string, which
    ''' Marshal.PtrToStringAnsi turns into text.
    ''' </summary>
    Private Delegate Sub MonoLogCallback(domain As IntPtr, level As IntPtr, message As IntPtr, fatal As Integer, userData As IntPtr)
    ''' <summary>
    ''' The "__Internal" library name binds to functions of the running Mono runtime itself.
    ''' </summary>
    Private Declare Sub mono_trace_set_log_handler Lib "__Internal" (callback As MonoLogCallback, userData As IntPtr)
    Private Declare Sub mono_trace_set_mask_string Lib "__Internal" (value As String)
    Private Declare Sub mono_trace_set_level_string Lib "__Internal" (value As String)

    ''' <summary>
    ''' Holds the URLs that Mono failed to start as programs. The handler fills it and Run reads it,
    ''' under SyncLock because the callback and Run may be on different threads.
    ''' </summary>
    Private Shared ReadOnly Handed As New List(Of String)
    ''' <summary>
    ''' The delegate is kept in a Shared field so it stays referenced, and is not collected, while
    ''' native code still calls it.
    ''' </summary>
    Private Shared ReadOnly KeepHandler As MonoLogCallback =
        Sub(domain, level, message, fatal, userData)
            ' Only messages matching "Couldn't find executable" are kept, and the captured URL
            ' stops at the first whitespace.
            Dim m = Regex.Match(Marshal.PtrToStringAnsi(message), "Couldn't find executable (\S+)")
            If m.Success Then SyncLock Handed : Handed.Add(m.Groups(1).Value) : End SyncLock
        End Sub

    ''' <summary>
    ''' The handler and the io-layer-process mask are set once per process. Run raises the level to
    ''' debug only around each job and then puts it back to error.
    ''' </summary>
    Shared Sub New()
        mono_trace_set_log_handler(KeepHandler, IntPtr.Zero)
        mono_trace_set_mask_string("io-layer-process")
    End Sub

    Private Shared Function Start() As BarcordPrinter
        ' Setting DefaultWebProxy sends every later WebRequest in this process through
        ' STANDIN_PROXY, including the program's requests to PMDA.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy(Environment.GetEnvironmentVariable("STANDIN_PROXY"))
        Return MainWindowTests.Start()
    End Function

    Private Class Job
        Public Seen As List(Of String)
        Public Url As String
        Public Asked As String()
    End Class

    ''' <summary>
    ''' Clicks the menu item whose caption is given and waits for the job to end (the wait cursor goes),
    ''' answering its windows; returns what it showed, the URL it handed to the browser and the stand-in
    ''' pages it asked for.
    ''' </summary>
    Private Shared Function Run(f As BarcordPrinter, menu As ContextMenuStrip, caption As String, ParamArray answers As Action(Of Form)()) As Job
        ' First throws if no item has the given caption, so a renamed menu item makes the test
        ' fail here.
        Dim item = menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = caption)
        ' The log's line count before the click marks where this job's requests begin.
        Dim log = Path.Combine(State, "requests.log"), before = File.ReadAllLines(log).Length
        ' Handed is cleared so that SingleOrDefault below sees only this job's URLs. None gives
        ' Nothing, and more than one throws.
        Handed.Clear()
        mono_trace_set_level_string("debug")
        Dim job As New Job
        Try
            job.Seen = WithAnswers(Sub()
                                       item.PerformClick()
                                       Dim until = DateTime.Now.AddSeconds(30)
                                       ' The job lasts while the window shows the wait cursor.
                                       ' DoEvents lets it progress, and the loop gives up after 30
                                       ' seconds.
                                       While f.UseWaitCursor AndAlso DateTime.Now < until
                                           Application.DoEvents()
                                           Threading.Thread.Sleep(20)
                                       End While
                                   End Sub, answers)
        Finally
            ' Debug logging is turned off in Finally, so a failing job does not leave it on.
            mono_trace_set_level_string("error")
        End Try
        job.Url = Handed.SingleOrDefault()
        job.Asked = File.ReadAllLines(log).Skip(before).Where(Function(l) l.StartsWith("www.pmda.go.jp ")).
            Select(Function(l) l.Split(" "c)(2)).ToArray()
        Return job
    End Function

    <Fact>
    Public Sub PackageInsertOfAKnownGtinIsThePdfThatTheBookSearchGives()
        Dim f = Start()
        Try
            Choose(f, "ロキソニン")
            Dim job = Run(f, f.lstRecord.ContextMenuStrip, "PMDAで添付文書を表示", Dismiss)
            Assert.Equal("https://www.pmda.go.jp/PmdaSearch/iyakuDetail/ResultDataSetPDF/1149019F1560_1", job.Url)
            ' The book search uses the package's GTIN-14, 14987123000014 for the first package,
            ' and the PDF URL comes from its answer without any YJ search.
            Assert.Equal({"/PmdaSearch/bookSearch/01/14987123000014", "/PmdaSearch/iyakuDetail/ResultDataSetPDF/1149019F1560_1"}, job.Asked)
            Assert.Contains("添付文書PDFを開けませんでした。", job.Seen.Single())

            ' The package list's menu searches by the chosen package.
            f.kikaku.SelectedIndex = 1
            job = Run(f, f.kikaku.ContextMenuStrip, "PMDAで添付文書を表示", Dismiss)
            ' From kikaku the search uses the selected package: index 1 gives 14987123000021.
            Assert.Equal("/PmdaSearch/bookSearch/01/14987123000021", job.Asked.First())
            Assert.Equal("https://www.pmda.go.jp/PmdaSearch/iyakuDetail/ResultDataSetPDF/1149019F1560_1", job.Url)
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub PackageInsertFallsBackToTheYjCodeWhenTheBookSearchHasNoHit()
        Dim f = Start()
        Try
            Choose(f, "カロナール")
            Dim job = Run(f, f.lstRecord.ContextMenuStrip, "PMDAで添付文書を表示", Dismiss)
            ' When the book search has no hit, an rdSearch by the YJ code 1141007F1063 follows,
            ' and its _1 entry gives the PDF.
            Assert.Equal({"/PmdaSearch/bookSearch/01/14987111000217", "/PmdaSearch/rdSearch/02/1141007F1063?user=1"}, job.Asked)
            Assert.Equal("https://www.pmda.go.jp/PmdaSearch/iyakuDetail/ResultDataSetPDF/1141007F1063_1", job.Url)
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub ProductsSoldUnderTwoNamesAreChosenFromTheListOrCancelled()
        Dim f = Start()
        Try
            Choose(f, "アムロジン")
            Dim listed As String() = Nothing
            Dim chooseSecond As Action(Of Form) = Sub(d)
                                                      ' The choice window holds a single ListBox. Index 1
                                                      ' with 開く picks the second product.
                                                      Dim list = Descendants(d).OfType(Of ListBox)().Single()
                                                      listed = list.Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToArray()
                                                      list.SelectedIndex = 1
                                                      Click(d, "開く")
                                                  End Sub
            Dim job = Run(f, f.lstRecord.ContextMenuStrip, "PMDAで添付文書を表示", chooseSecond, Dismiss)
            Assert.Equal({"住友ファーマ / アムロジン錠５ｍｇ", "ヴィアトリス / ノルバスク錠５ｍｇ"}, listed)
            Assert.StartsWith("PMDA品目選択: ", job.Seen(0))
            Assert.Contains("添付文書PDFを開く品目を選択してください。", job.Seen(0))
            ' With two products under one YJ code, the detail pages _1 and _2 are both fetched
            ' before asking, and the chosen _2 gives the PDF.
            Assert.Equal({"/PmdaSearch/bookSearch/01/14987888000915", "/PmdaSearch/rdSearch/02/2171022F1024?user=1",
                          "/PmdaSearch/rdDetail/iyaku/2171022F1024_1?user=1", "/PmdaSearch/rdDetail/iyaku/2171022F1024_2?user=1"}, job.Asked)
            Assert.Equal("https://www.pmda.go.jp/PmdaSearch/iyakuDetail/ResultDataSetPDF/2171022F1024_2", job.Url)

            job = Run(f, f.lstRecord.ContextMenuStrip, "インタビューフォームを開く", chooseSecond, Dismiss)
            Assert.Equal("https://www.info.pmda.go.jp/go/interview/2171022F1024_2.pdf", job.Url)
            Assert.Contains("インタビューフォームを開けませんでした。", job.Seen(1))

            ' Cancelling the choice ends the job with no further window and no URL.
            job = Run(f, f.lstRecord.ContextMenuStrip, "インタビューフォームを開く", Sub(d) Click(d, "キャンセル"))
            Assert.Single(job.Seen)
            Assert.Null(job.Url)
        Finally
            CloseMain()
        End Try
    End Sub

    <Fact>
    Public Sub InterviewFormIsOpenedOrItsAbsenceIsTold()
        Dim f = Start()
        Try
            Choose(f, "ロキソニン")
            Dim job = Run(f, f.lstRecord.ContextMenuStrip, "インタビューフォームを開く", Dismiss)
            ' The interview form needs only the rdSearch; no book search is made for it.
            Assert.Equal({"/PmdaSearch/rdSearch/02/1149019F1560?user=1"}, job.Asked)
            Assert.Equal("https://www.info.pmda.go.jp/go/interview/1149019F1560_1.pdf", job.Url)

            Choose(f, "ロキソプロフェンＮａ")
            job = Run(f, f.kikaku.ContextMenuStrip, "インタビューフォームを開く", Dismiss)
            ' A drug whose interview form is not found gets a message, and no URL is handed over.
            Assert.Contains("インタビューフォームを取得できませんでした。", job.Seen.Single())
            Assert.Null(job.Url)

            Choose(f, "白色ワセリン")
            job = Run(f, f.lstRecord.ContextMenuStrip, "インタビューフォームを開く", Dismiss)
            Assert.Contains("この医薬品はPMDA検索に使えるYJコードがありません。", job.Seen.Single())
            ' Without a usable YJ code the job stops before making any request.
            Assert.Empty(job.Asked)
        Finally
            CloseMain()
        End Try
    End Sub

End Class
