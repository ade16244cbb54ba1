Imports System.Globalization
Imports System.Text

Namespace Utility

    ''' <summary>
    ''' PDF取込の共通処理(文字列の整形、変換)
    ''' </summary>
    Public Class PdfImportCommon

        ''' <summary>
        ''' 消費税率(％)
        ''' </summary>
        Private Const TaxRate As Integer = 10

        ''' <summary>
        ''' 不要文字の削除パターン
        ''' </summary>
        Public Enum DeleteCharacterPattern
            ''' <summary>空白(半角、全角、タブ、改行)をすべて削除</summary>
            One = 1
            ''' <summary>地域区分などの名称:空白(半角、全角、タブ、改行)をすべて削除</summary>
            Two = 2
            ''' <summary>スペース(半角、全角)を削除</summary>
            Three = 3
            ''' <summary>空白を削除し、全角英数記号(括弧、数字など)を半角にする</summary>
            Five = 5
            ''' <summary>数量:空白と桁区切りを削除し、全角の数字、小数点、符号を半角にする</summary>
            Six = 6
        End Enum

        ''' <summary>
        ''' コンストラクタ
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' 不要な文字を削除する
        ''' </summary>
        ''' <param name="value">対象文字列(Nothing は "")</param>
        ''' <param name="pattern">削除パターン</param>
        ''' <returns>削除後の文字列</returns>
        Public Function DeleteUnnecessaryCharacter(value As String, pattern As DeleteCharacterPattern) As String
            ' Nothing gives an empty string, and an empty input skips the loop, so it also gives
            ' an empty string.
            If value Is Nothing Then
                Return String.Empty
            End If

            Dim result As New StringBuilder()
            For Each c As Char In value
                ' The pattern is checked for each character. One, Two and any value not listed
                ' fall to Case Else.
                Select Case pattern
                    Case DeleteCharacterPattern.Three
                        ' Only half-width and full-width spaces are dropped, so tabs and line
                        ' breaks stay in the result.
                        If c <> " "c AndAlso c <> "　"c Then
                            result.Append(c)
                        End If
                    Case DeleteCharacterPattern.Five
                        If Not Char.IsWhiteSpace(c) Then
                            result.Append(ToNarrow(c))
                        End If
                    ' Narrowing comes before the checks, so a full-width comma becomes "," and is
                    ' dropped too: "－１，２３４" gives "-1234".
                    Case DeleteCharacterPattern.Six
                        Dim n As Char = ToNarrow(c)
                        If Not Char.IsWhiteSpace(n) AndAlso n <> ","c Then
                            result.Append(n)
                        End If
                    Case Else
                        ' One、Two
                        If Not Char.IsWhiteSpace(c) Then
                            result.Append(c)
                        End If
                End Select
            Next
            Return result.ToString()
        End Function

        ''' <summary>
        ''' 消費税率(％)を取得する
        ''' </summary>
        ''' <returns>消費税率(10)</returns>
        Public Function GetTaxRate() As Integer
            ' The rate is a whole percentage (10 means 10%), so callers divide by 100 themselves.
            Return TaxRate
        End Function

        ''' <summary>
        ''' Nothing、DBNull を "" にする
        ''' </summary>
        ''' <param name="value">値</param>
        ''' <returns>文字列</returns>
        Public Function NullValueToString(value As Object) As String
            ' IsDBNull covers values read from database rows. Any other object uses its own
            ' ToString.
            If value Is Nothing OrElse IsDBNull(value) Then
                Return String.Empty
            End If
            Return value.ToString()
        End Function

        ''' <summary>
        ''' 数値の文字列を Double にする("1,234.5" は 1234.5)
        ''' Nothing、DBNull、""、数値でない文字列は 0。
        ''' </summary>
        ''' <param name="value">値</param>
        ''' <returns>数値</returns>
        Public Function NullValueToDouble(value As Object) As Double
            Dim text As String = NullValueToString(value).Trim()
            Dim result As Double
            ' With the invariant culture, "," is read only as a thousands separator and "." as the
            ' decimal point. A parse failure and a real "0" both return 0, so callers cannot tell
            ' them apart.
            If Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, result) Then
                Return result
            End If
            Return 0
        End Function

        ''' <summary>
        ''' 整数の文字列を Integer にする(全角数字も可)
        ''' Nothing、""、整数でない文字列は 0。
        ''' </summary>
        ''' <param name="value">文字列</param>
        ''' <returns>整数</returns>
        Public Function StringToInteger(value As String) As Integer
            Dim text As String = DeleteUnnecessaryCharacter(value, DeleteCharacterPattern.Five)
            Dim result As Integer
            ' NumberStyles.Integer allows a leading sign. Values outside the Integer range fail to
            ' parse and give 0.
            If Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
                Return result
            End If
            Return 0
        End Function

        ''' <summary>
        ''' 全角の英数記号(U+FF01～U+FF5E)と負号(U+2212)を半角にする。それ以外の文字はそのまま。
        ''' </summary>
        Private Function ToNarrow(c As Char) As Char
            If c >= ChrW(&HFF01) AndAlso c <= ChrW(&HFF5E) Then
                ' The offset moves U+FF01 to U+FF5E onto U+0021 to U+007E. For example, "Ａ"
                ' (U+FF21) minus &HFEE0 is &H41, which is "A".
                Return ChrW(AscW(c) - &HFEE0)
            End If
            ' U+2212 lies outside the full-width block, so it needs its own check to become an
            ' ASCII hyphen-minus.
            If c = ChrW(&H2212) Then
                Return "-"c
            End If
            Return c
        End Function

    End Class

End Namespace
