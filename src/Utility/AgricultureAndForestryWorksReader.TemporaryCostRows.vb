' Reads one item of a priced breakdown sheet through _npo and, unless skipping is in force,
' appends it as a KoujiUchiwakeKEntity to _commonTemporary. The item name is joined from the
' leading columns. Unit, unit-price reference, code, spec and quantity are then looked up on the
' name line or the lines just below it, with _AiraFlg choosing between two layouts. Codes,
' references and indentation give a level from 1 to 5 for headings or 6 for detail lines, and
' Static counters hold the hierarchy numbers across calls, so rows of one document must be passed
' in order. row and number are ByRef and advanced for the caller; in the first layout, references
' starting with "M" or "明" lead to further sheet reads, after which the worksheet is switched
' back.
Option Explicit On
Option Strict On

Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports Robin.Common
Imports Robin.PDFImporter.Entities

Namespace Utility
    Partial Public Class AgricultureAndForestryWorksReader
        Implements IDisposable

        ''' <summary>
        ''' 工事内訳Ｋに書き込むデータを取得します。
        ''' </summary>
        ''' <param name="sheet">処理中のシート番号。</param>
        ''' <param name="row">処理行。</param>
        ''' <param name="columnIndex">参照項目名。</param>
        ''' <returns>対象外の工種で国土交通省指定番号に当てはまらない時は True。</returns>
        Private Function GetDetailTemporaryData(ByRef number As Integer, ByVal sheet As Integer, ByRef row As Integer, ByVal columnIndex As DetailColumnIndex, itemPriceSheetStart As Integer) As Boolean

            ' endFlg is the return value. Only the summary names in the last two named Case groups
            ' set it, and it stays set even if a later step throws, because the Catch falls
            ' through to the Return.
            Dim endFlg As Boolean = False

            ' Every failure in the block is logged by the Catch and swallowed; the caller then
            ' sees row and number as far as they had been advanced before the error.
            Try

                ' **************************************
                ' 処理項目 ＝「工種」の場合
                ' キー 　　 ＝「重複しない工種名称」
                ' 集計項目  ＝「コード、金額」
                ' パラメータ＝「項目名、明細数)」
                ' **************************************

                Static koujiUchiwakeK As KoujiUchiwakeKEntity = Nothing
                ' Static locals keep their values across calls on the same reader instance, so the
                ' hierarchy numbering, detail count, indent table, current level and last heading
                ' indent carry from one row to the next. blockNumbers(0) to (4) hold the counters
                ' of levels 1 to 5.
                Static blockNumbers(4) As Integer      '第１～第５階層連番
                Static meisai As Integer = 0           '第５階層明細数
                ' levelSpace(n) holds the indent last recorded at level n; index 0 is written only
                ' while lvl is still 0.
                Static levelSpace(6) As Integer       '階層ごとの工種スペース数
                ' lvl doubles as a fallback: a branch below that does not assign it leaves the
                ' level of the previous row in place.
                Static lvl As Integer = 0             '階層
                ' beforeSpace is the indent of the last heading at levels 1 to 5; detail rows do
                ' not change it.
                Static beforeSpace As Integer = 0

                ' **************************************
                ' 　工事内訳Ｋに書き込むデータを取得します
                ' **************************************
                Dim constructionNameOriginal As String = String.Empty   '工事区分
                Dim construction As String = String.Empty           '仕様
                Dim norms As String = String.Empty          '規格
                Dim unit As String = String.Empty                   '単位
                Dim itemPrice As String = String.Empty      '単価
                Dim itemPrice1 As String = String.Empty     '単価記号
                Dim suryoString As String = String.Empty    '数量
                ' Assigning Nothing to a Decimal gives 0, so a quantity that cannot be parsed is
                ' stored as 0.
                Dim suryo As Decimal = Nothing                      '数量
                Dim lst As Integer = 0
                Dim length As Integer = 0
                ' w counts the lines below row that were read for unit, price and quantity; the
                ' chosen branch later adds it to row so the caller resumes past the consumed
                ' lines.
                Dim w As Integer = 0
                ' gyou is the leading indent of the Construction cell, counting a half-width space
                ' as 1 and a full-width space as 2; it stays 0 in branches that do not measure it.
                Dim gyou As Integer = 0                             '工種スペース数
                Dim w1 As String = String.Empty

                Dim cd As New PdfImportCommon

                'PDF工事区分要素取得処理 Start
                Dim kindOfConstructionTemp As String = String.Empty '仕様
                ' The item name may be split across columns 1 to KindOfConstructionMax, so the
                ' cells are joined in order; e.g. "共通" and "仮設費計" make "共通仮設費計".
                For i As Integer = 1 To columnIndex.KindOfConstructionMax
                    kindOfConstructionTemp &= _npo.GetCellString(row, i)
                Next
                ' A blank name leaves row and all Static state untouched and returns False.
                If kindOfConstructionTemp.Equals(String.Empty) Then
                    Exit Try
                ElseIf kindOfConstructionTemp.Equals("※") Then '項目名から『※』を除去し無条件で書き込む
                    ' A row holding only "※" is stepped over by one line here, with no entity
                    ' written and no counter changed.
                    row += 1
                    Exit Try
                End If
                'PDF工事区分要素取得処理 End

                itemPrice1 = _npo.GetCellString(row, columnIndex.ItemPrice)
                ' For summary names w stays 0 and unit, price and quantity stay empty. _SkipFlg =
                ' True keeps rows that reach the final Else branch or the uncoded-detail branch
                ' from being stored until a heading branch below clears it.
                Select Case kindOfConstructionTemp
                    Case "共通仮設費（積上げ）", "共通仮設費(積上げ)", "処分費･投棄料等", "共通仮設費計", "現場管理費", "純工事費", "工事原価"
                        ' Once 1, _DirectFlg lowers the levels given to "XT" and "WT" codes by one
                        ' and lets overhead names reach the third heading branch; this method
                        ' never sets it back to 0.
                        _DirectFlg = 1
                        _SkipFlg = True
                    ' These names additionally make the method return True.
                    Case "現場環境改善経費率分", "現場環境改善費率分", "共通仮設費（率化）", "共通仮設費(率化)", "共通仮設費率分", "一般管理費等", "工事価格", "消費税等相当額"
                        _DirectFlg = 1
                        _SkipFlg = True
                        endFlg = True
                    Case "合計"
                        _DirectFlg = 1
                        _SkipFlg = True
                        endFlg = True

                    Case Else
                        ' In every layout the spec is taken from the line below the name, even
                        ' when the values turn out to be on the name's own line.
                        construction = _npo.GetCellString(row + 1, columnIndex.Construction) '1行下のスペックを設定

                        '数量及び単位の項目が無ければ、下の行を取得 Start
                        If _AiraFlg = 0 Then
                            unit = _npo.GetCellString(row, columnIndex.Unit)

                            ' A unit on the name line means the values are on that line, so w
                            ' stays 0 and construction and norms are cleared.
                            If Not unit.Equals(String.Empty) Then
                                w = 0

                                ' The code is looked for on the line above first.
                                itemPrice1 = _npo.GetCellString(row - 1, columnIndex.ItemPrice)

                                ' Only if the line above has no code is the name line's code used.
                                If (itemPrice1.Equals(String.Empty)) Then
                                    itemPrice1 = _npo.GetCellString(row + w, columnIndex.ItemPrice)
                                End If

                                unit = _npo.GetCellString(row + w, columnIndex.Unit)                  '単位
                                itemPrice = _npo.GetCellString(row + w, columnIndex.ItemPrice)      '単価
                                suryoString = _npo.GetCellString(row + w, columnIndex.Quantity)    '数量
                                construction = ""
                                norms = ""

                                ' A non-numeric quantity is trimmed from the left one character at
                                ' a time until the rest parses; e.g. "x12.5" gives 12.5 at i = 1.
                                ' When i reaches the length the substring is empty, which
                                ' IsNumeric rejects, so text with no numeric tail leaves suryo at
                                ' 0.
                                If IsNumeric(suryoString) Then
                                    suryo = CDec(suryoString)
                                Else
                                    lst = suryoString.Length
                                    For i As Integer = 1 To lst
                                        If IsNumeric(suryoString.Substring(i, lst - i)) = True Then
                                            suryo = CDec(suryoString.Substring(i, lst - i)) '数量
                                            Exit For
                                        End If
                                    Next
                                End If

                            Else
                                ' Without a unit on the name line, lines row+1 to row+4 are
                                ' searched; w ends at the first line with a unit, or at 4 if none
                                ' has one.
                                w = 1 '　処理行を含めて取得

                                ' The code is read from the line below only if the name line had
                                ' none.
                                If itemPrice1.Equals(String.Empty) Then
                                    itemPrice1 = _npo.GetCellString(row + w, columnIndex.ItemPrice)  '名称項目を取得
                                End If

                                unit = _npo.GetCellString(row + w, columnIndex.Unit)                  '単位
                                itemPrice = _npo.GetCellString(row + w, columnIndex.ItemPrice)      '単価
                                suryoString = _npo.GetCellString(row + w, columnIndex.Quantity)    '数量

                                ' Lines row+2 to row+4 also supply norms from the Construction
                                ' column; a unit found on row+1 leaves norms empty.
                                If unit.Equals(String.Empty) Then
                                    w = 2
                                    unit = _npo.GetCellString(row + w, columnIndex.Unit)                  '単位
                                    norms = _npo.GetCellString(row + w, columnIndex.Construction)  '規格を取得
                                    itemPrice = _npo.GetCellString(row + w, columnIndex.ItemPrice)      '単価
                                    suryoString = _npo.GetCellString(row + w, columnIndex.Quantity)    '数量
                                End If

                                ' Each further check runs only while the unit is still empty, and
                                ' the line it reads replaces the norms, price and quantity taken
                                ' from earlier lines.
                                If unit.Equals(String.Empty) Then
                                    w = 3
                                    unit = _npo.GetCellString(row + w, columnIndex.Unit)                  '単位
                                    norms = _npo.GetCellString(row + w, columnIndex.Construction)  '規格を取得
                                    itemPrice = _npo.GetCellString(row + w, columnIndex.ItemPrice)      '単価
                                    suryoString = _npo.GetCellString(row + w, columnIndex.Quantity)    '数量
                                End If

                                If unit.Equals(String.Empty) Then
                                    w = 4
                                    unit = _npo.GetCellString(row + w, columnIndex.Unit)                  '単位
                                    norms = _npo.GetCellString(row + w, columnIndex.Construction)  '規格を取得
                                    itemPrice = _npo.GetCellString(row + w, columnIndex.ItemPrice)      '単価
                                    suryoString = _npo.GetCellString(row + w, columnIndex.Quantity)    '数量
                                End If

                                ' When Unit is two columns right of Quantity, the quantity spans
                                ' two cells that are joined; e.g. "12" and ".5" give "12.5".
                                If (columnIndex.Unit - columnIndex.Quantity) = 2 Then
                                    suryoString = suryoString & _npo.GetCellString(row + w, columnIndex.Quantity + 1)
                                End If

                                If IsNumeric(suryoString) Then
                                    suryo = CDec(suryoString) '数量
                                Else
                                    length = suryoString.Length
                                    For i As Integer = 1 To length
                                        If IsNumeric(suryoString.Substring(i, length - i)) = True Then
                                            suryo = CDec(suryoString.Substring(i, length - i)) '数量
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                        Else
                            w = 1 '　処理行を含めて取得
                            ' The name is non-empty here, so length - 1 is at least 0; a trailing
                            ' half- or full-width comma is cut off before the code check.
                            length = kindOfConstructionTemp.Length

                            If kindOfConstructionTemp.Substring(length - 1) = "," OrElse kindOfConstructionTemp.Substring(length - 1) = ("，") Then
                                kindOfConstructionTemp = kindOfConstructionTemp.Substring(0, length - 1)
                            End If
                            length = kindOfConstructionTemp.Length
                            ' In this layout, a code may be attached to the end of a name of five
                            ' characters or more. When the last five characters start with S, R or
                            ' T, they become the code and are removed from the name. For example, a
                            ' name ending in "S1234" gives itemPrice1 "S1234".
                            If length >= 5 Then
                                constructionNameOriginal = kindOfConstructionTemp.Substring((length - 5))

                                If (constructionNameOriginal.Substring(0, 1) = "S" OrElse constructionNameOriginal.Substring(0, 1) = "R" OrElse constructionNameOriginal.Substring(0, 1) = "T") Then
                                    itemPrice1 = constructionNameOriginal
                                    kindOfConstructionTemp = kindOfConstructionTemp.Substring(0, (length - 5))
                                End If
                            End If

                            ' In this layout the values are always below the name: row+1 first,
                            ' then row+2, which also gives norms, then row+3. A price found on an
                            ' earlier line is kept.
                            unit = _npo.GetCellString(row + w, columnIndex.Unit)                  '単位
                            itemPrice = _npo.GetCellString(row + w, columnIndex.ItemPrice)      '単価

                            If unit.Equals(String.Empty) Then
                                w = 2
                                unit = _npo.GetCellString(row + w, columnIndex.Unit)                  '単位
                                norms = _npo.GetCellString(row + w, columnIndex.Construction)   '規格を取得
                                If (itemPrice.Equals(String.Empty)) Then
                                    itemPrice = _npo.GetCellString(row + w, columnIndex.ItemPrice)         '単価
                                End If
                                ' Line row+3 is checked only if row+2 also had no unit; it
                                ' supplies no norms, so the norms read from row+2 stays.
                                If unit.Equals(String.Empty) Then
                                    w = 3
                                    unit = _npo.GetCellString(row + w, columnIndex.Unit)                  '単位
                                    If (itemPrice.Equals(String.Empty)) Then
                                        itemPrice = _npo.GetCellString(row + w, columnIndex.ItemPrice)         '単価
                                    End If
                                End If
                            End If

                            ' The quantity is read from the line where the unit search stopped,
                            ' even when that line had no unit.
                            suryoString = _npo.GetCellString(row + w, columnIndex.Quantity)

                            If (columnIndex.Unit - columnIndex.Quantity) = 2 Then
                                suryoString = suryoString & _npo.GetCellString(row + w, columnIndex.Quantity + 1)
                            End If

                            If IsNumeric(suryoString) Then
                                suryo = CDec(suryoString) '数量
                            Else
                                lst = suryoString.Length
                                For i As Integer = 1 To lst
                                    If IsNumeric(suryoString.Substring(i, lst - i)) = True Then
                                        suryo = CDec(suryoString.Substring(i, lst - i)) '数量
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        '数量及び単位の項目が無ければ、下の行を取得 End

                End Select

                ' ===================================
                '       工種以降で工種を設定する 
                '           キーの設定
                '　国土交通省指定番号に当てはまらない時は次の行を読みに行く。
                ' ===================================

                ' 工事明細書に変換

                If ((kindOfConstructionTemp.Equals("本工事費")) AndAlso _AiraFlg = 0) _
            OrElse (CommonFunctions.MatchingValues(kindOfConstructionTemp, "運搬費", "準備費", "安全費", "仮設費", "役務費", "営繕費", "技術管理費", "事業損失防止施設費") AndAlso (Not itemPrice1 = "") AndAlso (itemPrice1.Substring(0, 1).Equals("H"))) _
            OrElse ((InStr(kindOfConstructionTemp, "一括計上価格") > 0 OrElse InStr(kindOfConstructionTemp, "無償貸与機械･支給品費") > 0)) Then
                    ' "本工事費" in the first layout, an overhead name whose code starts with "H", or
                    ' a name containing either lump-sum phrase opens a new level-1 block and
                    ' consumes the value lines.
                    _SkipFlg = False
                    lvl = 1
                    ' The cell is read with the extra False argument and only its leading spaces
                    ' are counted; e.g. a half-width then a full-width space give gyou 1 + 2 = 3.
                    constructionNameOriginal = _npo.GetCellString(row, columnIndex.Construction, False)

                    For i As Integer = 1 To constructionNameOriginal.Length
                        w1 = Mid(constructionNameOriginal, i, 1)                              '工種文字取得
                        ' The scan stops at the first character that is not a space; a cell made
                        ' only of spaces counts them all.
                        If w1 <> " " AndAlso w1 <> "　" Then Exit For                     '工種文字が空白でない場合終了
                        If w1 = " " Then                                                  '半角空白の場合
                            gyou += 1                                               '工種スペース空白加算
                        Else                                                        '全角空白の場合
                            gyou += 2                                               '工種スペース空白加算
                        End If
                    Next
                    ' row moves past the value lines read above; w is 0 when the values were on
                    ' the name line.
                    row += w
                ElseIf (_NourinFlg) AndAlso (CommonFunctions.MatchingValues(kindOfConstructionTemp, "運搬費", "準備費", "安全費", "仮設費", "役務費", "営繕費", "技術管理費", "事業損失防止施設費") AndAlso (itemPrice1 = "")) Then
                    ' In the _NourinFlg layout an overhead name with no code is a level-1 heading;
                    ' row is not advanced and gyou stays 0, so beforeSpace becomes 0.
                    lvl = 1
                    _SkipFlg = False
                ElseIf ((_DirectFlg = 1) AndAlso (CommonFunctions.MatchingValues(kindOfConstructionTemp, "運搬費", "準備費", "安全費", "仮設費", "役務費", "営繕費", "技術管理費", "事業損失防止施設費"))) _
            OrElse ((InStr(kindOfConstructionTemp, "一括計上価格") > 0 OrElse InStr(kindOfConstructionTemp, "無償貸与機械･支給品費") > 0)) Then
                    ' Once _DirectFlg is 1, overhead names nest by indent instead of always
                    ' starting at level 1.
                    constructionNameOriginal = _npo.GetCellString(row, columnIndex.Construction, False)

                    For i As Integer = 1 To constructionNameOriginal.Length
                        w1 = Mid(constructionNameOriginal, i, 1)                              '工種文字取得
                        If w1 <> " " AndAlso w1 <> "　" Then Exit For                     '工種文字が空白でない場合終了
                        If w1 = " " Then                                                  '半角空白の場合
                            gyou += 1                                               '工種スペース空白加算
                        Else                                                        '全角空白の場合
                            gyou += 2                                               '工種スペース空白加算
                        End If
                    Next

                    ' An indent deeper than the last heading goes one level down, e.g. beforeSpace
                    ' 2 and gyou 4 move level 1 to 2; the same indent or less drops back to level
                    ' 1.
                    If gyou > beforeSpace Then
                        lvl += 1
                    Else
                        lvl = 1
                    End If
                    _SkipFlg = False
                    row += w
                ElseIf (CommonFunctions.Substring(itemPrice1, 0, 1).Equals("K")) Then
                    ' A code starting with "K" always opens a level-1 block without measuring the
                    ' indent, so beforeSpace becomes 0.
                    lvl = 1
                    _SkipFlg = False
                    row += w
                ElseIf (_NourinFlg) AndAlso (itemPrice1 = "") AndAlso Not _SkipFlg Then
                    ' Level 6 is a detail line. It only adds one to meisai. A row without a code
                    ' while _SkipFlg is set, such as a total row, stores nothing.
                    lvl = 6
                    _SkipFlg = False
                    row += w
                ElseIf (CommonFunctions.Substring(itemPrice1, 0, 1).Equals("施")) Then
                    ' A code starting with "施" is a detail line even while _SkipFlg is set, and
                    ' clears it.
                    lvl = 6
                    _SkipFlg = False
                    row += w
                Else
                    ' With _SkipFlg set the row is neither classified nor stored and row is not
                    ' advanced. lvl keeps the previous row's level and the Select below still
                    ' applies to it, so a kept level 6 adds one to meisai and levelSpace(6)
                    ' becomes 0.
                    If _SkipFlg = True Then
                    Else
                        Dim KIND1 As String = String.Empty                                     '工種の先頭一文字
                        Dim KIND2 As String = String.Empty                                     '工種の先頭二文字

                        ' KIND1 and KIND2 are the first one and two characters of the code, left
                        ' empty when the code is shorter.
                        If itemPrice1.Length >= 1 Then                                         ' 工種がある場合
                            KIND1 = itemPrice1.Substring(0, 1)                 ' 工種の１文字目を取得
                        End If
                        If itemPrice1.Length >= 2 Then                                         ' 工種の文字数が 2 以上だったら
                            KIND2 = itemPrice1.Substring(0, 2)            ' 工種の２文字目を取得
                        End If

                        constructionNameOriginal = _npo.GetCellString(row, columnIndex.Construction, False)

                        For i As Integer = 1 To constructionNameOriginal.Length
                            w1 = Mid(constructionNameOriginal, i, 1)                              '工種文字取得
                            If w1 <> " " AndAlso w1 <> "　" Then Exit For                     '工種文字が空白でない場合終了
                            If w1 = " " Then                                                  '半角空白の場合
                                gyou += 1                                               '工種スペース空白加算
                            Else                                                        '全角空白の場合
                                gyou += 2                                               '工種スペース空白加算
                            End If
                        Next

                        ' --------------------------------------------------
                        '      工事区分は以下の条件で設定する
                        ' --------------------------------------------------
                        ' 工事区分
                        '   1:表紙                       - 未設定
                        '   2:起工設計書                 - 未設定
                        '   3:目次                       - 未設定
                        '   4:共通仮設費                 - 未設定
                        '   5:共通仮設費計
                        '   6:工事原価
                        '   成形業者用
                        '   7:産業廃棄物処分費
                        '   8:一般管理費等　　　　　　   - 未設定0 

                        If (KIND1 = "S" OrElse KIND1 = "L" OrElse KIND1 = "E" OrElse KIND1 = "T") _
                           OrElse (KIND1 = "M" AndAlso _NourinFlg) Then
                            ' Codes starting with S, L, E or T, or with M in the _NourinFlg
                            ' layout, are detail lines.
                            lvl = 6
                        ElseIf KIND1 = "X" Then
                            If KIND2 = "XT" Then
                                ' "XT" gives level 4, or 3 once _DirectFlg is 1; other X codes
                                ' give 2, Y gives 3, and "WT" gives 3 or 2.
                                lvl = 4 - _DirectFlg
                            Else
                                lvl = 2
                            End If
                        ElseIf KIND1 = "Y" Then
                            lvl = 3
                        ElseIf KIND2 = "WT" Then
                            lvl = 3 - _DirectFlg
                        Else
                            ' With no unit-price reference, the level comes from the indent. A
                            ' deeper indent than the last heading goes one level down. Otherwise
                            ' the first level whose stored indent is at least gyou is used. For
                            ' example, stored indents 0,2,4 and gyou 2 give level 2. If no level
                            ' qualifies, lvl keeps its previous value.
                            If itemPrice.Equals(String.Empty) Then
                                If gyou > beforeSpace Then
                                    lvl += 1
                                ElseIf gyou <= beforeSpace Then
                                    ' Levels are searched from 1 upward, so the shallowest level
                                    ' whose recorded indent is at least gyou wins; levelSpace(0)
                                    ' is never read here.
                                    For i As Integer = 1 To 6
                                        If gyou <= levelSpace(i) Then
                                            lvl = i                            '明細頁数と性格を設定
                                            Exit For
                                        End If
                                    Next
                                End If
                            ElseIf (itemPrice.Substring(0, 1) = "P" OrElse _
                               itemPrice.Substring(0, 1) = "Ｐ" OrElse _
                               itemPrice.Substring(0, 1) = "施" OrElse _
                               itemPrice.Substring(0, 1) = "単" OrElse _
                               itemPrice.Substring(0, 1) = "第" OrElse _
                               itemPrice.Substring(0, 1) = "Ａ" OrElse _
                               itemPrice.Substring(0, 1) = "Ｂ" OrElse _
                               itemPrice.Substring(0, 1) = "Ｃ") Then
                                ' A reference starting with one of these characters marks a detail
                                ' line whatever the indent.
                                lvl = 6
                            Else
                                ' Any other non-empty reference uses the same indent rule as an
                                ' empty one.
                                If gyou > beforeSpace Then
                                    lvl += 1
                                ElseIf gyou <= beforeSpace Then
                                    For i As Integer = 1 To 6
                                        If gyou <= levelSpace(i) Then
                                            lvl = i                            '明細頁数と性格を設定
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        ' row skips the value lines only for rows that are classified here; a
                        ' skipped row leaves row where it is.
                        row += w

                    End If
                End If

                ' A row one level below a detail line (6) is a detail line too.
                If lvl > 6 Then lvl = 6

                ' Records this row's indent against its level, so a later row with less indent can
                ' find its level in the search below. The index is the level just chosen, so lvl
                ' has to be within 0 to 6 here.
                levelSpace(lvl) = gyou

                ' Each heading level adds one to its own counter and clears every deeper counter
                ' and the detail count. It also keeps the indent in beforeSpace. For example, counters
                ' 1,2,1,0,0 followed by a level-2 row become 1,3,0,0,0. Level 6 only counts detail
                ' lines under the current heading.
                Select Case lvl
                    ' lvl is 0 only before any branch has assigned it; no Case matches then and
                    ' every counter stays as it was.
                    Case 1
                        blockNumbers(0) += 1                                                  '第1階層ブレイク連番加算
                        blockNumbers(1) = 0                                                   '第2階層ブレイク連番加算
                        blockNumbers(2) = 0                                                   '第3階層ブレイク連番加算
                        blockNumbers(3) = 0                                                   '第4階層ブレイク連番加算
                        blockNumbers(4) = 0                                                   '第5階層ブレイク連番加算
                        meisai = 0                                                            '明細連番加算
                        beforeSpace = gyou
                    Case 2
                        blockNumbers(1) += 1                                                  '第2階層ブレイク連番加算
                        blockNumbers(2) = 0                                                   '第3階層ブレイク連番加算
                        blockNumbers(3) = 0                                                   '第4階層ブレイク連番加算
                        blockNumbers(4) = 0                                                   '第5階層ブレイク連番加算
                        meisai = 0                                                            '明細連番加算
                        beforeSpace = gyou
                    Case 3
                        blockNumbers(2) += 1                                                  '第3階層ブレイク連番加算
                        blockNumbers(3) = 0                                                   '第4階層ブレイク連番加算
                        blockNumbers(4) = 0                                                   '第5階層ブレイク連番加算
                        meisai = 0                                                            '明細連番加算
                        beforeSpace = gyou
                    Case 4
                        blockNumbers(3) += 1                                                  '第4階層ブレイク連番加算
                        blockNumbers(4) = 0                                                   '第5階層ブレイク連番加算
                        meisai = 0                                                            '明細連番加算
                        beforeSpace = gyou
                    Case 5
                        blockNumbers(4) += 1                                                  '第5階層ブレイク連番加算
                        meisai = 0                                                            '明細連番加算
                        beforeSpace = gyou
                    Case 6
                        ' 工種の処理は終わり ' *******************************
                        '       数量の処理をする 
                        ' *******************************
                        meisai += 1

                End Select

                ' 工種以降のある行で処理する 
                If _SkipFlg = False Then                                     '機能見送りフラグがON(国土交通省指定番号に含まれない)の時は読み込まない
                    ' ========================================================
                    '           工事作業工程ファイルに書き込む
                    ' ========================================================
                    koujiUchiwakeK = New KoujiUchiwakeKEntity

                    '作業区分               
                    koujiUchiwakeK.WorkKubun = Hent.WorkKubun

                    '工事区分
                    koujiUchiwakeK.KoujiNumber = Hent.KoujiNumber

                    '費目区分
                    koujiUchiwakeK.TypeNumber = Hent.TypeNumber

                    '単価適用日
                    koujiUchiwakeK.TankaTekiyoubi = Hent.TanTekYmd

                    '経費区分
                    koujiUchiwakeK.KeihiKubun = "10110000"

                    ' The entity is added to _commonTemporary before its numbering and text fields
                    ' are set below.
                    _commonTemporary.Add(koujiUchiwakeK)

                    '連番
                    number += 1
                    ' number is incremented before it is stored, so the first row stored gets the
                    ' caller's value plus one, and the caller sees the new count through ByRef.
                    koujiUchiwakeK.Number = number

                    '明細データ項目名１
                    koujiUchiwakeK.MeisaiNumber = meisai

                    '第１階層
                    koujiUchiwakeK.BlockNumber1 = blockNumbers(0)                         '項目連番

                    '第２階層
                    koujiUchiwakeK.BlockNumber2 = blockNumbers(1)

                    '第３階層
                    koujiUchiwakeK.BlockNumber3 = blockNumbers(2)

                    '第４階層
                    koujiUchiwakeK.BlockNumber4 = blockNumbers(3)

                    '第５階層
                    koujiUchiwakeK.BlockNumber5 = blockNumbers(4)

                    '工種名コード
                    koujiUchiwakeK.KousyuNumber = GetKindOfConstructionNumber(blockNumbers, meisai)

                    '工事区分の要素を設定
                    koujiUchiwakeK.Meisyo = CommonFunctions.Substring(kindOfConstructionTemp, 0, 100)        '工事区分にスペースが入っている場合の対応

                    '大分類
                    If construction.Equals(String.Empty) Then
                        ' With no spec on the line below the name, norms fills Kikaku; otherwise
                        ' the spec goes to Kikaku and norms moves to Tekiyo1.
                        koujiUchiwakeK.Kikaku = norms                                                            '規格
                        koujiUchiwakeK.Tekiyo1 = String.Empty                                                    '摘要１
                    Else
                        koujiUchiwakeK.Kikaku = construction
                        koujiUchiwakeK.Tekiyo1 = norms
                    End If

                    '数量１
                    koujiUchiwakeK.Suryo1 = suryo

                    '単位１
                    koujiUchiwakeK.TaniName = unit
                    koujiUchiwakeK.TikuCode = Hent.TikuCode

                    '備考１
                    If itemPrice = itemPrice1 Then
                        ' Bikou1 keeps the code only when it differs from the unit-price
                        ' reference, so the same text is not stored twice.
                        koujiUchiwakeK.Bikou1 = String.Empty
                    Else
                        koujiUchiwakeK.Bikou1 = itemPrice1
                    End If

                    '備考2
                    If itemPrice.Equals(String.Empty) Then
                        koujiUchiwakeK.Bikou2 = itemPrice
                    ElseIf itemPrice.Substring(0, 1).Equals("施") Then
                        ' The leading mark becomes "第", every space is removed and a table suffix
                        ' is added; e.g. "施 12" gives "第12施工単価表", and in the next branch "単3"
                        ' gives "第3単価表". Replace changes every occurrence of the mark, not just
                        ' the first.
                        Dim rep1 As String = String.Empty
                        rep1 = Replace(itemPrice, "施", "第")
                        rep1 = Replace(rep1, "　", "")
                        rep1 = Replace(rep1, " ", "")
                        koujiUchiwakeK.Bikou2 = rep1 & "施工単価表"
                    ElseIf itemPrice.Substring(0, 1).Equals("単") Then
                        Dim rep2 As String = String.Empty
                        rep2 = Replace(itemPrice, "単", "第")
                        rep2 = Replace(rep2, "　", "")
                        rep2 = Replace(rep2, " ", "")
                        koujiUchiwakeK.Bikou2 = rep2 & "単価表"
                    ElseIf CommonFunctions.MatchingValues(itemPrice.Substring(0, 1), "Ａ", "Ｂ", "Ｃ") Then
                        ' For full-width Ａ, Ｂ or Ｃ the letter is replaced by "第" and its
                        ' half-width form goes before the suffix; e.g. "Ａ 3" gives "第3A代価表".
                        Dim word As String = itemPrice.Substring(0, 1)
                        Dim rep2 As String = String.Empty
                        rep2 = Replace(itemPrice, word, "第")
                        rep2 = Replace(rep2, "　", "")
                        rep2 = Replace(rep2, " ", "")
                        koujiUchiwakeK.Bikou2 = rep2 & StrConv(word, VbStrConv.Narrow) & "代価表"
                    Else
                        ' Any other reference, such as one starting with "P", is stored as read.
                        koujiUchiwakeK.Bikou2 = itemPrice
                    End If

                    ' Only the first layout follows references into other sheets. The code is
                    ' preferred over the price reference, and a value starting with "M" or "明"
                    ' leads to a further read; "明" values are rewritten like the tables above,
                    ' e.g. "明1" becomes "第1明細書".
                    If _AiraFlg = 0 Then
                        Dim str As String

                        If itemPrice1.Equals(String.Empty) Then
                            str = itemPrice
                        Else
                            str = itemPrice1
                        End If

                        If Not str.Equals(String.Empty) Then
                            If str.Substring(0, 1).Equals("M") OrElse str.Substring(0, 1).Equals("明") Then

                                If str.Substring(0, 1).Equals("明") Then
                                    str = Replace(str, "明", "第")
                                    str = Replace(str, "　", "")
                                    str = Replace(str, " ", "")
                                    str = str & "明細書"
                                End If

                                ' Headings at levels 1 to 5 pass the reference to GetWorkClassItem
                                ' with the hierarchy counters, number, level and detail count; the
                                ' worksheet is switched back to sheet only when that call returns
                                ' True.
                                If lvl < 6 Then

                                    If GetWorkClassItem(itemPriceSheetStart, str, blockNumbers, number, lvl, meisai) = True Then

                                        _npo.SetWorksheet(sheet)

                                    End If

                                Else
                                    ' Detail lines rebuild Bikou2 from itemPrice rather than from
                                    ' str, then read the breakdown for the code itemPrice1 through
                                    ' GetConstructionBreakdown.
                                    str = Replace(itemPrice, "明", "第")
                                    str = Replace(str, "　", "")
                                    str = Replace(str, " ", "")
                                    koujiUchiwakeK.Bikou2 = str & "明細書"

                                    GetConstructionBreakdown(itemPriceSheetStart, itemPrice1)

                                    ' The worksheet is set back to sheet after the breakdown read,
                                    ' so that later reads through _npo use the sheet being
                                    ' processed.
                                    _npo.SetWorksheet(sheet)

                                End If

                            End If

                        End If
                    End If

                End If

            Catch ex As Exception
                ' エラー処理
                Logger.WriteError(ex)
            End Try

            ' True comes only from the summary names that set endFlg; empty, "※" and all other
            ' rows return False.
            Return endFlg
        End Function

    End Class
End Namespace
