Imports OrderCardMaker

''' <summary>
''' The jobs that talk to the servers, run as the user runs them: the programs are started from a
''' distribution folder (not bin\Debug) and reach the stand-in server through http_proxy. The
''' stand-ins are set up by stubs/standin_setup.sh, whose folder STANDIN_STATE names, listening at
''' STANDIN_PROXY (.ci/run exports both).
''' </summary>
Public Class ServerTests

    ''' <summary>
    ''' requests.log and the served files (www/&lt;host&gt;/...) are read from this folder.
    ''' </summary>
    Private Shared ReadOnly State As String = Environment.GetEnvironmentVariable("STANDIN_STATE")
    Private Shared ReadOnly Proxy As String = Environment.GetEnvironmentVariable("STANDIN_PROXY")
    ''' <summary>
    ''' The main program's file name, used both to copy it into a distribution and to run it.
    ''' </summary>
    Private Const MainExe As String = "医療用医薬品 発注カードメーカー.exe"

    ''' <summary>A fresh distribution folder with the build's programs.</summary>
    Private Shared Function Distribution(ParamArray files As String()) As String
        ' The build's programs are in out, four folders up from the test's base folder. Any file
        ' missing there makes File.Copy throw.
        Dim out = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out"))
        ' A GUID-named folder keeps runs apart, and its path is how EndPrograms recognises their
        ' processes.
        Dim dir = Path.Combine(Path.GetTempPath(), "ocm-dist-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Besides the files named by the caller, every distribution gets the same native and
        ' support libraries.
        For Each f In files.Concat({"libimm32.so", "System.Resources.Extensions.dll", "System.Memory.dll", "System.Buffers.dll", "System.Runtime.CompilerServices.Unsafe.dll", "System.Numerics.Vectors.dll"})
            File.Copy(Path.Combine(out, f), Path.Combine(dir, f))
        Next
        Return dir
    End Function

    Private Shared Function Run(dir As String, exe As String, Optional args As String = "", Optional proxyUrl As String = Nothing) As Process
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args) With {.WorkingDirectory = dir, .UseShellExecute = False}
        ' When proxyUrl is given it replaces STANDIN_PROXY; the updater test uses this to make the
        ' version fetch fail.
        psi.EnvironmentVariables("http_proxy") = If(proxyUrl, Proxy)
        ' MONO_IOMAP=all lets Mono resolve paths case-insensitively and with backslashes.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Marks the program and what it starts, for EndPrograms.
        psi.EnvironmentVariables("OCM_DIST") = dir
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' Polls every 250 ms and checks once more after the deadline, so a condition met at the last
    ''' moment still counts.
    ''' </summary>
    Private Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 40) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < until
            If condition() Then Return True
            Threading.Thread.Sleep(250)
        End While
        Return condition()
    End Function

    ''' <summary>Ends every program started from the folder, the ones the programs started too.</summary>
    Private Shared Sub EndPrograms(dir As String)
        ' Scans /proc for processes whose command line holds the folder or whose environment has
        ' OCM_DIST set to it.
        For Each pidDir In Directory.GetDirectories("/proc").Where(Function(d) Path.GetFileName(d).All(AddressOf Char.IsDigit))
            ' A process that exits or cannot be read during the scan is skipped.
            Try
                If File.ReadAllText(Path.Combine(pidDir, "cmdline")).Contains(dir) OrElse
                   File.ReadAllText(Path.Combine(pidDir, "environ")).Contains("OCM_DIST=" & dir) Then
                    Process.GetProcessById(CInt(Path.GetFileName(pidDir))).Kill()
                End If
            Catch
            End Try
        Next
        ' The pause gives killed programs time to end before the test reads or deletes their
        ' files.
        Threading.Thread.Sleep(500)
    End Sub

    Private Shared Function Requests(path As String) As Integer
        Dim log = System.IO.Path.Combine(State, "requests.log")
        ' Counts the log lines that contain the text, such as "GET /y.mdb". A missing log counts
        ' as 0.
        Return If(File.Exists(log), File.ReadAllLines(log).Count(Function(l) l.Contains(path)), 0)
    End Function

    <Fact>
    Public Sub StartInstallsTheServersMasterOnceAndKeepsItWhenTheServersIsBroken()
        Dim served = Path.Combine(State, "www", "downloads.example", "y.mdb")
        Dim dir = Distribution(MainExe, MainExe & ".config")
        Try
            Dim p = Run(dir, MainExe)
            ' Waits until y.mdb exists and no y.update.mdb remains.
            Assert.True(WaitFor(Function() File.Exists(Path.Combine(dir, "y.mdb")) AndAlso Not File.Exists(Path.Combine(dir, "y.update.mdb"))))
            EndPrograms(dir)
            Assert.Equal(File.ReadAllBytes(served), File.ReadAllBytes(Path.Combine(dir, "y.mdb")))
            ' The installed copy keeps the served file's modification time, compared to the
            ' second.
            Assert.Equal(File.GetLastWriteTimeUtc(served).ToString("s"), File.GetLastWriteTimeUtc(Path.Combine(dir, "y.mdb")).ToString("s"))

            ' With a master already installed, the second start sends a HEAD for y.mdb but no new
            ' GET, as the unchanged GET count shows.
            Dim gets = Requests("GET /y.mdb"), heads = Requests("HEAD /y.mdb")
            Run(dir, MainExe)
            Assert.True(WaitFor(Function() Requests("HEAD /y.mdb") > heads))
            ' The sleep leaves time for any GET to be sent before the count is compared.
            Threading.Thread.Sleep(2000)
            EndPrograms(dir)
            Assert.Equal(gets, Requests("GET /y.mdb"))

            ' A broken file on the server leaves the installed master alone.
            Dim good = File.ReadAllBytes(served), goodTime = File.GetLastWriteTimeUtc(served)
            Try
                ' 8192 bytes of value 1 are not a valid master. The program downloads them, as the
                ' GET count rises, yet y.mdb keeps its old bytes.
                File.WriteAllBytes(served, Enumerable.Repeat(CByte(1), 8192).ToArray())
                Run(dir, MainExe)
                Assert.True(WaitFor(Function() Requests("GET /y.mdb") > gets))
                Threading.Thread.Sleep(3000)
                EndPrograms(dir)
            Finally
                ' The good file and its time are restored in Finally, so other tests see the
                ' served master unchanged even if this part fails.
                File.WriteAllBytes(served, good)
                File.SetLastWriteTimeUtc(served, goodTime)
            End Try
            Assert.Equal(good, File.ReadAllBytes(Path.Combine(dir, "y.mdb")))
            Assert.False(File.Exists(Path.Combine(dir, "y.update.mdb")))
        Finally
            EndPrograms(dir)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub AutoUpdaterInstallsANewerVersionThenFindsNothingNew()
        Dim updates = Path.Combine(State, "www", "updates.example")
        Dim dir = Distribution(MainExe, MainExe & ".config", "AutoUpdater.exe", "AutoUpdater.exe.config")
        Try
            ' With /silent the updater runs and writes its progress to UpdateLog.txt in the
            ' folder.
            Run(dir, "AutoUpdater.exe", "/silent").WaitForExit(60000)
            Dim log = File.ReadAllText(Path.Combine(dir, "UpdateLog.txt"))
            Assert.Contains("アップデート完了", log)
            ' The files from updates.example replace the main program, the ReadMe and Version.txt
            ' under their installed names.
            Assert.Equal(File.ReadAllBytes(Path.Combine(updates, "app.exe")), File.ReadAllBytes(Path.Combine(dir, MainExe)))
            Assert.Equal(File.ReadAllText(Path.Combine(updates, "ReadMe.txt")), File.ReadAllText(Path.Combine(dir, "ReadMe(必ずお読みください).txt")))
            Assert.Equal(File.ReadAllText(Path.Combine(updates, "Version.txt")), File.ReadAllText(Path.Combine(dir, "Version.txt")))
            ' The restarted main program installs the staged AutoUpdater.exe.tmp.
            Assert.True(WaitFor(Function() Not File.Exists(Path.Combine(dir, "AutoUpdater.exe.tmp")) AndAlso
                                     FileVersionInfo.GetVersionInfo(Path.Combine(dir, "AutoUpdater.exe")).FileVersion = "9.0.0.0"))
            ' The restarted program's own check finds the same version and logs that.
            Assert.True(WaitFor(Function() File.ReadAllText(Path.Combine(dir, "UpdateLog.txt")).Contains("バージョンに差異なし")))
            EndPrograms(dir)

            Run(dir, "AutoUpdater.exe", "/silent", "http://127.0.0.1:9").WaitForExit(60000)
            Assert.Contains("バージョン取得エラー", File.ReadAllText(Path.Combine(dir, "UpdateLog.txt")))
        Finally
            EndPrograms(dir)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub WebPageItemsCopyTheDrugName()
        ' This test opens the window itself, and it selects row 0 after Search instead of calling
        ' Choose.
        Prepare()
        MakeSampleMaster()
        Dim f = MainForm()
        Try
            Search(f, "カロナール")
            f.lstRecord.SelectedIndex = 0
            For Each item In {"PMDAで検索", "くすりのしおりで検索"}
                Clipboard.Clear()
                Dim menuItem = f.lstRecord.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = item)
                ' Both web items copy the drug name to the clipboard. WithAnswers is given no
                ' answers here.
                WithAnswers(Sub() menuItem.PerformClick())
                Assert.Equal("カロナール錠２００", Clipboard.GetText())
            Next
        Finally
            CloseMain()
        End Try
    End Sub

End Class
