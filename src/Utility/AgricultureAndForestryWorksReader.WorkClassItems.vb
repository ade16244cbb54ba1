' Reads the work-item lists from a PDF converted into worksheets and turns each row into a detail
' record added to _directDetail. GetWorkClassItem finds the first sheet, from a start sheet on,
' whose top rows contain a given item code, locates its columns, and walks its rows, continuing
' onto later sheets. Each row goes to GetItemListData or GetTempListData, which advance the row,
' assign a level from 1 to 5 (heading) or 6 (detail), and return True at a total or end code. A
' row whose code starts with M or 明 makes GetItemListData call GetWorkClassItem again to read that
' breakdown beneath it. Row numbers, block counters and the detail counter are passed ByRef
' through every call, so nested lists continue one numbering.
Imports Robin.PDFImporter.Entities
Imports Tortalix.Standard
Imports Tortalix.Standard.Data
Imports Tortalix.Standard.Logging

Namespace Utility

    ''' <summary>
    ''' 農林水産省の書式（PDF管理→「農林水産省の補助金を得て施工」）のPDFを取り込むためにPDF解析業務をする機能
    ''' </summary>
    Partial Public Class AgricultureAndForestryWorksReader
        Implements IDisposable

#Region "変数定義"

        '工種明細の明細階層に施す特別なロジックの使用除外フラグ

        ''工事ヘッダBeans

        '仙台市紫色印タグ特別処理

        ''工事内訳明細DBへ書き込む明細

#End Region

#Region "工種明細"

        ''' <summary>
        ''' 工種明細から行データを取得
        ''' </summary>
        Private Function GetWorkClassItem(ByVal itemPriceSheetStart As Integer, ByVal ItemPriceNumber As String, ByVal blockInfo() As Integer, ByRef Number As Integer, ByVal Level As Integer, ByRef lastDetailNumber As Integer) As Boolean

            ''工種明細
            Dim workTableColumn As ItemColumnIndex
            ' Becomes True once a sheet carrying the code is found and stays True even when
            ' reading stops early; only an exception turns it back to False.
            Dim Result As Boolean = False
            Dim wkSheetNumber As Integer = itemPriceSheetStart ''施工単価表の開始シート番号
            Dim engine As New PdfImportCommon
            ' wkFlgW(0) and wkFlgW(1) record that a W or an X heading has been met in this list;
            ' the array goes to every row call and is never reset, so later X and Y rows sit
            ' deeper.
            Dim wkFlgW(1) As Integer

            Try

                ''工種明細、施工単価表のシートをまたぐかもしれない
                While wkSheetNumber <= _npo.NumberOfSheets

                    '工種明細シートを検索
                    For rowIndex As Integer = 2 To 6
                        For columnIndex As Integer = 1 To 4
                            ' When the code is found the loop exits with wkSheetNumber and that
                            ' sheet still active, which the row loop below relies on.
                            _npo.SetWorksheet(wkSheetNumber)
                            ' The code only has to appear somewhere in the cleaned text of rows 2
                            ' to 6, columns 1 to 4.
                            If InStr(engine.DeleteUnnecessaryCharacter(_npo.GetCellString(rowIndex, columnIndex, True, True), PdfImportCommon.DeleteCharacterPattern.Three), ItemPriceNumber) > 0 Then
                                Result = True
                                Exit While
                            End If
                        Next
                    Next
                    ''このシートには記載がなかった
                    wkSheetNumber = (wkSheetNumber + 1)
                End While

                ''単価データが存在する場合
                If Result Then

                    ' A row of 4 also means a new sheet, so column positions are found again
                    ' before its rows are read.
                    Dim row As Integer = 4

                    ' Ends when a row reader meets a total or end code, a later sheet's columns
                    ' cannot be located, or the sheets run out.
                    While True

                        If row = 4 Then
                            '初期化
                            workTableColumn = New ItemColumnIndex(wkSheetNumber)
                            ''工種明細の開始列位置を取得
                            If Not Me.GetItemListColumnIndex(row, workTableColumn) Then
                                ' On a continuation sheet after rows were read, an unknown layout
                                ' just ends the list; before any row (Number is 0) it throws,
                                ' which the catch logs and turns into False.
                                If Number > 0 Then
                                    Exit While
                                Else
                                    '例外をスロー
                                    Throw New Exception("工種明細の書式が不明です！")
                                End If
                            End If

                            ' Row 4 holds the column headings, so data starts on row 5.
                            row += 1
                        End If

                        ''工種明細の行データを取得
                        If (Not _temporaryFlg AndAlso _
                            GetItemListData(Number, wkSheetNumber, row, workTableColumn, Level, blockInfo, lastDetailNumber, wkFlgW)) OrElse
                       (_temporaryFlg AndAlso
                        GetTempListData(Number, wkSheetNumber, row, workTableColumn, Level, blockInfo, lastDetailNumber, wkFlgW)) Then
                            Exit While
                        End If

                        ' The reader has already moved row to the last line it consumed, so this
                        ' step starts the next item.
                        row += 1

                        ' Rows from LastRowNum on are not read; the list resumes at row 4 of the
                        ' next sheet, where the columns are located again.
                        If row >= _npo.LastRowNum Then

                            wkSheetNumber += 1

                            If wkSheetNumber > _npo.NumberOfSheets Then
                                Exit While
                            End If

                            _npo.SetWorksheet(wkSheetNumber)

                            row = 4
                        End If

                    End While

                End If

            Catch ex As Exception
                ' Layout and search errors are logged and reported as not found.
                Logger.WriteError(ex)
                Result = False
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' 工種明細の行データを取得
        ''' </summary>
        Private Function GetItemListData(ByRef number As Integer, ByRef sheet As Integer,
                                         ByRef row As Integer, columnIndex As ItemColumnIndex, ByVal Level As Integer,
                                         ByRef blockInfo() As Integer, ByRef lastDetailNumber As Integer,
                                         ByRef wkFlgW() As Integer) As Boolean

            ' Returns True only from the early Returns for totals and the end code; every other
            ' path ends with False, so the caller keeps reading.
            Dim Result As Boolean = False
            ' Static locals are kept on the instance across calls, including recursive ones, so
            ' indentation from the last heading carries over between sheets and nested lists.
            Static Detail As KoujiUchiwakeDEntity = Nothing
            Static levelSpace(6) As Integer
            Static beforeSpace As Integer = 0
            Try
                Dim Kikaku As String = String.Empty
                Dim SuryoStr As String = String.Empty
                Dim tmpTanka As String = String.Empty
                Dim YosanW As String = String.Empty
                Dim Suryo As Decimal = 0
                Dim Tisuu As String = String.Empty
                Dim MeisaiKubun As String = String.Empty
                Dim space As Integer = 0
                Dim ItemKubun As String = String.Empty
                Dim TanNumFlag As Boolean = False

                Dim lvl As Integer = Level

                Dim cellValue As String = String.Empty
                ' The name column of the first line of an item block, which spans one to four
                ' lines.
                cellValue = _npo.GetCellString(row, columnIndex.Construction, True, False)

                ''明細区分が「※」の場合
                If cellValue.Equals("※") Then
                    ''次の行データへ
                    row += 1
                    ' With the caller's own step this skips the ※ line and the line below it; a
                    ' name that only starts with ※ skips just itself.
                    Exit Try
                ElseIf cellValue.StartsWith("※") Then
                    Exit Try

                ElseIf MatchingValues(cellValue, {"小計", "計"}) Then
                    Return True
                End If

                Dim ta As String = _npo.GetCellString(row, columnIndex.ItemPrice, True, False)

                If MatchingValues(ta, {"P0000001"}) Then
                    Return True
                End If

                Dim gy As Integer
                Dim constructionText As String = String.Empty

                ' gy is the offset from row to the line holding unit, quantity and price
                ' reference; row moves by the same amount at the end.
                gy = 1
                Tisuu = _npo.GetCellString(row, columnIndex.Unit, True, False)

                ''明細行の登録
                If (Len(cellValue) > 1 AndAlso cellValue.Substring(0, 1) = "※") And
                    Tisuu.Equals(String.Empty) Then

                    TanNumFlag = True
                    Tisuu = "式"
                    Suryo = 1

                    Dim wkC As String = String.Empty
                    Dim wkU As String = String.Empty
                    Dim wkT As String = String.Empty

                    wkC = _npo.GetCellString(row + 1, columnIndex.Construction, True, False)
                    wkU = _npo.GetCellString(row + 1, columnIndex.Unit, True, False)
                    wkT = _npo.GetCellString(row + 1, columnIndex.ItemPrice, True, False)

                    If wkC <> "" OrElse wkC = "" Then
                        If wkU = "" AndAlso wkT = "" Then
                            Kikaku = wkC
                            gy = 2
                            GoTo jump
                        End If
                    End If

                    If wkC <> "" OrElse wkC = "" Then
                        If wkU <> "" AndAlso wkT = "" Then
                            Kikaku = wkC
                            gy = 2
                            GoTo jump
                        End If
                    End If

                    If wkC <> "" AndAlso wkU = "" AndAlso wkT <> "" Then
                        gy = 1
                    End If
                Else
                    ' The line below normally holds the spec, unit, price reference and quantity;
                    ' a blank unit there makes the block three or four lines long.
                    Kikaku = _npo.GetCellString(row + gy, columnIndex.Construction, True, False)

                    Tisuu = _npo.GetCellString(row + gy, columnIndex.Unit, True, False)
                    tmpTanka = _npo.GetCellString(row + gy, columnIndex.ItemPrice, True, False)
                    SuryoStr = _npo.GetCellString(row + gy, columnIndex.Quantity, True, False)

                    If Kikaku.Equals("計") Then
                        Return True
                    End If

                    If Tisuu.Equals(String.Empty) Then
                        ' For example, name on row 10, spec on row 11 with no unit, unit and
                        ' quantity on row 12 gives gy of 2.
                        gy = 2

                        ' Too close to the sheet end: the row is left without a record.
                        If row + gy >= _npo.LastRowNum Then
                            Result = False
                            Exit Try
                        End If
                        ''記号番号がブランクの場合
                        '単価番号がブランクの場合
                        If ta.Equals(String.Empty) Then
                            ' A code missing on the name line is taken from the line below.
                            ta = _npo.GetCellString(row + (gy - 1), columnIndex.ItemPrice, True, False)
                        End If

                        Tisuu = _npo.GetCellString(row + gy, columnIndex.Unit, True, False)
                        YosanW = _npo.GetCellString(row + gy, columnIndex.Construction, True, False)
                        tmpTanka = _npo.GetCellString(row + gy, columnIndex.ItemPrice, True, False)
                        SuryoStr = _npo.GetCellString(row + gy, columnIndex.Quantity, True, False)

                        ''記号番号が空欄
                        If _npo.GetCellString(row + gy, columnIndex.ItemPrice, True, False).Equals(String.Empty) Then
                            YosanW = _npo.GetCellString(row + gy, columnIndex.Construction, True, False)
                        Else
                            ' When the unit line carries its own price reference, ta is cleared
                            ' and that reference is kept only in tmpTanka.
                            ta = String.Empty  ''記号番号に値あり
                        End If

                        ''空欄の場合
                        If Tisuu.Equals(String.Empty) Then
                            ''仙台市施工特別対応
                            gy = 3

                            If ta.Equals(String.Empty) Then
                                ta = _npo.GetCellString(row + (gy - 1), columnIndex.ItemPrice, True, False)
                            End If

                            Tisuu = _npo.GetCellString(row + gy, columnIndex.Unit, True, False)
                            tmpTanka = _npo.GetCellString(row + gy, columnIndex.ItemPrice, True, False)
                            SuryoStr = _npo.GetCellString(row + gy, columnIndex.Quantity, True, False)

                            ''記号番号が空欄
                            If _npo.GetCellString(row + gy, columnIndex.ItemPrice, True, False).Equals(String.Empty) Then
                                YosanW = _npo.GetCellString(row + gy, columnIndex.Construction, True, False)
                            Else
                                ta = String.Empty  ''記号番号に値あり
                            End If
                        Else
                            ' With the unit two lines down, the code on the middle line is kept as
                            ' ItemKubun and later replaces Bikou1.
                            ItemKubun = _npo.GetCellString(row + (gy - 1), columnIndex.ItemPrice, True, False)
                            ' Codes other than L or T are dropped unless _SendaiFlg is on, and
                            ' TanNumFlag then makes an untagged row sit one level deeper.
                            If Not (ta.StartsWith("L") OrElse ta.StartsWith("T")) AndAlso Not _SendaiFlg Then
                                ta = String.Empty
                                TanNumFlag = True
                            End If
                        End If
                    Else
                        ' A unit on the very next line also sets TanNumFlag.
                        TanNumFlag = True
                    End If

                    ' When the unit column is two to the right of quantity, the quantity is split
                    ' over two cells whose text is joined before conversion, e.g. "12" and ".5"
                    ' give 12.5. Joined text that is not numeric is read as below.
                    If (columnIndex.Unit - columnIndex.Quantity) = 2 Then
                        SuryoStr = SuryoStr + _npo.GetCellString(row + gy, (columnIndex.Quantity + 1), True, False)
                    End If

                    ''数量が文字の場合
                    If IsNumeric(SuryoStr) Then
                        ' Numeric text is converted by implicit conversion.
                        Suryo = SuryoStr
                    Else
                        ' Otherwise leading characters are dropped one at a time until the rest is
                        ' numeric, e.g. "約12.5" gives 12.5; if no remainder is numeric, Suryo
                        ' stays 0.
                        For fs = 1 To SuryoStr.Length
                            If IsNumeric(SuryoStr.Substring(fs, SuryoStr.Length - fs)) Then
                                Suryo = SuryoStr.Substring(fs, SuryoStr.Length - fs)
                                Exit For
                            End If
                        Next
                    End If

                    ' With a blank name, the next line supplies the name, and the text read as
                    ' YosanW moves to Kikaku.
                    If cellValue.Length = 0 Then
                        cellValue = _npo.GetCellString(row + 1, columnIndex.Construction, True, False)
                        Kikaku = YosanW
                        YosanW = String.Empty
                    End If

                End If

jump:
                ' MeisaiKubun is the first character of the item code, or of the price reference
                ' when the code is blank; it drives the level choice below.
                If Not ta.Equals(String.Empty) Then
                    MeisaiKubun = Substring(ta, 0, 1)
                ElseIf ta.Equals(String.Empty) And (Not tmpTanka.Equals(String.Empty)) Then
                    MeisaiKubun = Substring(tmpTanka, 0, 1)
                Else
                    MeisaiKubun = String.Empty
                End If

                ''文字数を検索
                constructionText = _npo.GetCellString(row, columnIndex.Construction, False, False)

                For fl = 1 To constructionText.Length
                    Dim oneChar As String = Mid(constructionText, fl, 1)

                    ''スペースだったら
                    If Not oneChar = " " AndAlso Not oneChar = "　" Then
                        Exit For
                    Else
                        If oneChar = " " Then
                            space += 1
                        Else
                            space += 2
                        End If

                        ''全角２文字分、半角１文字分だけスペースを空ける
                    End If
                Next

                ' Levels are relative to the Level passed in: 1 to 5 are headings, 6 is a detail
                ' line.
                Select Case MeisaiKubun
                    Case "M", "明", "A", "Ａ"
                        ' For estimate division 2 or 4, A codes are detail lines straight away.
                        If (_estimateDivision = "2" Or _estimateDivision = "4") And
                           (MeisaiKubun = "A" OrElse MeisaiKubun = "Ａ") Then
                            lvl = 6
                            GoTo Jump2
                        End If
                        lvl += 1

                    Case "W"
                        lvl += 1
                        wkFlgW(0) = 1
                        _SkipFlg = False
                        ' A level past 5 sets _SkipFlg and leaves without a record; the caller
                        ' goes on with the next line.
                        If lvl > 5 Then
                            _SkipFlg = True
                            lvl -= 1
                            Exit Try
                        End If

                    Case "X"

                        TanNumFlag = False

                        ' X sits one level below Level, or two after a W; with Level 1, W gives 2,
                        ' X gives 3 and Y gives 1+1+1+1 = 4.
                        If wkFlgW(0) = 0 Then
                            lvl += 1
                            wkFlgW(1) = 1
                        Else
                            lvl += 2
                            wkFlgW(1) = 1
                        End If

                        _SkipFlg = False
                        If lvl > 5 Then
                            _SkipFlg = True
                            lvl -= 1
                            Exit Try
                        End If

                    Case "Y"
                        lvl += wkFlgW(0) + wkFlgW(1) + 1
                        _SkipFlg = False
                        If lvl > 5 Then
                            _SkipFlg = True
                            lvl -= 1
                            Exit Try
                        End If

                    ' V and P rows set _SkipFlg and record nothing.
                    Case "V"
                        _SkipFlg = True
                        Exit Try

                    Case "P"
                        _SkipFlg = True
                        Exit Try

                    Case String.Empty

                        ' Rows without a code are placed by comparing their indentation with the
                        ' last heading's.
                        If space > beforeSpace Then
                            lvl += 1
                        ElseIf space < beforeSpace Then
                            If TanNumFlag Then
                                lvl += 1
                            Else
                                ' A shallower untagged row takes the first level whose stored
                                ' indentation is at least as wide, e.g. levelSpace(1)=0,
                                ' levelSpace(2)=2 and space 2 give level 2.
                                For fl = 1 To 6
                                    If space <= levelSpace(fl) Then
                                        lvl = fl
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            ''見出無で単位もなかったら項目名は式とする
                            If TanNumFlag Then
                                lvl += 1
                                If Tisuu = "" Then
                                    Tisuu = "式"
                                End If

                                If Suryo = 0 Then
                                    Suryo = 1
                                End If
                            Else
                                lvl = 6
                            End If
                        End If
                    Case Else
                        lvl = 6
                End Select
Jump2:
                ' A row one level below a detail line (6) is a detail line too.
                If lvl > 6 Then lvl = 6
                ' The indentation is stored for this level so later rows can be matched against
                ' it.
                levelSpace(lvl) = space
                '登録用テーブル追加
                Select Case lvl
                    ' blockInfo holds the counters for levels 1 to 5; a heading bumps its own
                    ' counter and zeroes deeper ones and lastDetailNumber, so {1,2,3,0,0} with a
                    ' level-2 row gives {1,3,0,0,0}.
                    Case 1
                        blockInfo(0) += 1
                        blockInfo(1) = 0
                        blockInfo(2) = 0
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                        lastDetailNumber = 0

                        ' Only headings update beforeSpace; detail lines leave it unchanged.
                        beforeSpace = space

                    Case 2
                        blockInfo(1) += 1
                        blockInfo(2) = 0
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                        lastDetailNumber = 0

                        beforeSpace = space

                    Case 3
                        blockInfo(2) += 1
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                        lastDetailNumber = 0

                        beforeSpace = space

                    Case 4
                        blockInfo(3) += 1
                        blockInfo(4) = 0
                        lastDetailNumber = 0

                        beforeSpace = space

                    Case 5
                        blockInfo(4) += 1
                        lastDetailNumber = 0

                        beforeSpace = space

                    Case 6
                        ''対象の明細行(子テーブル)を追加します
                        lastDetailNumber += 1

                End Select

                '内訳明細登録
                Detail = New KoujiUchiwakeDEntity

                ' Header fields are copied from Hent; KeihiKubun is fixed.
                Detail.WorkKubun = Hent.WorkKubun
                Detail.KoujiNumber = Hent.KoujiNumber
                Detail.TypeNumber = Hent.TypeNumber
                Detail.TankaTekiyoubi = Hent.TanTekYmd
                Detail.KeihiKubun = "10000000"
                _directDetail.Add(Detail)

                '行番号インクリメントと設定
                number += 1
                ' number is incremented before use and shared ByRef across calls and recursion, so
                ' rows are numbered 1, 2, 3 and onward through nested lists.
                Detail.Number = number   '見積番号設定

                '見積行番号（明細単位の行番号を設定）
                Detail.MeisaiNumber = lastDetailNumber

                Detail.BlockNumber1 = blockInfo(0)
                Detail.BlockNumber2 = blockInfo(1)
                Detail.BlockNumber3 = blockInfo(2)
                Detail.BlockNumber4 = blockInfo(3)
                Detail.BlockNumber5 = blockInfo(4)
                Detail.KousyuNumber = GetKindOfConstructionNumber(blockInfo, lastDetailNumber)

                ' Meisyo is filled from the helper Substring with start 0 and length 100.
                Detail.Meisyo = Substring(cellValue, 0, 100)
                Detail.Kikaku = Kikaku
                Detail.Tekiyo1 = YosanW
                Detail.Suryo1 = Convert.ToDouble(Suryo)
                Detail.TaniName = Tisuu
                Detail.TikuCode = Hent.TikuCode

                Detail.Bikou1 = ta
                ' A middle-line code found earlier replaces Bikou1 and clears Tekiyo1.
                If Not ItemKubun.Equals(String.Empty) Then
                    Detail.Tekiyo1 = String.Empty
                    Detail.Bikou1 = ItemKubun
                End If

                ' The price reference is reworded with blanks removed: "施12" gives "第12施工単価表",
                ' "単3" gives "第3単価表", and "Ｂ5" gives "第5B代価表" with the letter narrowed by StrConv.
                If tmpTanka.Equals(String.Empty) Then
                    Detail.Bikou2 = tmpTanka
                ElseIf tmpTanka.Substring(0, 1).Equals("施") Then
                    Dim tankaHyou As String = String.Empty
                    tankaHyou = Replace(tmpTanka, "施", "第")
                    tankaHyou = Replace(tankaHyou, "　", "")
                    tankaHyou = Replace(tankaHyou, " ", "")
                    Detail.Bikou2 = tankaHyou + "施工単価表"
                ElseIf tmpTanka.Substring(0, 1).Equals("単") Then
                    Dim tankaHyou As String = String.Empty
                    tankaHyou = Replace(tmpTanka, "単", "第")
                    tankaHyou = Replace(tankaHyou, "　", "")
                    tankaHyou = Replace(tankaHyou, " ", "")
                    Detail.Bikou2 = tankaHyou + "単価表"
                ElseIf MatchingValues(tmpTanka.Substring(0, 1), {"Ａ", "Ｂ", "Ｃ"}) Then
                    Dim tmp As String = tmpTanka.Substring(0, 1)
                    Dim tankaHyou As String = String.Empty
                    tankaHyou = Replace(tmpTanka, tmp, "第")
                    tankaHyou = Replace(tankaHyou, "　", "")
                    tankaHyou = Replace(tankaHyou, " ", "")
                    Detail.Bikou2 = tankaHyou + StrConv(tmp, VbStrConv.Narrow) + "代価表"
                Else
                    Detail.Bikou2 = tmpTanka
                End If

                ' The price reference stands in for a missing code, so a 明 in either column can
                ' start a nested read.
                If ta.Equals(String.Empty) Then
                    ta = tmpTanka
                End If

                If Not ta.Equals(String.Empty) Then
                    ''明細として取り込む際に記号番号を複合単価番号に置き換える処理
                    If ta.Substring(0, 1).Equals("M") OrElse ta.Substring(0, 1).Equals("明") Then
                        If ta.Substring(0, 1).Equals("明") Then
                            ta = Replace(ta, "明", "第")
                            ta = Replace(ta, "　", "")
                            ta = Replace(ta, " ", "")
                            ta += "明細書"
                        End If

                        ''入っていた場合は見出として登録
                        If GetWorkClassItem(sheet, ta, blockInfo, number, lvl, lastDetailNumber) Then
                            ' The nested read leaves another sheet active; restoring this one lets
                            ' the caller keep reading it.
                            _npo.SetWorksheet(sheet)
                            Result = False
                        End If
                    End If
                End If

                ' row now points at the last line of the block, and the caller adds 1.
                row += gy

                If TanNumFlag Then
                    ' If that line is an X code, row steps back so the caller's increment lands on
                    ' it and reads it as its own item.
                    If _npo.GetCellString(row, columnIndex.ItemPrice, True, False).Equals("X") Then

                        row = row - 1
                    End If
                End If

            Catch ex As Exception
                ' The error is logged and False returned, so the caller continues with the next
                ' line.
                Logger.WriteError(ex)
            End Try
            Return Result
        End Function

#End Region

    End Class
End Namespace
