' Downloads detail pages and turns them into candidate records.
' BuildPmdaDetailCandidatesFromSelectionHtmlAsync takes each detail URL extracted from the
' selection HTML and fetches it through DownloadWebTextAsync, which wraps
' DownloadPmdaWebResponseAsync. Only pages that return non-empty text are kept. Pages are fetched
' one after another.
Imports System.IO
Imports System.Net

Partial Public Class BarcordPrinter
    Inherits System.Windows.Forms.Form

    Private Shared Async Function BuildPmdaDetailCandidatesFromSelectionHtmlAsync(selectionHtml As String) As Task(Of List(Of PmdaDetailCandidate))
        Dim result As New List(Of PmdaDetailCandidate)()

        For Each detailUrl In ExtractPmdaDetailPageUrls(selectionHtml)
            ' Any exception from the download or the extraction drops only this URL, so the result
            ' can be shorter than the URL list, or empty.
            Try
                Dim detailWebResult = Await DownloadWebTextAsync(detailUrl)
                If detailWebResult = "" Then Continue For

                result.Add(New PmdaDetailCandidate With {
                    .DetailPageUrl = detailUrl,
                    .DetailPageHtml = detailWebResult,
                    .ProductName = ExtractPmdaDetailProductName(detailWebResult),
                    .ManufacturerText = ExtractPmdaDetailManufacturerText(detailWebResult)
                })
            Catch
            End Try
        Next

        Return result
    End Function

    Private Shared Async Function DownloadWebTextAsync(url As String) As Task(Of String)
        Dim response = Await DownloadPmdaWebResponseAsync(url)
        ' A missing response and a missing Text both become an empty string, which the caller
        ' treats as a page to skip.
        If response Is Nothing Then Return ""
        Return If(response.Text, String.Empty)
    End Function

    Private Shared Async Function DownloadPmdaWebResponseAsync(url As String) As Task(Of PmdaWebResponse)
        Const TimeoutMilliseconds As Integer = 10000
        ' The Or adds TLS 1.2 to the process-wide protocol set and keeps the protocols already
        ' enabled.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = "GET"
        req.AllowAutoRedirect = True
        req.UserAgent = "Mozilla/5.0"
        req.Accept = "text/html,application/xhtml+xml,application/pdf,*/*"
        req.Headers(HttpRequestHeader.AcceptLanguage) = "ja-JP,ja;q=0.9"
        req.Timeout = TimeoutMilliseconds
        req.ReadWriteTimeout = TimeoutMilliseconds

        Using response As HttpWebResponse = CType(Await req.GetResponseAsync(), HttpWebResponse)
            ' FinalUrl holds the address reached after any redirects and falls back to the
            ' requested URL.
            Dim result As New PmdaWebResponse With {
                .FinalUrl = If(response.ResponseUri Is Nothing, url, response.ResponseUri.AbsoluteUri),
                .ContentType = If(response.ContentType, "")
            }

            ' PDF bodies are never read, so Text stays unassigned.
            If result.ContentType.IndexOf("application/pdf", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return result
            End If

            Using responseStream As Stream = response.GetResponseStream()
                If responseStream Is Nothing Then Return result
                ' A byte order mark in the stream overrides the UTF-8 default.
                Using reader As New StreamReader(responseStream, System.Text.Encoding.UTF8, True)
                    result.Text = Await reader.ReadToEndAsync()
                End Using
            End Using
            Return result
        End Using
    End Function

End Class
