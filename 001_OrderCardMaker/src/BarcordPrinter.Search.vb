' Searches the local y.mdb drug table for the words typed into SerchText and turns the matching
' rows into DrugHit entries for the list and combo box. CSerch splits the query into terms and
' widens each term with candidates from ResolveTsumuraKeywordCandidates. It builds a loose SQL
' LIKE prefilter from the first term only, then checks every term again in memory against the
' normalized name. Rows sharing a display name are grouped into one DrugHit, and each row adds one
' KikakuItem package line to it. The candidate table is built once, on first use, by
' EnsureTsumuraMapInitialized and is shared by all instances.
Imports System.Text
Imports System.Data.OleDb

Partial Public Class BarcordPrinter
    Inherits System.Windows.Forms.Form

    ' 検索結果（y.mdb → List(Of DrugHit)）

    Private Sub CSerch()
        ' The title bar shows the searching state here, and every exit path below sets it back to
        ' the plain title.
        Me.Text = "医療用医薬品 発注カードメーカー　(検索中)"

        Dim rawQuery As String = SerchText.Text
        ' An empty or blank query returns before ClearSearchUi runs, so the previous results stay
        ' on screen.
        If rawQuery Is Nothing OrElse rawQuery.Trim = "" Then
            Me.Text = "医療用医薬品 発注カードメーカー"

            Exit Sub
        End If

        rawQuery = rawQuery.Trim

        ' 空白区切りで分割
        Dim tokens As List(Of String) = SplitQueryTerms(rawQuery)
        ' SplitQueryTerms can return no tokens even for non-blank text, so this is a second early
        ' exit that also leaves the UI untouched.
        If tokens.Count = 0 Then
            Me.Text = "医療用医薬品 発注カードメーカー"

            Exit Sub
        End If

        ' Each query word becomes a group: the word itself plus any names
        ' ResolveTsumuraKeywordCandidates maps it to, with no duplicates. A word whose group ends
        ' up empty is dropped, so parsedTerms can be shorter than tokens.
        Dim parsedTerms As New List(Of List(Of String))()
        For i As Integer = 0 To tokens.Count - 1
            Dim rawToken As String = tokens(i)
            If rawToken Is Nothing Then rawToken = ""
            rawToken = rawToken.Trim()

            Dim termCandidates As New List(Of String)
            If rawToken <> "" Then termCandidates.Add(rawToken)

            ' The lookup runs even for an empty token and returns an empty list for it.
            Dim tsumuraNormalized As List(Of String) = ResolveTsumuraKeywordCandidates(rawToken)
            If tsumuraNormalized IsNot Nothing AndAlso tsumuraNormalized.Count > 0 Then
                For Each nt As String In tsumuraNormalized
                    If nt Is Nothing Then Continue For
                    nt = nt.Trim()
                    If nt = "" Then Continue For

                    If Not termCandidates.Contains(nt) Then termCandidates.Add(nt)
                Next
            End If

            If termCandidates.Count > 0 Then parsedTerms.Add(termCandidates)
        Next


        ' Each group is normalized with NormalizeForSearch for the in-memory match later;
        ' candidates that normalize to an empty string are discarded.
        Dim rawTermGroups As New List(Of List(Of String))()

        For Each termCandidates In parsedTerms
            Dim rawGroup As New List(Of String)

            For Each c As String In termCandidates
                Dim nToken As String = NormalizeForSearch(c)
                If nToken = "" Then Continue For
                If Not rawGroup.Contains(nToken) Then rawGroup.Add(nToken)
            Next

            If rawGroup.Count > 0 Then rawTermGroups.Add(rawGroup)
        Next


        ' If every group normalized to nothing, nothing can match, so the search stops before the
        ' database is opened.
        If rawTermGroups.Count = 0 Then
            Me.Text = "医療用医薬品 発注カードメーカー"
            Exit Sub
        End If

        ' Only the first term drives the SQL prefilter: at most 8 of its candidates, plus the raw
        ' first token if it is missing. With 9 terms and 3 kana forms each, the query can
        ' therefore take up to 27 LIKE parameters.
        Dim primaryTerms As New List(Of String)
        Dim firstGroup As List(Of String) = parsedTerms(0)
        Dim maxPrimary As Integer = 8
        For i As Integer = 0 To firstGroup.Count - 1
            Dim token As String = firstGroup(i)
            If token IsNot Nothing Then token = token.Trim()
            If token = "" Then Continue For
            If Not primaryTerms.Contains(token) Then primaryTerms.Add(token)
            If primaryTerms.Count >= maxPrimary Then Exit For
        Next

        ' parsedTerms(0) holds trimmed text, while tokens(0) is added untrimmed, so both forms can
        ' end up in the list.
        If primaryTerms.Count = 0 Then
            primaryTerms.Add(tokens(0))
        ElseIf Not primaryTerms.Contains(tokens(0)) Then
            primaryTerms.Add(tokens(0))
        End If

        ' Each primary term is also converted to hiragana and katakana, so a row written in either
        ' kana form is caught by the prefilter; identical patterns are kept only once.
        Dim likeCandidates As New List(Of String)
        For Each t In primaryTerms
            Dim tHira As String = StrConv(t, VbStrConv.Hiragana, 0)
            Dim tKata As String = StrConv(t, VbStrConv.Katakana, 0)

            Dim patOriginal As String = MakeLooseLikePattern(t)
            Dim patHira As String = MakeLooseLikePattern(tHira)
            Dim patKata As String = MakeLooseLikePattern(tKata)

            If Not likeCandidates.Contains(patOriginal) Then likeCandidates.Add(patOriginal)
            If Not likeCandidates.Contains(patHira) Then likeCandidates.Add(patHira)
            If Not likeCandidates.Contains(patKata) Then likeCandidates.Add(patKata)
        Next
        If likeCandidates.Count = 0 Then
            Me.Text = "医療用医薬品 発注カードメーカー"
            Exit Sub
        End If

        ' From here on the old results are cleared, so every exit path calls ApplyHitsToUi to
        ' redraw the list, even when it is empty.
        ClearSearchUi()

        Dim con As New OleDbConnection
        Dim cmd As OleDbCommand = Nothing
        Dim rd As OleDbDataReader = Nothing

        ' y.mdb の置き場所（ソリューションエクスプローラにある想定）
        With con
            ' The data source is a relative path, so which file opens depends on the process
            ' working directory.
            .ConnectionString _
                = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=.\y.mdb"
        End With

        Try
            Dim paramLikeCount As Integer = likeCandidates.Count

            con.Open()
            cmd = con.CreateCommand()

            ' The column names are read from the table first so that the SELECT, WHERE and ORDER
            ' BY refer only to columns that exist.
            Dim yColumns As HashSet(Of String) = GetYColumnNames(con)
            If yColumns Is Nothing OrElse yColumns.Count = 0 Then
                ApplyHitsToUi()
                Me.Text = "医療用医薬品 発注カードメーカー"
                Return
            End If

            ' CheckBox2 picks which name column the query searches. If that column is missing, the
            ' other one is used instead, and the search ends with an empty list only when both are
            ' missing.
            Dim preferredColumn As String = If(CheckBox2.Checked, "一般名", "販売名")
            Dim searchColumn As String = If(CheckBox2.Checked, "販売名", "一般名")

            Dim actualSearchColumn As String = preferredColumn
            If Not yColumns.Contains(actualSearchColumn) Then
                If yColumns.Contains(searchColumn) Then
                    actualSearchColumn = searchColumn
                Else
                    ApplyHitsToUi()
                    Me.Text = "医療用医薬品 発注カードメーカー"
                    Return
                End If
            End If

            Dim pkgCondition As String = ""
            ' With CheckBox1 unchecked, rows whose 包装形態 equals the literal 'ENIF' are excluded;
            ' null packaging still passes.
            If CheckBox1.Checked = False AndAlso yColumns.Contains("包装形態") Then
                pkgCondition = " AND ([包装形態] Is Null OR [包装形態] <> 'ENIF') "
            End If

            ' One "column LIKE ?" clause is added per pattern, joined with OR. OleDb binds ?
            ' markers by position, so this loop and the parameter loop below must keep the same
            ' count and order.
            Dim cmdText As New StringBuilder()
            cmdText.Append("WHERE (")
            For i As Integer = 0 To paramLikeCount - 1
                If i > 0 Then cmdText.Append(" OR ")
                cmdText.Append(EscapeYIdentifier(actualSearchColumn) & " LIKE ?")
            Next
            cmdText.Append(")")
            cmdText.Append(pkgCondition)
            ' Rows are ordered by the price-list code if that column exists, otherwise by sales
            ' name. This order decides which row is seen first for each display name, and that row
            ' fills the hit-level fields.
            If yColumns.Contains("薬価基準収載医薬品コード") Then
                cmdText.Append(" ORDER BY [薬価基準収載医薬品コード]")
            ElseIf yColumns.Contains("販売名") Then
                cmdText.Append(" ORDER BY [販売名]")
            End If


            Dim selectColumns As New List(Of String)
            ' Every desired column goes through BuildSafeYSelectColumn with the column set from
            ' the table, so the reader is always asked for this fixed list of names.
            Dim desiredColumns() As String = New String() _
            {
                "薬価基準収載医薬品コード",
                "個別医薬品コード",
                "販売名",
                "一般名",
                "包装形態",
                "後発",
                "更新区分",
                "経過措置",
                "薬価",
                "包装単位単位",
                "先発区分",
                "ＪＡＮコード",
                "包装単位数",
                "包装総量数",
                "包装総量単位",
                "販売会社",
                "旧薬価",
                "基準番号（ＨＯＴコード）",
                "レセプト電算処理システムコード（１）",
                "更新年月日",
                "選定療養費"
            }

            For Each desired As String In desiredColumns
                selectColumns.Add(BuildSafeYSelectColumn(yColumns, desired))
            Next

            ' The GTIN column is always selected under the alias 販売包装GTIN14, taken from the found
            ' column or NULL, so the later read by that name always finds a field.
            Dim gtinColumn As String = FindSalesGtinColumn(yColumns)
            If gtinColumn <> "" Then
                selectColumns.Add(EscapeYIdentifier(gtinColumn) & " AS [販売包装GTIN14]")
            Else
                selectColumns.Add("NULL AS [販売包装GTIN14]")
            End If

            ' Only the WHERE text carries user input, and it does so through parameters; column
            ' names come from the fixed list or from the table's own schema.
            cmd.CommandText = "SELECT " & String.Join(",", selectColumns.ToArray()) & " FROM [y] " & cmdText.ToString()
            cmd.Parameters.Clear()
            ' The parameter names are labels only. Values are bound in likeCandidates order to
            ' match the ? markers.
            For i As Integer = 0 To paramLikeCount - 1
                Dim p As New OleDbParameter("@p" & (i + 1).ToString(), OleDbType.VarWChar)
                p.Value = likeCandidates(i)
                cmd.Parameters.Add(p)
            Next

            rd = cmd.ExecuteReader()

            '-------------------------------------------------------------------------
            ' y.mdb 側の情報を _hits にグループ化
            '-------------------------------------------------------------------------
            Dim hitsDict As New Dictionary(Of String, DrugHit)()

            ' Each row is handled in its own Try, so a row that fails to convert is skipped and
            ' reading goes on with the next row.
            Do While rd.Read()
                Try
                    Dim hanbai As String = SafeReaderString(rd, "販売名").Trim
                    Dim ippan As String = SafeReaderString(rd, "一般名").Trim
                    ' An empty sales name falls back to the generic name. Rows with neither name
                    ' are skipped because they would have no display key.
                    If hanbai = "" Then hanbai = ippan

                    If hanbai = "" Then
                        Continue Do
                    End If

                    Dim priText As String
                    ' The in-memory check uses the same column the SQL searched. This keeps it
                    ' consistent with the prefilter after a fallback from the preferred column.
                    If String.Equals(actualSearchColumn, "一般名", StringComparison.OrdinalIgnoreCase) Then
                        priText = ippan
                    Else
                        priText = hanbai
                    End If

                    If priText Is Nothing OrElse priText.Trim = "" Then
                        Continue Do
                    End If

                    ' The LIKE prefilter only looked at the first term. Here every term group must
                    ' match as a substring of the normalized name: OR within a group, AND across
                    ' groups. For example, with the query "A B", a row passes only if it contains
                    ' a candidate of A and a candidate of B.
                    Dim normText As String = NormalizeForSearch(priText)

                    Dim termMatched As Boolean = True
                    For Each termCandidates In rawTermGroups
                        Dim matchedForCurrentTerm As Boolean = False
                        For Each candidate As String In termCandidates
                            If normText.IndexOf(candidate, StringComparison.Ordinal) >= 0 Then
                                matchedForCurrentTerm = True
                                Exit For
                            End If
                        Next

                        If Not matchedForCurrentTerm Then
                            termMatched = False
                            Exit For
                        End If
                    Next

                    If Not termMatched Then
                        Continue Do
                    End If

                    ' 後発（マルチ）
                    Dim gohatsu As Boolean = (SafeReaderInteger(rd, "後発", 0) = 1)
                    Dim gohatsuS2 As String = ""
                    Dim gohatsuS3 As String = ""
                    ' gohatsuS2 is always used in the package line for generic drugs. gohatsuS3
                    ' goes in front of the display name only when CheckBox3 is checked.
                    If gohatsu = True Then
                        gohatsuS2 = "（後)"      ' 選定療養費でも使用する
                        If CheckBox3.Checked = True Then
                            gohatsuS3 = "（後)"  ' 名前の前に一般名ならつける
                        End If
                    End If

                    Rem 経過措置ならアップデートでなく品名だけにする　なおかつアップデートじゃない名前表示の事（製造販売中止OR経過措置）
                    Dim keikaint As Integer = SafeReaderInteger(rd, "経過措置", 0)
                    Dim kousinkubun As Integer = SafeReaderInteger(rd, "更新区分", 0)

                    Dim yakkacodeStr As String = SafeReaderString(rd, "薬価基準収載医薬品コード").Trim
                    Dim yjcodeStr As String = SafeReaderString(rd, "個別医薬品コード").Trim

                    Dim ks As String = ""
                    Dim isChuushi As Boolean = False

                    ' When 経過措置 is positive and 更新区分 is 4 or 2, the row is marked [中止] and the [経]
                    ' check is skipped. Two specific sales names skip that check as well, but get
                    ' no marker.
                    If keikaint > 0 Then
                        If kousinkubun = 4 OrElse kousinkubun = 2 Then
                            If hanbai = "プラノバール配合錠" OrElse hanbai = "ＥＳポリタミン配合顆粒" Then
                                GoTo TyusiSochi
                            Else

                                ' 経過措置の中で「中止」とする判定
                                ks = "[中止]"
                                isChuushi = True
                                GoTo TyusiSochi
                            End If
                        End If
                    End If


                    ' 判定：経過措置 > 1 かつ 薬価基準コード入 かつ 個別医薬品コードと同じ
                    '   → 品名の先頭に「[経]」を付与
                    If keikaint > 1 AndAlso yakkacodeStr <> "" AndAlso yakkacodeStr = yjcodeStr Then
                        ks = "[経]"
                    End If

