Imports Tortalix.Standard
Imports Tortalix.Standard.Data
Imports Tortalix.Standard.Logging
Imports Tortalix.Standard.Utilities
Imports Robin.Common
Imports Robin.Common.Entities
Imports Robin.PDFImporter.Entities
Imports NPOI.XSSF.UserModel
Imports NPOI.SS.UserModel

Namespace Utility

    Partial Public Class AgricultureAndForestryWorksReader
        Implements IDisposable

        '''<Summary>
        '''① 基本情報取得　パターン2
        '''</Summary>
        Private Sub GetBasicInformationPartten2(ByRef wkEndFlg As Boolean)

            ' A cell shorter than any fixed position used below makes Substring throw. The catch
            ' then logs the exception and ends the whole scan, leaving Hent filled only up to that
            ' row.
            Try
                '***********************************************
                ' 変数初期化
                '***********************************************
                Dim wkCellStr As String = String.Empty

                ' Rows run from 8 to one past LastRowNum, and only columns 1 to 4 are searched for
                ' labels.
                Dim WkStartCell() As Integer = New Integer() {8, _npo.LastRowNum}
                ' Each label's value is read from intCol + 1, so a value cell can lie in column 5,
                ' just outside the label range.
                Dim WkSerchCell() As Integer = New Integer() {1, 4}

                Dim nCodeData As New CodeDataEntity()
                ' Supplies DeleteUnnecessaryCharacter, which in this layout is applied only to the
                ' district text.
                Dim cm As New PdfImportCommon()

                '***********************************************
                ' 基本情報検索(行)
                '***********************************************
                For intRow As Integer = WkStartCell(0) To WkStartCell(1) + 1
                    '***********************************************
                    ' 基本情報検索(列)
                    '***********************************************
                    For intCol As Integer = WkSerchCell(0) To WkSerchCell(1)
                        '***********************************************
                        ' セルデータを取得し、キーデータと一致するセルの場所を取得
                        ' キーデータに一致するセルを整形して格納
                        '***********************************************
                        Select Case _npo.GetCellString(intRow, intCol, False, True)
                            ' Each case compares the whole text returned for the cell. A label
                            ' cell that also holds other text matches no case and is passed over.
                            Case "単価適用地区"
                                wkCellStr = _npo.GetCellString(intRow, intCol + 1, True, True)
                                ' PDFの表記に不要なスペースを除去                            
                                wkCellStr = cm.DeleteUnnecessaryCharacter(wkCellStr, PdfImportCommon.DeleteCharacterPattern.One)

                                ' Text is split into a code and a name only when this part is
                                ' numeric. Otherwise the whole text is the name and the code is
                                ' empty.
                                If IsNumeric(CommonFunctions.Substring(wkCellStr, 1, 2)) Then
                                    ' 両方
                                    Hent.TikuCode = CommonFunctions.Substring(wkCellStr, 1, 2)
                                    ' Code and name are cut at fixed positions of the cleaned text
                                    ' with the same helper, not at a separator.
                                    Hent.TikuName = CommonFunctions.Substring(wkCellStr, 2)
                                Else
                                    ' A non-numeric lead clears any code set by an earlier match,
                                    ' so the last district label in the scan decides both fields.
                                    Hent.TikuCode = String.Empty
                                    Hent.TikuName = wkCellStr
                                End If
                                ' Exit For leaves only the column loop, so later rows are still
                                ' scanned and a later matching label overwrites these values.
                                Exit For
                            ' The date value sits in the cell right of the label. It goes through
                            ' the same fixed-position padding as the other date labels before
                            ' GetEffectiveDate sees it.
                            Case "単価適用日"
                                ' 補入
                                wkCellStr = _npo.GetCellString(intRow, intCol + 1, False, True)

                                '国交省と農水省が混同しているのか？
                                If _NourinFlg = False Then
                                    ' Drops the first character after narrowing, so that the era
                                    ' name starts at index 0 as the fixed-position checks below
                                    ' require. The 単価適用年月日 branch narrows without dropping
                                    ' anything.
                                    wkCellStr = StrConv(wkCellStr, VbStrConv.Narrow, 0).Substring(1)
                                End If

                                ' Dates must reach a fixed eleven-character layout, era name,
                                ' two-digit year, 年, two-digit month, 月, two-digit day, 日, because
                                ' every later check reads fixed positions. A one-digit year gets a
                                ' leading zero, so "平成3年4月1日" becomes "平成03年4月1日". A 元 year is
                                ' replaced with "01" instead.
                                If wkCellStr.Substring(3, 1).Equals("年") And wkCellStr.Substring(2, 1).Equals("元") = False Then
                                    wkCellStr = wkCellStr.Substring(0, 2) & "0" & wkCellStr.Substring(2)
                                Else
                                    If wkCellStr.Substring(2, 1).Equals("元") Then
                                        wkCellStr = wkCellStr.Replace("元", "01")
                                    End If
                                End If

                                ' 月一桁対応
                                If wkCellStr.Substring(6, 1).Equals("月") Then
                                    ' Example: "平成03年4月1日" has 月 at index 6, so a zero is inserted
                                    ' at index 5, giving "平成03年04月1日".
                                    wkCellStr = wkCellStr.Substring(0, 5) & "0" & wkCellStr.Substring(5)
                                End If

                                ' 11月削られる対応（平成31年4月1日まで）
                                If wkCellStr.Substring(9, 1).Equals("日") Then
                                    ' Continuing the example, index 9 now holds 日, so the day gets
                                    ' its zero and the text becomes "平成03年04月01日", eleven
                                    ' characters long.
                                    wkCellStr = wkCellStr.Substring(0, 8) & "0" & wkCellStr.Substring(8, 1) & "日"
                                Else
                                    ' When the day already has two digits, index 9 is a digit, and
                                    ' this keeps the first eleven characters, dropping anything
                                    ' after 日.
                                    wkCellStr = wkCellStr.Substring(0, 11)
                                End If

                                ' Receives only the eleven-character form built above.
                                GetEffectiveDate(wkCellStr,
                                                 Hent.TanTekYmd,
                                                 Hent.TanTekYmd2,
                                                 Hent.ProductivityYears,
                                                 Hent.CostsYears,
                                                 Hent.MachineYears)
                                Exit For
                            ' The value is read the same way as 単価適用日 and then goes through the
                            ' same padding steps. A change to the date layout has to be made in
                            ' both branches and in the other layouts.
                            Case "単価適用年月日"
                                wkCellStr = _npo.GetCellString(intRow, intCol + 1, False, True)

                                ' When _NourinFlg is True, the text is used as read, so full-width
                                ' digits stay. Each still counts as one character for the fixed
                                ' positions below.
                                If _NourinFlg = False Then
                                    wkCellStr = StrConv(wkCellStr, VbStrConv.Narrow, 0).Substring(0)
                                End If

                                ' 「付」以降を除去
                                Dim wkPos As Integer = InStr(wkCellStr, "付")
                                ' Example: "平成03年04月01日付" keeps "平成03年04月01日". With no 付, InStr
                                ' gives 0 and the text is unchanged.
                                If wkPos > 0 Then
                                    wkCellStr = Mid(wkCellStr, 1, wkPos - 1)
                                End If

                                ' Same year, month and day padding as in the 単価適用日 branch, giving
                                ' the eleven-character form.
                                If wkCellStr.Substring(3, 1).Equals("年") And wkCellStr.Substring(2, 1).Equals("元") = False Then
                                    wkCellStr = wkCellStr.Substring(0, 2) & "0" & wkCellStr.Substring(2)
                                Else
                                    If wkCellStr.Substring(2, 1).Equals("元") Then
                                        wkCellStr = wkCellStr.Replace("元", "01")
                                    End If
                                End If

                                ' 月一桁対応
                                If wkCellStr.Substring(6, 1).Equals("月") Then
                                    wkCellStr = wkCellStr.Substring(0, 5) & "0" & wkCellStr.Substring(5)
                                End If

                                ' 11月削られる対応（平成31年4月1日まで）
                                If wkCellStr.Substring(9, 1).Equals("日") Then
                                    wkCellStr = wkCellStr.Substring(0, 8) & "0" & wkCellStr.Substring(8, 1) & "日"
                                Else
                                    wkCellStr = wkCellStr.Substring(0, 11)
                                End If

                                ' Receives the same Hent fields as the 単価適用日 branch, so the two
                                ' labels are treated alike from here on.
                                GetEffectiveDate(wkCellStr,
                                                 Hent.TanTekYmd,
                                                 Hent.TanTekYmd2,
                                                 Hent.ProductivityYears,
                                                 Hent.CostsYears,
                                                 Hent.MachineYears)
                                Exit For
                            ' Worked mapping: "３０％" starts with ３ and gives 40, "２０％" gives 30,
                            ' "１０％" gives 20 and "５％" gives 10. The "３５％以下", "２５％以下" and "１５％以下"
                            ' forms map one step lower than their leading digit, to 30, 20 and 10.
                            Case "前払率（％）"
                                ' Converted to full-width so that half-width and full-width input
                                ' both match the full-width literals below.
                                wkCellStr = StrConv(_npo.GetCellString(intRow, intCol + 1, False, True), VbStrConv.Wide)

                                If wkCellStr = "補正無し" OrElse wkCellStr = "４０％以下" Then
                                    Hent.Maebarai = 40
                                ElseIf CommonFunctions.Substring(wkCellStr, 0, 1) = "３" AndAlso wkCellStr <> "３５％以下" Then
                                    Hent.Maebarai = 40
                                ElseIf (CommonFunctions.Substring(wkCellStr, 0, 1) = "２" AndAlso wkCellStr <> "２５％以下") OrElse wkCellStr = "３５％以下" Then
                                    Hent.Maebarai = 30
                                ElseIf (CommonFunctions.Substring(wkCellStr, 0, 1) = "１" AndAlso wkCellStr <> "１５％以下") OrElse wkCellStr = "２５％以下" Then
                                    Hent.Maebarai = 20
                                ElseIf CommonFunctions.Substring(wkCellStr, 0, 1) = "５" OrElse wkCellStr = "１５％以下" Then
                                    Hent.Maebarai = 10
                                Else
                                    ' Empty text and any other leading character, such as the ４ of
                                    ' "４０％", fall back to 40.
                                    Hent.Maebarai = 40
                                End If
                                Exit For
                            Case "工種"
                                wkCellStr = String.Empty
                                ' A value may be split over up to three cells to the right of the
                                ' label, so they are joined before matching.
                                For intCol2 As Integer = intCol + 1 To intCol + 3
                                    wkCellStr = wkCellStr & _npo.GetCellString(intRow, intCol2, True, True)
                                Next
                                ' The joined text is looked up at once, whether or not a date has
                                ' been read yet. The third and fourth layouts instead hold it
                                ' until the date is known.
                                Hent.Kousyu = GetKindOfConstructionCode(wkCellStr)
                                Exit For
                            ' Both label spellings are read the same way, from the three cells
                            ' right of the label.
                            Case "施工地域補正区分", "地域補正区分"
                                wkCellStr = String.Empty
                                For intCol2 As Integer = intCol + 1 To intCol + 3
                                    wkCellStr = wkCellStr & _npo.GetCellString(intRow, intCol2, True, True)
                                Next

                                ' Only exact matches are mapped. Any other text, including an
                                ' empty value, gives "008".
                                If wkCellStr = "市街地(1)" Then
                                    Hent.TikuHosei = "003"
                                ElseIf wkCellStr = "市街地(2)" Then
                                    Hent.TikuHosei = "006"
                                ElseIf wkCellStr = "山間僻地及び離島" Then
                                    Hent.TikuHosei = "007"
                                ElseIf wkCellStr = "一般交通影響有り(1)" Then
                                    Hent.TikuHosei = "004"
                                ElseIf wkCellStr = "一般交通影響有り(2)" Then
                                    Hent.TikuHosei = "005"
                                Else
                                    Hent.TikuHosei = "008"
                                End If
                                Exit For
                            ' Three label spellings, one of them in half-width katakana, share the
                            ' same value rule.
                            Case "現場環境改善費", "イメージアップ", "現場環境改善ｲﾒｰｼﾞｱｯﾌﾟ"
                                wkCellStr = String.Empty
                                For intCol2 As Integer = intCol + 1 To intCol + 3
                                    wkCellStr = wkCellStr & _npo.GetCellString(intRow, intCol2, True, True)
                                Next
                                ' Only these four exact texts give "0". Text containing 以外 gives
                                ' "1", and anything else, including an empty value, gives "2". The
                                ' third layout uses only "0" and "1".
                                If wkCellStr.Equals("しない") OrElse wkCellStr.Equals("なし") OrElse wkCellStr.Equals("計上しない") OrElse wkCellStr.Equals("計上無し") Then
                                    Hent.ImageUp = "0"
                                ElseIf InStr(wkCellStr, "以外") > 0 Then
                                    Hent.ImageUp = "1"
                                Else
                                    Hent.ImageUp = "2"
                                End If
                                Exit For
                            Case "契約保証"
                                wkCellStr = String.Empty
                                For intCol2 As Integer = intCol + 1 To intCol + 3
                                    wkCellStr = wkCellStr & _npo.GetCellString(intRow, intCol2, True, True)
                                Next
                                ' 金銭的 is checked before 役務的, so text containing both is treated as
                                ' monetary. Either kind without 要す or 必要とする, and any other text,
                                ' gives "9".
                                If InStr(wkCellStr, "金銭的") > 0 Then
                                    ' Example: "金銭的保証を要す" gives "1", "役務的保証を必要とする" gives "2", and
                                    ' "金銭的保証" alone gives "9".
                                    If InStr(wkCellStr, "要す") > 0 OrElse InStr(wkCellStr, "必要とする") > 0 Then
                                        Hent.Hosyou = "1"
                                    Else
                                        Hent.Hosyou = "9"
                                    End If
                                ElseIf InStr(wkCellStr, "役務的") > 0 Then
                                    If InStr(wkCellStr, "要す") > 0 OrElse InStr(wkCellStr, "必要とする") > 0 Then
                                        Hent.Hosyou = "2"
                                    Else
                                        Hent.Hosyou = "9"
                                    End If
                                Else
                                    Hent.Hosyou = "9"
                                End If

                                ' 基本情報の最終行の取得完了
                                wkEndFlg = True
                                ' Setting wkEndFlg does not end the scan. Exit For leaves only the
                                ' column loop, and the remaining rows are still read to the end,
                                ' so later labels can still change Hent.
                                Exit For
                            ' Sets the flag and never clears it here, so one matching cell
                            ' anywhere in the scanned area leaves it True.
                            Case "薩摩川内市"
                                _SendaiFlg = True
                                Exit For
                        End Select
                    Next
                Next
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

        '''<Summary>
        '''① 基本情報取得　パターン3
        '''</Summary>
        Private Sub GetBasicInformationPartten3(ByRef wkEndFlg As Boolean)

            ' Rows run from 4 to LastRowNum only, one row fewer than the second layout. The catch
            ' logs the first error, such as a date text too short for Substring, and ends the
            ' scan.
            Try
                '***********************************************
                ' 変数初期化
                '***********************************************
                Dim WkStartCell() As Integer = New Integer() {4, _npo.LastRowNum}
                ' Labels are looked for only in columns 9 to 15, from row 4 down.
                Dim WkSerchCell() As Integer = New Integer() {9, 15}
                Dim wkCellStr As String = String.Empty
                ' Holds a construction-kind text found before any date until the base-date label
                ' is handled, and is then looked up.
                Dim wkkousyu As String = String.Empty

                Dim nCodeData As New CodeDataEntity()
                ' Supplies the character removal applied to both the construction-kind text and
                ' the district text.
                Dim cm As New PdfImportCommon()

                ' This layout has no advance-payment label, so Maebarai is always 40 here.
                Hent.Maebarai = 40

                '***********************************************
                ' 基本情報検索(行)
                '***********************************************
                For intRow As Integer = WkStartCell(0) To WkStartCell(1)
                    '***********************************************
                    ' 基本情報検索(列)
                    '***********************************************
                    For intCol As Integer = WkSerchCell(0) To WkSerchCell(1)
                        ' Every case below appends to wkCellStr, and several have no Exit For, so
                        ' scanning goes on to later columns of the same row. Without this reset,
                        ' text would carry over from one column into the next.
                        wkCellStr = String.Empty

                        '***********************************************
                        ' セルデータを取得し、キーデータと一致するセルの場所を取得
                        ' キーデータに一致するセルを整形して格納
                        '***********************************************
                        Select Case _npo.GetCellString(intRow, intCol, False, True)
                            ' Only the first four characters of the joined text are kept, and
                            ' spaces are removed after that cut, so a space inside those four
                            ' leaves a shorter kind text.
                            Case "工種区分"
                                For intCol2 As Integer = intCol + 1 To intCol + 3
                                    wkCellStr = wkCellStr & _npo.GetCellString(intRow, intCol2, True, True)
                                Next

                                ' 空白を全て除去しする。
                                wkCellStr = cm.DeleteUnnecessaryCharacter(CommonFunctions.Substring(wkCellStr, 0, 4), PdfImportCommon.DeleteCharacterPattern.One)

                                ' 単価適用日が取得済みの場合は工種を設定し、未取得の場合は保持する
                                If Not Hent.TanTekYmd.Equals(String.Empty) Then
                                    ' A non-empty TanTekYmd is taken as the sign that a date has
                                    ' been read, so a 工種区分 found after the date is looked up here
                                    ' directly.
                                    Hent.Kousyu = GetKindOfConstructionCode(wkCellStr)
                                Else
                                    wkkousyu = wkCellStr
                                End If
                            ' The date can span up to three cells. They are joined and always
                            ' narrowed here, with no _NourinFlg check and no cut at 付.
                            Case "基礎単価適用年月日"
                                For intCol2 As Integer = intCol + 1 To intCol + 3
                                    wkCellStr = wkCellStr & _npo.GetCellString(intRow, intCol2, True, True)
                                Next

                                wkCellStr = StrConv(wkCellStr, VbStrConv.Narrow, 0).Substring(0)

                                ' Same padding steps as in the second layout. A joined text
                                ' shorter than the positions read makes Substring throw and ends
                                ' the scan through the catch.
                                If wkCellStr.Substring(3, 1).Equals("年") And wkCellStr.Substring(2, 1).Equals("元") = False Then
                                    wkCellStr = wkCellStr.Substring(0, 2) & "0" & wkCellStr.Substring(2)
                                Else
                                    If wkCellStr.Substring(2, 1).Equals("元") Then
                                        wkCellStr = wkCellStr.Replace("元", "01")
                                    End If
                                End If

                                ' 月一桁対応
                                If wkCellStr.Substring(6, 1).Equals("月") Then
                                    wkCellStr = wkCellStr.Substring(0, 5) & "0" & wkCellStr.Substring(5)
                                End If

                                ' 11月削られる対応（平成31年4月1日まで）
                                If wkCellStr.Substring(9, 1).Equals("日") Then
                                    wkCellStr = wkCellStr.Substring(0, 8) & "0" & wkCellStr.Substring(8, 1) & "日"
                                Else
                                    wkCellStr = wkCellStr.Substring(0, 11)
                                End If

                                GetEffectiveDate(wkCellStr,
                                                 Hent.TanTekYmd,
                                                 Hent.TanTekYmd2,
                                                 Hent.ProductivityYears,
                                                 Hent.CostsYears,
                                                 Hent.MachineYears)

                                ' 保持している工種があれば設定する
                                If Not wkkousyu.Equals(String.Empty) Then
                                    ' wkkousyu is never cleared, so a second date label later in
                                    ' the scan looks up the held kind again.
                                    Hent.Kousyu = GetKindOfConstructionCode(wkkousyu)
                                End If
                            ' Uses the same positional code-and-name split as the second layout's
                            ' district label, after joining three cells and removing spaces.
                            Case "単価地区"
                                For intCol2 As Integer = intCol + 1 To intCol + 3
                                    wkCellStr = wkCellStr & _npo.GetCellString(intRow, intCol2, True, True)
                                Next
                                wkCellStr = cm.DeleteUnnecessaryCharacter(wkCellStr, PdfImportCommon.DeleteCharacterPattern.One)

                                If IsNumeric(CommonFunctions.Substring(wkCellStr, 1, 2)) Then
                                    ' 両方
                                    Hent.TikuCode = Tortalix.Standard.CommonFunctions.Substring(wkCellStr, 1, 2)
                                    Hent.TikuName = Tortalix.Standard.CommonFunctions.Substring(wkCellStr, 2)
                                Else
                                    ' 名称のみ
                                    Hent.TikuCode = String.Empty
                                    Hent.TikuName = wkCellStr
                                End If
                            ' There is no Exit For here, so the scan goes on to the value cells
                            ' right of the label in the same row. They matter only if one of them
                            ' holds label text.
                            Case "施工地域による補正"
                                For intCol2 As Integer = intCol + 1 To intCol + 3
                                    wkCellStr = wkCellStr & _npo.GetCellString(intRow, intCol2, True, True)
                                Next

                                If wkCellStr = "市街地(1)" Then
                                    Hent.TikuHosei = "003"
                                ElseIf wkCellStr = "市街地(2)" Then
                                    Hent.TikuHosei = "006"
                                ElseIf wkCellStr = "山間僻地及び離島" Then
                                    Hent.TikuHosei = "007"
                                ElseIf wkCellStr = "一般交通影響有り(1)" Then
                                    Hent.TikuHosei = "004"
                                ElseIf wkCellStr = "一般交通影響有り(2)" Then
                                    Hent.TikuHosei = "005"
                                Else
                                    Hent.TikuHosei = "008"
                                End If
                            ' Contains is used rather than an exact match, so "計上しない" and "しない"
                            ' both give "0".
                            Case "現場環境改善費"
                                For intCol2 As Integer = intCol + 1 To intCol + 3
                                    wkCellStr = wkCellStr & _npo.GetCellString(intRow, intCol2, False, True)
                                Next

                                ' Any text containing しない gives "0". Everything else, including an
                                ' empty value, gives "1".
                                If wkCellStr.Contains("しない") Then
                                    Hent.ImageUp = "0"
                                Else
                                    Hent.ImageUp = "1"
                                End If
                                Exit For
                            ' Only an exact match of the remainder gives "1". Any extra text after
                            ' する場合 gives "9".
                            Case "契約保証に掛る補正"
                                For intCol2 As Integer = intCol + 1 To intCol + 3
                                    wkCellStr = wkCellStr & _npo.GetCellString(intRow, intCol2, False, True)
                                Next

                                ' Compares everything after the first four characters.
                                If CommonFunctions.Substring(wkCellStr, 4).Equals("する場合") Then
                                    Hent.Hosyou = "1"
                                Else
                                    Hent.Hosyou = "9"
                                End If

                                ' 基本情報の最終行の取得完了
                                wkEndFlg = True
                                ' As in the second layout, the flag is set but the row loop goes
                                ' on to LastRowNum, so later labels can still change Hent.
                                Exit For
                        End Select
                    Next
                Next

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

        '''<Summary>
        '''① 基本情報取得　パターン4
        '''</Summary>
        Private Sub GetBasicInformationPartten4(ByRef wkEndFlg As Boolean, ByVal wkStrCol As Integer)

            ' wkStrCol is the column distance from a label to its value cell, used for every label
            ' in this layout, including the three rows read at 備考.
            Try
                '***********************************************
                ' 変数初期化
                '***********************************************
                Dim wkCellStr As String = String.Empty
                ' The loop stops early at the first 備考 label, which returns from the method, so
                ' rows after it are not reached. wkEndFlg is not assigned anywhere in this layout.
                Dim WkStartCell() As Integer = New Integer() {2, _npo.LastRowNum}
                ' Labels are looked for in columns 1 to 12, from row 2 down.
                Dim WkSerchCell() As Integer = New Integer() {1, 12}

                Dim nCodeData As New CodeDataEntity()
                Dim cm As New PdfImportCommon()

                ' Holds a kind read before the date, applied once 単価適用年月日 has been handled.
                Dim wkkousyu As String = String.Empty

                '***********************************************
                ' 基本情報検索(行)
                '***********************************************
                For intRow As Integer = WkStartCell(0) To WkStartCell(1)

                    '***********************************************
                    ' 基本情報検索(列)
                    '***********************************************
                    For intCol As Integer = WkSerchCell(0) To WkSerchCell(1)
                        '***********************************************
                        ' セルデータを取得し、キーデータと一致するセルの場所を取得
                        ' キーデータに一致するセルを整形して格納
                        '***********************************************
                        Select Case _npo.GetCellString(intRow, intCol, False, True)
                            Case "工事名"
                                ' Only the first 工事名 found is kept. Later ones leave the name
                                ' unchanged.
                                If Hent.KoujiName.Equals(String.Empty) Then
                                    ' 工事名
                                    wkCellStr = _npo.GetCellString(intRow, intCol + wkStrCol, False, True)

                                    Hent.KoujiName = wkCellStr
                                Else
                                    Exit For
                                End If
                                Exit For
                            ' Both label spellings share this branch. The kind is looked up at
                            ' once if a date is already set, otherwise it is held in wkkousyu.
                            Case "工種", "工種区分"
                                ' 複数情報取得した場合は以下条件をチェックする
                                wkCellStr = _npo.GetCellString(intRow, intCol + wkStrCol, True, True)

                                If Not Hent.TanTekYmd.Equals(String.Empty) Then
                                    Hent.Kousyu = GetKindOfConstructionCode(wkCellStr)
                                Else
                                    wkkousyu = wkCellStr
                                End If
                                Exit For
                            ' Unlike the other layouts, the value is neither narrowed nor cut at 付
                            ' before the padding, so it must already start with the era name at
                            ' index 0.
                            Case "単価適用年月日"
                                ' 補入
                                wkCellStr = _npo.GetCellString(intRow, intCol + wkStrCol, False, True)

                                ' Example: "令和3年5月1日" becomes "令和03年5月1日", then "令和03年05月1日", then
                                ' "令和03年05月01日" through the three steps below.
                                If wkCellStr.Substring(3, 1).Equals("年") And wkCellStr.Substring(2, 1).Equals("元") = False Then
                                    wkCellStr = wkCellStr.Substring(0, 2) & "0" & wkCellStr.Substring(2)
                                Else
                                    If wkCellStr.Substring(2, 1).Equals("元") Then
                                        wkCellStr = wkCellStr.Replace("元", "01")
                                    End If
                                End If

                                ' 月一桁対応
                                If wkCellStr.Substring(6, 1).Equals("月") Then
                                    wkCellStr = wkCellStr.Substring(0, 5) & "0" & wkCellStr.Substring(5)
                                End If

                                ' 11月削られる対応（平成31年4月1日まで）
                                If wkCellStr.Substring(9, 1).Equals("日") Then
                                    wkCellStr = wkCellStr.Substring(0, 8) & "0" & wkCellStr.Substring(8, 1) & "日"
                                Else
                                    wkCellStr = wkCellStr.Substring(0, 11)
                                End If

                                GetEffectiveDate(wkCellStr,
                                                 Hent.TanTekYmd,
                                                 Hent.TanTekYmd2,
                                                 Hent.ProductivityYears,
                                                 Hent.CostsYears,
                                                 Hent.MachineYears)

                                ' 保持している工種があれば設定する
                                If Not wkkousyu.Equals(String.Empty) Then
                                    Hent.Kousyu = GetKindOfConstructionCode(wkkousyu)
                                End If
                                Exit For

                            ' The code is cut with start 0 here, while the second and third
                            ' layouts use start 1, and no space removal is applied first.
                            Case "単価適用地区", "単価地区"
                                ' 地区名称
                                wkCellStr = _npo.GetCellString(intRow, intCol + wkStrCol, True, True)

                                If IsNumeric(CommonFunctions.Substring(wkCellStr, 0, 2)) Then
                                    ' 両方
                                    Hent.TikuCode = CommonFunctions.Substring(wkCellStr, 0, 2)
                                    Hent.TikuName = CommonFunctions.Substring(wkCellStr, 2)
                                Else
                                    Hent.TikuCode = String.Empty
                                    Hent.TikuName = wkCellStr
                                End If
                                Exit For
                            ' The 備考 label anchors three rows. The row above carries the
                            ' site-region correction, the same row the advance-payment class, and
                            ' the row below the contract guarantee. Moving any of them breaks the
                            ' reads.
                            Case "備考"
                                ' 備考
                                wkCellStr = _npo.GetCellString(intRow - 1, intCol + wkStrCol, True, True)

                                ' The region text must begin with 施工地域, and the part from position
                                ' 5 on is matched exactly. An empty or differently prefixed row
                                ' leaves TikuHosei unchanged.
                                If Not wkCellStr.Equals(String.Empty) Then
                                    If CommonFunctions.Substring(wkCellStr, 0, 4) = "施工地域" Then

                                        Select Case Tortalix.Standard.CommonFunctions.Substring(wkCellStr, 5)
                                            Case "市街地(1)"
                                                Hent.TikuHosei = "003"
                                            Case "市街地(2)"
                                                Hent.TikuHosei = "006"
                                            Case "山間僻地及び離島"
                                                Hent.TikuHosei = "007"
                                            Case "一般交通影響有り(1)"
                                                Hent.TikuHosei = "004"
                                            Case "一般交通影響有り(2)"
                                                Hent.TikuHosei = "005"
                                            Case Else
                                                Hent.TikuHosei = "008"
                                        End Select
                                    End If
                                End If

                                ' An empty cell gives 40, but text without the 前払金支出割合区分 prefix
                                ' leaves Maebarai as it was.
                                wkCellStr = _npo.GetCellString(intRow, intCol + wkStrCol, True, True)
                                If wkCellStr.Equals(String.Empty) Then
                                    Hent.Maebarai = 40
                                ElseIf CommonFunctions.Substring(wkCellStr, 0, 9) = "前払金支出割合区分" Then
                                    Dim wkKubun As String = Tortalix.Standard.CommonFunctions.Substring(wkCellStr, 10)
                                    ' 補正無し needs only a prefix match. The "以下" classes must match
                                    ' exactly, and anything else gives 40.
                                    If CommonFunctions.Substring(wkKubun, 0, 4) = "補正無し" OrElse wkKubun = "４０％以下" Then
                                        Hent.Maebarai = 40
                                    ElseIf wkKubun = "３５％以下" Then
                                        Hent.Maebarai = 30
                                    ElseIf wkKubun = "２５％以下" Then
                                        Hent.Maebarai = 20
                                    ElseIf wkKubun = "１５％以下" Then
                                        Hent.Maebarai = 10
                                    Else
                                        Hent.Maebarai = 40
                                    End If
                                End If

                                ' 契約保証
                                wkCellStr = _npo.GetCellString(intRow + 1, intCol + wkStrCol, True, True)

                                ' If the label is not there, Hosyou is left unchanged.
                                If Not wkCellStr.Equals(String.Empty) AndAlso CommonFunctions.Substring(wkCellStr, 0, 9) = "契約保証に係る補正" Then

                                    ' Only text ending in 行わない gives "9". Anything else after the
                                    ' label gives "0", unlike the other layouts, which use "1" or
                                    ' "2" when a guarantee is required.
                                    If wkCellStr.Substring(wkCellStr.Length - 4, 4) = "行わない" Then
                                        Hent.Hosyou = "9"
                                    Else
                                        Hent.Hosyou = "0"
                                    End If
                                End If

                                ' 項目を全て検索するとあるタイミングで値がクリアされる為、工事所在地の検索を行うタイミングで処理を終了
                                Exit Sub
                        End Select
                    Next
                Next
            Catch ex As Exception
                ' A normal pass ends at the first 備考 label. An exception, such as a date text too
                ' short for Substring, is logged and ends the scan with Hent filled only up to
                ' that point.
                Logger.WriteError(ex)
            End Try
        End Sub

    End Class

End Namespace
