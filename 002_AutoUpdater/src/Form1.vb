Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports Microsoft.Win32

''' <summary>
''' Runs a one-shot update when the form is shown, moving it off-screen, skipping the update in a
''' bin\Debug or bin\Release folder, and downloading a remote version file into Version.tmp. If that
''' file differs byte-for-byte from the local copy, it downloads each entry of filesToDownload to
''' "&lt;local name&gt;.tmp", ends running instances of the main executable, swaps each temp file in
''' through a ".bak" file, promotes Version.tmp, and starts the main executable. The steps must run
''' in this order, because replacement reads the temp files that the downloads and the version check
''' leave behind. Each stage logs to UpdateLog.txt and closes the form when it fails.
''' </summary>
Public Class Form1

  ''' <summary>
  ''' The local copy of the last applied version file, compared with the download to decide whether
  ''' to update.
  ''' </summary>
  Private versionFileName As String = "Version.txt"
  Private versionUrl As String = "https://updates.example/Version.txt"
  Private filesToDownload As Dictionary(Of String, String)
  Private WithEvents formLoadTimer As New Timer()
  ''' <summary>
  ''' The log sits beside the executable; Log ignores write failures, so an unwritable folder does
  ''' not stop an update.
  ''' </summary>
  Private logFilePath As String = Path.Combine(Application.StartupPath, "UpdateLog.txt")

  Private Function IsDevelopmentBuildFolder() As Boolean
    Try
      ' The trailing separator is trimmed because Path.GetFileName returns an empty name for a
      ' path ending in a separator.
      Dim normalizedPath As String = Path.GetFullPath(Application.StartupPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
      Dim folderName As String = Path.GetFileName(normalizedPath)
      Dim parent = Directory.GetParent(normalizedPath)

      ' True only when the folder itself is Debug or Release (any case) directly under "bin":
      ' C:\p\bin\Release matches, C:\p\bin\x86\Release does not because its parent is "x86".
      If parent IsNot Nothing AndAlso String.Equals(parent.Name, "bin", StringComparison.OrdinalIgnoreCase) Then
        If String.Equals(folderName, "Debug", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(folderName, "Release", StringComparison.OrdinalIgnoreCase) Then
          Return True
        End If
      End If
    Catch
    End Try

    Return False
  End Function

  Private Sub ClearCompatibilityLayer(executablePath As String)
    If String.IsNullOrWhiteSpace(executablePath) Then
      Return
    End If

    Try
      ' Layers values are named by full executable path, so the exact path is the value name; a
      ' missing key, a missing value or any registry error leaves things unchanged.
      Using layersKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", True)
        If layersKey Is Nothing Then
          Return
        End If

        If layersKey.GetValue(executablePath) IsNot Nothing Then
          layersKey.DeleteValue(executablePath, False)
        End If
      End Using
    Catch
    End Try
  End Sub

  Private Function GetFileVersionSafe(path As String) As Version
    Try
      If Not File.Exists(path) Then
        Return Nothing
      End If

      Dim rawVersion As String = FileVersionInfo.GetVersionInfo(path).FileVersion
      If String.IsNullOrWhiteSpace(rawVersion) Then
        Return Nothing
      End If

      Dim parsedVersion As Version = Nothing
      If Version.TryParse(rawVersion.Trim(), parsedVersion) Then
        Return parsedVersion
      End If
    Catch
      ' No action required.
    End Try

    Return Nothing
  End Function

  Private Function IsDownloadedBinaryNewer(downloadedPath As String, installedPath As String) As Boolean
    Dim downloadedVersion As Version = GetFileVersionSafe(downloadedPath)
    Dim installedVersion As Version = GetFileVersionSafe(installedPath)

    If downloadedVersion Is Nothing OrElse installedVersion Is Nothing Then
      Return True
    End If

    Return downloadedVersion > installedVersion
  End Function

  Private Function FileEquals(file1 As String, file2 As String) As Boolean
    Using f1 As New FileStream(file1, FileMode.Open, FileAccess.Read),
          f2 As New FileStream(file2, FileMode.Open, FileAccess.Read)
      ' Files of different lengths are unequal without reading any bytes.
      If f1.Length <> f2.Length Then Return False

      ' VB array bounds are inclusive, so each buffer holds 4097 bytes.
      Dim b1(4096) As Byte
      Dim b2(4096) As Byte
      Dim read1 As Integer

      Do
        read1 = f1.Read(b1, 0, b1.Length)
        Dim read2 As Integer = f2.Read(b2, 0, b2.Length)

        If read1 <> read2 Then Return False
        For i As Integer = 0 To read1 - 1
          If b1(i) <> b2(i) Then Return False
        Next
      Loop While read1 > 0

      Return True
    End Using
  End Function
  Private Sub CloseExistingProcesses(exeName As String)
    For Each p As Process In Process.GetProcesses()
      Try
        ' ProcessName excludes ".exe", so matching compares extensionless names in any case.
        If String.Equals(p.ProcessName, Path.GetFileNameWithoutExtension(exeName), StringComparison.OrdinalIgnoreCase) Then
          Log($"プロセス終了: {p.ProcessName}")
          p.Kill()
          p.WaitForExit()
        End If
      Catch ex As Exception
        ' A failure is reported with a message box even in silent mode, and the loop goes on to
        ' the next process.
        Log($"プロセス終了失敗: {ex.Message}")
        MessageBox.Show($"プロセス終了失敗: {ex.Message}")
      End Try
    Next

  End Sub

  Private Sub Log(msg As String)
    Try
      File.AppendAllText(logFilePath, $"{DateTime.Now:yyyy/MM/dd HH:mm:ss} {msg}{Environment.NewLine}")
    Catch
    End Try
  End Sub

  Private Async Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
    Me.WindowState = FormWindowState.Minimized
    ' Minimizing and moving far off-screen keeps the window out of sight while the update runs.
    Me.Location = New Point(-32000, -32000)
    Me.formLoadTimer.Stop()

    Dim currentExeName As String = Path.Combine(Application.StartupPath, "医療用医薬品 発注カードメーカー.exe")
    ' Entries are cleared for both the updater and the main executable, so neither starts under a
    ' per-user compatibility layer.
    ClearCompatibilityLayer(Application.ExecutablePath)
    ClearCompatibilityLayer(currentExeName)

    If IsDevelopmentBuildFolder() Then
      Log("Debug/Release 出力フォルダのため更新処理をスキップ")
      Me.Close()
      Return
    End If

    ' This is a process-wide setting that forces TLS 1.2 for the downloads that follow.
    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    Log("=== アップデート開始 ===")

    ' Files to download (URL -> local file name)
    filesToDownload = New Dictionary(Of String, String) From {
      {"https://updates.example/app.exe", "医療用医薬品 発注カードメーカー.exe"},
      {"https://updates.example/ReadMe.txt", "ReadMe(必ずお読みください).txt"},
      {"https://updates.example/AutoUpdater.exe", "AutoUpdater.exe.tmp"}
    }

    Dim uiMode As String = "manual"
    Dim args = Environment.GetCommandLineArgs()
    ' Only the first argument is checked, case-insensitively; silent mode hides the information
    ' and download-error boxes but not the replacement-error box.
    If args.Length > 1 AndAlso args(1).ToLower() = "/silent" Then
      uiMode = "silent"
    End If

    Dim versionPath As String = Path.Combine(Application.StartupPath, versionFileName)
    Dim versionTmpPath As String = Path.Combine(Application.StartupPath, "Version.tmp")

    ' ---- 1. Version check -----
    Try
      Log("バージョンチェック開始")
      Await DownloadFileAsync(versionUrl, versionTmpPath)
      Log("バージョンファイルダウンロード成功")

      ' Any byte difference triggers an update, a downgrade included; Version.tmp is kept so step
      ' 3 can promote it.
      If Not File.Exists(versionPath) OrElse Not FileEquals(versionPath, versionTmpPath) Then
        Log("→ バージョン差異あり、更新を実施")
        If uiMode <> "silent" Then
          MessageBox.Show("更新がありましたのでダウンロードを開始します。", "アップデート", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
      Else
        Log("→ バージョンに差異なし、終了")
        If uiMode <> "silent" Then
          MessageBox.Show("すでに最新バージョンです。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        File.Delete(versionTmpPath)
        Me.Close()
        Return
      End If
    Catch ex As Exception
      Log($"バージョン取得エラー: {ex.Message}")
      If uiMode <> "silent" Then
        MessageBox.Show($"バージョン情報の取得に失敗しました: {ex.Message}", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If
      ' Version.tmp may remain after an error; the next run's download overwrites it.
      Me.Close()
      Return
    End Try

    ' ---- 2. File download -----
    Try
      Log("ファイルダウンロード開始")
      For Each kvp In filesToDownload
        ' A failure on any file aborts before anything is replaced, leaving earlier temp files
        ' that the next run overwrites.
        Dim tempPath As String = Path.Combine(Application.StartupPath, kvp.Value & ".tmp")
        Log($"→ {kvp.Key} → " & tempPath)
        Await DownloadFileAsync(kvp.Key, tempPath)
      Next
      Log("ファイルダウンロード完了")
    Catch ex As Exception
      Log($"ファイルダウンロードエラー: {ex.Message}")
      If uiMode <> "silent" Then
        MessageBox.Show($"ファイルのダウンロードに失敗しました: {ex.Message}", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If
      Me.Close()
      Return
    End Try

    If uiMode <> "silent" Then
      MessageBox.Show("ダウンロードが完了しました。アプリケーションを再起動します。", "アップデート", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End If

    ' ---- 2.5 Close the running application -----
    Dim targetMainExe As String = "医療用医薬品 発注カードメーカー.exe"
    ' Running instances are ended before their executable is moved aside in the loop below.
    CloseExistingProcesses(Path.GetFileNameWithoutExtension(targetMainExe))

    ' ---- 3. File replacement -----
    Try
      Log("ファイル置換開始")
      For Each kvp In filesToDownload
        Dim fileNameOnly As String = kvp.Value
        Dim dstPath As String = Path.Combine(Application.StartupPath, fileNameOnly)
        Dim tmpPath As String = dstPath & ".tmp"
        Dim bakPath As String = dstPath & ".bak"

        If String.Equals(fileNameOnly, "医療用医薬品 発注カードメーカー.exe", StringComparison.OrdinalIgnoreCase) Then
          Dim installedExePath As String = Path.Combine(Application.StartupPath, fileNameOnly)
          ' The main executable is kept when the installed copy exists and the download's file
          ' version is not higher; its temp file is deleted.
          If File.Exists(installedExePath) AndAlso Not IsDownloadedBinaryNewer(tmpPath, installedExePath) Then
            Log("本体EXEは配布版が同版以下のため置換をスキップ")
            File.Delete(tmpPath)
            Continue For
          End If
        End If

        ' This entry's local name already ends in ".tmp", so its temp is "AutoUpdater.exe.tmp.tmp"
        ' and it lands beside the running updater, not over it, after a version check against the
        ' running executable.
        If String.Equals(fileNameOnly, "AutoUpdater.exe.tmp", StringComparison.OrdinalIgnoreCase) Then
          Dim currentUpdaterPath As String = Application.ExecutablePath
          If File.Exists(currentUpdaterPath) AndAlso Not IsDownloadedBinaryNewer(tmpPath, currentUpdaterPath) Then
            Log("AutoUpdaterは配布版が同版以下のため自己更新をスキップ")
            File.Delete(tmpPath)
            Continue For
          End If
        End If

        If File.Exists(dstPath) Then
          ' An old .bak is deleted first because File.Move throws when the target exists; if
          ' moving the temp in fails, the .bak stays and the loop stops.
          If File.Exists(bakPath) Then File.Delete(bakPath)
          File.Move(dstPath, bakPath)
        End If

        File.Move(tmpPath, dstPath)
        If File.Exists(bakPath) Then File.Delete(bakPath)
      Next

      ' The version file is promoted only after every replacement succeeds, so a failed
      ' replacement makes the next run try again.
      If File.Exists(versionPath) Then File.Delete(versionPath)
      File.Move(versionTmpPath, versionPath)

      ' ---- 4. Start the application -----
      Log($"起動ファイル実行: {targetMainExe}")
      ' The main executable starts even when its replacement was skipped.
      Dim psi As New ProcessStartInfo(Path.Combine(Application.StartupPath, targetMainExe)) With {
        .WorkingDirectory = Application.StartupPath,
        .UseShellExecute = False
      }
      Process.Start(psi)
    Catch ex As Exception
      Log($"ファイル置換エラー: {ex.Message}")
      MessageBox.Show($"ファイルの置換中にエラーが発生しました: {ex.Message}", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try

    Log("=== アップデート完了 ===")
    Me.Close()
  End Sub

  Private Async Function DownloadFileAsync(url As String, savePath As String) As Task
    Try
      Using handler As New HttpClientHandler() With {
              .UseProxy = True,
              .Proxy = WebRequest.DefaultWebProxy,
              .Credentials = CredentialCache.DefaultCredentials
            },
            client As New HttpClient(handler)
        ' Each call builds its own client using the system default proxy and the current user's
        ' credentials, and buffers the whole body before writing it over any existing file.
        Dim bytes = Await client.GetByteArrayAsync(url)
        File.WriteAllBytes(savePath, bytes)
      End Using
    Catch ex As Exception
      Log($"DownloadFileAsync失敗 [{url}]: {ex.Message}")
      ' The error is logged with its URL and rethrown, so the caller's Catch decides whether to
      ' abort.
      Throw
    End Try
  End Function

End Class
