' Nested data holders for this form: results of PMDA lookups (a resolved URL with a cancel flag,
' detail-page candidates, raw web responses), drug search hits with their package specification
' rows, and remote master metadata, plus a menu handler. The handler takes the GTIN-14 for the
' selected drug and opens its package insert through the fallback opener.
Partial Public Class BarcordPrinter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pairs the URL with a cancel flag so a canceled lookup can be told apart from one that simply
    ''' found no URL.
    ''' </summary>
    Private NotInheritable Class PmdaResolvedDocumentInfo
        Public Property Url As String = ""
        Public Property IsCanceled As Boolean = False
    End Class
    Private NotInheritable Class PmdaDetailCandidate
        Public Property DetailPageUrl As String = ""
        Public Property DetailPageHtml As String = ""
        Public Property ProductName As String = ""
        Public Property ManufacturerText As String = ""

        ''' <summary>
        ''' Label falls back in order: "maker / product" when both normalized texts are nonempty,
        ''' else whichever one is nonempty, else the normalized URL; ManufacturerText "A" with
        ''' ProductName "" yields "A".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim manufacturer As String = NormalizePmdaText(ManufacturerText)
            Dim product As String = NormalizePmdaText(ProductName)

            If manufacturer <> "" AndAlso product <> "" Then
                Return manufacturer & " / " & product
            ElseIf manufacturer <> "" Then
                Return manufacturer
            ElseIf product <> "" Then
                Return product
            End If

            Return NormalizePmdaText(DetailPageUrl)
        End Function
    End Class
    Private NotInheritable Class PmdaWebResponse
        Public Property FinalUrl As String = ""
        Public Property ContentType As String = ""
        Public Property Text As String = ""
    End Class
    Private Class KikakuItem
        Public Jan13 As String
        Public Gtin14 As String
        Public DisplayText As String
        Public DisplayTail As String

        Public YakkaText As String
        Public Seizou As String
        Public HousouText As String
    End Class

    Private Class DrugHit
        Public DisplayName As String
        Public HanbaiName As String
        Public IppanName As String
        Public YakkaText As String
        Public OldYakkaText As String
        Public YakkaCode As String
        Public YjCode As String

        Public SenpatsuKubun As String
        Public KeikaInt As Integer
        Public Chuushi As Boolean

        Public ReceiptCode As String
        Public HotCode As String
        Public SenteiRyouyouhi As String

        ''' <summary>
        ''' Starts as an empty list, so hits can append rows without a null check.
        ''' </summary>
        Public Kikaku As New List(Of KikakuItem)()

        Public LatestKikakuIndex As Integer
    End Class

    Private Class YMasterRemoteMetadata
        Public LastModified As String = ""
        ''' <summary>
        ''' Defaults to -1 so an unset length is distinct from a real length of 0.
        ''' </summary>
        Public ContentLength As Long = -1
    End Class

    ''' <summary>
    ''' Async Sub, so the click returns to the UI loop at the Await and no caller can observe a
    ''' failure from the call.
    ''' </summary>
    Private Async Sub 添付文書を検索ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 添付文書を検索ToolStripMenuItem.Click
        Await OpenPmdaPackageInsertWithFallbackAsync(GetPmdaGtin14ForSelectedDrug(False))
    End Sub
End Class