TyusiSochi:

                    ' CheckBox4 hides rows marked [中止]. Rows marked [経] are still shown.
                    If CheckBox4.Checked = True Then
                        If isChuushi = True Then
                            Continue Do
                        End If
                    End If

                    ' The markers are part of the grouping key. The same sales name with a
                    ' different marker, or with the generic prefix, forms a separate DrugHit.
                    Dim displayName As String = ks & gohatsuS3 & hanbai


                    Dim packageUnit As String = SafeReaderString(rd, "包装単位単位").Trim
                    Dim yakkaText As String
                    Dim unitSuffix As String
                    Dim yakkaFormatted As String
                    ' The unit suffix is shared by the current and old prices. For example, a
                    ' price of 1234.5 with unit 錠 becomes "1,234.50/錠", and a missing or
                    ' unreadable price becomes 無し.
                    If packageUnit = "" Then
                        unitSuffix = ""
                    Else
                        unitSuffix = "/" & packageUnit
                    End If

                    Dim yakkaValue As Decimal
                    If TrySafeReaderDecimal(rd, "薬価", yakkaValue) = True Then
                        yakkaFormatted = Format(yakkaValue, "#,##0.00")
                        yakkaText = yakkaFormatted & unitSuffix
                    Else
                        yakkaText = "無し"
                    End If


                    Dim oldYakkaText As String
                    Dim oldYakkaValue As Decimal
                    If TrySafeReaderDecimal(rd, "旧薬価", oldYakkaValue) = True Then
                        Dim oldYakkaFormatted As String = Format(oldYakkaValue, "#,##0.00")
                        oldYakkaText = oldYakkaFormatted & unitSuffix
                    Else
                        oldYakkaText = "無し"
                    End If


                    Dim hit As DrugHit = Nothing
                    ' Only the first row for a display name creates the DrugHit, so its codes,
                    ' prices and flags come from that row; later rows with the same name only add
                    ' package items. The hit is also appended to the shared _hits list in
                    ' first-seen order.
                    If hitsDict.TryGetValue(displayName, hit) = False Then
                        hit = New DrugHit()

                        ' レセプト電算処理システムコード
                        hit.ReceiptCode = SafeReaderString(rd, "レセプト電算処理システムコード（１）").Trim
                        If hit.ReceiptCode = "" Then
                            hit.ReceiptCode = "無し"
                        End If

                        ' HotCode
                        hit.HotCode = SafeReaderString(rd, "基準番号（ＨＯＴコード）").Trim
                        If hit.HotCode = "" Then
                            hit.HotCode = "無し"
                        End If

                        ' 選定療養費
                        hit.SenteiRyouyouhi = SafeReaderString(rd, "選定療養費").Trim


                        hit.DisplayName = displayName
                        hit.HanbaiName = hanbai
                        hit.IppanName = ippan
                        hit.YakkaText = yakkaText
                        hit.OldYakkaText = oldYakkaText
                        hit.YakkaCode = If(yakkacodeStr = "", "無し", yakkacodeStr)
                        hit.YjCode = If(yjcodeStr = "", "無し", yjcodeStr)

                        ' 先発区分
                        hit.SenpatsuKubun = SafeReaderString(rd, "先発区分").Trim

                        hit.KeikaInt = keikaint
                        hit.Chuushi = isChuushi

                        hit.LatestKikakuIndex = 0           ' 基本は 0

                        hitsDict.Add(displayName, hit)
                        _hits.Add(hit)
                    End If

                    ' JAN13 / GTIN14（販売包装GTIN-14）
                    Dim jan As String = GtinUtility.NormalizeJan13(SafeReaderString(rd, "ＪＡＮコード"))
                    ' JAN falls back to thirteen zeros. The GTIN-14 is taken from the column if it
                    ' normalizes, else derived from the JAN, else fourteen zeros, so every item
                    ' has both values.
                    If jan Is Nothing Then jan = "0000000000000"

                    Dim gtin14 As String = GtinUtility.NormalizeGtin14(SafeReaderString(rd, "販売包装GTIN14"))
                    If gtin14 Is Nothing Then gtin14 = GtinUtility.ToSalesPackageGtin14(jan)
                    If gtin14 Is Nothing Then gtin14 = "00000000000000"

                    ' 更新年月日の表示
                    Dim kousindate As String = ""
                    Dim kousindates As String = SafeReaderString(rd, "更新年月日").Trim
                    If kousindates.Length >= 8 Then
                        Dim digits As String = DigitsOnly(kousindates)
                        If digits.Length >= 8 Then
                            kousindate = " 　" & digits.Substring(0, 4) & "/" & digits.Substring(4, 2) & "/" & digits.Substring(6, 2) & "更新"
                        End If
                    End If

                    ' 包装総量数 is read twice, once as a number for the ratio tests and once as text
                    ' so the blank-field case can be told apart from zero.
                    Dim tanisu As Double = SafeReaderDouble(rd, "包装単位数", 0)
                    Dim soryou As Double = SafeReaderDouble(rd, "包装総量数", 0)
                    Dim sourotani As String = SafeReaderString(rd, "包装総量単位").Trim
                    Dim sourotanisuu As String = SafeReaderString(rd, "包装総量数").Trim
                    Dim housoukeitae As String = SafeReaderString(rd, "包装形態").Trim

                    Dim hanbaiKaisha As String = SafeReaderString(rd, "販売会社").Trim


                    ' 選定療養費
                    Dim senteiMemo As String = ""
                    ' The memo follows the same rules as the markers above. For example, with 経過措置
                    ' = 3 and equal codes the memo reads "3経過措置満了".
                    If isChuushi = True Then
                        senteiMemo = "製造販売中止"
                    ElseIf keikaint > 1 AndAlso yakkacodeStr <> "" AndAlso yakkacodeStr = yjcodeStr Then
                        senteiMemo = keikaint.ToString & "経過措置満了"
                    End If

                    ' 包装総量数の設定
                    Dim hoso As String
                    Dim dsp As String
                    ' When all quantity fields are empty or zero, the package text is only the
                    ' packaging form.
                    If sourotanisuu = "" AndAlso tanisu = 0.0 AndAlso soryou = 0.0 Then
                        hoso = housoukeitae
                        dsp = kousindate & "   " & hoso & "   " & hanbaiKaisha & "  " & gohatsuS2 & " 　" & senteiMemo
                    ElseIf tanisu = 0.0 OrElse tanisu = soryou Then
                        hoso = sourotanisuu & sourotani & housoukeitae
                        dsp = kousindate & "   " & hoso & "   " & hanbaiKaisha & "  " & gohatsuS2 & " 　" & senteiMemo
                    ElseIf tanisu <> 0.0 AndAlso soryou <> 0.0 AndAlso soryou / tanisu = Int(soryou / tanisu) Then
                        Dim wariateC As Integer = CInt(soryou / tanisu)
                        hoso = tanisu & sourotani & "×" & wariateC & housoukeitae
                        dsp = kousindate & "   " & hoso & "   " & hanbaiKaisha & "  　" & gohatsuS2 & " 　" & senteiMemo
                    Else
                        ' Otherwise both numbers are shown. For example, unit count 3 and total
                        ' 100 give "3錠×（全量100錠） PTP", since 100/3 is not a whole number.
                        hoso = tanisu & sourotani & "×（全量" & soryou & sourotani & "） " & housoukeitae
                        dsp = kousindate & "   " & hoso & "   " & hanbaiKaisha & "  　" & gohatsuS2 & " 　" & senteiMemo
                    End If

                    'バーコード用　薬価記入
                    Dim barcodeYakkaText As String
                    ' The price is read again for the barcode item, using the same format and unit
                    ' suffix as the hit-level price.
                    If TrySafeReaderDecimal(rd, "薬価", yakkaValue) Then
                        Dim barcodeYakkaFormatted As String = Format(yakkaValue, "#,##0.00")
                        barcodeYakkaText = barcodeYakkaFormatted & unitSuffix
                    Else
                        barcodeYakkaText = "無し"
                    End If


                    ' One KikakuItem is added per row, so a DrugHit holds one package line for
                    ' each matching row. DisplayText puts the JAN in front of the same tail text.
                    Dim item As New KikakuItem()
                    item.Jan13 = jan
                    item.Gtin14 = gtin14
                    item.DisplayTail = dsp          ' 後半からスタート（JANなし）
                    item.DisplayText = jan & dsp   ' コンボボックス表示（JAN13付き）
                    item.YakkaText = barcodeYakkaText
                    item.Seizou = hanbaiKaisha
                    item.HousouText = hoso
                    hit.Kikaku.Add(item)

                Catch
                    ' 個別レコードでエラーが出ても他のレコードを続ける
                End Try
            Loop

            '-------------------------------------------------------------------------
            ' リスト＆コンボボックスに反映
            '-------------------------------------------------------------------------
            ApplyHitsToUi()

        Catch ex As Exception
            ' A connection, SQL or reader error shows a message box. ApplyHitsToUi is then not
            ' called for this search, so the list stays as ClearSearchUi left it.
            MessageBox.Show(
                "y.mdb の検索中にエラーが発生しました：" & ex.Message,
                "エラー",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error
            )
        Finally
            ' The reader is closed before the connection, and close errors are ignored so the
            ' cleanup can always finish.
            If rd IsNot Nothing Then
                Try
                    rd.Close()
                Catch
                End Try
            End If

            If con IsNot Nothing AndAlso con.State = ConnectionState.Open Then
                Try
                    con.Close()
                Catch
                End Try
            End If
        End Try

        ' This also resets the title after a caught error, since the early Return paths inside the
        ' Try have already reset it themselves.
        Me.Text = "医療用医薬品 発注カードメーカー"
    End Sub

    ''' <summary>
    ''' Returns the names one query word maps to. An exact number key or kana key gives one name.
    ''' Otherwise it returns names whose kana keys start with the word, then names whose keys
    ''' contain it, each name once, at most 10 in all.
    ''' </summary>
    Private Function ResolveTsumuraKeywordCandidates(ByVal raw As String) As List(Of String)
        ' The shared map is filled on first use, so this method can be called without any earlier
        ' setup.
        EnsureTsumuraMapInitialized()

        Dim result As New List(Of String)

        ' Null or blank input returns an empty list, which CSerch treats as having no extra
        ' candidates.
        If raw Is Nothing Then Return result

        Dim token As String = raw.Trim()
        If token = "" Then Return result

        ' An exact key match returns at once with a single name, so the broader scans below never
        ' run for it.
        Dim tokenByNo As String = NormalizeTsumuraNoKey(token)
        If tokenByNo <> "" AndAlso _tsumuraMap.ContainsKey(tokenByNo) Then
            result.Add(_tsumuraMap(tokenByNo))
            Return result
        End If

        Dim tokenKana As String = NormalizeTsumuraKanaKey(token)
        If tokenKana <> "" AndAlso _tsumuraMap.ContainsKey(tokenKana) Then
            result.Add(_tsumuraMap(tokenKana))
            Return result
        End If

        ' Without a usable kana form there is nothing to compare against the keys, so no partial
        ' matching is tried.
        If tokenKana = "" Then Return result

        Dim candidates As New Dictionary(Of String, Boolean)()

        ' Keys of exactly three digits are skipped in both scans, so a kana fragment is compared
        ' only with non-number keys. Prefix matches are gathered before the substring pass, and
        ' the dictionary keeps each name only once across both passes.
        For Each kv As KeyValuePair(Of String, String) In _tsumuraMap
            Dim key As String = kv.Key
            Dim normalizedName As String = kv.Value

            Dim numericKey As Integer
            If key.Length = 3 AndAlso Integer.TryParse(key, numericKey) Then
                Continue For
            End If

            If key.StartsWith(tokenKana, StringComparison.Ordinal) Then
                If normalizedName IsNot Nothing AndAlso normalizedName <> "" AndAlso Not candidates.ContainsKey(normalizedName) Then
                    candidates.Add(normalizedName, True)
                End If
            End If
        Next

        ' The second pass finds the word anywhere in a key. It adds only names the prefix pass did
        ' not already collect.
        For Each kv As KeyValuePair(Of String, String) In _tsumuraMap
            Dim key As String = kv.Key
            Dim normalizedName As String = kv.Value

            Dim numericKey As Integer
            If key.Length = 3 AndAlso Integer.TryParse(key, numericKey) Then
                Continue For
            End If

            If key.IndexOf(tokenKana, StringComparison.Ordinal) >= 0 Then
                If normalizedName IsNot Nothing AndAlso normalizedName <> "" AndAlso Not candidates.ContainsKey(normalizedName) Then
                    candidates.Add(normalizedName, True)
                End If
            End If
        Next

        ' The list is capped at 10 names. A short fragment that appears in many keys does not
        ' flood the search term group.
        If candidates.Count > 0 Then
            For Each candidateName As String In candidates.Keys
                result.Add(candidateName)
                If result.Count >= 10 Then
                    Exit For
                End If
            Next
        End If

        Return result
    End Function


    ''' <summary>
    ''' Builds the three shared lookup dictionaries once. A non-null _tsumuraMap is the only check,
    ''' so all three dictionaries are created before any entry is added.
    ''' </summary>
    Private Shared Sub EnsureTsumuraMapInitialized()
        If _tsumuraMap IsNot Nothing Then Return

        _tsumuraMap = New Dictionary(Of String, String)()
        _tsumuraNoByNameKey = New Dictionary(Of String, String)()
        _tsumuraNameByNo = New Dictionary(Of String, String)()

        ' Each entry has the form "number|name|kana". AddTsumuraEntry receives the three parts and
        ' fills the dictionaries from them.
        Dim raw As String() = New String() _
        {
            "1|葛根湯|カッコントウ",
            "2|葛根湯加川きゅう辛夷|カッコントウカセンキュウシンイ",
            "3|乙字湯|オツジトウ",
            "5|安中散|アンチュウサン",
            "6|十味敗毒湯|ジュウミハイドクトウ",
            "7|八味地黄丸|ハチミジオウガン",
            "8|大柴胡湯|ダイサイコトウ",
            "9|小柴胡湯|ショウサイコトウ",
            "10|柴胡桂枝湯|サイコケイシトウ",
            "11|柴胡桂枝乾姜湯|サイコケイシカンキョウトウ",
            "12|柴胡加竜骨牡蛎湯|サイコカリュウコツボレイトウ",
            "14|半夏瀉心湯|ハンゲシャシントウ",
            "15|黄連解毒湯|オウレンゲドクトウ",
            "16|半夏厚朴湯|ハンゲコウボクトウ",
            "17|五苓散|ゴレイサン",
            "18|桂枝加朮附湯|ケイシカジュツブトウ",
            "19|小青竜湯|ショウセイリュウトウ",
            "20|防已黄耆湯|ボウイオウギトウ",
            "21|小半夏加茯苓湯|ショウハンゲカブクリョウトウ",
            "22|消風散|ショウフウサン",
            "23|当帰芍薬散|トウキシャクヤクサン",
            "24|加味逍遙散|カミショウヨウサン",
            "25|桂枝茯苓丸|ケイシブクリョウガン",
            "26|桂枝加竜骨牡蛎湯|ケイシカリュウコツボレイトウ",
            "27|麻黄湯|マオウトウ",
            "28|越婢加朮湯|エッピカジュツトウ",
            "29|麦門冬湯|バクモンドウトウ",
            "30|真武湯|シンブトウ",
            "31|呉茱萸湯|ゴシュユトウ",
            "32|人参湯|ニンジントウ",
            "33|大黄牡丹皮湯|ダイオウボタンピトウ",
            "34|白虎加人参湯|ビャッコカニンジントウ",
            "35|四逆散|シギャクサン",
            "36|木防已湯|モクボウイトウ",
            "37|半夏白朮天麻湯|ハンゲビャクジュツテンマトウ",
            "38|当帰四逆加呉茱萸生姜湯|トウキシギャクカゴシュユショウキョウトウ",
            "39|苓桂朮甘湯|リョウケイジュツカントウ",
            "40|猪苓湯|チョレイトウ",
            "41|補中益気湯|ホチュウエッキトウ",
            "43|六君子湯|リックンシトウ",
            "45|桂枝湯|ケイシトウ",
            "46|七物降下湯|シチモツコウカトウ",
            "47|釣藤散|チョウトウサン",
            "48|十全大補湯|ジュウゼンタイホトウ",
            "50|荊芥連翹湯|ケイガイレンギョウトウ",
            "51|潤腸湯|ジュンチョウトウ",
            "52|よく苡仁湯|ヨクイニントウ",
            "53|疎経活血湯|ソケイカッケツトウ",
            "54|抑肝散|ヨクカンサン",
            "55|麻杏甘石湯|マキョウカンセキトウ",
            "56|五淋散|ゴリンサン",
            "57|温清飲|ウンセイイン",
            "58|清上防風湯|セイジョウボウフウトウ",
            "59|治頭瘡一方|ヂヅソウイッポウ",
            "60|桂枝加芍薬湯|ケイシカシャクヤクトウ",
            "61|桃核承気湯|トウカクジョウキトウ",
            "62|防風通聖散|ボウフウツウショウサン",
            "63|五積散|ゴシャクサン",
            "64|炙甘草湯|シャカンゾウトウ",
            "65|帰脾湯|キヒトウ",
            "66|参蘇飲|ジンソイン",
            "67|女神散|ニョシンサン",
            "68|芍薬甘草湯|シャクヤクカンゾウトウ",
            "69|茯苓飲|ブクリョウイン",
            "70|香蘇散|コウソサン",
            "71|四物湯|シモツトウ",
            "72|甘麦大棗湯|カンバクタイソウトウ",
            "73|柴陥湯|サイカントウ",
            "74|調胃承気湯|チョウイジョウキトウ",
            "75|四君子湯|シクンシトウ",
            "76|竜胆瀉肝湯|リュウタンシャカントウ",
            "77|きゅう帰膠艾湯|キュウキキョウガイトウ",
            "78|麻杏よく甘湯|マキョウヨクカントウ",
            "79|平胃散|ヘイイサン",
            "80|柴胡清肝湯|サイコセイカントウ",
            "81|二陳湯|ニチントウ",
            "82|桂枝人参湯|ケイシニンジントウ",
            "83|抑肝散加陳皮半夏|ヨクカンサンカチンピハンゲ",
            "84|大黄甘草湯|ダイオウカンゾウトウ",
            "85|神秘湯|シンピトウ",
            "86|当帰飲子|トウキインシ",
            "87|六味丸|ロクミガン",
            "88|二朮湯|ニジュツトウ",
            "89|治打撲一方|ヂダボクイッポウ",
            "90|清肺湯|セイハイトウ",
            "91|竹じょ温胆湯|チクジョウンタントウ",
            "92|滋陰至宝湯|ジインシホウトウ",
            "93|滋陰降火湯|ジインコウカトウ",
            "95|五虎湯|ゴコトウ",
            "96|柴朴湯|サイボクトウ",
            "97|大防風湯|ダイボウフウトウ",
            "98|黄耆建中湯|オウギケンチュウトウ",
            "99|小建中湯|ショウケンチュウトウ",
            "100|大建中湯|ダイケンチュウトウ",
            "101|升麻葛根湯|ショウマカッコントウ",
            "102|当帰湯|トウキトウ",
            "103|酸棗仁湯|サンソウニントウ",
            "104|辛夷清肺湯|シンイセイハイトウ",
            "105|通導散|ツウドウサン",
            "106|温経湯|ウンケイトウ",
            "107|牛車腎気丸|ゴシャジンキガン",
            "108|人参養栄湯|ニンジンヨウエイトウ",
            "109|小柴胡湯加桔梗石膏|ショウサイコトウカキキョウセッコウ",
            "110|立効散|リッコウサン",
            "111|清心蓮子飲|セイシンレンシイン",
            "112|猪苓湯合四物湯|チョレイトウゴウシモツトウ",
            "113|三黄瀉心湯|サンオウシャシントウ",
            "114|柴苓湯|サイレイトウ",
            "115|胃苓湯|イレイトウ",
            "116|茯苓飲合半夏厚朴湯|ブクリョウインゴウハンゲコウボクトウ",
            "117|茵ちん五苓散|インチンゴレイサン",
            "118|苓姜朮甘湯|リョウキョウジュツカントウ",
            "119|苓甘姜味辛夏仁湯|リョウカンキョウミシンゲニントウ",
            "120|黄連湯|オウレントウ",
            "121|三物黄ごん湯|サンモツオウゴントウ",
            "122|排膿散及湯|ハイノウサンキュウトウ",
            "123|当帰建中湯|トウキケンチュウトウ",
            "124|川きゅう茶調散|センキュウチャチョウサン",
            "125|桂枝茯苓丸加よく苡仁|ケイシブクリョウガンカヨクイニン",
            "126|麻子仁丸|マシニガン",
            "127|麻黄附子細辛湯|マオウブシサイシントウ",
            "128|啓脾湯|ケイヒトウ",
            "133|大承気湯|ダイジョウキトウ",
            "134|桂枝加芍薬大黄湯|ケイシカシャクヤクダイオウトウ",
            "135|茵ちん蒿湯|インチンコウトウ",
            "136|清暑益気湯|セイショエッキトウ",
            "137|加味帰脾湯|カミキヒトウ",
            "138|桔梗湯|キキョウトウ",
            "501|紫雲膏|シウンコウ"
        }

        For Each line As String In raw
            Dim parts As String() = line.Split("|"c)
            ' Lines with fewer than three parts are skipped rather than raising an error; any
            ' extra parts beyond the third are ignored.
            If parts IsNot Nothing AndAlso parts.Length >= 3 Then
                AddTsumuraEntry(parts(0), parts(1), parts(2))
            End If
        Next
    End Sub


End Class
