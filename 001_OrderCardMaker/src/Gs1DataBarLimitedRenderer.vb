Option Explicit On
Option Strict On

''' <summary>
''' GTIN-14 を GS1 DataBar Limited（ISO/IEC 24724）で描画する。
''' </summary>
Friend NotInheritable Class Gs1DataBarLimitedRenderer

    ' Per character group: the first value, the even-subset combinations, the odd and even module
    ' sums and the widest odd and even elements.
    Private Shared ReadOnly GroupStart As Integer() = {0, 183064, 820064, 1000776, 1491021, 1979845, 1996939}
    Private Shared ReadOnly EvenCombinations As Integer() = {28, 728, 6454, 203, 2408, 1, 16632}
    Private Shared ReadOnly OddModules As Integer() = {17, 13, 9, 15, 11, 19, 7}
    Private Shared ReadOnly EvenModules As Integer() = {9, 13, 17, 11, 15, 7, 19}
    Private Shared ReadOnly OddWidest As Integer() = {6, 5, 3, 5, 4, 8, 1}
    Private Shared ReadOnly EvenWidest As Integer() = {3, 4, 6, 4, 5, 1, 8}

    ' The 89 check characters, 14 element widths each, in the order of the checksum value.
    Private Const CheckCharacters As String =
        "11111111113311 11111111123211 11111111133111 11111112113211 11111112123111 11111113113111 " &
        "11111211113211 11111211123111 11111212113111 11111311113111 11121111113211 11121111123111 " &
        "11121112113111 11121211113111 11131111113111 12111111113211 12111111123111 12111112113111 " &
        "12111211113111 12121111113111 13111111113111 11111111212311 11111111222211 11111111232111 " &
        "11111112212211 11111112222111 11111113212111 11111211212211 11111211222111 11111212212111 " &
        "11111311212111 11121111212211 11121111222111 11121112212111 11121211212111 11131111212111 " &
        "12111111212211 12111111222111 12111112212111 12111211212111 12121111212111 13111111212111 " &
        "11111111311311 11111111321211 11111112311211 11121111311211 12111111311211 11111121112311 " &
        "11111121122211 11111121132111 11111122112211 11121121112211 11121121122111 11121122112111 " &
        "11121221112111 11131121112111 12111121112211 12111121122111 12121121112111 11112111112311 " &
        "11112111122211 11112111132111 11112112112211 11112112122111 11112211112211 12112111112211 " &
        "12112111122111 12112112112111 12112211112111 12122111112111 13112111112111 11211111112311 " &
        "11211111122211 11211111132111 11211112112211 11211112122111 11211113112111 11211211112211 " &
        "11211211122111 11221111112211 21111111122211 21111111132111 21111112112211 21111112122111 " &
        "21111113112111 21111211122111 21111212112111 21121111122111 21111111221211"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A code that is not a valid GTIN-14 starting with 0 or 1 draws nothing.
    ''' </summary>
    Public Shared Sub Draw(code As String, g As Graphics, bounds As Rectangle, showText As Boolean)
        Dim modules As String = Encode(code)
        If modules Is Nothing Then Return
        Ean13BarcodeRenderer.DrawModules(modules, 1, 1, g, bounds, If(showText, "(01)" & code, Nothing))
    End Sub

    ''' <returns>The 74 modules from the left guard to the right guard, as "1" (bar) and "0" (space),
    ''' or Nothing when the code cannot be encoded.</returns>
    Friend Shared Function Encode(code As String) As String
        If code Is Nothing OrElse Not GtinUtility.IsDataBarLimitedCompatible(code) Then Return Nothing
        Dim value As Long = Long.Parse(code.Substring(0, 13))
        Dim leftWidths As Integer() = CharacterWidths(CInt(value \ 2013571))
        Dim rightWidths As Integer() = CharacterWidths(CInt(value Mod 2013571))

        ' Weights are 3^i mod 89 over the 28 elements of both characters.
        Dim checksum As Integer = 0
        Dim weight As Integer = 1
        For i As Integer = 0 To 27
            checksum += weight * If(i < 14, leftWidths(i), rightWidths(i - 14))
            weight = weight * 3 Mod 89
        Next
        Dim check As String = CheckCharacters.Substring((checksum Mod 89) * 15, 14)

        Dim all As New List(Of Integer) From {1, 1}
        all.AddRange(leftWidths)
        For Each c As Char In check
            all.Add(AscW(c) - AscW("0"c))
        Next
        all.AddRange(rightWidths)
        all.AddRange({1, 1})

        ' The first element is a space, and the elements alternate from there.
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To all.Count - 1
            sb.Append(If(i Mod 2 = 0, "0"c, "1"c), all(i))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The 14 element widths of one character value (0-2013570), odd and even elements interleaved.
    ''' </summary>
    Private Shared Function CharacterWidths(value As Integer) As Integer()
        Dim group As Integer = 6
        While GroupStart(group) > value
            group -= 1
        End While
        Dim v As Integer = value - GroupStart(group)
        Dim odd As Integer() = ElementWidths(v \ EvenCombinations(group), OddModules(group), OddWidest(group), True)
        Dim even As Integer() = ElementWidths(v Mod EvenCombinations(group), EvenModules(group), EvenWidest(group), False)
        Dim widths(13) As Integer
        For i As Integer = 0 To 6
            widths(2 * i) = odd(i)
            widths(2 * i + 1) = even(i)
        Next
        Return widths
    End Function

    ''' <summary>
    ''' The widths of 7 elements that add up to n modules, none wider than maxWidth, for the given
    ''' value in the enumeration of ISO/IEC 24724; noNarrow excludes sets without a one-module element.
    ''' </summary>
    Private Shared Function ElementWidths(value As Integer, n As Integer, maxWidth As Integer, noNarrow As Boolean) As Integer()
        Const Elements As Integer = 7
        Dim widths(Elements - 1) As Integer
        Dim narrowMask As Integer = 0
        Dim bar As Integer
        For bar = 0 To Elements - 2
            Dim elmWidth As Integer = 1
            Dim subVal As Integer
            narrowMask = narrowMask Or (1 << bar)
            Do
                subVal = Combinations(n - elmWidth - 1, Elements - bar - 2)
                If Not noNarrow AndAlso narrowMask = 0 AndAlso n - elmWidth - (Elements - bar - 1) >= Elements - bar - 1 Then
                    subVal -= Combinations(n - elmWidth - (Elements - bar), Elements - bar - 2)
                End If
                If Elements - bar - 1 > 1 Then
                    Dim lessVal As Integer = 0
                    For mxw As Integer = n - elmWidth - (Elements - bar - 2) To maxWidth + 1 Step -1
                        lessVal += Combinations(n - elmWidth - mxw - 1, Elements - bar - 3)
                    Next
                    subVal -= lessVal * (Elements - 1 - bar)
                ElseIf n - elmWidth > maxWidth Then
                    subVal -= 1
                End If
                value -= subVal
                If value < 0 Then Exit Do
                elmWidth += 1
                narrowMask = narrowMask And Not (1 << bar)
            Loop
            value += subVal
            n -= elmWidth
            widths(bar) = elmWidth
        Next
        widths(Elements - 1) = n
        Return widths
    End Function

    Private Shared Function Combinations(n As Integer, r As Integer) As Integer
        If r < 0 OrElse n < r Then Return 0
        Dim result As Long = 1
        For i As Integer = 1 To r
            result = result * (n - r + i) \ i
        Next
        Return CInt(result)
    End Function

End Class
