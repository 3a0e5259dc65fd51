Imports OrderCardMaker

''' <summary>
''' The symbols drawn are compared, module for module, with the patterns that zint prints for the
''' same codes (zint -b 13 / -b 30 --dump, kept here as data).
''' </summary>
Public Class BarcodeTests

    <Theory>
    <InlineData("4987123456784", "A2 C4 BB 32 6D 0A AE 4E A1 12 45 CA")>
    <InlineData("0000000000000", "A3 46 8D 1A 34 6A B9 72 E5 CB 97 2A")>
    Public Sub Ean13MatchesZint(code As String, zintDump As String)
        Assert.Equal(Modules(zintDump, 95), Drawn(Sub(g, r) Ean13BarcodeRenderer.Draw(code, g, r, True), 113 * 3))
    End Sub

    ''' <summary>Left and right characters from every group that a GTIN-14 can reach.</summary>
    <Theory>
    <InlineData("14987123000014", "47 92 4F 55 5B 14 5D 17 21 40")>
    <InlineData("19994775030004", "4F 2D B5 F5 5D 15 D7 67 A1 40")>
    <InlineData("10067874800003", "4B AC 76 15 2B 35 50 8A 01 40")>
    <InlineData("00002033571007", "56 A2 18 16 95 95 76 FA F7 40")>
    Public Sub DataBarLimitedMatchesZint(code As String, zintDump As String)
        Assert.Equal(Modules(zintDump, 74), Drawn(Sub(g, r) Gs1DataBarLimitedRenderer.Draw(code, g, r, False), 76 * 4))
    End Sub

    <Fact>
    Public Sub CodesThatCannotBeEncodedDrawNothing()
        For Each code In {"", Nothing, "498712345678", "49871234567A4", "4987123456785"}
            Assert.Equal("", Drawn(Sub(g, r) Ean13BarcodeRenderer.Draw(code, g, r, True), 300))
        Next
        For Each code In {"", "4987123456784", "24987123000018", "1498712300001A", "14987123000015"}
            Assert.Equal("", Drawn(Sub(g, r) Gs1DataBarLimitedRenderer.Draw(code, g, r, True), 300))
        Next
    End Sub

    ''' <summary>zint's bits from the first bar to the last.</summary>
    Private Shared Function Modules(dump As String, count As Integer) As String
        Dim bits = String.Concat(dump.Split(" "c).Select(Function(b) Convert.ToString(Convert.ToInt32(b, 16), 2).PadLeft(8, "0"c))).Substring(0, count)
        Return bits.Trim("0"c)
    End Function

    ''' <summary>
    ''' Draws into a white bitmap and reads the top row from the first bar to the last, one bit a
    ''' module; the modules must be whole pixels of one width.
    ''' </summary>
    Private Shared Function Drawn(draw As Action(Of Graphics, Rectangle), width As Integer) As String
        Using bmp As New Bitmap(width, 80)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                draw(g, New Rectangle(0, 0, width, 80))
            End Using
            Dim row = String.Concat(Enumerable.Range(0, width).Select(Function(x) If(bmp.GetPixel(x, 0).R < 128, "1", "0"))).Trim("0"c)
            If row = "" Then Return ""
            Dim moduleWidth = Enumerable.Range(1, row.Length).Last(Function(w) row.Length Mod w = 0 AndAlso Enumerable.Range(0, row.Length \ w).All(Function(i) row.Substring(i * w, w).Distinct().Count() = 1))
            Return String.Concat(Enumerable.Range(0, row.Length \ moduleWidth).Select(Function(i) row(i * moduleWidth)))
        End Using
    End Function

End Class
