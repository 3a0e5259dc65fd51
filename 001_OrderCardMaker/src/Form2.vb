' Prints a medicine order card and keeps its printer settings in ./Env/system.xml, a one-row table
' with X, Y and Printer columns. The load handler restores or creates that row and reads a
' price-era label from y.mdb. The print button copies the barcode panel's on-screen pixels into a
' bitmap, saves the chosen printer and starts PrintDocument1. The PrintPage handler then re-reads
' the offsets from the file and draws a grayscale barcode and the form's text at their control
' positions, shifted by those offsets. The capture must therefore happen before Print is called,
' because PrintPage reads bitImg.
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Drawing.Printing
Imports System.Drawing.Text

Public Class Form2

    ''' <summary>
    ''' GDI block copy between two device contexts, used to capture the pixels JAN_P currently
    ''' shows.
    ''' </summary>
    Private Declare Auto Function BitBlt Lib "gdi32.dll" (
    ByVal hdcDest As IntPtr,
    ByVal nXDest As Integer,
    ByVal nYDest As Integer,
    ByVal nWidth As Integer,
    ByVal nHeight As Integer,
    ByVal hdcSrc As IntPtr,
    ByVal nXSrc As Integer,
    ByVal nYSrc As Integer,
    ByVal dwRop As Integer) As Boolean

    ''' <summary>
    ''' Raster operation that copies source pixels to the destination unchanged.
    ''' </summary>
    Const SRCCOPY As Integer = &HCC0020

    ''' <summary>
    ''' Jancode is the barcode data that JAN_P_Paint hands to the renderers.
    ''' </summary>
    Dim Jancode, bef As String
    Dim YakuhinName As String ' 印刷用の変数を追加
    Dim YakuhinNameFontSize As Integer ' フォントサイズ用の変数を追加

    ''' <summary>
    ''' bitImg holds the panel capture made in Print_Click; img holds the grayscale copy made from
    ''' it in PrintPage.
    ''' </summary>
    Dim bitImg As Bitmap
    Dim img As Bitmap

    ''' <summary>
    ''' Offsets added to every control position on the printed page; PrintPage recomputes them from
    ''' the file on each page.
    ''' </summary>
    Dim zureX As Integer
    Dim zureY As Integer

    ''' <summary>
    ''' Stored offsets as read from the file, used to seed the offset dialog.
    ''' </summary>
    Dim PrintzureX As Integer
    Dim PrintzureY As Integer

    Dim dlgFile As OpenFileDialog = New OpenFileDialog

    ''' <summary>
    ''' Shared by all handlers but reassigned from a fresh read of system.xml in each one; only row
    ''' 0 is ever used.
    ''' </summary>
    Dim dtTable As DataTable
    Dim dtRow As DataRow
    Dim dtColumn As DataColumn
    ''' <summary>
    ''' Set to 1 when the file's table already has a Printer column.
    ''' </summary>
    Dim flag As Integer

    Dim Test As String

    Dim YakkaEraLabel As String = ""

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ラベルが設定されているはずだが、一応ロード時にも JAN を取得しておく
        Jancode = BarcordPrinter.KakushiJan.Text

        ' プリンタ一覧をComboBox1にセット（印刷デバイスは表示名で扱う）
        ComboBox1.Items.Clear()
        For Each printerName As String In PrinterSettings.InstalledPrinters
            ComboBox1.Items.Add(printerName)
        Next

        ' ===== system.xml から最後に選択されていたプリンタ名を復元して選択 =====
        Dim ds As DataSet = New DataSet()
        ' Stays False when the file is missing, unreadable or has no table, which selects the
        ' default row below.
        Dim loaded As Boolean = False
        Try
            If System.IO.File.Exists("./Env/system.xml") Then
                Using sr As New StreamReader("./Env/system.xml", System.Text.Encoding.GetEncoding("Shift_Jis"))
                    ds.ReadXml(sr)
                End Using
                If ds.Tables.Count > 0 Then
                    dtTable = ds.Tables(0)
                    loaded = True
                End If
            End If
        Catch
            loaded = False
        End Try

        ' Default single row X=0, Y=0, empty Printer, in a table named Env so its rows are written
        ' as Env elements.
        If Not loaded Then
            ' 既存フォーマットに合わせて列構成を用意（X, Y, Printer）
            dtTable = New DataTable("Env")
            dtTable.Columns.Add("X", GetType(Integer))
            dtTable.Columns.Add("Y", GetType(Integer))
            dtTable.Columns.Add("Printer", GetType(String))
            ds.Tables.Add(dtTable)
            dtRow = dtTable.NewRow()
            dtRow("X") = 0
            dtRow("Y") = 0
            dtRow("Printer") = ""
            dtTable.Rows.Add(dtRow)
        Else
            dtRow = dtTable.Rows(0)
            ' Files without a Printer column get one, with an empty value.
            If Not dtTable.Columns.Contains("Printer") Then
                dtTable.Columns.Add("Printer", GetType(String))
                dtRow("Printer") = ""
            End If
        End If

        Dim savedPrinter As String = ""
        ' A row whose XML has no Printer element reads back as DBNull, which is treated as no
        ' saved printer.
        If dtRow.Table.Columns.Contains("Printer") AndAlso Not Convert.IsDBNull(dtRow("Printer")) Then
            savedPrinter = CStr(dtRow("Printer"))
        End If

        ' 保存されていたプリンタ名があればそれを選択、無ければ先頭を選択
        If savedPrinter <> "" AndAlso ComboBox1.Items.Contains(savedPrinter) Then
            ComboBox1.Text = savedPrinter
        Else
            If ComboBox1.Items.Count > 0 Then
                ComboBox1.SelectedIndex = 0
                ' system.xml にも即座に保存（初回起動時のフォールバック値を書き込む）
                dtRow("Printer") = ComboBox1.Text
            End If
        End If

        ' ここでは system.xml を保存しておく（後で設定が変わった際に上書きされます）
        Try
            ' The file is written back on every load, so the handlers below can open it without
            ' checking that it exists.
            If Not Directory.Exists("./Env") Then
                Directory.CreateDirectory("./Env")
            End If
            Using sw As New StreamWriter("./Env/system.xml", False, System.Text.Encoding.GetEncoding("Shift_Jis"))
                ds.WriteXml(sw)
            End Using
        Catch
            ' 書き込み失敗は無視
        End Try
        ' ===== ここまで =====

        ' y.mdb の meta テーブルから YakkaEra を取得してラベルに反映する
        Try
            Dim mdbConnectionPath As String = "./y.mdb"
            ' ExecuteScalar returns Nothing when meta has no YakkaEra row; that, DBNull or a blank
            ' value all leave Label2 as designed. For example, era "R6" gives "R6 薬価".
            If System.IO.File.Exists(mdbConnectionPath) Then
                Dim connString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mdbConnectionPath & ";"
                Using accConn As New OleDbConnection(connString)
                    accConn.Open()
                    Dim sqlText As String = "SELECT 値 FROM meta WHERE キー = 'YakkaEra'"
                    Using readCmd As New OleDbCommand(sqlText, accConn)
                        Dim val As Object = readCmd.ExecuteScalar()
                        If val IsNot Nothing AndAlso Not Convert.IsDBNull(val) Then
                            YakkaEraLabel = val.ToString().Trim()
                            If YakkaEraLabel <> "" Then
                                Label2.Text = YakkaEraLabel & " 薬価"
                            End If
                        End If
                    End Using
                End Using
            End If
        Catch
            ' meta テーブルが無い／接続できない場合は無視する（既存の表示を変えない）
        End Try
    End Sub

    Private Sub Print_Click(sender As Object, e As EventArgs) Handles Print.Click

        'プリンタを設定
        PrintDocument1.PrinterSettings.PrinterName = ComboBox1.Text

        '描画先とするImageオブジェクトを作成する
        Dim g As Graphics = JAN_P.CreateGraphics()
        ' Creating the bitmap from the panel's Graphics gives it the panel's resolution.
        bitImg = New System.Drawing.Bitmap(JAN_P.Size.Width, JAN_P.Size.Height, g)

        'ImageオブジェクトのGraphicsオブジェクトを作成する
        Dim g2 As Graphics = Graphics.FromImage(bitImg)

        'デバイスコンテキストを取得する
        Dim panelDc As IntPtr = g.GetHdc()
        ' bitmapDc receives the copy, and panelDc is read.
        Dim bitmapDc As IntPtr = g2.GetHdc()

        'Bitmapに描画する
        BitBlt(bitmapDc, 0, 0, JAN_P.ClientRectangle.Width, JAN_P.ClientRectangle.Height, panelDc, 0, 0, SRCCOPY)

        '後処理
        g.ReleaseHdc(panelDc)
        ' Each HDC is released before its Graphics is disposed, because a Graphics cannot be used
        ' while its HDC is held.
        g2.ReleaseHdc(bitmapDc)
        g2.Dispose()
        g.Dispose()


        ' Re-reads the file and writes the chosen printer into row 0, adding the Printer column
        ' first if the file lacks it.
        Dim ds As DataSet = New DataSet()
        Dim sr = New StreamReader("./Env/system.xml", System.Text.Encoding.GetEncoding("Shift_Jis"))

        ds.ReadXml(sr)

        dtTable = ds.Tables(0)
        dtColumn = dtTable.Columns(0)

        flag = 0

        For Each dtColumn In dtTable.Columns
            If dtColumn.ColumnName = "Printer" Then
                flag = 1
            End If
        Next

        If flag = 0 Then
            dtTable.Columns.Add("Printer", GetType(String))
            dtRow = dtTable.NewRow()
            dtTable.Rows(0)("Printer") = ComboBox1.Text
        ElseIf flag = 1 Then
            dtTable.Rows(0)("Printer") = ComboBox1.Text
        End If

        dtRow = dtTable.Rows(0)

        sr.Close()


        ' Overwrites the whole file with the updated DataSet.
        Dim w = New StreamWriter("./Env/system.xml", False, System.Text.Encoding.GetEncoding("Shift_Jis"))

        ds.WriteXml(w)

        w.Close()

        ' 印刷開始
        Try
            ' PrintDocument.Print() を呼ぶと内部で PrintController を使って印刷が開始されます
            PrintDocument1.Print()
            ' Both bitmaps are disposed once the card is printed, not inside PrintPage: Mono draws the
            ' page after PrintPage returns. bitImg is created only here, so each print needs a fresh capture.
            bitImg.Dispose()
            img.Dispose()
        Catch ex As Exception
            MessageBox.Show("印刷に失敗しました。" & vbCrLf & ex.Message, "印刷エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs whether printing succeeded or failed, so the form closes either way.
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Draws one page. The base shift of −10, −25 is applied to the stored margins, e.g. X=0, Y=0
    ''' gives zureX=−10, zureY=−25, so a control at (30, 40) prints at (20, 15).
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PrintDocument1.PrintPage

        Dim ds As DataSet = New DataSet
        Dim sr = New StreamReader("./Env/system.xml", System.Text.Encoding.GetEncoding("Shift_Jis"))

        ds.ReadXml(sr)

        dtTable = ds.Tables(0)
        dtRow = dtTable.Rows(0)

        sr.Close()


        zureX = dtRow("X") - 10
        zureY = dtRow("Y") - 25


        ' The grayscale copy, not the raw capture, is what goes on paper.
        img = Monotone(bitImg)

        e.Graphics.DrawImage(img, JAN_P.Location.X + zureX, JAN_P.Location.Y + zureY)


        ' 薬品名の長さに応じてフォントサイズを変更する
        If Me.Yakuname.Text.Length < 14 Then
            YakuhinNameFontSize = 16
            YakuhinName = Me.Yakuname.Text ' 元の薬品名をそのまま設定
        Else
            YakuhinNameFontSize = 12 ' フォントサイズを小さく設定
            If Me.Yakuname.Text.Length > 17 Then
                ' 17文字より長い場合は Mid 関数を使用して17文字目までを取り出し、改行してから18文字目以降を追加
                YakuhinName = Strings.Mid(Me.Yakuname.Text, 1, 17) & Environment.NewLine & Strings.Mid(Me.Yakuname.Text, 18)
            Else
                ' 14文字から17文字までの場合はそのまま設定
                YakuhinName = Me.Yakuname.Text
            End If
        End If

        ' Ink color follows the radio buttons on BarcordPrinter; if none is checked, the name is
        ' not printed.
        If BarcordPrinter.RadioButton1.Checked Then
            ' 処理1のコード（フォントサイズYakuhinNameFontSize、色黒）
            e.Graphics.DrawString(YakuhinName, New Font("ＭＳ ゴシック", YakuhinNameFontSize, FontStyle.Bold), Brushes.Black, Me.Yakuname.Location.X + zureX, Me.Yakuname.Location.Y + zureY)
        ElseIf BarcordPrinter.RadioButton2.Checked Then
            ' 処理2のコード（フォントサイズYakuhinNameFontSize、色赤）
            e.Graphics.DrawString(YakuhinName, New Font("ＭＳ ゴシック", YakuhinNameFontSize, FontStyle.Bold), Brushes.Red, Me.Yakuname.Location.X + zureX, Me.Yakuname.Location.Y + zureY)
        ElseIf BarcordPrinter.RadioButton3.Checked Then
            ' 処理3のコード（フォントサイズYakuhinNameFontSize、色青）
            e.Graphics.DrawString(YakuhinName, New Font("ＭＳ ゴシック", YakuhinNameFontSize, FontStyle.Bold), Brushes.Blue, Me.Yakuname.Location.X + zureX, Me.Yakuname.Location.Y + zureY)
        End If

        ' Each field has its own fixed nudge on top of the shared offsets, e.g. 10 units down for
        ' TSeizou and Thattyuu.
        e.Graphics.DrawString(Me.TSeizou.Text, New Font("ＭＳ Ｐ明朝", 12, FontStyle.Bold), Brushes.Black, Me.TSeizou.Location.X + zureX, Me.TSeizou.Location.Y + zureY + 10)
        e.Graphics.DrawString(Me.Thattyuu.Text, New Font("ＭＳ Ｐ明朝", 11, FontStyle.Bold), Brushes.Black, Me.Thattyuu.Location.X + zureX + 5, Me.Thattyuu.Location.Y + zureY + 10)
        e.Graphics.DrawString(Me.THousou.Text, New Font("ＭＳ Ｐ明朝", 10), Brushes.Black, Me.THousou.Location.X + zureX + 0, Me.THousou.Location.Y + zureY + 2)
        e.Graphics.DrawString(Me.Label2.Text, New Font("ＭＳ Ｐ明朝", 10), Brushes.Black, Me.Label2.Location.X + zureX, Me.Label2.Location.Y + zureY + 2)
        e.Graphics.DrawString(Me.Yakka.Text, New Font("ＭＳ Ｐ明朝", 10), Brushes.Black, Me.Yakka.Location.X + zureX, Me.Yakka.Location.Y + zureY + 2)
        e.Graphics.DrawString(Me.Comment.Text, New Font("ＭＳ Ｐ明朝", 10), Brushes.Black, Me.Comment.Location.X + zureX, Me.Comment.Location.Y + zureY + 2)


        Using jFont = New Font("ＭＳ ゴシック", 10)

            ' The JAN digits are centered in a band 18 units high that spans the panel's width,
            ' placed at JanLabel's vertical position.
            Using janLabelFormat = New StringFormat()

                janLabelFormat.Alignment = StringAlignment.Center

                janLabelFormat.LineAlignment = StringAlignment.Center

                ' Mono clips a print page's layout rectangle away from the text, so the digits are not clipped.
                janLabelFormat.FormatFlags = StringFormatFlags.NoClip

                ' 囲み文字用の矩形範囲

                Dim janLabelRect = New RectangleF(JAN_P.Location.X + zureX, JanLabel.Location.Y + zureY, JAN_P.Width, 18)

                e.Graphics.DrawString(Me.JanLabel.Text, jFont, Brushes.Black, janLabelRect, janLabelFormat)

            End Using

        End Using

        ' Label10 and Label1 print only while Label10 is shown on the form.
        If Label10.Visible = True Then

            ' ラベル10と1を印刷
            e.Graphics.DrawString(Me.Label10.Text, New Font("ＭＳ Ｐ明朝", 12), Brushes.Black, Me.Label10.Location.X + zureX + 5, Me.Label10.Location.Y + zureY - 4)
            e.Graphics.DrawString(Me.Label1.Text, New Font("ＭＳ Ｐ明朝", 11), Brushes.Black, Me.Label1.Location.X + zureX + 20, Me.Label1.Location.Y + zureY - 4)
        End If


    End Sub

    ''' <summary>
    ''' The renderer is chosen by BarcordPrinter.IsGtin14Display, and either one draws Jancode
    ''' across the whole client area. This painted image is what Print_Click captures.
    ''' </summary>
    Private Sub JAN_P_Paint(sender As Object, e As Windows.Forms.PaintEventArgs) Handles JAN_P.Paint
        Dim bounds As New System.Drawing.Rectangle(0, 0, JAN_P.ClientSize.Width, JAN_P.ClientSize.Height)

        ' GTIN-14 表示の判定
        If BarcordPrinter.IsGtin14Display Then
            ' GTIN-14の描画
            Gs1DataBarLimitedRenderer.Draw(Jancode, e.Graphics, bounds, False)
        Else
            ' EAN-13の描画
            Ean13BarcodeRenderer.Draw(Jancode, e.Graphics, bounds, False)
        End If

    End Sub

    ''' <summary>
    ''' Returns a new bitmap the caller owns. Each output channel becomes 0.333 × (R + G + B), so
    ''' pure red (255, 0, 0) comes out near gray 85 in all three channels.
    ''' </summary>
    Private Function Monotone(ByVal SourceImage As System.Drawing.Image) As System.Drawing.Bitmap

        Dim newBmp As Bitmap = New System.Drawing.Bitmap( _
            SourceImage.Width, SourceImage.Height)

        Dim g As Graphics = Graphics.FromImage(newBmp)

        Dim ia As System.Drawing.Imaging.ImageAttributes = _
            New System.Drawing.Imaging.ImageAttributes()

        Dim cm As System.Drawing.Imaging.ColorMatrix = _
            New System.Drawing.Imaging.ColorMatrix()

        '均等係数によるグレースケール化
        cm.Matrix00 = 0.333F
        cm.Matrix01 = 0.333F
        cm.Matrix02 = 0.333F
        cm.Matrix10 = 0.333F
        cm.Matrix11 = 0.333F
        cm.Matrix12 = 0.333F
        cm.Matrix20 = 0.333F
        cm.Matrix21 = 0.333F
        cm.Matrix22 = 0.333F
        ' Matrix33 keeps alpha unchanged; Matrix44 is the homogeneous term and must stay 1 for the
        ' matrix to work.
        cm.Matrix33 = 1
        cm.Matrix44 = 1


        ia.SetColorMatrix(cm)

        'ImageAttributesを使用して描画
        g.DrawImage(SourceImage, _
            New Rectangle(New System.Drawing.Point(), SourceImage.Size), 0, 0, SourceImage.Width, SourceImage.Height, GraphicsUnit.Pixel, ia)

        ia.Dispose()
        g.Dispose()

        Return newBmp

    End Function


    ''' <summary>
    ''' Accepts only the characters 0 through 9; every other key, control keys included, is
    ''' swallowed by setting Handled.
    ''' </summary>
    Private Sub TextX_KeyPress(sender As Object, e As KeyPressEventArgs)

        If e.KeyChar < "0"c Or e.KeyChar > "9"c Then
            'キーは押されたが、「0」から「9」以外の場合

            'イベントをキャンセルする
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Same digit-only filter as TextX_KeyPress.
    ''' </summary>
    Private Sub TextY_KeyPress(sender As Object, e As KeyPressEventArgs)

        If e.KeyChar < "0"c Or e.KeyChar > "9"c Then
            'キーは押されたが、「0」から「9」以外の場合

            'イベントをキャンセルする
            e.Handled = True
        End If

    End Sub


    ''' <summary>
    ''' Opens FormPrintZure seeded with the stored X and Y and writes the file back only on OK;
    ''' Cancel leaves it untouched. The raw dialog values are stored, and PrintPage subtracts its
    ''' base shift later.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim ds As New DataSet
        Dim sr = New StreamReader("./Env/system.xml", System.Text.Encoding.GetEncoding("Shift_Jis"))

        ds.ReadXml(sr)

        dtTable = ds.Tables(0)
        dtRow = dtTable.Rows(0)

        sr.Close()

        PrintzureX = dtRow("X")
        PrintzureY = dtRow("Y")

        Dim fpz As New FormPrintZure
        fpz.MarginX = PrintzureX
        fpz.MarginY = PrintzureY
        If fpz.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then

            zureX = fpz.MarginX
            zureY = fpz.MarginY


            dtRow("X") = zureX
            dtRow("Y") = zureY

            dtTable = ds.Tables(0)


            Dim w = New StreamWriter("./Env/system.xml", False, System.Text.Encoding.GetEncoding("Shift_Jis"))

            ds.WriteXml(w)

            w.Close()

        End If

    End Sub

    ''' <summary>
    ''' Binds the grid to the table as it reads from the file at this moment.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        Dim ds As New DataSet
        Dim sr = New StreamReader("./Env/system.xml", System.Text.Encoding.GetEncoding("Shift_Jis"))

        ds.ReadXml(sr)

        dtTable = ds.Tables(0)
        DataGridView1.DataSource = dtTable

        sr.Close()

    End Sub

End Class
