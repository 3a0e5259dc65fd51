' Normalizes and validates JAN-13 and GTIN-14 digit strings by a mod-10 check digit, and builds a
' sales-package GTIN-14 from a JAN-13 code. Each public function trims its input and returns
' Nothing (or False) on wrong length or non-digit text, delegating to CalculateCheckDigit and
' IsDigits.
Option Explicit On
Option Strict On

''' <summary>
''' JANコード/GTIN-14 の正規化とチェックデジット検証/再計算を行うユーティリティ。
''' </summary>
Friend NotInheritable Class GtinUtility

    Private Sub New()
    End Sub

    Public Shared Function NormalizeJan13(value As String) As String
        If value Is Nothing Then Return Nothing
        Dim s As String = value.Trim()
        If Not IsDigits(s) Then Return Nothing
        ' A 12-digit body gets its check digit appended, while 13 digits must already carry a
        ' matching check digit.
        If s.Length = 12 Then
            Return s & CalculateCheckDigit(s).ToString()
        End If
        If s.Length <> 13 Then Return Nothing
        If CalculateCheckDigit(s.Substring(0, 12)) <> CInt(s.Substring(12, 1)) Then Return Nothing
        Return s
    End Function

    Public Shared Function NormalizeGtin14(value As String) As String
        If value Is Nothing Then Return Nothing
        Dim s As String = value.Trim()
        If s.Length <> 14 OrElse Not IsDigits(s) Then Return Nothing
        If CalculateCheckDigit(s.Substring(0, 13)) <> CInt(s.Substring(13, 1)) Then Return Nothing
        Return s
    End Function

    Public Shared Function ToSalesPackageGtin14(jan13 As String) As String
        Dim body As String = NormalizeJan13(jan13)
        If body Is Nothing OrElse body = "0000000000000" Then Return Nothing
        ' The JAN check digit is dropped and recomputed, since the leading 1 adds 3 to the
        ' weighted sum.
        Dim gtin14Body As String = "1" & body.Substring(0, 12)
        Return gtin14Body & CalculateCheckDigit(gtin14Body).ToString()
    End Function

    ''' <summary>
    ''' The last digit is replaced whether or not it was already correct.
    ''' </summary>
    Public Shared Function RepairCheckDigit(value As String, totalLength As Integer) As String
        If value Is Nothing Then Return Nothing
        Dim s As String = value.Trim()
        If s.Length <> totalLength OrElse Not IsDigits(s) Then Return Nothing
        Dim body As String = s.Substring(0, totalLength - 1)
        Return body & CalculateCheckDigit(body).ToString()
    End Function

    Public Shared Function IsDataBarLimitedCompatible(gtin14 As String) As Boolean
        Dim n As String = NormalizeGtin14(gtin14)
        If n Is Nothing Then Return False
        ' Only indicator digits 0 and 1 are accepted.
        Return n(0) = "0"c OrElse n(0) = "1"c
    End Function

    ''' <param name="body">チェックデジットを除く先頭部（例: JAN13 の先頭12桁 / GTIN-14 の先頭13桁）。</param>
    ''' <returns>算出したチェックデジット（0-9）。算出不能なら-1。</returns>
    Public Shared Function CalculateCheckDigit(body As String) As Integer
        ' Returns -1 for empty or non-digit bodies, so callers comparing with a real digit never
        ' match.
        If String.IsNullOrEmpty(body) OrElse Not IsDigits(body) Then Return -1
        Dim sum As Integer = 0
        Dim weight As Integer = 3
        ' Weights alternate 3,1 starting from the rightmost body digit, e.g. "000000000001" sums
        ' to 3 and yields 7.
        For i As Integer = body.Length - 1 To 0 Step -1
            sum += (AscW(body(i)) - AscW("0"c)) * weight
            weight = If(weight = 3, 1, 3)
        Next
        ' The outer Mod turns a sum that is a multiple of 10 into 0 rather than 10.
        Return (10 - (sum Mod 10)) Mod 10
    End Function

    Public Shared Function IsDigits(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        For Each c As Char In value
            ' Ordinal comparison rejects full-width digits, signs and spaces.
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function

End Class
