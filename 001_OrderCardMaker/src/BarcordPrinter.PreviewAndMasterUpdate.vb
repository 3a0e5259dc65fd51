' Holds three parts of the BarcordPrinter form: lookup helpers, the preview handler and a silent
' startup refresh of y.mdb. AddTsumuraEntry fills the shared dictionaries _tsumuraMap,
' _tsumuraNameByNo and _tsumuraNoByNameKey with normalized number, name and reading keys.
' GetTsumuraNoLabelIfExactMatch and ResolveTsumuraKeyword call EnsureTsumuraMapInitialized first
' and then read those dictionaries. Preview_Click copies the selected product and packaging into
' Form2, saves two settings and shows Form2 as a modal dialog. The updater does its steps in a
' fixed order: it reads remote metadata with HEAD, compares it with the local file, downloads to a
' temp file, validates it through Jet, swaps it in and stamps its timestamp.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports Microsoft.Win32

Partial Public Class BarcordPrinter
    Inherits Form

    ''' <summary>
    ''' Both the HEAD probe and the GET download use this one source, so the metadata that is
    ''' compared always describes the content that is fetched.
    ''' </summary>
    Private Const YMasterDownloadUrl As String = "https://downloads.example/y.mdb?dl=1"

#Region "Tsumura No-only search support"

    ''' <summary>
    ''' Registers one entry under up to three keys in _tsumuraMap: the number, the name and the
    ''' reading, each mapping to the trimmed name. The first registration of a key wins, so a
    ''' duplicate never overwrites it. For example, noText "7" becomes key "007".
    ''' </summary>
    Private Shared Sub AddTsumuraEntry(noText As String, name As String, yomiKata As String)
        ' Nothing becomes empty so that Trim cannot throw. The empty keys that result are then
        ' skipped.
        If name Is Nothing Then name = ""
        If yomiKata Is Nothing Then yomiKata = ""

        name = name.Trim()
        yomiKata = yomiKata.Trim()

        Dim normalizedNo As String = NormalizeTsumuraNoKey(noText)

        If normalizedNo <> "" Then
            If Not _tsumuraMap.ContainsKey(normalizedNo) Then
                _tsumuraMap.Add(normalizedNo, name)
            End If

            If _tsumuraNameByNo IsNot Nothing AndAlso Not _tsumuraNameByNo.ContainsKey(normalizedNo) Then
                _tsumuraNameByNo.Add(normalizedNo, name)
            End If
        End If

        Dim normalizedName As String = NormalizeTsumuraKanaKey(name)
        If normalizedName <> "" Then
            If Not _tsumuraMap.ContainsKey(normalizedName) Then
                _tsumuraMap.Add(normalizedName, name)
            End If

            ' The reverse name-to-number map is filled only when both keys are valid. An entry
            ' with no parsable number gets lookup keys only.
            If normalizedNo <> "" AndAlso _tsumuraNoByNameKey IsNot Nothing AndAlso Not _tsumuraNoByNameKey.ContainsKey(normalizedName) Then
                _tsumuraNoByNameKey.Add(normalizedName, normalizedNo)
            End If
        End If

        Dim normalizedYomi As String = NormalizeTsumuraKanaKey(yomiKata)
        If normalizedYomi <> "" Then
            If Not _tsumuraMap.ContainsKey(normalizedYomi) Then
                _tsumuraMap.Add(normalizedYomi, name)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Narrows full-width characters with the Japanese locale, maps full-width parentheses to ASCII
    ''' and removes all spaces. This lets user input and built names compare equal with an ordinal
    ''' test regardless of width or spacing.
    ''' </summary>
    Private Function NormalizeForExactTsumuraProductName(ByVal s As String) As String
        If s Is Nothing Then Return ""

        Dim normalized As String = s.Trim()

        normalized = StrConv(normalized, VbStrConv.Narrow, &H411)

        normalized = normalized.Replace("（", "(")
        normalized = normalized.Replace("）", ")")

        normalized = normalized.Replace(" ", "")
        normalized = normalized.Replace("　", "")

        Return normalized
    End Function

    ''' <summary>
    ''' Builds the full product name for every number in _tsumuraNameByNo from the fixed prefix, the
    ''' stored name and the fixed suffix. Each built name is normalized and compared with the
    ''' normalized input. On the first match it returns the prefix plus the three-digit number plus
    ''' 番. Each call is a linear scan, and it returns empty when nothing matches.
    ''' </summary>
    Private Function GetTsumuraNoLabelIfExactMatch(ByVal hanbaiName As String) As String
        EnsureTsumuraMapInitialized()

        If hanbaiName Is Nothing Then Return ""

        Dim normalizedInput As String = hanbaiName.Trim()
        If normalizedInput = "" Then Return ""

        ' This ordinal check runs on the raw trimmed input before narrowing, so only the
        ' full-width form of the prefix passes it.
        If Not normalizedInput.StartsWith("ツムラ", StringComparison.Ordinal) Then
            Return ""
        End If

        If _tsumuraNameByNo Is Nothing OrElse _tsumuraNameByNo.Count = 0 Then
            Return ""
        End If

        Dim normalizedInputOfficial As String = NormalizeForExactTsumuraProductName(normalizedInput)

        For Each kvp As KeyValuePair(Of String, String) In _tsumuraNameByNo
            Dim normalizedNo As String = kvp.Key
            Dim officialNameNo As String = kvp.Value

            If normalizedNo Is Nothing OrElse normalizedNo = "" Then Continue For
            If officialNameNo Is Nothing OrElse officialNameNo = "" Then Continue For

            Dim normalizedOfficial As String = "ツムラ" & officialNameNo & "エキス顆粒（医療用）"

            Dim normalizedOfficial2 As String = NormalizeForExactTsumuraProductName(normalizedOfficial)

            If String.Equals(normalizedInputOfficial, normalizedOfficial2, StringComparison.Ordinal) Then
                Return "ツムラ" & normalizedNo & "番"
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Narrows the text, strips spaces and both kinds of hyphen, then accepts only an integer from
    ''' 0 to 999, padded to three digits. For example, "１２" and "1-2" both give "012", while "1000"
    ''' and "-5" give empty.
    ''' </summary>
    Private Shared Function NormalizeTsumuraNoKey(s As String) As String
        If s Is Nothing Then Return ""

        Dim t As String = s.Trim()
        If t = "" Then Return ""

        t = StrConv(t, VbStrConv.Narrow, &H411)

        t = t.Replace(" ", "")
        t = t.Replace("　", "")
        t = t.Replace("-", "")
        t = t.Replace("－", "")

        Dim n As Integer
        If Not Integer.TryParse(t, n) Then Return ""

        If n < 0 Then Return ""
        If n > 999 Then Return ""

        Return n.ToString("000")
    End Function

    ''' <summary>
    ''' Widens first so that half-width katakana can become hiragana. It then removes dots, spaces,
    ''' brackets, the long-vowel mark and hyphens, converts to hiragana and narrows any ASCII back.
    ''' As a result "アイ・ウ" and "あいう" both give "あいう".
    ''' </summary>
    Private Shared Function NormalizeTsumuraKanaKey(s As String) As String
        If s Is Nothing Then Return ""

        Dim t As String = s.Trim()
        If t = "" Then Return ""

        t = StrConv(t, VbStrConv.Wide, &H411)

        t = t.Replace("・", "")
        t = t.Replace("･", "")
        t = t.Replace(" ", "")
        t = t.Replace("　", "")
        t = t.Replace("(", "")
        t = t.Replace(")", "")
        t = t.Replace("（", "")
        t = t.Replace("）", "")
        t = t.Replace("[", "")
        t = t.Replace("]", "")
        t = t.Replace("［", "")
        t = t.Replace("］", "")
        t = t.Replace("ー", "")
        t = t.Replace("－", "")
        t = t.Replace("-", "")

        t = StrConv(t, VbStrConv.Hiragana, &H411)
        t = StrConv(t, VbStrConv.Narrow, &H411)

        Return t
    End Function

    ''' <summary>
    ''' Resolves in three stages: an exact number key, then an exact kana key, then a prefix match
    ''' on non-number keys. The prefix stage picks the shortest matching key, and on a tie the first
    ''' one enumerated wins because the test is strict. For example, "あい" matching both "あいう" and
    ''' "あいうえ" returns the name stored under "あいう".
    ''' </summary>
    Private Function ResolveTsumuraKeyword(raw As String) As String
        EnsureTsumuraMapInitialized()

        If raw Is Nothing Then Return ""

        Dim q As String = raw.Trim()
        If q = "" Then Return ""

        Dim no As String = NormalizeTsumuraNoKey(q)
        If no <> "" AndAlso _tsumuraMap.ContainsKey(no) Then
            Return _tsumuraMap(no)
        End If

        Dim kana As String = NormalizeTsumuraKanaKey(q)
        If kana <> "" AndAlso _tsumuraMap.ContainsKey(kana) Then
            Return _tsumuraMap(kana)
        End If

        If kana <> "" Then
            Dim bestName As String = ""
            Dim bestLen As Integer = Integer.MaxValue
            Dim matchedNames As New Dictionary(Of String, Boolean)

            For Each kvp As KeyValuePair(Of String, String) In _tsumuraMap
                Dim mapKey As String = kvp.Key
                Dim officialName As String = kvp.Value

                Dim dummyNo As Integer
                ' A three-digit key is a number key. Skipping these stops a digit query such as
                ' "01" from prefix-matching number keys like "012" in this stage.
                If mapKey.Length = 3 AndAlso Integer.TryParse(mapKey, dummyNo) Then
                    Continue For
                End If

                If mapKey.StartsWith(kana, StringComparison.Ordinal) Then
                    If officialName IsNot Nothing AndAlso officialName <> "" Then
                        If Not matchedNames.ContainsKey(officialName) Then
                            matchedNames.Add(officialName, True)
                        End If

                        If mapKey.Length < bestLen Then
                            bestLen = mapKey.Length
                            bestName = officialName
                        End If
                    End If
                End If
            Next

            ' Any prefix hit returns the name with the shortest matching key. matchedNames only
            ' counts distinct names.
            If matchedNames.Count >= 1 Then
                Return bestName
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Returns True only when every character lies in the hiragana block U+3040–309F or the
    ''' katakana block U+30A0–30FF. Half-width katakana, Latin text, Nothing and empty all give
    ''' False.
    ''' </summary>
    Private Shared Function IsKanaOnly(ByVal s As String) As Boolean
        If s Is Nothing OrElse s = "" Then Return False
        For i As Integer = 0 To s.Length - 1
            Dim c As Integer = AscW(s(i))
            Dim isHira As Boolean = (c >= &H3040 AndAlso c <= &H309F)
            Dim isKata As Boolean = (c >= &H30A0 AndAlso c <= &H30FF)
            Dim isLongVowel As Boolean = (c = &H30FC)
            If Not (isHira OrElse isKata OrElse isLongVowel) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Strips dots and spaces and then puts % around every character, so a LIKE test matches those
    ''' characters in order with anything between them. For example, "あい" becomes "%あ%い%", and empty
    ''' input gives "%", which matches everything.
    ''' </summary>
    Private Function MakeLooseLikePattern(ByVal s As String) As String
        If s Is Nothing Then Return "%"

        Dim t As String = s.Trim()
        t = t.Replace("・", "")
        t = t.Replace("･", "")
        t = t.Replace(" ", "")
        t = t.Replace("　", "")

        If t = "" Then Return "%"

        Dim sb2 As New StringBuilder()
        sb2.Append("%")
        For i As Integer = 0 To t.Length - 1
            sb2.Append(t.Substring(i, 1))
            sb2.Append("%")
        Next
        Return sb2.ToString()
    End Function

