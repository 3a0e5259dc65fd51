' Finds a PMDA package-insert PDF or interview form for the selected drug and opens it with
' OpenExternalUrl. The menu handlers call async openers that show the wait cursor, resolve a
' document URL and report any failure in a message box. Package inserts try the GS1 code search
' first and fall back to the YJ-code route, while interview forms use only the YJ route. The YJ
' resolver returns a PmdaResolvedDocumentInfo. Its IsCanceled flag tells a declined candidate
' choice, which ends silently, apart from an empty Url, which means not found.
Partial Public Class BarcordPrinter
    Inherits System.Windows.Forms.Form

    Private Async Sub PMDAで添付文書を表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PMDAで添付文書を表示ToolStripMenuItem.Click
        Await OpenPmdaPackageInsertWithFallbackAsync(GetPmdaGtin14ForSelectedPackage(False))
    End Sub

    ''' <summary>
    ''' There is no Handles clause here, so this runs only if it is attached with AddHandler.
    ''' </summary>
    Private Async Sub PmdaInterviewFormMenuItem_Click(sender As Object, e As EventArgs)
        Await OpenPmdaInterviewFormForSelectedDrugAsync()
    End Sub

    Private Async Function OpenPmdaPackageInsertWithFallbackAsync(gs1Code As String) As Task
        Me.UseWaitCursor = True
        Try
            Dim resolvedDocumentUrl As String = ""

            If NormalizePmdaText(gs1Code) <> "" Then
                ' Errors from the GS1 lookup are swallowed so that the YJ-code fallback still gets
                ' a chance.
                Try
                    resolvedDocumentUrl = Await TryResolvePmdaPackageInsertByGs1Async(gs1Code)
                Catch
                    resolvedDocumentUrl = ""
                End Try
            End If

            ' The fallback runs only when the GS1 route produced no URL, including when no GS1
            ' code was available.
            If resolvedDocumentUrl = "" Then
                Dim yjCode As String = GetSelectedPmdaYjCode()
                If IsLikelyPmdaYjCode(yjCode) Then
                    Dim documentInfo As PmdaResolvedDocumentInfo = Await TryResolvePmdaDocumentInfoAsync(
                        yjCode,
                        PmdaDocumentKindPackageInsertPdf,
                        "添付文書PDF")
                    ' Cancelling the candidate choice returns without any message, unlike a lookup
                    ' that finds nothing.
                    If documentInfo IsNot Nothing AndAlso documentInfo.IsCanceled Then
                        Return
                    End If
                    If documentInfo IsNot Nothing Then
                        resolvedDocumentUrl = NormalizePmdaText(documentInfo.Url)
                    End If
                End If
            End If

            If resolvedDocumentUrl = "" Then
                MessageBox.Show("添付文書PDFを取得できませんでした。", "添付文書PDF表示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            OpenExternalUrl(resolvedDocumentUrl)
        Catch ex As Exception
            MessageBox.Show("添付文書PDFを開けませんでした。" & vbCrLf & ex.Message, "添付文書PDF表示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            Me.UseWaitCursor = False
        End Try
    End Function

    Private Async Function OpenPmdaInterviewFormForSelectedDrugAsync() As Task
        Dim yjCode As String = GetSelectedPmdaYjCode()
        ' The check runs before the wait cursor is set, so this message needs no cursor cleanup.
        If Not IsLikelyPmdaYjCode(yjCode) Then
            MessageBox.Show("この医薬品はPMDA検索に使えるYJコードがありません。", "インタビューフォーム表示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Me.UseWaitCursor = True
        Try
            Dim documentInfo As PmdaResolvedDocumentInfo = Await TryResolvePmdaDocumentInfoAsync(
                yjCode,
                PmdaDocumentKindInterviewForm,
                "インタビューフォーム")
            ' Both a missing result and a cancel end quietly, and only an empty Url gets the
            ' not-found message.
            If documentInfo Is Nothing OrElse documentInfo.IsCanceled Then
                Return
            End If

            Dim resolvedDocumentUrl As String = NormalizePmdaText(documentInfo.Url)
            If resolvedDocumentUrl = "" Then
                MessageBox.Show("インタビューフォームを取得できませんでした。", "インタビューフォーム表示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            OpenExternalUrl(resolvedDocumentUrl)
        Catch ex As Exception
            MessageBox.Show("インタビューフォームを開けませんでした。" & vbCrLf & ex.Message, "インタビューフォーム表示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            Me.UseWaitCursor = False
        End Try
    End Function

    ''' <summary>
    ''' The result is "" on every failure path, so callers test for "" and not for Nothing.
    ''' </summary>
    Private Shared Async Function TryResolvePmdaPackageInsertByGs1Async(gs1Code As String) As Task(Of String)
        Dim normalizedGs1Code As String = NormalizePmdaText(gs1Code)
        If normalizedGs1Code = "" Then Return ""

        Dim initialResponse As PmdaWebResponse = Await DownloadPmdaWebResponseAsync(
            "https://www.pmda.go.jp/PmdaSearch/bookSearch/01/" & Uri.EscapeDataString(normalizedGs1Code))
        If initialResponse Is Nothing Then Return ""

        Dim finalUrl As String = NormalizePmdaText(initialResponse.FinalUrl)
        ' The search may land directly on a PDF. That is recognised by a PDF content type,
        ' "ResultDataSetPDF" in the final URL, or a ".pdf" ending.
        If NormalizePmdaText(initialResponse.ContentType).ToLowerInvariant().Contains("application/pdf") OrElse
           finalUrl.IndexOf("ResultDataSetPDF", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           finalUrl.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
            Return finalUrl
        End If

        Dim html As String = If(initialResponse.Text, String.Empty)
        If html = "" Then Return ""
        ' The search page's no-results text stops the lookup before any links are parsed.
        If html.IndexOf("該当する品目はありませんでした", StringComparison.OrdinalIgnoreCase) >= 0 Then Return ""

        Dim directPdfUrl As String = ExtractPmdaPackageInsertPdfUrl(html)
        If directPdfUrl <> "" Then Return directPdfUrl

        ' Detail pages are tried in order and the first PDF link found wins. A page that fails to
        ' download or parse is skipped.
        Dim detailUrls As List(Of String) = ExtractPmdaDetailPageUrls(html)
        For Each detailUrl As String In detailUrls
            Try
                Dim detailHtml As String = Await DownloadWebTextAsync(detailUrl)
                Dim detailPdfUrl As String = ExtractPmdaPackageInsertPdfUrl(detailHtml)
                If detailPdfUrl <> "" Then Return detailPdfUrl
            Catch
            End Try
        Next

        Return ""
    End Function

    Private Async Function TryResolvePmdaDocumentInfoAsync(
        yjCode As String,
        documentKind As String,
        documentDisplayName As String) As Task(Of PmdaResolvedDocumentInfo)
        Dim result As New PmdaResolvedDocumentInfo()
        ' A failure at any step below returns the empty result, with Url unset and IsCanceled
        ' False.
        Dim medicalDetailUrl As String = BuildPmdaRedirectUrl(yjCode, 1)
        If medicalDetailUrl = "" Then Return result

        Dim medicalHtml As String = Await DownloadWebTextAsync(medicalDetailUrl)
        If medicalHtml = "" Then Return result
        Dim documentUrl As String = ExtractPmdaDocumentUrlFromMedicalHtml(medicalHtml, documentKind)
        If documentUrl <> "" Then
            result.Url = documentUrl
            Return result
        End If

        ' When the medical page has no direct link, its candidate detail pages are gathered so
        ' that one can be chosen.
        Dim documentCandidates As List(Of PmdaDetailCandidate) = Await BuildPmdaDetailCandidatesFromSelectionHtmlAsync(medicalHtml)
        If documentCandidates.Count <= 0 Then Return result

        Dim selectedCandidate As PmdaDetailCandidate = SelectPmdaDetailCandidate(documentDisplayName, documentCandidates)
        ' Nothing from the selection is treated as a user cancel.
        If selectedCandidate Is Nothing Then
            result.IsCanceled = True
            Return result
        End If

        ' HTML already held by the candidate is reused, and the page is downloaded only when that
        ' is empty.
        Dim selectedHtml As String = NormalizePmdaText(selectedCandidate.DetailPageHtml)
        If selectedHtml = "" Then
            selectedHtml = Await DownloadWebTextAsync(selectedCandidate.DetailPageUrl)
        End If
        If selectedHtml = "" Then Return result

        ' Url may be "" here, and the callers report that case as not found.
        result.Url = ExtractPmdaDocumentUrlFromMedicalHtml(selectedHtml, documentKind)
        Return result
    End Function
End Class
