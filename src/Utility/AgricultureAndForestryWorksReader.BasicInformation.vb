' Reads the basic information of a design workbook into the fields of Hent. GetBasicInformation
' walks the sheets that come before the detail sheets and looks for a heading label near the top
' left of each. When it finds one, it calls the matching Partten routine while that sheet is still
' selected in _npo, and that routine reports through a ByRef flag whether the search can stop.
' GetBasicInformationPartten1 scans label/value pairs down the sheet and turns each value into a
' code on Hent. Afterwards GetBasicInformation sets fields that do not depend on the layout. Both
' methods log exceptions and swallow them, so fields after the failing step keep their earlier
' values.
Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports Robin.Common
Imports Robin.Common.Entities
Imports Robin.PDFImporter.Entities
Imports Robin.PDFImporter.Forms
Namespace Utility
Partial Public Class AgricultureAndForestryWorksReader
    Implements IDisposable

    Private Sub GetBasicInformation(sheetStart As Integer, detailSheetStart As Integer, wkimageupflg As Boolean)

        Try

            ' Headings are searched only in rows 2 to 6 and columns 2 to 4 of each sheet.
            Dim RowRange = New Integer() {2, 6}
            Dim ColumnRange = New Integer() {2, 4}
            Dim wkEndFlg As Boolean

            wkEndFlg = False
            ' detailSheetStart is exclusive. If sheetStart is not below it, no sheet is searched
            ' and only the defaults further down are applied.
            While sheetStart < detailSheetStart
                _npo.SetWorksheet(sheetStart)
                For i = RowRange(0) To RowRange(1)
                    For j = ColumnRange(0) To ColumnRange(1)
                        Dim temp = _npo.GetCellString(i, j, False, True)
                        Select Case temp
                            Case "設計書データ一覧表", "設計書データ一覧"
                                GetBasicInformationPartten1(wkEndFlg, wkimageupflg)
                                ' Exit While leaves both For loops as well as the sheet loop, so
                                ' sheetStart still points at the sheet where the heading was
                                ' found. A heading that leaves the flag False lets the scan go on
                                ' through the rest of the block and the following sheets.
                                If wkEndFlg Then Exit While
                            Case "工事設計書", "工事等設計書"
                                ' Both heading spellings lead to two layouts, chosen by whether
                                ' the cell directly below reads 設計書総括情報.
                                If _npo.GetCellString(i + 1, j, False, True) = "設計書総括情報" Then
                                    GetBasicInformationPartten2(wkEndFlg)
                                Else
                                    GetBasicInformationPartten3(wkEndFlg)
                                End If
                                If wkEndFlg Then Exit While

                            Case "工事年度", "執行年度"
                                ' j1 counts the columns from j+1 through the first non-empty cell,
                                ' capped at 10. For example, with the label in column 2 and the
                                ' next value in column 4, j1 is 2. If the ten cells are all empty,
                                ' j1 is 10.
                                Dim j1 = 0
                                For k = j + 1 To j + 10
                                    j1 = j1 + 1
                                    If Not _npo.GetCellString(i, k, True, True).Equals(String.Empty) Then
                                        Exit For
                                    End If
                                Next
                                GetBasicInformationPartten4(wkEndFlg, j1)
                                If wkEndFlg Then Exit While
                            Case "積算条件表"

                                ' _AiraFlg is set before the routine runs and stays 1 even if that
                                ' routine does not end the search.
                                _AiraFlg = 1
                                GetBasicInformationPartten5(wkEndFlg)
                                If wkEndFlg Then Exit While
                            Case "経費計算条件表"

                                _AiraFlg = 1
                                GetBasicInformationPartten6(wkEndFlg)
                                If wkEndFlg Then Exit While
                            Case Else
                                Continue For

                        End Select

                    Next
                Next
                sheetStart += 1
            End While


            ' If no routine supplied a name, it is read from cell (2,2) of the sheet after
            ' sheetStart as it stood when the loop ended.
            If Hent.KoujiName.Equals(String.Empty) Then
                _npo.SetWorksheet(sheetStart + 1)
                Hent.KoujiName = _npo.GetCellString(2, 2, True, False)
            End If

            ' Hatyu is "12" only when _dobokuNorinFlg is 0. Any other value gives "11".
            If _dobokuNorinFlg = 0 Then
                Hent.Hatyu = "12"
            Else
                Hent.Hatyu = "11"
            End If

            Hent.Kurai = "1"

            ' An empty ShukyuFlag, for example when no 週休2日補正 row was found, defaults to "0"
            ' before it is copied into ShukyuFlag2.
            If Hent.ShukyuFlag = "" Then
                Hent.ShukyuFlag = "0"
            End If
            Hent.ShukyuFlag2 = Hent.ShukyuFlag

        Catch ex As Exception
            Logger.WriteError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Reads the selected sheet from row 2 to its last row, in columns 1 to 4, and takes each value
    ''' from the cell to the right of its label.
    ''' </summary>
    Private Sub GetBasicInformationPartten1(ByRef wkEndFlg As Boolean, imageupflg As Boolean)

        Try

            Dim wkdetail As String = String.Empty
            Dim RowRange As Integer() = {2, _npo.LastRowNum}
            Dim ColumnRange As Integer() = {1, 4}
            Dim wkCodeDataEntity As New CodeDataEntity, pic As New PdfImportCommon

            For i = RowRange(0) To RowRange(1)
                For j = ColumnRange(0) To ColumnRange(1)
                    Dim tt = _npo.GetCellString(i, j, False, True)
                    Select Case tt
                        Case "工事名称"
                            ' An existing name is kept unless it is empty or contains a full-width
                            ' question mark.
                            If InStr(Hent.KoujiName, "？") > 0 OrElse Hent.KoujiName = "" Then
                                wkdetail = _npo.GetCellString(i, j + 1, False, True)
                                Hent.KoujiName = wkdetail
                            End If
                        Case "工種区分"
                            wkdetail = _npo.GetCellString(i, j + 1, False, True)
                            ' Only the first four characters are cleaned and looked up as the
                            ' construction-kind code.
                            wkdetail = pic.DeleteUnnecessaryCharacter(CommonFunctions.Substring(wkdetail, 0, 4), PdfImportCommon.DeleteCharacterPattern.One)
                            Hent.Kousyu = GetKindOfConstructionCode(wkdetail)
                        Case "基礎単価適用年度"
                            wkdetail = _npo.GetCellString(i, j + 1, False, True)
                            wkdetail = StrConv(wkdetail, VbStrConv.Narrow).Substring(0)
                            ' Pads the date to a fixed width so it can be cut by position. For
                            ' example, "AB5年4月1日" becomes "AB05年4月1日", then "AB05年04月1日", then
                            ' "AB05年04月01日", which is 11 characters. A 元 year becomes "01". A
                            ' value too short for these positions makes Substring throw, and the
                            ' Catch then ends the whole scan.
                            If wkdetail.Substring(3, 1).Equals("年") And Not wkdetail.Substring(2, 1).Equals("元") Then
                                wkdetail = wkdetail.Substring(0, 2) & "0" & wkdetail.Substring(2)
                            ElseIf wkdetail.Substring(2, 1).Equals("元") Then
                                wkdetail = wkdetail.Replace("元", "01")
                            End If

                            If wkdetail.Substring(6, 1).Equals("月") Then
                                wkdetail = wkdetail.Substring(0, 5) & "0" & wkdetail.Substring(5)
                            End If
                            If wkdetail.Substring(9, 1).Equals("日") Then
                                wkdetail = wkdetail.Substring(0, 8) & "0" & wkdetail.Substring(8, 1) & "日"
                            Else
                                ' For a two-digit day, everything after the first 11 characters,
                                ' such as trailing text, is dropped.
                                wkdetail = wkdetail.Substring(0, 11)
                            End If
                            ' Hands the normalized date to GetEffectiveDate together with the date
                            ' and year fields of Hent.
                            GetEffectiveDate(wkdetail, Hent.TanTekYmd, Hent.TanTekYmd2, Hent.ProductivityYears, Hent.CostsYears, Hent.MachineYears)

                        Case "単価地区"

                            wkdetail = _npo.GetCellString(i, j + 1, False, True)
                            ' Only the area name is kept. The code is cleared here.
                            Hent.TikuCode = String.Empty
                            Hent.TikuName = wkdetail
                        Case "施工地域及び工事場所"
                            wkdetail = _npo.GetCellString(i, j + 1, False, True)
                            wkdetail = pic.DeleteUnnecessaryCharacter(wkdetail, PdfImportCommon.DeleteCharacterPattern.Five)

                            ' The comparison is made after the pattern Five cleanup. Any text not
                            ' listed below, including an empty cell, gives "012".
                            If wkdetail = "市街地(1)" Then
                                Hent.TikuHosei = "003"
                            ElseIf wkdetail = "市街地(2)" Then
                                Hent.TikuHosei = "006"
                            ElseIf wkdetail = "山間僻地及び離島" Then
                                Hent.TikuHosei = "010"
                            ElseIf wkdetail = "一般交通影響有り(1)" Then
                                Hent.TikuHosei = "004"
                            ElseIf wkdetail = "一般交通影響有り(2)" Then
                                Hent.TikuHosei = "005"
                            ElseIf wkdetail = "一般交通影響有り(3)" Then
                                Hent.TikuHosei = "007"
                            ElseIf wkdetail = "一般交通影響有り(4)" Then
                                Hent.TikuHosei = "008"
                            Else
                                Hent.TikuHosei = "012"
                            End If

                        Case "前払い金支出割合"
                            ' Wide makes the digits and % full-width to match the literals below.
                            ' A value that starts with 1, 2, 3 or 5 is decided by that digit, unless
                            ' it is one of the percentage classes. No match gives 0.
                            wkdetail = StrConv(_npo.GetCellString(i, j + 1, False, True), VbStrConv.Wide)
                            If CommonFunctions.MatchingValues(wkdetail, "補正無し", "４０％以下") Then
                                Hent.Maebarai = 40
                            ElseIf CommonFunctions.Substring(wkdetail, 0, 1) = "３" AndAlso Not CommonFunctions.MatchingValues(wkdetail, "３５％以下") Then
                                Hent.Maebarai = 40
                            ElseIf (CommonFunctions.Substring(wkdetail, 0, 1) = "２" AndAlso Not CommonFunctions.MatchingValues(wkdetail, "２５％以下")) OrElse CommonFunctions.MatchingValues(wkdetail, "３５％以下") Then
                                Hent.Maebarai = 30
                            ElseIf (CommonFunctions.Substring(wkdetail, 0, 1) = "１" AndAlso Not CommonFunctions.MatchingValues(wkdetail, "１５％以下")) OrElse CommonFunctions.MatchingValues(wkdetail, "２５％以下") Then
                                Hent.Maebarai = 20
                            ElseIf CommonFunctions.Substring(wkdetail, 0, 1) = "５" OrElse CommonFunctions.MatchingValues(wkdetail, "１５％以下") Then
                                Hent.Maebarai = 10
                            ElseIf InStr(wkdetail, "補正無し又は３５％を超え４０％以下") <> 0 Then
                                Hent.Maebarai = 40
                            Else
                                Hent.Maebarai = 0
                            End If

                        Case "契約保証", "契約保証費", "契約保証に係る補正"
                            wkdetail = String.Empty

                            ' The text may span up to three cells, so they are joined before its
                            ' ending is checked.
                            For k = j + 1 To j + 3
                                wkdetail &= _npo.GetCellString(i, k, False, True)
                            Next

                            ' Only the last four characters of the joined text decide the value.
                            ' Any other ending, including empty text, gives "9".
                            If CommonFunctions.MatchingValues(CommonFunctions.Substring(wkdetail, wkdetail.Length - 4, 4), "する場合", "してある", "てある。") Then
                                Hent.Hosyou = "1"
                            Else
                                Hent.Hosyou = "9"
                            End If
                            ' Exit For leaves only the column loop, so later rows are still read
                            ' even though the flag tells the caller to stop.
                            wkEndFlg = True

                            Exit For
                        Case "週休2日補正"
                            wkdetail = _npo.GetCellString(i, j + 1, True, True)

                            ' Exact labels give 0 to 3. Text that only contains the pattern gives
                            ' 4 to 6. Anything else leaves ShukyuFlag unchanged.
                            Select Case wkdetail
                                Case "補正無し"
                                    Hent.ShukyuFlag = "0"
                                Case "4週6休補正"
                                    Hent.ShukyuFlag = "1"
                                Case "4週7休補正"
                                    Hent.ShukyuFlag = "2"
                                Case "4週8休補正"
                                    Hent.ShukyuFlag = "3"
                                Case Else
                                    If InStr(wkdetail, "4週6休") <> 0 Then
                                        Hent.ShukyuFlag = "4"
                                    ElseIf InStr(wkdetail, "4週7休") <> 0 Then
                                        Hent.ShukyuFlag = "5"
                                    ElseIf InStr(wkdetail, "4週8休") <> 0 Then
                                        Hent.ShukyuFlag = "6"
                                    End If
                            End Select

                            wkEndFlg = True

                            Exit For
                    End Select
                Next
            Next

            ' This uses whatever TikuHosei holds after the scan, which may be an earlier value if
            ' no area row was found. The two 市街地 classes, "003" and "006", give "2".
            If imageupflg Then
                If CommonFunctions.MatchingValues(Hent.TikuHosei, "003", "006") Then
                    Hent.ImageUp = "2"
                Else
                    Hent.ImageUp = "1"
                End If
            Else
                Hent.ImageUp = "0"
            End If
        Catch ex As Exception
            Logger.WriteError(ex)

        End Try

    End Sub

End Class
End Namespace
