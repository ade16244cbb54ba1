' Reads a bill-of-quantities workbook through _npo and turns its rows into KoujiUchiwakeKEntity
' records appended to _commonTemporary, and walks the unit-price sheets that those rows refer to.
' GetItemListColumnIndex finds the item columns from header text, then GetTempListData reads one
' item at a time from a given row. It works out the item's level from a marker character or from
' its leading spaces, updates the block counters and adds one entity. Items marked M or 明 go on to
' GetWorkClassItem. GetConstructionBreakdown scans sheets from a start index, using
' GetConstructColumnIndex and GetConstructionHeader once per sheet and GetConstructionDetail per
' row. The number, blockInfo, lastDetailNumber and wkFlgW arguments and several Static locals
' carry state from one call to the next, so calls must follow the sheet's row order.
Option Strict Off

Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports Robin.Common
Imports Robin.PDFImporter.Entities
Imports System.Runtime.InteropServices

Namespace Utility
    Partial Public Class AgricultureAndForestryWorksReader
        Implements IDisposable

#Region "変数"
        'Npoi操作クラス

#End Region

#Region "内訳ファイル取得"

        ''' <summary>
        ''' 内訳ファイル取得用仮データをセット
        ''' </summary>
        ''' <param name="number">データ№</param>
        ''' <param name="sheet">働く人力ファイルのシート位置</param>
        ''' <param name="row">内訳ファイルの施工帳抽出開始の行位置</param>
        ''' <param name="columnIndex">欄位置</param>
        ''' <param name="Level">階層</param>
        ''' <param name="blockInfo">ブロック№（1～5）ブロックの中の数</param>
        ''' <param name="lastDetailNumber">詳細№の項目の最終値</param>
        ''' <param name="wkFlgW">階層W、Xの件数を保存する配列の</param>
        ''' <returns>取得結果(True：成功,False：失敗)</returns>
        Private Function GetTempListData(ByRef number As Integer, ByRef sheet As Integer, ByRef row As Integer, columnIndex As ItemColumnIndex,
                                         ByVal Level As Integer, ByRef blockInfo As Integer(), ByRef lastDetailNumber As Integer, ByRef wkFlgW As Integer()) As Boolean
            ' Static locals keep their values across calls on the same instance. levelSpace holds
            ' the last indentation seen at each level from 1 to 6, and headingIndent holds the
            ' indentation of the last level 1–5 heading, so the level worked out for an unmarked
            ' row depends on the rows read before it.
            Static kubunBfr As KoujiUchiwakeKEntity = Nothing
            Static levelSpace(6) As Integer
            Static headingIndent As Integer = 0
            Try
                Dim constructionText As String = String.Empty
                Dim kikaku As String = String.Empty
                Dim tekiyo1 As String = String.Empty
                Dim unit As String = String.Empty
                Dim unitPrice As String = String.Empty
                Dim suuryou As String = String.Empty
                Dim extraRows As Integer = 0
                Dim indent As Integer = 0
                Dim lv As Integer = Level
                Dim wkMeisyou As String = String.Empty


                ' Trimmed name cell. A lone ※ moves row on by one and leaves the Try. A name that
                ' only starts with ※ leaves row unchanged. In both cases the function value is
                ' never assigned, so False is returned.
                wkMeisyou = _npo.GetCellString(row, columnIndex.Construction, True, False)
                If wkMeisyou.Equals("※") Then
                    row = row + 1
                    Exit Try
                ElseIf wkMeisyou.StartsWith("※") Then
                    Exit Try
                ElseIf MatchingValues(wkMeisyou, "小計", "計") Then
                    Return True
                End If

                ' Detail/price number taken from the name row itself. The P0000001 marker ends the
                ' item in the same way as a total row.
                Dim wk単価 As String = _npo.GetCellString(row, columnIndex.ItemPrice, True, False)

                If MatchingValues(wk単価, "P0000001") Then
                    Return True
                End If
                ' An item spans up to four rows: the name row, then the first of the next three
                ' rows that has a unit. extraRows ends as the number of extra rows used, e.g. 2 when
                ' the unit sits two rows below the name. It stays 3 when no unit is found.
                extraRows = 1
                ' First candidate row, the one just below the name. Its name-column text is kept
                ' as the specification (kikaku) even if the unit turns up further down.
                kikaku = _npo.GetCellString(row + extraRows, columnIndex.Construction, True, False)
                unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                unitPrice = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)
                suuryou = _npo.GetCellString(row + extraRows, columnIndex.Quantity, True, False)

                If unit.Equals(String.Empty) Then
                    extraRows = 2
                    ' If the name row had no price number, it is taken from the row just above the
                    ' new candidate. With extraRows = 2 that is row + 1.
                    If wk単価.Equals(String.Empty) Then
                        wk単価 = _npo.GetCellString(row + extraRows - 1, columnIndex.ItemPrice, True, False)
                    End If

                    unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                    tekiyo1 = _npo.GetCellString(row + extraRows, columnIndex.Construction, True, False)
                    unitPrice = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)
                    suuryou = _npo.GetCellString(row + extraRows, columnIndex.Quantity, True, False)
                End If

                ' Third and last candidate, row + 3. If this row also has no unit, the empty
                ' values read here are used and extraRows stays 3.
                If unit.Equals(String.Empty) Then
                    extraRows = 3
                    If wk単価.Equals(String.Empty) Then
                        wk単価 = _npo.GetCellString(row + extraRows - 1, columnIndex.ItemPrice, True, False)
                    End If

                    unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                    tekiyo1 = _npo.GetCellString(row + extraRows, columnIndex.Construction, True, False)
                    unitPrice = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)
                    suuryou = _npo.GetCellString(row + extraRows, columnIndex.Quantity, True, False)
                End If

                ' A named item with a unit but no price text gets a full-width space. That space
                ' then becomes the marker below and falls to Case Else, so such an item is filed
                ' as a detail row at level 6.
                If Not wkMeisyou.Equals(String.Empty) AndAlso
                   Not unit.Equals(String.Empty) AndAlso
                    unitPrice.Equals(String.Empty) Then
                    unitPrice = "　"
                End If

                ' When one column separates Quantity and Unit, the quantity continues in that
                ' column and its text is appended before it is read below.
                If columnIndex.Unit - columnIndex.Quantity = 2 Then
                    suuryou = suuryou & _npo.GetCellString(row + extraRows, columnIndex.Quantity + 1, True, False)
                End If

                ' If the whole quantity text is not numeric, leading characters are dropped one at
                ' a time until the rest is numeric. For example, a value of x12.5 gives 12.5 at
                ' cnt = 1. An empty or fully non-numeric value leaves 0, because the last
                ' substring tried is empty.
                Dim wk数量 As Decimal = 0
                If IsNumeric(suuryou) Then
                    wk数量 = suuryou
                Else
                    Dim cnt1 As Integer = suuryou.Length
                    For cnt As Integer = 1 To cnt1
                        If IsNumeric(suuryou.Substring(cnt, cnt1 - cnt)) Then
                            wk数量 = suuryou.Substring(cnt, cnt1 - cnt)
                            Exit For
                        End If
                    Next cnt
                End If

                ' A blank name row takes its name from the row below. kikaku is cleared so the
                ' same text is not stored twice, as name and as specification.
                If wkMeisyou.Length = 0 Then
                    wkMeisyou = _npo.GetCellString(row + 1, columnIndex.Construction, True, False)
                    kikaku = String.Empty
                End If

                ' The marker is the first character of the row's price number, or of the unit-row
                ' price text when that number is empty. An empty marker sends the level choice to
                ' the indentation rule.
                Dim wk明細No As String = String.Empty
                If Not wk単価.Equals(String.Empty) Then
                    wk明細No = CommonFunctions.Substring(wk単価, 0, 1)
                ElseIf wk単価.Equals(String.Empty) And Not unitPrice.Equals(String.Empty) Then
                    wk明細No = CommonFunctions.Substring(unitPrice, 0, 1)
                Else
                    wk明細No = String.Empty
                End If

                ' The cell is read untrimmed so its indentation can be measured. Each half-width
                ' space counts 1 and each full-width space counts 2, up to the first other
                ' character. For example, a full-width space, then a half-width space, then text
                ' gives indent = 3.
                constructionText = _npo.GetCellString(row, columnIndex.Construction, False, False)
                For i As Integer = 1 To constructionText.Length
                    Dim val = Mid(constructionText, i, 1)
                    If val <> " " AndAlso val <> "　" Then
                        Exit For
                    End If
                    If val = " " Then
                        indent = indent + 1
                    Else
                        indent = indent + 2
                    End If
                Next

                ' Markers pick the level relative to Level. M/明 and W go one deeper, and W also
                ' sets wkFlgW(0). X goes one or two deeper, depending on whether W was seen. Y
                ' goes 1 + wkFlgW(0) + wkFlgW(1) deeper. For example, Level 3 with W and X seen
                ' makes Y level 6. That is past 5, so _SkipFlg is set and the Try is left with no
                ' entity and row unchanged.
                Select Case wk明細No
                    Case "M", "明"
                        lv = lv + 1
                    Case "W"
                        lv = lv + 1
                        wkFlgW(0) = 1
                        _SkipFlg = False
                        If lv > 5 Then
                            _SkipFlg = True
                            lv = lv - 1
                            Exit Try
                        End If
                    Case "X"
                        If wkFlgW(0) = 0 Then
                            lv = lv + 1
                            wkFlgW(1) = 1
                        Else
                            lv = lv + 2
                            wkFlgW(1) = 1
                        End If
                        _SkipFlg = False
                        If lv > 5 Then
                            _SkipFlg = True
                            lv = lv - 1
                            Exit Try
                        End If
                    Case "Y"
                        lv = lv + wkFlgW(0) + wkFlgW(1) + 1
                        _SkipFlg = False
                        If lv > 5 Then
                            _SkipFlg = True
                            lv = lv - 1
                            Exit Try
                        End If
                    ' V and P rows only set _SkipFlg. No entity is added and row is not moved.
                    Case "V"
                        _SkipFlg = True
                        Exit Try
                    Case "P"
                        _SkipFlg = True
                        Exit Try
                    ' Without a marker, a row indented more than the last heading goes one below
                    ' Level. Otherwise it takes the first level whose stored indentation is at
                    ' least its own. For example, with levelSpace(1) = 0, levelSpace(2) = 2 and
                    ' indent 2, the level is 2. If no level matches, lv stays Level.
                    Case String.Empty
                        If indent > headingIndent Then
                            lv = lv + 1
                        ElseIf indent <= headingIndent Then
                            For i As Integer = 1 To 6
                                If indent <= levelSpace(i) Then
                                    lv = i
                                    Exit For
                                End If
                            Next
                        End If
                    ' Any other marker character, including the full-width space set above, makes
                    ' the row a detail line at level 6.
                    Case Else
                        lv = 6
                End Select
                levelSpace(lv) = indent
                ' A heading at level k adds one to blockInfo(k-1), zeroes every deeper counter and
                ' lastDetailNumber, and becomes the new headingIndent. Level 6 only counts
                ' details. For example, {1,2,3,0,0} with detail 4 and then a level-2 heading gives
                ' {1,3,0,0,0} with detail 0.
                Select Case lv
                    Case 1
                        blockInfo(0) += 1
                        blockInfo(1) = 0
                        blockInfo(2) = 0
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                        lastDetailNumber = 0
                        headingIndent = indent
                    Case 2
                        blockInfo(1) += 1
                        blockInfo(2) = 0
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                        lastDetailNumber = 0
                        headingIndent = indent
                    Case 3
                        blockInfo(2) += 1
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                        lastDetailNumber = 0
                        headingIndent = indent
                    Case 4
                        blockInfo(3) += 1
                        blockInfo(4) = 0
                        lastDetailNumber = 0
                        headingIndent = indent
                    Case 5
                        blockInfo(4) += 1
                        lastDetailNumber = 0
                        headingIndent = indent
                    Case 6
                        lastDetailNumber = lastDetailNumber + 1
                End Select

                ' Each item that gets this far produces one entity. Its header fields are copied
                ' from Hent, and number is raised by one before being stored, so numbering goes on
                ' from the caller's last value.
                kubunBfr = New KoujiUchiwakeKEntity()
                kubunBfr.WorkKubun = Hent.WorkKubun
                kubunBfr.KoujiNumber = Hent.KoujiNumber
                kubunBfr.TypeNumber = Hent.TypeNumber
                kubunBfr.TankaTekiyoubi = Hent.TanTekYmd
                kubunBfr.KeihiKubun = "10110000" '固定値
                _commonTemporary.Add(kubunBfr)
                number += 1
                kubunBfr.Number = number
                kubunBfr.MeisaiNumber = lastDetailNumber
                kubunBfr.BlockNumber1 = blockInfo(0)
                kubunBfr.BlockNumber2 = blockInfo(1)
                kubunBfr.BlockNumber3 = blockInfo(2)
                kubunBfr.BlockNumber4 = blockInfo(3)
                kubunBfr.BlockNumber5 = blockInfo(4)
                ' The work-type number is built from the block counters and detail number as they
                ' stand after this row's update.
                kubunBfr.KousyuNumber = GetKindOfConstructionNumber(blockInfo, lastDetailNumber)
                kubunBfr.Meisyo = CommonFunctions.Substring(wkMeisyou, 0, 100)
                ' With no specification on the row below the name, the unit-row text moves into
                ' Kikaku and Tekiyo1 is left empty.
                If kikaku.Equals(String.Empty) Then
                    kubunBfr.Kikaku = tekiyo1
                    kubunBfr.Tekiyo1 = String.Empty
                Else
                    kubunBfr.Kikaku = kikaku
                    kubunBfr.Tekiyo1 = tekiyo1
                End If
                kubunBfr.Suryo1 = wk数量
                kubunBfr.TaniName = unit
                kubunBfr.TikuCode = Hent.TikuCode
                kubunBfr.Bikou1 = wk単価

                ' Bikou2 is built from the first character of the unit-row price text. 施 and 単 are
                ' replaced by 第, all spaces are removed, and a table name is appended. For
                ' example, 施 12 becomes 第12施工単価表. Replace changes every occurrence of the
                ' character, not only the first.
                If unitPrice.Equals(String.Empty) Then
                    kubunBfr.Bikou2 = unitPrice
                ElseIf unitPrice.Substring(0, 1).Equals("施") Then
                    Dim wk備考2 As String = String.Empty
                    wk備考2 = Replace(unitPrice, "施", "第")
                    wk備考2 = Replace(wk備考2, "　", "")
                    wk備考2 = Replace(wk備考2, " ", "")
                    kubunBfr.Bikou2 = wk備考2 & "施工単価表"
                ElseIf unitPrice.Substring(0, 1).Equals("単") Then
                    Dim wk備考2 As String = String.Empty
                    wk備考2 = Replace(unitPrice, "単", "第")
                    wk備考2 = Replace(wk備考2, "　", "")
                    wk備考2 = Replace(wk備考2, " ", "")
                    kubunBfr.Bikou2 = wk備考2 & "単価表"
                ElseIf MatchingValues(unitPrice.Substring(0, 1), "Ａ", "Ｂ", "Ｃ") Then
                    Dim wk記号 As String = unitPrice.Substring(0, 1)
                    Dim wk備考3 As String = String.Empty
                    wk備考3 = Replace(unitPrice, wk記号, "第")
                    wk備考3 = Replace(wk備考3, "　", "")
                    wk備考3 = Replace(wk備考3, " ", "")
                    kubunBfr.Bikou2 = wk備考3 & StrConv(wk記号, VbStrConv.Narrow) & "代価表"
                Else
                    kubunBfr.Bikou2 = unitPrice
                End If
                ' Bikou1 has already been stored, so this fallback only decides whether the
                ' unit-row price text can lead to a detail sheet below.
                If wk単価.Equals(String.Empty) Then
                    wk単価 = unitPrice
                End If

                ' An M or 明 number points to a detail sheet. The 明 form is first rewritten in the
                ' same way as above, for example 明 5 to 第5明細書. When GetWorkClassItem returns True,
                ' sheet is selected again on _npo and the function value is set to False.
                If Not wk単価.Equals(String.Empty) Then
                    If wk単価.Substring(0, 1).Equals("M") OrElse wk単価.Substring(0, 1).Equals("明") Then
                        If wk単価.Substring(0, 1).Equals("明") Then
                            wk単価 = Replace(wk単価, "明", "第")
                            wk単価 = Replace(wk単価, "　", "")
                            wk単価 = Replace(wk単価, " ", "")
                            wk単価 = wk単価 & "明細書"
                        End If

                        If GetWorkClassItem(sheet, wk単価, blockInfo, number, lv, lastDetailNumber) Then
                            _npo.SetWorksheet(sheet)
                            GetTempListData = False
                        End If
                    End If
                End If
                ' row ends on the last row this item used, which is the unit row, not the row
                ' after it.
                row = row + extraRows

            Catch ex As Exception
                ' Any exception is logged and swallowed, and the function returns whatever value
                ' it held at that point.
                Logger.WriteError(ex)
            End Try
        End Function
