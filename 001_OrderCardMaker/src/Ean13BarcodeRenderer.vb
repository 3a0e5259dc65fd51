Option Explicit On
Option Strict On

''' <summary>
''' JANコード（EAN-13）のバーコードを描画する。
''' </summary>
Friend NotInheritable Class Ean13BarcodeRenderer

    Private Shared ReadOnly LPatterns As String() = {"0001101", "0011001", "0010011", "0111101", "0100011", "0110001", "0101111", "0111011", "0110111", "0001011"}
    Private Shared ReadOnly GPatterns As String() = {"0100111", "0110011", "0011011", "0100001", "0011101", "0111001", "0000101", "0010001", "0001001", "0010111"}
    Private Shared ReadOnly RPatterns As String() = {"1110010", "1100110", "1101100", "1000010", "1011100", "1001110", "1010000", "1000100", "1001000", "1110100"}
    ' The first digit is not drawn as bars; it chooses L or G for each of the six left digits.
    Private Shared ReadOnly Parities As String() = {"LLLLLL", "LLGLGG", "LLGGLG", "LLGGGL", "LGLLGG", "LGGLLG", "LGGGLL", "LGLGLG", "LGLGGL", "LGGLGL"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A code that is not 13 digits with a valid check digit draws nothing.
    ''' </summary>
    Public Shared Sub Draw(code As String, g As Graphics, bounds As Rectangle, showText As Boolean)
        Dim modules As String = Encode(code)
        If modules Is Nothing Then Return
        DrawModules(modules, 11, 7, g, bounds, If(showText, code, Nothing))
    End Sub

    ''' <returns>95 modules as "1" (bar) and "0" (space), or Nothing when the code cannot be encoded.</returns>
    Friend Shared Function Encode(code As String) As String
        If code Is Nothing OrElse code.Length <> 13 OrElse GtinUtility.NormalizeJan13(code) Is Nothing Then Return Nothing
        Dim parity As String = Parities(AscW(code(0)) - AscW("0"c))
        Dim sb As New System.Text.StringBuilder("101")
        For i As Integer = 1 To 6
            Dim d As Integer = AscW(code(i)) - AscW("0"c)
            sb.Append(If(parity(i - 1) = "L"c, LPatterns(d), GPatterns(d)))
        Next
        sb.Append("01010")
        For i As Integer = 7 To 12
            sb.Append(RPatterns(AscW(code(i)) - AscW("0"c)))
        Next
        sb.Append("101")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Draws the modules in whole pixels, as wide as the bounds allow with the quiet zones, centred;
    ''' text, when given, goes under the bars.
    ''' </summary>
    Friend Shared Sub DrawModules(modules As String, quietLeft As Integer, quietRight As Integer, g As Graphics, bounds As Rectangle, text As String)
        Dim moduleWidth As Integer = Math.Max(1, bounds.Width \ (modules.Length + quietLeft + quietRight))
        Dim left As Integer = bounds.Left + (bounds.Width - modules.Length * moduleWidth) \ 2
        Dim barHeight As Integer = bounds.Height
        Dim textFont As Font = Nothing
        If text IsNot Nothing Then
            textFont = New Font(FontFamily.GenericSansSerif, Math.Max(6.0F, bounds.Height / 6.0F), GraphicsUnit.Pixel)
            barHeight = Math.Max(1, bounds.Height - CInt(Math.Ceiling(textFont.GetHeight(g))))
        End If

        Dim oldMode As Drawing2D.SmoothingMode = g.SmoothingMode
        g.SmoothingMode = Drawing2D.SmoothingMode.None
        For i As Integer = 0 To modules.Length - 1
            If modules(i) = "1"c Then
                g.FillRectangle(Brushes.Black, left + i * moduleWidth, bounds.Top, moduleWidth, barHeight)
            End If
        Next
        g.SmoothingMode = oldMode

        If textFont IsNot Nothing Then
            Using sf As New StringFormat() With {.Alignment = StringAlignment.Center}
                g.DrawString(text, textFont, Brushes.Black, New RectangleF(bounds.Left, bounds.Top + barHeight, bounds.Width, bounds.Height - barHeight), sf)
            End Using
            textFont.Dispose()
        End If
    End Sub

End Class
