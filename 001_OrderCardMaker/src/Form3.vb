''' <summary>
''' Collects the order-card fields typed on this form, checks the barcode number and copies
''' everything onto Form2, which is then shown modally as a preview. BarcordPrinter.IsGtin14Display
''' chooses between a 13-digit JAN code and a 14-digit GTIN14, both for the input limit set at load
''' and for the checks and label text at preview time. The number is checked for length and digits,
''' a corrected check digit may replace it, and GTIN14 codes must also fit GS1 DataBar Limited
''' before any of Form2 is changed. The chosen colour, the font size, and the barcode width and
''' position come from settings on BarcordPrinter.
''' </summary>
Public Class Form3
    Private Sub Preview_Click(sender As Object, e As EventArgs) Handles Preview.Click
        Dim janText As String = TextBox2.Text.Trim()
        Dim codeLength As Integer = If(BarcordPrinter.IsGtin14Display, 14, 13)
        Dim codeLabel As String = If(BarcordPrinter.IsGtin14Display, "GTIN14", "JANコード")

        If janText.Length <> codeLength Then
            MsgBox(codeLabel & "は" & codeLength.ToString() & "桁で入力してください。", MsgBoxStyle.Critical, "Error!!")
            Exit Sub
        End If
        If Not GtinUtility.IsDigits(janText) Then
            MsgBox(codeLabel & "に数字以外の文字が含まれています。", MsgBoxStyle.Critical, "Error!!")
            Exit Sub
        End If

        ' Nothing aborts the preview; a result that differs from the typed code replaces both
        ' janText and the text box, so the user sees the corrected code.
        Dim repairedCode As String = GtinUtility.RepairCheckDigit(janText, codeLength)
        If repairedCode Is Nothing Then
            MsgBox(codeLabel & "を確認できませんでした。", MsgBoxStyle.Critical, "Error!!")
            Exit Sub
        End If
        If repairedCode <> janText Then
            MsgBox(codeLabel & "のチェックデジットが不正だったため、末尾を自動修正しました。", MsgBoxStyle.Exclamation, "チェックデジット修正")
            janText = repairedCode
            TextBox2.Text = janText
        End If

        If BarcordPrinter.IsGtin14Display AndAlso Not GtinUtility.IsDataBarLimitedCompatible(janText) Then
            MsgBox("GS1 DataBar Limitedで表示できるGTIN14は先頭が0または1のコードです。", MsgBoxStyle.Critical, "GTIN14")
            Exit Sub
        End If

        ' Nothing on Form2 is written until every check above has passed.
        BarcordPrinter.KakushiJan.Text = janText
        'Form2のプロパティ設定
        Form2.Yakuname.Text = TextBox1.Text

        If BarcordPrinter.RadioButton1.Checked = True Then
            Form2.Yakuname.ForeColor = System.Drawing.Color.Black
        ElseIf BarcordPrinter.RadioButton2.Checked = True Then
            Form2.Yakuname.ForeColor = System.Drawing.Color.Red
        ElseIf BarcordPrinter.RadioButton3.Checked = True Then
            Form2.Yakuname.ForeColor = System.Drawing.Color.Blue
        End If

        ' Names shorter than 16 characters get 16pt bold, longer ones 12pt bold, so long names
        ' take less room on the card.
        If Form2.Yakuname.Text.Length < 16 Then
            Form2.Yakuname.Font = New Font(Form2.Yakuname.Font.FontFamily.Name, 16, FontStyle.Bold)
        Else
            Form2.Yakuname.Font = New Font(Form2.Yakuname.Font.FontFamily.Name, 12, FontStyle.Bold)
        End If

        Form2.TSeizou.Text = TextBox6.Text
        Form2.Thattyuu.Text = TextBox4.Text
        Form2.THousou.Text = TextBox5.Text
        Form2.Yakka.Text = TextBox3.Text
        If BarcordPrinter.IsGtin14Display Then
            ' GTIN14 is printed with the "(01)" application identifier in front; JAN codes are
            ' printed as typed.
            Form2.JanLabel.Text = "(01)" & janText
        Else
            Form2.JanLabel.Text = janText
        End If

        If TextBox7.Text = "" Then
            Form2.Label10.Visible = False
        Else
            Form2.Label10.Visible = True
        End If

        Form2.Label1.Text = TextBox7.Text
        Form2.Comment.Text = TextBox8.Text

        'バーコードの幅を設定
        Form2.JAN_P.Width = CInt(BarcordPrinter.TextBox2.Text)
        ' Centres the barcode in a 200-pixel band that starts at x=72, e.g. width 160 gives Left =
        ' 72 + 40/2 = 92.
        Form2.JAN_P.Left = 72 + ((200 - BarcordPrinter.TextBox2.Text) / 2)

        ' Right-aligns the packaging text so that its right edge sits at x=318 whatever its width.
        Form2.THousou.Location = New Point(318 - Form2.THousou.Size.Width, Form2.THousou.Location.Y)
        Form2.ShowDialog()
    End Sub

    ''' <summary>
    ''' Lets control keys such as Backspace through and blocks other non-digit keys, but pasted text
    ''' skips this filter, which is why Preview_Click checks for digits again.
    ''' </summary>
    Private Sub TextBox2_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        If Char.IsControl(e.KeyChar) = False Then
            '押されたキーが0～9でない場合は、イベントをキャンセルする
            If e.KeyChar < "0"c OrElse "9"c < e.KeyChar Then
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub Form3_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If BarcordPrinter.IsGtin14Display Then
            TextBox2.MaxLength = 14
            Label2.Text = "GTIN14"
        Else
            TextBox2.MaxLength = 13
            Label2.Text = "JAN"
        End If
        Label1.Select()
    End Sub
End Class