#End Region


#Region "項目列取得"

        ''' <summary>
        ''' 項目列取得した
        ''' </summary>
        ''' <param name="row">開始行</param>
        ''' <param name="columnIndex">各項目の列位</param>
        ''' <returns>取得結果(True：成功,False：失敗)</returns>
        Private Function GetItemListColumnIndex(ByRef row As Integer, ByRef columnIndex As ItemColumnIndex) As Boolean
            ' Scans each row from row up to row 10, across columns 1 to 50, for exact header texts
            ' and records their columns. The scan stops on 摘要 or 基準, leaving the ByRef row on that
            ' header row. If neither appears by row 10, it returns False with whatever columns
            ' were found. A start row above 10 gets only one row scanned.
            Dim result As Boolean = True
            Try
                Dim rowrng = {row, 10}
                Dim colrng = {1, 50}
                Dim col As Integer = colrng(0)
                While True
                    Select Case _npo.GetCellString(row, col, False, True)
                        Case "名称・規格"
                            columnIndex.Construction = col
                        Case "数量"
                            columnIndex.Quantity = col
                        Case "単位"
                            columnIndex.Unit = col
                        Case "単価"
                            columnIndex.UnitPrice = col
                        Case "金額"
                            columnIndex.Amount = col
                        Case "明細単価番号"
                            columnIndex.ItemPrice = col
                        Case "摘要", "基準"
                            columnIndex.Summary = col
                            Exit While
                    End Select

                    col += 1
                    If col > colrng(1) Then
                        row += 1
                        col = 1
                        If row > rowrng(1) Then
                            result = False
                            Exit While
                        End If
                    End If
                End While


                ' A Construction value of 0 means no name header was found, so the name column is
                ' taken to be the one just left of Quantity.
                If columnIndex.Construction = 0 Then
                    columnIndex.Construction = columnIndex.Quantity - 1
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return result
        End Function