#End Region

    ''' <summary>
    ''' Enter runs the search. The key is marked handled so the text box does not process the
    ''' carriage return further.
    ''' </summary>
    Private Sub SerchText_KeyPress(sender As Object, e As KeyPressEventArgs) Handles SerchText.KeyPress
        If e.KeyChar = ControlChars.Cr Then
            CSerch()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Checks the list index against _hits and the packaging index against hit.Kikaku, so both list
    ''' boxes must stay in step with those in-memory lists. It fills Form2, saves settings and sizes
    ''' the barcode, then shows Form2 as a modal dialog.
    ''' </summary>
    Private Sub Preview_Click(sender As Object, e As EventArgs) Handles Preview.Click
        Dim idx As Integer = lstRecord.SelectedIndex
        If idx < 0 OrElse idx >= _hits.Count Then
            MsgBox("製品を指定して下さい。", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim hit As DrugHit = _hits(idx)

        Dim kIdx As Integer = kikaku.SelectedIndex
        If kIdx < 0 OrElse kIdx >= hit.Kikaku.Count Then
            MsgBox("包装情報を指定して下さい。", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim selected As KikakuItem = hit.Kikaku(kIdx)

        Dim displayCode As String = GetKikakuDisplayCode(selected)

        KakushiJan.Text = displayCode

        ' Removes the display-only markers [経] (three characters) or [中止] (four characters) before
        ' the name is shown.
        Dim chk As String = hit.DisplayName
        If chk.Length >= 3 AndAlso chk.Substring(0, 3) = "[経]" Then
            CopyTxt = chk.Substring(3)
        ElseIf chk.Length >= 4 AndAlso chk.Substring(0, 4) = "[中止]" Then
            CopyTxt = chk.Substring(4)
        Else
            CopyTxt = chk
        End If

        Form2.Yakuname.Text = CopyTxt

        ' When no radio button is checked, the label keeps whatever color it had before.
        If RadioButton1.Checked = True Then
            Form2.Yakuname.ForeColor = Color.Black
        ElseIf RadioButton2.Checked = True Then
            Form2.Yakuname.ForeColor = Color.Red
        ElseIf RadioButton3.Checked = True Then
            Form2.Yakuname.ForeColor = Color.Blue
        End If

        ' Names under 16 characters get 16pt bold and longer names get 12pt bold, so long names
        ' fit the label.
        If Form2.Yakuname.Text.Length < 16 Then
            Form2.Yakuname.Font = New Font(Form2.Yakuname.Font.FontFamily.Name, 16, FontStyle.Bold)
        Else
            Form2.Yakuname.Font = New Font(Form2.Yakuname.Font.FontFamily.Name, 12, FontStyle.Bold)
        End If

        Form2.TSeizou.Text = selected.Seizou
        Form2.Thattyuu.Text = Oroshi.Text
        Form2.THousou.Text = selected.HousouText
        Form2.Yakka.Text = selected.YakkaText

        ' A missing code comes as all zeros, 14 of them in GTIN mode and 13 in JAN mode, and is
        ' replaced by a notice. GTIN mode adds the GS1 application identifier (01) in front.
        If IsGtin14Display = True Then
            Form2.JanLabel.Text = "(01)" & displayCode
            If displayCode = "00000000000000" Then
                Form2.JanLabel.Text = "GTIN情報無し"
            End If
        Else
            Form2.JanLabel.Text = displayCode
            If displayCode = "0000000000000" Then
                Form2.JanLabel.Text = "JAN情報無し"
            End If
        End If

        Form2.Comment.Text = Comment.Text

        If TextBox1.Text = "" Then
            Form2.Label10.Visible = False
        Else
            Form2.Label10.Visible = True
        End If
        Form2.Label1.Text = TextBox1.Text

        ' Saved only when both the text and KCode are non-empty. The column is created on first
        ' use and the value goes into the first row, so the settings table must already hold a
        ' row.
        If TextBox1.Text <> "" AndAlso KCode <> "" Then
            Dim dsEnv As DataSet = Nothing
            If TryLoadEnv(dsEnv) Then
                '以下処理対象の環境変数読み込み
                dtTable = dsEnv.Tables(0)
                If dtTable.Columns.Contains(KCode) = False Then
                    dtTable.Columns.Add(KCode, GetType(String))
                End If
                dtTable.Rows(0)(KCode) = TextBox1.Text
                TrySaveEnv(dsEnv)
                Label4.Visible = False
            End If
        End If

        ' The bar width defaults to 150 when unparsable and is clamped to 100–200. It is written
        ' back so the box shows the width actually used; for example "250" becomes 200 and "abc"
        ' becomes 150.
        Dim barLen As Integer
        If Int32.TryParse(TextBox2.Text, barLen) = False Then
            barLen = 150
        End If
        If barLen < 100 Then barLen = 100
        If barLen > 200 Then barLen = 200
        TextBox2.Text = barLen.ToString()

        Dim dsEnv2 As DataSet = Nothing
        If TryLoadEnv(dsEnv2) Then
            dtTable = dsEnv2.Tables(0)
            If dtTable.Columns.Contains("BarLen") = False Then
                dtTable.Columns.Add("BarLen", GetType(String))
            End If
            dtTable.Rows(0)("BarLen") = TextBox2.Text
            TrySaveEnv(dsEnv2)
        End If

        ' Centers the bar inside a 200-pixel slot that starts at x = 72: a width of 150 gives Left
        ' = 72 + 25 = 97. THousou is right-aligned at x = 326.
        Form2.JAN_P.Width = barLen
        Form2.JAN_P.Left = 72 + (200 - barLen) \ 2
        Form2.THousou.Location = New Point(326 - Form2.THousou.Size.Width, Form2.THousou.Location.Y)
        Form2.ShowDialog()
    End Sub

    ''' <summary>
    ''' Runs every time the form becomes active, including after the modal Form2 closes.
    ''' </summary>
    Private Sub BarcordPrinter_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        OroshiLoad()
    End Sub

    ''' <summary>
    ''' Returns True when the startup folder is Debug or Release sitting directly under bin. The
    ''' trailing separator is trimmed so GetFileName returns that leaf and not empty. Any exception
    ''' gives False.
    ''' </summary>
    Private Function IsDevelopmentBuildFolder() As Boolean
        Try
            Dim baseDir As String = Path.GetFullPath(Application.StartupPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim leafName As String = Path.GetFileName(baseDir)
            Dim parent As DirectoryInfo = Directory.GetParent(baseDir)
            If parent IsNot Nothing Then
                If String.Equals(parent.Name, "bin", StringComparison.OrdinalIgnoreCase) AndAlso _
                   (String.Equals(leafName, "Debug", StringComparison.OrdinalIgnoreCase) OrElse _
                    String.Equals(leafName, "Release", StringComparison.OrdinalIgnoreCase)) Then
                    Return True
                End If
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Opens the per-user compatibility layers key for writing and deletes the value named by the
    ''' executable path. A missing key or value does nothing, and errors are swallowed.
    ''' </summary>
    Private Sub ClearCompatibilityLayer(ByVal executablePath As String)
        If String.IsNullOrWhiteSpace(executablePath) Then Exit Sub
        Try
            Using layersKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", True)
                If layersKey Is Nothing Then Exit Sub
                Dim existing As Object = layersKey.GetValue(executablePath)
                If existing IsNot Nothing Then
                    layersKey.DeleteValue(executablePath, False)
                End If
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file is absent, has no version text, has text that Version.TryParse
    ''' rejects, or throws anywhere.
    ''' </summary>
    Private Function GetFileVersionSafe(ByVal filePath As String) As Version
        Try
            If Not File.Exists(filePath) Then Return Nothing
            Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(filePath)
            Dim versionText As String = versionInfo.FileVersion
            Dim parsed As Version = Nothing
            If Not String.IsNullOrWhiteSpace(versionText) AndAlso Version.TryParse(versionText.Trim(), parsed) Then
                Return parsed
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' An unreadable version on either side counts as newer. Otherwise the staged file must be
    ''' strictly greater, so equal versions give False.
    ''' </summary>
    Private Function IsStagedUpdaterNewer(ByVal stagedPath As String, ByVal currentPath As String) As Boolean
        Dim stagedVersion As Version = GetFileVersionSafe(stagedPath)
        Dim currentVersion As Version = GetFileVersionSafe(currentPath)
        If stagedVersion Is Nothing OrElse currentVersion Is Nothing Then
            Return True
        End If
        Return stagedVersion > currentVersion
    End Function

    ''' <summary>
    ''' The timeout covers both getting the response and stream reads. Keep-alive is off so the
    ''' connection is not reused. The default proxy uses the logged-on user's credentials, and
    ''' failing to get it leaves the request with its defaults.
    ''' </summary>
    Private Sub ConfigureYMasterRequest(ByVal request As HttpWebRequest, ByVal timeoutMilliseconds As Integer)
        request.AllowAutoRedirect = True
        request.Timeout = timeoutMilliseconds
        request.ReadWriteTimeout = timeoutMilliseconds
        request.KeepAlive = False
        request.UserAgent = "MedicalBarcodeMaker/1.0"
        Try
            Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
            If proxy IsNot Nothing Then
                proxy.Credentials = CredentialCache.DefaultCredentials
                request.Proxy = proxy
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Copies the trimmed Last-Modified header and a reported Content-Length into metadata. A
    ''' length of -1 means unknown and is not copied, and absent values leave the fields untouched.
    ''' </summary>
    Private Sub ReadRemoteMetadataFromResponse(ByVal response As HttpWebResponse, ByVal metadata As YMasterRemoteMetadata)
        If metadata Is Nothing OrElse response Is Nothing Then Exit Sub

        Dim lastModified As String = response.Headers("Last-Modified")
        If Not String.IsNullOrEmpty(lastModified) Then
            metadata.LastModified = lastModified.Trim()
        End If

        If response.ContentLength >= 0 Then
            metadata.ContentLength = response.ContentLength
        End If
    End Sub

    ''' <summary>
    ''' Sets TLS 1.2 for the whole process and sends a HEAD request with a 3-second timeout. It
    ''' succeeds only on a status from 200 to 399 with at least a date or a length present. Any
    ''' failure, including the exception GetResponse raises on error statuses, leaves metadata as
    ''' Nothing.
    ''' </summary>
    Private Function TryGetRemoteYMasterMetadata(ByRef metadata As YMasterRemoteMetadata) As Boolean
        metadata = Nothing
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(YMasterDownloadUrl), HttpWebRequest)
            request.Method = "HEAD"
            ConfigureYMasterRequest(request, 3000)

            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                If response.StatusCode < HttpStatusCode.OK OrElse response.StatusCode >= HttpStatusCode.BadRequest Then
                    Return False
                End If

                Dim current As New YMasterRemoteMetadata()
                ReadRemoteMetadataFromResponse(response, current)
                If String.IsNullOrEmpty(current.LastModified) AndAlso current.ContentLength < 0 Then
                    Return False
                End If

                metadata = current
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and assumes UTC when no offset is given. The result is
    ''' returned as a UTC DateTime; on failure the value is MinValue and the function returns False.
    ''' </summary>
    Private Function TryParseYMasterLastModifiedUtc(ByVal remote As YMasterRemoteMetadata, ByRef utcValue As DateTime) As Boolean
        utcValue = DateTime.MinValue
        If remote Is Nothing OrElse String.IsNullOrWhiteSpace(remote.LastModified) Then Return False

        Dim parsed As DateTimeOffset
        If Not DateTimeOffset.TryParse(remote.LastModified, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AllowWhiteSpaces, parsed) Then
            Return False
        End If

        utcValue = parsed.UtcDateTime
        Return True
    End Function

    ''' <summary>
    ''' An update is needed when the local file is missing, its size differs from a known remote
    ''' length, or its write time is more than one second from Last-Modified. The one-second slack
    ''' absorbs sub-second file times: 12:00:00.6 local against 12:00:00 remote is 0.6 s, so no
    ''' update. No metadata, or any error, means no update.
    ''' </summary>
    Private Function IsYMasterUpdateRequired(ByVal remote As YMasterRemoteMetadata, ByVal localPath As String) As Boolean
        If remote Is Nothing Then Return False
        If Not File.Exists(localPath) Then Return True

        Try
            Dim localInfo As New FileInfo(localPath)

            If remote.ContentLength >= 0 AndAlso localInfo.Length <> remote.ContentLength Then
                Return True
            End If

            Dim remoteLastModifiedUtc As DateTime
            If TryParseYMasterLastModifiedUtc(remote, remoteLastModifiedUtc) Then
                If Math.Abs((localInfo.LastWriteTimeUtc - remoteLastModifiedUtc).TotalSeconds) > 1 Then
                    Return True
                End If
            End If

            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a leftover temp file, then sends a GET with a 20-second timeout and accepts only
    ''' 2xx. It refreshes metadata from this response so the timestamp applied later matches the
    ''' content actually fetched.
    ''' </summary>
    Private Function DownloadYMaster(ByVal tempPath As String, ByVal metadata As YMasterRemoteMetadata) As Boolean
        Try
            If File.Exists(tempPath) Then File.Delete(tempPath)

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(YMasterDownloadUrl), HttpWebRequest)
            request.Method = "GET"
            ConfigureYMasterRequest(request, 20000)

            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                If response.StatusCode < HttpStatusCode.OK OrElse response.StatusCode >= HttpStatusCode.MultipleChoices Then
                    Return False
                End If

                ReadRemoteMetadataFromResponse(response, metadata)

                Using responseStream As Stream = response.GetResponseStream()
                    Using fileStream As FileStream = New FileStream(tempPath, FileMode.Create, FileAccess.Write, FileShare.None)
                        responseStream.CopyTo(fileStream)
                        fileStream.Flush()
                    End Using
                End Using
            End Using

            ' These checks run after the Using blocks have closed the file. An empty file fails,
            ' and so does a size that differs from a known positive length.
            If Not File.Exists(tempPath) OrElse New FileInfo(tempPath).Length <= 0 Then
                Return False
            End If

            If metadata IsNot Nothing AndAlso metadata.ContentLength > 0 AndAlso New FileInfo(tempPath).Length <> metadata.ContentLength Then
                Return False
            End If

            Return ValidateYMaster(tempPath)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires at least 4096 bytes and a Jet connection that opens. The column set from
    ''' GetYColumnNames must contain 販売名 or 一般名, and a query on table [y] must execute. Any
    ''' exception gives False.
    ''' </summary>
    Private Function ValidateYMaster(ByVal filePath As String) As Boolean
        Try
            If Not File.Exists(filePath) OrElse New FileInfo(filePath).Length < 4096 Then
                Return False
            End If

            ' OLE DB Services=-4 keeps the connection out of the pool, so closing it releases the
            ' file before it replaces y.mdb.
            Using connection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";OLE DB Services=-4")
                connection.Open()
                Dim columnNames As HashSet(Of String) = GetYColumnNames(connection)
                If columnNames Is Nothing OrElse columnNames.Count = 0 Then
                    Return False
                End If
                If Not columnNames.Contains("販売名") AndAlso Not columnNames.Contains("一般名") Then
                    Return False
                End If

                ' Executing the reader proves table [y] can be queried. No row is read, so an
                ' empty table still passes.
                Using command As New OleDbCommand("SELECT TOP 1 * FROM [y]", connection)
                    Using reader As OleDbDataReader = command.ExecuteReader()
                    End Using
                End Using
            End Using

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the local write time to the remote Last-Modified, so the next startup sees them equal
    ''' and skips the download. Errors are ignored.
    ''' </summary>
    Private Sub ApplyYMasterRemoteTimestamp(ByVal remote As YMasterRemoteMetadata, ByVal localPath As String)
        If remote Is Nothing OrElse Not File.Exists(localPath) Then Exit Sub

        Try
            Dim remoteLastModifiedUtc As DateTime
            If TryParseYMasterLastModifiedUtc(remote, remoteLastModifiedUtc) Then
                File.SetLastWriteTimeUtc(localPath, remoteLastModifiedUtc)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Skipped in development build folders. Every step exits quietly on failure, so the existing
    ''' y.mdb stays in place unless a validated download replaces it.
    ''' </summary>
    Private Sub UpdateYMasterAtStartupSilent()
        If IsDevelopmentBuildFolder() Then Exit Sub

        Dim ymasterPath As String = Path.Combine(Application.StartupPath, "y.mdb")
        Dim tempPath As String = Path.Combine(Application.StartupPath, "y.update.mdb")
        Dim backupPath As String = Path.Combine(Application.StartupPath, "y.mdb.update.bak")

        Try
            Dim remote As YMasterRemoteMetadata = Nothing
            If Not TryGetRemoteYMasterMetadata(remote) Then Exit Sub
            If Not IsYMasterUpdateRequired(remote, ymasterPath) Then Exit Sub

            If Not DownloadYMaster(tempPath, remote) Then Exit Sub

            ' File.Replace moves the old file to the backup path while it swaps in the temp file.
            ' Any leftover backup is cleared first, and the backup is deleted afterwards. With no
            ' existing file, the temp file is simply moved into place.
            If File.Exists(ymasterPath) Then
                If File.Exists(backupPath) Then File.Delete(backupPath)
                File.Replace(tempPath, ymasterPath, backupPath, True)
                If File.Exists(backupPath) Then File.Delete(backupPath)
            Else
                File.Move(tempPath, ymasterPath)
            End If

            ' The stamp goes on after the swap so the final file carries the time that
            ' IsYMasterUpdateRequired compares.
            ApplyYMasterRemoteTimestamp(remote, ymasterPath)
        Catch
        Finally
            ' Runs on success and on failure. After a successful swap the temp file no longer
            ' exists, so this only removes failed downloads.
            Try
                If File.Exists(tempPath) Then File.Delete(tempPath)
            Catch
            End Try
        End Try
    End Sub

End Class
