' Locates the sheets of a design workbook by their heading text and reads its basic design
' information into Hent. Each Find method scans from _StartSheet(number), selecting sheets one by
' one on the shared _npo reader and testing a small block of top cells for a fixed heading. It
' then records where that section starts and ends in fields, or returns the start for the
' compensation sheet. GetBasicInformation walks the sheets before the detail section, hands the
' sheet it recognises to one of three readers, and then passes the collected region-correction
' pairs to SetRegionCorrection before filling defaults. Every method here leaves _npo on whichever
' sheet it selected last.
Imports Robin.Common.Entities
Imports Robin.PDFImporter.Entities

Imports Tortalix.Standard.Logging

Imports NPOI.SS.UserModel
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.UserModel

Namespace Utility
    Partial Public Class PrefectureEngniaringWorksReader
        Implements IDisposable


        ''' <summary>
        ''' Returns the index of the first sheet, from _StartSheet(number) onward, whose rows 2 to 3
        ''' and columns 1 to 2 hold exactly 補償工事費内訳表. It returns 0 when no sheet matches or when an
        ''' exception is logged, so callers cannot tell "not found" apart from "failed".
        ''' </summary>
        Private Function FindCompensationSheetStartIndex(ByVal number As Integer) As Integer
            Dim ans As Integer = 0

            Try
                Dim shtIndex = New Integer() {_StartSheet(number), _npo.NumberOfSheets}
                Dim rowIndex = New Integer() {2, 3}
                Dim columnIndex = New Integer() {1, 2}
                Dim i As Integer = shtIndex(0)

                ' The bound includes NumberOfSheets itself. Any exception raised while selecting
                ' or reading a sheet ends the whole scan through the Catch.
                While i <= _npo.NumberOfSheets
                    _npo.SetWorksheet(i)

                    For row = rowIndex(0) To rowIndex(1)
                        For col = columnIndex(0) To columnIndex(1)
                            ' The match is exact, so a heading with extra text around it in the
                            ' same cell is not found.
                            If _npo.GetCellString(row, col, False, True).Equals("補償工事費内訳表") Then
                                ans = i

                                Return ans
                            End If
                        Next
                    Next
                    i += 1
                End While
            Catch ex As Exception
                ' The error is only logged and the function falls through to return 0.
                Logger.WriteError(ex)
            End Try

            Return ans
        End Function

        ''' <summary>
        ''' Like FindCompensationSheetStartIndex, but it searches columns 1 to 4 for 施工内訳表 and
        ''' stores the section range in _ConstSheetStart and _ConstSheetEnd instead of returning it.
        ''' </summary>
        Private Sub FindConstSheetStartIndex(ByVal number As Integer)
            Try
                Dim shtIndex = New Integer() {_StartSheet(number), _npo.NumberOfSheets}
                Dim rowIndex = New Integer() {2, 3}
                Dim columnIndex = New Integer() {1, 4}
                Dim i As Integer = shtIndex(0)

                ' These defaults remain in place when nothing matches or an exception cuts the
                ' scan short, giving start 0 and end NumberOfSheets.
                _ConstSheetStart = 0
                _ConstSheetEnd = _npo.NumberOfSheets
                While i <= _npo.NumberOfSheets
                    _npo.SetWorksheet(i)

                    For row = rowIndex(0) To rowIndex(1)
                        For col = columnIndex(0) To columnIndex(1)
                            If _npo.GetCellString(row, col, False, True).Equals("施工内訳表") Then
                                _ConstSheetStart = i

                                ' _EndSheet(number) is used as the end only when it lies after the
                                ' found start. For example, a start of 5 with _EndSheet of 9 gives
                                ' end 9, while a start of 5 with _EndSheet of 3 gives
                                ' NumberOfSheets.
                                If _EndSheet(number) > _ConstSheetStart Then
                                    _ConstSheetEnd = _EndSheet(number)
                                Else
                                    _ConstSheetEnd = _npo.NumberOfSheets
                                End If
                                Return
                            End If
                        Next
                    Next
                    i += 1
                End While
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Finds the work-class detail section. It uses the same pattern as
        ''' FindConstSheetStartIndex but checks one more row (2 to 4) and writes to _WorkClassStart
        ''' and _WorkClassEnd.
        ''' </summary>
        Private Sub FindWorkClassItemSheetStartIndex(ByVal number As Integer)
            Try
                Dim shtIndex = New Integer() {_StartSheet(number), _npo.NumberOfSheets}
                Dim rowIndex = New Integer() {2, 4}
                Dim columnIndex = New Integer() {1, 4}
                Dim i As Integer = shtIndex(0)

                _WorkClassStart = 0
                _WorkClassEnd = _npo.NumberOfSheets
                While i <= _npo.NumberOfSheets
                    _npo.SetWorksheet(i)

                    For row = rowIndex(0) To rowIndex(1)
                        For col = columnIndex(0) To columnIndex(1)
                            Dim cellValue As String = _npo.GetCellString(row, col, False, True)
                            ' Any cell whose first three characters are 工種明 counts as a match, so
                            ' the exact 工種明細表 test never decides the result on its own. Left
                            ' returns the whole string when the string is shorter than three
                            ' characters.
                            If cellValue.Equals("工種明細表") Or Left(cellValue, 3).Equals("工種明") Then
                                _WorkClassStart = i
                                If _EndSheet(number) > _WorkClassStart Then
                                    _WorkClassEnd = _EndSheet(number)
                                Else
                                    _WorkClassEnd = _npo.NumberOfSheets
                                End If
                                Return
                            End If
                        Next
                    Next
                    i += 1
                End While
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Finds the unit-price list section, whose heading may be either the registered-price list
        ''' or the estimated-price list. The result goes to _UnitListSheetStart and
        ''' _UnitListSheetEnd, using the same end rule as the other Find methods.
        ''' </summary>
        Private Sub FindUnitSheetStartIndex(ByVal number As Integer)
            Try
                Dim shtIndex = New Integer() {_StartSheet(number), _npo.NumberOfSheets}
                Dim rowIndex = New Integer() {2, 3}
                Dim columnIndex = New Integer() {1, 4}
                Dim i As Integer = shtIndex(0)

                _UnitListSheetStart = 0
                _UnitListSheetEnd = _npo.NumberOfSheets
                While i <= _npo.NumberOfSheets
                    _npo.SetWorksheet(i)

                    For row = rowIndex(0) To rowIndex(1)
                        For col = columnIndex(0) To columnIndex(1)
                            Dim cellValue As String = _npo.GetCellString(row, col, False, True)
                            If cellValue.Equals("登録単価一覧表") OrElse cellValue.Equals("見積単価一覧表") Then
                                _UnitListSheetStart = i
                                If _EndSheet(number) > _UnitListSheetStart Then
                                    _UnitListSheetEnd = _EndSheet(number)
                                Else
                                    _UnitListSheetEnd = _npo.NumberOfSheets
                                End If
                                Return
                            End If
                        Next
                    Next
                    i += 1
                End While
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Scans sheets from sheetStart up to, but not including, detailSheetStart for a
        ''' basic-information layout. The first layout that is recognised decides which reader fills
        ''' Hent. Afterwards, fixed values and defaults are always applied, unless an exception is
        ''' logged before that point.
        ''' </summary>
        Private Sub GetBasicInformation(ByVal sheetStart As Integer, ByVal detailSheetStart As Integer)
            Try
                ' Each pair holds a one-character code at index 0 and a text at index 1. The
                ' readers fill the pairs in place. If no layout is recognised, all three pairs
                ' stay as empty strings when they reach SetRegionCorrection.
                Dim ChikuHosei1 As String() = {String.Empty, String.Empty} '国補正（１号強化）
                Dim ChikuHosei2 As String() = {String.Empty, String.Empty} '特別地域
                Dim ChikuHosei3 As String() = {String.Empty, String.Empty} '離島補正,現場環境

                '県2時期対応　2019/02/26
                While sheetStart < detailSheetStart

                    Me._npo.SetWorksheet(sheetStart)

                    '202102県単　ブロックメニュー追加
                    Dim sBlock As String = _npo.GetCellString(3, 2, True, True)
                    ' This is layout 1: a known title at cell (3,2), or 設計基本情報 / 工事等設計書 at cell
                    ' (2,2). It is checked before the other layouts, so a sheet that also matches
                    ' layout 2 or 3 is read as layout 1.
                    If Tortalix.Standard.CommonFunctions.MatchingValues(sBlock, {"工事設計書", "工事等設計書", "設計基本情報"}) OrElse Tortalix.Standard.CommonFunctions.MatchingValues(_npo.GetCellString(2, 2, True, True), {"設計基本情報", "工事等設計書"}) Then
                        Me.GetBasicInformationPartten1(ChikuHosei1, ChikuHosei2, ChikuHosei3)
                        Exit While
                    End If

                    ' Layouts 1 and 2 both end the scan. Only a calculation-conditions sheet lets
                    ' the loop go on looking for a later basic-information sheet.
                    If Me._npo.GetCellString(2, 1, False, True).Equals("設計基本情報") Then
                        Me.GetBasicInformationPartten2(ChikuHosei1, ChikuHosei2, ChikuHosei3)
                        Exit While
                    End If

                    ' Layout 3 fills only the third region-correction pair.
                    If Me._npo.GetCellString(2, 3, False, True).Equals("積算条件表") Then
                        Me.GetBasicInformationPartten3(ChikuHosei3)
                        ' The scan resumes at the sheet GetBasicInformationPartten3 leaves
                        ' selected, and at least at the next sheet when it stayed on this one.
                        sheetStart = Math.Max(_npo.WorksheetIndex, sheetStart + 1)
                    Else
                        sheetStart += 1
                    End If
                End While

                ' This runs after the loop so that all three pairs are complete, whichever layout
                ' supplied them.
                Me.SetRegionCorrection(ChikuHosei1, ChikuHosei2, ChikuHosei3)

                ' These three values are set on every call and overwrite anything a reader put
                ' there.
                Hent.TypeNumber = Me._typeNumber
                Hent.Hatyu = "11"
                Hent.Kurai = "1"
                ' An empty ShukyuFlag means no reader set it, so both weekly-holiday flags start
                ' at "0". When ShukyuFlag has a value, ShukyuFlag2 is left as the reader set it.
                If Hent.ShukyuFlag.Equals(String.Empty) Then
                    Hent.ShukyuFlag = "0"
                    Hent.ShukyuFlag2 = "0"
                End If

                ' The ICT flags get the same treatment: IctFlagChange is defaulted only together
                ' with an empty IctFlagFirst.
                If Hent.IctFlagFirst.Equals(String.Empty) Then
                    Hent.IctFlagFirst = "0"
                    Hent.IctFlagChange = "0"
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Reads the layout-1 sheet row by row. It dispatches on the label in column 2 and stores
        ''' the parsed values in Hent or in the three region-correction pairs. Rows whose label is
        ''' not listed are ignored.
        ''' </summary>
        Private Sub GetBasicInformationPartten1(ByRef chikuHosei1 As String(), ByRef chikuHosei2 As String(), ByRef chikuHosei3 As String())
            Try

                Dim strTemp As String = String.Empty
                Dim position As Integer = 0
                ' The loop includes LastRowNum and starts at row 7, so heading rows above it are
                ' never read as labels.
                Dim rowIndex = New Integer() {7, _npo.LastRowNum}
                Dim cdata As New CodeDataEntity
                Dim pic As New PdfImportCommon

                Dim valueOffset As Integer = 1

                ' Labels are in column 2 and values at column 2 + valueOffset. It starts at 1 and only the
                ' 単価適用地区 row changes it, so every later row reads its value from the column where
                ' the area was found. The Try wraps the whole loop, so an exception on any row is
                ' logged and all later rows are skipped.
                For row As Integer = rowIndex(0) To rowIndex(1)
                    strTemp = _npo.GetCellString(row, 2, False, True)


                    Select Case strTemp
                        Case "事業名"
                            ' Only the first 事業名 row fills KoujiName. A name already in Hent
                            ' before this call is also kept.
                            If Hent.KoujiName.Equals(String.Empty) = True Then
                                strTemp = _npo.GetCellString(row, 2 + valueOffset, True, False)
                                Hent.KoujiName = strTemp
                            End If
                        Case "単価適用地区"
                            ''施工地域 
                            valueOffset = 1
                            ' The area is taken from the first non-empty cell among columns 3 to
                            ' 6. valueOffset keeps that offset, and stays 4 if all are empty.
                            strTemp = _npo.GetCellString(row, 2 + valueOffset, False, True)
                            If Not strTemp.Equals(String.Empty) Then
                                ' A value that starts with two digits is split into a code and a
                                ' name. For example, "05中部" gives TikuCode "00005" and TikuName
                                ' "中部". Otherwise the whole text becomes TikuName and TikuCode is
                                ' cleared.
                                If IsNumeric(Tortalix.Standard.CommonFunctions.Substring(strTemp, 0, 2)) Then
                                    Hent.TikuCode = "000" & Tortalix.Standard.CommonFunctions.Substring(strTemp, 0, 2)
                                    Hent.TikuName = Tortalix.Standard.CommonFunctions.Substring(strTemp, 2)
                                Else
                                    Hent.TikuCode = String.Empty
                                    Hent.TikuName = strTemp
                                End If
                            Else
                                valueOffset = 2
                                strTemp = _npo.GetCellString(row, 2 + valueOffset, False, True)
                                If Not strTemp.Equals(String.Empty) Then
                                    If IsNumeric(Tortalix.Standard.CommonFunctions.Substring(strTemp, 0, 2)) Then
                                        Hent.TikuCode = "000" & Tortalix.Standard.CommonFunctions.Substring(strTemp, 0, 2)
                                        Hent.TikuName = Tortalix.Standard.CommonFunctions.Substring(strTemp, 2)
                                    Else
                                        Hent.TikuCode = String.Empty
                                        Hent.TikuName = strTemp
                                    End If
                                Else
                                    valueOffset = 3
                                    strTemp = _npo.GetCellString(row, 2 + valueOffset, False, True)
                                    If Not strTemp.Equals(String.Empty) Then
                                        If IsNumeric(Tortalix.Standard.CommonFunctions.Substring(strTemp, 0, 2)) Then
                                            Hent.TikuCode = "000" & Tortalix.Standard.CommonFunctions.Substring(strTemp, 0, 2)
                                            Hent.TikuName = Tortalix.Standard.CommonFunctions.Substring(strTemp, 2)
                                        Else
                                            Hent.TikuCode = String.Empty
                                            Hent.TikuName = strTemp
                                        End If
                                    Else
                                        valueOffset = 4
                                        strTemp = _npo.GetCellString(row, 2 + valueOffset, False, True)
                                        If Not strTemp.Equals(String.Empty) Then
                                            If IsNumeric(Tortalix.Standard.CommonFunctions.Substring(strTemp, 0, 2)) Then
                                                Hent.TikuCode = "000" & Tortalix.Standard.CommonFunctions.Substring(strTemp, 0, 2)
                                                Hent.TikuName = Tortalix.Standard.CommonFunctions.Substring(strTemp, 2)
                                            Else
                                                Hent.TikuCode = String.Empty
                                                Hent.TikuName = strTemp
                                            End If
                                        End If
                                    End If

                                End If
                            End If


                        Case "単価適用日"
                            strTemp = _npo.GetCellString(row, 2 + valueOffset, False, True)
                            ' When _ChangeFlg is 1, the text is cut just after the first 日. If
                            ' there is no 日, the cut leaves an empty string, and the Substring(1)
                            ' below then throws, which ends the row loop through the Catch.
                            If _ChangeFlg = 1 Then
                                position = InStr(strTemp, "日")
                                strTemp = strTemp.Substring(0, position)
                            End If

                            ' After narrowing, the first character is dropped. The steps that
                            ' follow pad single-digit year, month and day values to two digits,
                            ' using fixed character positions.
                            strTemp = StrConv(strTemp, vbNarrow).Substring(1)
                            ' Worked trace: "XAB1年2月3日" becomes "AB1年2月3日", then "AB01年2月3日", then
                            ' "AB01年02月3日", then "AB01年02月03日". A 元 year is turned into "01"
                            ' instead; Replace changes every 元 in the text.
                            If strTemp.Substring(3, 1).Equals("年") And Not strTemp.Substring(2, 1).Equals("元") Then
                                strTemp = strTemp.Substring(0, 2) & "0" & strTemp.Substring(2)
                            ElseIf strTemp.Substring(2, 1).Equals("元") Then
                                strTemp = strTemp.Replace("元", "01")
                            End If

                            ' After the year step, a one-digit month leaves 月 at index 6, and a 0
                            ' is inserted before that digit.
                            If strTemp.Substring(6, 1).Equals("月") Then strTemp = strTemp.Substring(0, 5) & "0" & strTemp.Substring(5)

                            ' This rebuilds the text up to a single day digit and a closing 日.
                            ' Anything after the first 日 is dropped here.
                            If strTemp.Substring(9, 1).Equals("日") Then strTemp = strTemp.Substring(0, 8) & "0" & strTemp.Substring(8, 1) & "日"

                            ' The normalised text goes to GetEffectiveDate together with the
                            ' unit-price date and the three year fields of Hent.
                            GetEffectiveDate(strTemp, Me.Hent.TanTekYmd, Me.Hent.TanTekYmd2, Me.Hent.ProductivityYears, Me.Hent.CostsYears, Me.Hent.MachineYears)

                        Case "前払率（％）"
                            strTemp = _npo.GetCellString(row, 2 + valueOffset, False, True)
                            ' This wording fixes the advance-payment rate at 40 and skips all
                            ' further parsing of the row.
                            If InStr(strTemp, "前払金保証対象外") > 0 Then
                                Hent.Maebarai = 40
                                Continue For
                            End If

                            ' The text is cut just after the first full-width ％. When that sign is
                            ' missing, position is 0 and the result is empty, which gives Maebarai
                            ' 0.
                            If _ChangeFlg = 1 Then
                                position = InStr(strTemp, "％")
                                strTemp = strTemp.Substring(0, position)
                            Else
                                position = InStr(strTemp, "％")
                                strTemp = strTemp.Substring(0, position)
                            End If

                            ' For example, "４０％" narrows to "40%", and with % removed it parses as
                            ' 40. Any other non-digit text makes Integer.Parse throw, which ends
                            ' the row loop.
                            If Not strTemp.Equals(String.Empty) Then
                                Hent.Maebarai = Integer.Parse(StrConv(strTemp, VbStrConv.Narrow, 0).Replace("%", String.Empty))
                            Else
                                Hent.Maebarai = 0
                            End If
                        Case "工種"
                            ' The first two characters of the value are removed before cleaning.
                            ' The rest is then mapped to a construction-kind code.
                            strTemp = pic.DeleteUnnecessaryCharacter(Tortalix.Standard.CommonFunctions.Substring(_npo.GetCellString(row, 2 + valueOffset, False, True), 2), PdfImportCommon.DeleteCharacterPattern.One)
                            Hent.Kousyu = GetKindOfConstructionCode(strTemp)
                        Case "一般交通等影響"
                            ' In every region row, index 1 of the cell text is the narrowed
                            ' one-character code. The text from index 2 up to the first half-width
                            ' space, after full-width spaces are removed, becomes the name.
                            chikuHosei1(0) = StrConv(Tortalix.Standard.CommonFunctions.Substring(_npo.GetCellString(row, 2 + valueOffset, True, False), 1, 1), VbStrConv.Narrow, 0)
                            strTemp = Replace(_npo.GetCellString(row, 2 + valueOffset, False, False), "　", String.Empty)
                            position = InStr(strTemp, " ")
                            chikuHosei1(1) = StrConv(Tortalix.Standard.CommonFunctions.Substring(strTemp, 2, position - 2), VbStrConv.Narrow, 0)
                        Case "地域補正区分"
                            ' This row reads column 3 directly, not column 2 + valueOffset. It and the
                            ' 290714以前施工地域 row both fill chikuHosei3, so whichever comes later
                            ' wins.
                            chikuHosei3(0) = StrConv(Tortalix.Standard.CommonFunctions.Substring(_npo.GetCellString(row, 3, True, False), 1, 1), VbStrConv.Narrow, 0)
                            strTemp = Replace(_npo.GetCellString(row, 3, False, False), "　", String.Empty)
                            position = InStr(strTemp, " ")
                            chikuHosei3(1) = StrConv(Tortalix.Standard.CommonFunctions.Substring(strTemp, 2, position - 2), VbStrConv.Narrow, 0)
                        Case "施工地域"
                            ' 施工地域 and 施工地域区分 both fill chikuHosei2, so the later of the two rows
                            ' wins.
                            chikuHosei2(0) = StrConv(Tortalix.Standard.CommonFunctions.Substring(_npo.GetCellString(row, 2 + valueOffset, True, False), 1, 1), VbStrConv.Narrow, 0)
                            strTemp = Replace(_npo.GetCellString(row, 2 + valueOffset, False, False), "　", String.Empty)
                            position = InStr(strTemp, " ")
                            chikuHosei2(1) = StrConv(Tortalix.Standard.CommonFunctions.Substring(strTemp, 2, position - 2), VbStrConv.Narrow, 0)
                        Case "施工地域区分"
                            chikuHosei2(0) = StrConv(Tortalix.Standard.CommonFunctions.Substring(_npo.GetCellString(row, 2 + valueOffset, True, False), 1, 1), VbStrConv.Narrow, 0)
                            strTemp = Replace(_npo.GetCellString(row, 2 + valueOffset, False, False), "　", String.Empty)
                            position = InStr(strTemp, " ")
                            chikuHosei2(1) = StrConv(Tortalix.Standard.CommonFunctions.Substring(strTemp, 2, position - 2), VbStrConv.Narrow, 0)
                        Case "290714以前施工地域"
                            chikuHosei3(0) = StrConv(Tortalix.Standard.CommonFunctions.Substring(_npo.GetCellString(row, 2 + valueOffset, True, False), 1, 1), VbStrConv.Narrow, 0)
                            strTemp = Replace(_npo.GetCellString(row, 2 + valueOffset, False, False), "　", String.Empty)
                            position = InStr(strTemp, " ")
                            chikuHosei3(1) = StrConv(Tortalix.Standard.CommonFunctions.Substring(strTemp, 2, position - 2), VbStrConv.Narrow, 0)
                        Case "現場環境改善費", "現場環境改善・ｲﾒｰｼﾞｱｯﾌﾟ", "イメージアップ", "現場環境改善ｲﾒｰｼﾞｱｯﾌﾟ" '機能拡張対応、ブロックメニュー追加 2020/06/12
                            strTemp = Replace(_npo.GetCellString(row, 2 + valueOffset, False, False), "　", String.Empty)
                            position = InStr(strTemp & " ", " ")
                            ' This tests the text from index 2 up to the first half-width space, or
                            ' to the end when there is none. For example, "X1計上あり 注" and
                            ' "X1計上あり" both give "計上あり".
                            strTemp = Tortalix.Standard.CommonFunctions.Substring(strTemp, 2, position - 2)
                            ' The choice of "1" or "2" depends on chikuHosei3(0), so it relies on
                            ' the row that fills chikuHosei3 coming earlier on the sheet.
                            ' Otherwise the code is still empty here and "2" is chosen.
                            If strTemp.Contains("計上あり") Then
                                If chikuHosei3(0) = "1" Then
                                    Hent.ImageUp = "1"
                                Else
                                    Hent.ImageUp = "2"
                                End If
                            ElseIf strTemp.Contains("計上有り（市街地）") Then
                                Hent.ImageUp = "2"
                            ElseIf strTemp.Contains("計上有り（市街地以外）") Then
                                Hent.ImageUp = "1"
                            ElseIf Tortalix.Standard.CommonFunctions.Substring(strTemp, 0, 4).Equals("計上有り") Then
                                If chikuHosei3(0) = "1" Then
                                    Hent.ImageUp = "1"
                                Else
                                    Hent.ImageUp = "2"
                                End If
                            Else
                                Hent.ImageUp = "0"
                            End If
                        ' This label is recognised on purpose and ignored, so it changes neither
                        ' Hent nor valueOffset.
                        Case "消費税税率"

                        Case "契約保証"
                            strTemp = _npo.GetCellString(row, 2 + valueOffset, True, False)
                            ' The first two characters are parsed as an integer; surrounding
                            ' whitespace is accepted. For example, "０３…" gives 3, which is stored
                            ' as 9. A value of 0 or less gives 1, and text that cannot be parsed
                            ' leaves Hosyou unchanged.
                            strTemp = StrConv(Tortalix.Standard.CommonFunctions.Substring(strTemp, 0, 2), vbNarrow)
                            Dim temp As Integer = 0
                            If Integer.TryParse(strTemp, temp) Then
                                If temp > 0 Then
                                    If temp = 3 Then
                                        temp = 9
                                    End If
                                    Hent.Hosyou = temp
                                Else
                                    Hent.Hosyou = 1
                                End If
                            End If
                        Case "港漁海上輸送補正"
                            strTemp = _npo.GetCellString(row, 2 + valueOffset, True, False)
                            ' Only the digit at index 1 counts: 2 or more sets the sea-transport
                            ' correction to "1", 0 or 1 sets "0", and any other character leaves
                            ' it unchanged.
                            strTemp = StrConv(Tortalix.Standard.CommonFunctions.Substring(strTemp, 1, 1), vbNarrow)
                            Dim temp As Integer = 0
                            If Integer.TryParse(strTemp, temp) Then
                                If temp > 1 Then
                                    Me.Hent.KaijyoHosei = "1"
                                Else
                                    Me.Hent.KaijyoHosei = "0"
                                End If
                            End If
                        Case "週休２日補正"
                            strTemp = _npo.GetCellString(row, 2 + valueOffset, True, False)
                            strTemp = StrConv(Tortalix.Standard.CommonFunctions.Substring(strTemp, 1, 1), vbNarrow)
                            ' The digit at index 1 is mapped to a flag, so 2 gives "3" and 5 gives
                            ' "6". A digit outside 1 to 7 leaves ShukyuFlag unchanged.
                            Select Case strTemp
                                Case "1"
                                    Me.Hent.ShukyuFlag = "0"
                                Case "2"
                                    Me.Hent.ShukyuFlag = "3"
                                Case "3"
                                    Me.Hent.ShukyuFlag = "2"
                                Case "4"
                                    Me.Hent.ShukyuFlag = "1"
                                Case "5"
                                    Me.Hent.ShukyuFlag = "6"
                                Case "6"
                                    Me.Hent.ShukyuFlag = "5"
                                Case "7"
                                    Me.Hent.ShukyuFlag = "4"
                            End Select
                            ' The second flag always copies the first. If ShukyuFlag is still
                            ' empty, GetBasicInformation later fills both with "0".
                            Me.Hent.ShukyuFlag2 = Me.Hent.ShukyuFlag
                        Case "ＩＣＴ３次元管理"
                            strTemp = _npo.GetCellString(row, 2 + valueOffset, True, False)
                            strTemp = StrConv(Tortalix.Standard.CommonFunctions.Substring(strTemp, 1, 1), vbNarrow)
                            ' Digit 1 gives "0" and digit 2 gives "1". Any other value leaves
                            ' IctFlagFirst as it was, and IctFlagChange copies it in every case.
                            Select Case strTemp
                                Case "1"
                                    Me.Hent.IctFlagFirst = "0"
                                Case "2"
                                    Me.Hent.IctFlagFirst = "1"
                            End Select
                            Me.Hent.IctFlagChange = Me.Hent.IctFlagFirst
                    End Select
                Next
            Catch ex As Exception
                ' Because the Try wraps the whole row loop, Hent and the pairs keep whatever was
                ' filled before the failing row.
                Logger.WriteError(ex)
            End Try
        End Sub
    End Class
End Namespace