#End Region


#Region "施工単価表から工種№、メーカー名、型式と単価を作る"
        ''' <summary>
        ''' 施工単価表から工種№、メーカー名、型式と単価を作る
        ''' </summary>
        ''' <param name="detailSheetStart">単価表データのシート</param>
        ''' <param name="MeisaiNo">明細№</param>
        Private Sub GetConstructionBreakdown(ByVal detailSheetStart As Integer, Optional MeisaiNo As String = "")
            ' Rows are read from 2 up to an end row. The end row is set per sheet from LastRowNum
            ' - 1 when that sheet's first row is handled.
            Dim rowRng = {2, 0}
            Try

                ' Count is Static, so detail numbering goes on across every call on the same
                ' instance instead of restarting at 1.
                Static Count As Integer = 1
                Dim wkSheetStart As Integer = detailSheetStart
                Dim wkrow As Integer = rowRng(0)
                Dim alltitleSearchFlg As Boolean = True
                Dim endSearchFlg As Boolean = False
                Dim itemEndFlg As Boolean = False
                Dim lastFlg As Boolean = False
                Dim columnindex As ConstructinColumnIndex

                _npo.SetWorksheet(wkSheetStart)

                Do
                    ' A title cell containing 単価表 or 代価表 marks a price sheet. Other sheets go to
                    ' the Else branch.
                    If InStr(_npo.GetCellString(_TitleRow, 2, True, True), "単価表") > 0 Or InStr(_npo.GetCellString(_TitleRow, 2, True, True), "代価表") > 0 Then
                        ' On a sheet's first row the columns and header are located. A failure
                        ' throws, and the throw is caught below, which ends the whole scan, not
                        ' just this sheet.
                        If wkrow = rowRng(0) Then
                            rowRng(1) = _npo.LastRowNum - 1 '単価表内の最終行（仮)
                            columnindex = New ConstructinColumnIndex(wkSheetStart)
                            '   施工単価表の当該行を含む前後の欄位置
                            '       施工単価表のタイトル行から列位置を取得する
                            If Not GetConstructColumnIndex(wkrow, columnindex) Then
                                Throw New Exception("施工単価表の書式が不明です！")
                            End If
                            If alltitleSearchFlg Then
                                If GetConstructionHeader(wkrow, columnindex) Then
                                    alltitleSearchFlg = False
                                    itemEndFlg = False
                                Else
                                    Throw New Exception("施工単価表の書式が不明です！")
                                End If
                            End If
                        End If
                        ' Detail rows are read from the row after the name header. A False from
                        ' GetConstructionDetail sets endSearchFlg, which ends the current item.
                        If Not endSearchFlg And Not itemEndFlg Then
                            If columnindex.ConstStartRow <= wkrow Then
                                If GetConstructionDetail(Count, wkrow, columnindex) Then
                                    Count += 1
                                Else
                                    endSearchFlg = True
                                End If
                            End If
                        End If
                        ' Moving past the end row goes to the next sheet at row 2. Running out of
                        ' sheets ends the loop.
                        wkrow += 1
                        If wkrow > rowRng(1) Then
                            wkSheetStart += 1
                            If wkSheetStart > _npo.NumberOfSheets Then
                                Exit Do
                            Else
                                _npo.SetWorksheet(wkSheetStart)
                                wkrow = rowRng(0)
                            End If
                        End If

                        ' A per-metre row closes the item: it is skipped, along with one following
                        ' blank row, and both flags are set. itemEndFlg is cleared only when a
                        ' sheet's first row is handled, so no more detail rows are read on this
                        ' sheet.
                        If InStr(_npo.GetCellString(wkrow, 2, False, True), "１ｍ当たり") > 0 Then
                            wkrow += 1
                            If _npo.GetCellString(wkrow, 2, False, True).Equals(String.Empty) Then
                                wkrow += 1
                            End If
                            endSearchFlg = True
                            itemEndFlg = True
                            If wkrow > rowRng(1) Then
                                wkSheetStart += 1
                                If wkSheetStart > _npo.NumberOfSheets Then
                                    Exit Do
                                Else
                                    _npo.SetWorksheet(wkSheetStart)
                                    wkrow = rowRng(0)
                                End If
                            End If
                        End If

                        ' A total row, or the P0000001 marker in column 7, closes the item in the
                        ' same way as the per-metre row.
                        If _npo.GetCellString(wkrow, 2, False, True).Equals("計") OrElse
                            _npo.GetCellString(wkrow, 7, False, True).Equals("P0000001") Then
                            wkrow += 1
                            If _npo.GetCellString(wkrow, 2, False, True).Equals(String.Empty) Then
                                wkrow += 1
                            End If
                            endSearchFlg = True
                            itemEndFlg = True
                            If wkrow > rowRng(1) Then
                                wkSheetStart += 1
                                If wkSheetStart > _npo.NumberOfSheets Then
                                    Exit Do
                                Else
                                    _npo.SetWorksheet(wkSheetStart)
                                    wkrow = rowRng(0)
                                End If
                            End If
                        End If

                        '単位当たりの単価を使う
                        If _npo.GetCellString(wkrow, 2, False, True).Equals("単位当たり") Then
                            wkrow += 1
                            If _npo.GetCellString(wkrow, 2, False, True).Equals(String.Empty) Then
                                wkrow += 1
                            End If
                            endSearchFlg = True
                            itemEndFlg = True
                            If wkrow > rowRng(1) Then
                                wkSheetStart += 1
                                If wkSheetStart > _npo.NumberOfSheets Then
                                    Exit Do
                                Else
                                    _npo.SetWorksheet(wkSheetStart)
                                    wkrow = rowRng(0)
                                End If
                            End If
                        End If


                        If endSearchFlg Then
                            ' After an item ends, a [条件] row starts the item's unit-price
                            ' conditions, read from the row below it; the rest of the sheet is
                            ' then skipped.
                            If _npo.GetCellString(wkrow, 2, False, True).Equals("[条件]") Then
                                wkrow += 1
                                GetUnitPriceIdentification(wkrow, rowRng(1), lastFlg)
                                wkSheetStart += 1
                                If wkSheetStart > _npo.NumberOfSheets Then
                                    Exit Do
                                Else
                                    _npo.SetWorksheet(wkSheetStart)
                                    wkrow = rowRng(0)
                                End If
                            ElseIf endSearchFlg Then
                                alltitleSearchFlg = True
                                endSearchFlg = False
                            End If
                        Else
                            alltitleSearchFlg = True
                            endSearchFlg = False
                        End If
                    Else
                        ' A non-price sheet is read only when MeisaiNo is given and cell (3, 2)
                        ' contains it. The plain And evaluates both sides even when MeisaiNo is
                        ' empty.
                        If Not MeisaiNo.Equals(String.Empty) And InStr(_npo.GetCellString(3, 2, True, True), MeisaiNo) > 0 Then
                            ' At row 2 the columns and header are located, as on a price sheet,
                            ' and one extra row is skipped.
                            If wkrow = 2 Then
                                rowRng(1) = _npo.LastRowNum - 1 '単価表内の最終行（仮)
                                columnindex = New ConstructinColumnIndex(wkSheetStart)
                                If Not GetConstructColumnIndex(wkrow, columnindex) Then
                                    Throw New Exception("施工単価表の書式が不明です！")
                                End If
                                If alltitleSearchFlg Then
                                    If GetConstructionHeader(wkrow, columnindex) Then
                                        alltitleSearchFlg = False
                                    Else
                                        Throw New Exception("施工単価表の書式が不明です！")
                                    End If
                                End If
                                wkrow += 1
                            End If
                            ' Here a False from GetConstructionDetail does not end the item. Count
                            ' simply stays the same and the next row is tried.
                            If Not endSearchFlg And columnindex.ConstStartRow <= wkrow Then
                                If GetConstructionDetail(Count, wkrow, columnindex) Then
                                    Count += 1
                                End If

                            End If
                            wkrow += 1
                            If wkrow > rowRng(1) Then
                                wkSheetStart += 1
                                If wkSheetStart > _npo.NumberOfSheets Then
                                    Exit Do
                                Else
                                    _npo.SetWorksheet(wkSheetStart)
                                    wkrow = rowRng(0)
                                End If
                            End If
                            ' The item rows go on until the next row is the total.
                            If Not _npo.GetCellString(wkrow, 2, False, True).Equals("計") Then
                                If Not _npo.GetCellString(wkrow, 7, False, True).Equals("P0000001") Then
                                    Continue Do
                                End If
                            End If
                        End If
                        ' Any sheet that matches neither case, and a matched sheet once its total
                        ' is reached, is left for the next sheet.
                        wkSheetStart += 1
                        If wkSheetStart > _npo.NumberOfSheets Then
                            Exit Do
                        Else
                            _npo.SetWorksheet(wkSheetStart)
                            wkrow = rowRng(0)
                        End If

                    End If

                Loop

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

        End Sub

#End Region

#Region "施工単価表の欄位置取得"
        ''' <summary>
        ''' 施工単価表の欄位置
        ''' </summary>
        ''' <param name="row">内訳ファイルの施工帳抽出開始の行位置</param>
        ''' <param name="columnindex">返却値：欄位置</param>
        ''' <returns>取得結果(True：成功,False：失敗)</returns>
        Private Function GetConstructColumnIndex(ByRef row As Integer, ByRef columnindex As ConstructinColumnIndex) As Boolean
            ' Uses the same header scan as GetItemListColumnIndex. In addition, the name header
            ' sets Standard and marks the row below it as the first detail row. Without that
            ' header, ConstStartRow keeps the value set by the ConstructinColumnIndex constructor.
            Dim result As Boolean = True
            Try
                Dim rowrng = {row, 10}
                Dim colrng = {1, 50}
                Dim col As Integer = colrng(0)
                While True
                    Select Case _npo.GetCellString(row, col, False, True)
                        Case "名称・規格"
                            columnindex.Standard = col
                            columnindex.ConstStartRow = 1 + row
                        Case "数量"
                            columnindex.Quantity = col
                        Case "単位"
                            columnindex.Unit = col
                        Case "単価"
                            columnindex.UnitPrice = col
                        Case "金額"
                            columnindex.Amount = col
                        Case "明細単価番号"
                            columnindex.ItemPrice = col
                        Case "摘要", "基準"
                            columnindex.Summary = col
                            Exit While
                    End Select

                    col += 1
                    If col > colrng(1) Then
                        row += 1
                        col = 1
                        ' After row 10 with no 摘要 or 基準 header, it returns False. The ByRef row is
                        ' left past the scanned range.
                        If row > rowrng(1) Then
                            Return False
                        End If
                    End If
                End While

            Catch ex As Exception
                ' An exception is logged and the function goes on to return result, which holds
                ' True.
                Logger.WriteError(ex)
            End Try
            Return result
        End Function

#End Region


    End Class
End Namespace
