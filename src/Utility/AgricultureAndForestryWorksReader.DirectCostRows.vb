' Reads one entry of a direct-construction-cost breakdown sheet through _npo: a name row plus up
' to four following rows. It sorts the entry into a level from 1 to 6 by its code letter or its
' indent, keeps running block and detail counters, and adds a KoujiUchiwakeDEntity to
' _directDetail. The caller passes row and number ByRef; row moves past the rows used and number
' counts the records made. Levels, indents, counters and the flags _VFlg, _DirectFlg and _SkipFlg
' carry over between calls, so rows must be fed in sheet order. Detail codes starting with M or 明
' hand off to GetWorkClassItem or GetConstructionBreakdown, and _npo is then switched back to this
' sheet.
Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports Robin.PDFImporter.Entities

Namespace Utility
    Partial Public Class AgricultureAndForestryWorksReader

#Region "直接工事費の読込み"
        ''' <summary>
        ''' Returns True in only three cases: the 直接工事費計 row, a first-group heading other than 本工事費,
        ''' and a second-group name that is not indented deeper than the last heading. Every other
        ''' path returns False, including an exception. row is left unchanged by empty rows, summary
        ''' rows and the True cases, moves by one for ※ rows, and moves by extraRows (0 to 4) for
        ''' recorded rows.
        ''' </summary>
        Private Function GetDetailDirectData(ByRef number As Integer, ByVal sheet As Integer, ByRef row As Integer, ByVal columnIndex As DetailColumnIndex, ByVal itemPriceSheetStart As Integer) As Boolean
            GetDetailDirectData = False

            ' Any exception is logged by the Catch and swallowed. A failure partway through leaves
            ' row and the Static counters as far as they had got.
            Try

                ' These Static locals are kept per reader instance across calls, so one sheet's
                ' rows share state. blockNumbers(0..4) counts blocks at levels 1 to 5, meisai counts
                ' detail rows at level 6, _Space(n) holds the last indent seen at level n, _Level is
                ' the current level, and _BeforeSpace is the indent of the last heading row.
                Static Hs As KoujiUchiwakeDEntity = Nothing
                Static blockNumbers(4) As Integer
                Static meisai As Integer = 0
                Static _Space(6) As Integer
                Static _Level As Integer = 0
                Static _BeforeSpace As Integer = 0
                ' Per-row working values. Ty is the code, Kt is the item-price text of the line
                ' that holds the unit, and Kk and Ts are construction-column texts that later
                ' become Kikaku and Tekiyo1. Sr is the parsed quantity, Sn is a length and then
                ' the indent width, and Ky holds a code tail or the raw cell used for the indent
                ' scan.
                Dim Ky As String = String.Empty
                Dim Kk As String = String.Empty
                Dim Ts As String = String.Empty
                Dim unit As String = String.Empty
                Dim Ty As String = String.Empty
                Dim Kt As String = String.Empty
                Dim Sr As Decimal = 0
                Dim suryoString As String = String.Empty
                Dim extraRows As Integer = 0
                Dim Sn As Integer = 0
                Dim importCls As New PdfImportCommon

                ' _SkipFlg is cleared on every call. It is set True only by the total and summary
                ' rows, and both of those leave the function at once.
                _SkipFlg = False

                Dim wStr As String = String.Empty

                ' The name is the concatenation of columns 1 to KindOfConstructionMax, so a name
                ' split over cells is joined before it is compared.
                For i = 1 To columnIndex.KindOfConstructionMax
                    wStr = wStr & _npo.GetCellString(row, i, True, False)
                Next

                If wStr.Equals(String.Empty) Then
                    Exit Function
                End If

                ' Ty starts as the code in the current row's item-price column; the first layout
                ' may replace it from a nearby row.
                Ty = _npo.GetCellString(row, columnIndex.ItemPrice, True, False)

                '※のみ
                If wStr.Equals("※") Then
                    ' A row holding only ※ returns False and moves row on by one.
                    row += 1
                    Exit Function
                End If

                '単価のある※明細　例）　※　P89637    kg    9.67
                If wStr.Substring(0, 1) = "※" And _npo.GetCellString(row, columnIndex.Unit, True, False) = String.Empty Then
                    row += 1
                    Exit Function
                End If

                '直接工事費計
                If wStr.Equals("直接工事費計") Then
                    ' _DirectFlg stays 1 for later calls. It lowers the level of XT rows by one
                    ' and enables the second heading group below.
                    _DirectFlg = 1
                    _SkipFlg = True
                    GetDetailDirectData = True
                    Exit Function
                End If

                Select Case wStr
                    Case "共通仮設費（積上げ）", _
                         "共通仮設費(積上げ)", _
                         "処分費･投棄料等", _
                         "共通仮設費計", _
                         "現場管理費", _
                         "純工事費", _
                         "工事原価", _
                         "現場環境改善経費率分", _
                         "現場環境改善費率分", _
                         "共通仮設費（率化）", _
                         "共通仮設費(率化)", _
                         "共通仮設費率分", _
                         "一般管理費等", _
                         "工事価格", _
                         "消費税等相当額", _
                         "合計"
                        ' Summary and total rows create no record and return False without moving
                        ' row.
                        _SkipFlg = True
                        Exit Function
                    Case Else
                        ' _AiraFlg chooses the layout. At 0 the unit, price text and quantity are
                        ' found on the name row or on one of the next four rows. Any other value
                        ' takes a code from the tail of the name and reads details from the next
                        ' one to three rows.
                        If _AiraFlg = 0 Then

                            unit = _npo.GetCellString(row, columnIndex.Unit, True, False)
                            If Not unit.Equals(String.Empty) Then

                                extraRows = 0

                                ' When the name row itself has a unit, the code comes from the row
                                ' above, and all data comes from this row. extraRows stays 0, so
                                ' row is not moved later.
                                Ty = _npo.GetCellString(row - 1, columnIndex.ItemPrice, True, False)
                                unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                                Kt = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)
                                suryoString = _npo.GetCellString(row + extraRows, columnIndex.Quantity, True, False)

                                Kk = ""
                                Ts = ""

                                ' The quantity text is converted directly if it is numeric.
                                ' Otherwise leading characters are dropped one at a time until the
                                ' rest is numeric; for example "約12.5" gives 12.5 at i = 1. If no
                                ' tail is numeric, Sr stays 0.
                                If IsNumeric(suryoString) Then
                                    Sr = CDec(suryoString)
                                Else
                                    For i = 1 To suryoString.Length
                                        If IsNumeric(suryoString.Substring(i, suryoString.Length - i)) Then
                                            Sr = CDec(suryoString.Substring(i, suryoString.Length - i))
                                            Exit For
                                        End If
                                    Next
                                End If

                            Else

                                ' The item's data can sit on any of the next four rows. extraRows
                                ' ends as the offset of the first row with a unit (or 4 if none
                                ' has one), and row is advanced by it once the level is set.
                                extraRows = 1

                                ' If the name row had no code, the code is the next row's
                                ' item-price cell joined with the cell after it. Otherwise that
                                ' cell is taken as the price text Kt.
                                If Ty.Equals(String.Empty) Then
                                    Ty = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False) & _npo.GetCellString(row + extraRows, columnIndex.ItemPrice + 1, True, False)
                                Else
                                    Kt = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)
                                End If

                                ' Kk comes from the construction column of the first row below.
                                ' The second row fills Kk only if it is still empty.
                                Kk = _npo.GetCellString(row + extraRows, columnIndex.Construction, True, False)
                                unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                                suryoString = _npo.GetCellString(row + extraRows, columnIndex.Quantity, True, False)

                                If unit.Equals(String.Empty) Then

                                    ' Second row: unit and quantity are always replaced, but Kk
                                    ' and Ty are filled only if they are still empty.
                                    extraRows = 2

                                    unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                                    If Kk.Equals(String.Empty) Then
                                        Kk = _npo.GetCellString(row + extraRows, columnIndex.Construction, True, False)
                                    End If
                                    If Ty.Equals(String.Empty) Then
                                        Ty = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False) & _npo.GetCellString(row + extraRows, columnIndex.ItemPrice + 1, True, False)
                                    Else
                                        Kt = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)
                                    End If

                                    suryoString = _npo.GetCellString(row + extraRows, columnIndex.Quantity, True, False)

                                    If Not unit.Equals(String.Empty) Then
                                        If suryoString.Equals(String.Empty) Then
                                            If IsNumeric(Ts) Then
                                                '直上が備考行の場合
                                                suryoString = _npo.GetCellString(row + extraRows, columnIndex.Quantity - 1, True, False)
                                                Ts = ""
                                            Else
                                                Dim siyou_length As Integer = Len(Ts)
                                                Dim su_length As Integer = 0
                                                Dim tmp As String = String.Empty
                                                Dim yobi As String = String.Empty

                                                If siyou_length > 0 Then
                                                    For a = siyou_length To 1 Step -1
                                                        '改行時の１文字を取得する
                                                        tmp = Mid(Ts, a, 1)
                                                        '空白、小数点の判定
                                                        If tmp.Equals(" ") AndAlso IsNumeric("　") Then
                                                            Exit For
                                                        ElseIf tmp.Equals(".") Then
                                                            'NOP
                                                        ElseIf IsNumeric(tmp) Then
                                                            'NOP
                                                        Else
                                                            Exit For
                                                        End If
                                                        yobi = tmp & yobi
                                                    Next
                                                    '文字数を算出
                                                    su_length = Len(yobi)
                                                    suryoString = yobi
                                                    '仕様の次のレイアウト読込開始
                                                    Ts = Mid(Ts, 1, siyou_length - su_length)
                                                End If
                                            End If
                                        End If
                                    End If

                                End If

                                If unit.Equals(String.Empty) Then
                                    ' The third and fourth rows overwrite Ts, Kt and the quantity
                                    ' outright and leave Kk and Ty as they were.
                                    extraRows = 3
                                    unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                                    Ts = _npo.GetCellString(row + extraRows, columnIndex.Construction, True, False)
                                    Kt = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)
                                    suryoString = _npo.GetCellString(row + extraRows, columnIndex.Quantity, True, False)
                                End If

                                If unit.Equals(String.Empty) Then
                                    extraRows = 4
                                    unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                                    Ts = _npo.GetCellString(row + extraRows, columnIndex.Construction, True, False)
                                    Kt = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)
                                    suryoString = _npo.GetCellString(row + extraRows, columnIndex.Quantity, True, False)
                                End If

                                ' When the unit column is two columns after quantity, the quantity
                                ' is split over Quantity and Quantity+1, and the two cells are
                                ' joined before conversion, e.g. "12" and ".5" give 12.5. Joined
                                ' text that is not numeric is read as below (empty gives 0).
                                If columnIndex.Unit - columnIndex.Quantity = 2 Then
                                    'マニラの場合は数量
                                    suryoString = suryoString + _npo.GetCellString(row + extraRows, columnIndex.Quantity + 1, True, False)
                                End If

                                '単位をsuryoStringに設定されて場合
                                If InStr(suryoString, " ") > 0 Then
                                    Dim BLANK_FLG As Boolean = False
                                    Dim WK_TEIGI As String = String.Empty
                                    Dim WK_SURYO As String = String.Empty

                                    ' Text before the first half-width space goes to WK_TEIGI and
                                    ' is appended to Ts. Everything after it, with all spaces
                                    ' dropped, becomes the quantity. For example, "D13 2.5" adds
                                    ' "D13" to Ts and leaves "2.5", and "A B C" gives "A" and
                                    ' "BC".
                                    For i = 0 To suryoString.Length - 1

                                        If suryoString.Substring(i, 1) = " " Then
                                            BLANK_FLG = True
                                        Else

                                            If BLANK_FLG Then
                                                WK_SURYO = WK_SURYO & suryoString.Substring(i, 1)
                                            Else
                                                WK_TEIGI = WK_TEIGI & suryoString.Substring(i, 1)
                                            End If

                                        End If

                                    Next

                                    suryoString = WK_SURYO
                                    Ts = Ts & WK_TEIGI

                                End If

                                '数量が数値になるまで繰り返し
                                If IsNumeric(suryoString) Then
                                    Sr = CDec(suryoString)
                                Else
                                    ' Same tail search as for the first data line. With no numeric
                                    ' tail, Sr keeps 0.
                                    For i = 1 To suryoString.Length
                                        If IsNumeric(suryoString.Substring(i, suryoString.Length - i)) Then
                                            Sr = CDec(suryoString.Substring(i, suryoString.Length - i))
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                        Else

                            ' Second layout: details are searched on up to three rows below, not
                            ' four. Kk is never set, and the code comes from the name rather than
                            ' from a column.
                            extraRows = 1
                            Sn = wStr.Length

                            '最後が","の場合は削除
                            If wStr.Substring(Sn - 1) = "," OrElse wStr.Substring(Sn - 1) = "，" Then
                                wStr = wStr.Substring(0, Sn - 1)
                            End If

                            Sn = wStr.Length
                            ' Only a name of five characters or more can end in a code. For
                            ' example, "掘削工S0012" gives Ty "S0012" and the name "掘削工". A tail
                            ' starting with a letter other than S, R or T stays in the name.
                            If Sn >= 5 Then
                                Ky = wStr.Substring(Sn - 5)

                                If Ky.Substring(0, 1) = "S" OrElse Ky.Substring(0, 1) = "R" OrElse Ky.Substring(0, 1) = "T" Then
                                    Ty = Ky
                                    wStr = wStr.Substring(0, Sn - 5)
                                End If
                            End If
                            ' The indent below is counted from 0, as in the other layout.
                            Sn = 0

                            ' Kt keeps the first non-empty price text among the rows read, while
                            ' unit moves down until one is found. Ts is read only from the second
                            ' row.
                            unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                            Kt = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)

                            If unit.Equals(String.Empty) Then
                                extraRows = 2
                                unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                                Ts = _npo.GetCellString(row + extraRows, columnIndex.Construction, True, False)

                                If Kt.Equals(String.Empty) Then
                                    Kt = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)
                                End If

                                If unit.Equals(String.Empty) Then
                                    extraRows = 3
                                    unit = _npo.GetCellString(row + extraRows, columnIndex.Unit, True, False)
                                    If Kt.Equals(String.Empty) Then
                                        Kt = _npo.GetCellString(row + extraRows, columnIndex.ItemPrice, True, False)
                                    End If
                                End If

                            End If
                            ' The quantity is read from whichever row ended the unit search, the
                            ' same row that row will later be advanced to.
                            suryoString = _npo.GetCellString(row + extraRows, columnIndex.Quantity, True, False)

                            '単位をsuryoStringに設定されて場合
                            If InStr(suryoString, " ") > 0 Then
                                Dim BLANK_FLG As Boolean = False
                                Dim WK_TEIGI As String = String.Empty
                                Dim WK_SURYO As String = String.Empty

                                For i = 0 To suryoString.Length - 1
                                    If suryoString.Substring(i, 1) = " " Then
                                        BLANK_FLG = True
                                    Else

                                        If BLANK_FLG Then
                                            WK_SURYO = WK_SURYO & suryoString.Substring(i, 1)
                                        Else
                                            WK_TEIGI = WK_TEIGI & suryoString.Substring(i, 1)
                                        End If

                                    End If
                                Next

                                suryoString = WK_SURYO
                                Ts = Ts & WK_TEIGI

                            End If

                            ' Unlike the first layout, the Quantity+1 cell is appended after the
                            ' space split. Its text therefore always joins the quantity part and
                            ' never goes to Ts.
                            If columnIndex.Unit - columnIndex.Quantity = 2 Then
                                'マニラの場合は数量
                                suryoString = suryoString + _npo.GetCellString(row + extraRows, columnIndex.Quantity + 1, True, False)
                            End If

                            If IsNumeric(suryoString) Then
                                Sr = CDec(suryoString)
                            Else
                                For i = 1 To suryoString.Length
                                    If IsNumeric(suryoString.Substring(i, suryoString.Length - i)) Then
                                        Sr = CDec(suryoString.Substring(i, suryoString.Length - i))
                                        Exit For
                                    End If
                                Next
                            End If

                        End If

                End Select

                ' The indent counts below reuse wStr for one character at a time, so the name is
                ' kept here for the record.
                Dim meisyoStr As String = wStr

                '工事内訳費で個別行または本工事費が存在の場合
                '建設費直接計上品所属が読込まれる為
                If (wStr.Equals("本工事費") AndAlso _AiraFlg = 0) OrElse _
                        ( _
                            (CommonFunctions.MatchingValues( _
                                   wStr _
                             , {"運搬費" _
                             , "準備費" _
                             , "安全費" _
                             , "仮設費" _
                             , "役務費" _
                             , "営繕費" _
                             , "技術管理費" _
                             , "事業損失防止施設費" _
                             } _
                             ) AndAlso CommonFunctions.Substring(Ty, 0, 1).Equals("H")) _
                          OrElse (InStr(wStr, "一括計上価格") > 0 OrElse InStr(wStr, "無償貸与機械･支給品費") > 0)) Then

                    ' First heading group: 本工事費 in the first layout, a listed cost name whose code
                    ' starts with H, or any name containing 一括計上価格 or 無償貸与機械･支給品費. Each one sets
                    ' level 1. All of them except 本工事費 return True at once, with no record and row
                    ' unchanged.
                    _SkipFlg = False

                    _Level = 1

                    'WKにレイアウト位置をセット
                    If Not wStr.Equals("本工事費") Then
                        GetDetailDirectData = True
                        Exit Function
                    End If

                    Ky = _npo.GetCellString(row, columnIndex.Construction, False, False)
                    For i = 1 To Ky.Length
                        wStr = Mid(Ky, i, 1)
                        If Not wStr.Equals(" ") AndAlso Not wStr.Equals("　") Then
                            Exit For
                        Else
                            If wStr.Equals(" ") Then
                                Sn = Sn + 1
                            Else
                                Sn = Sn + 2
                            End If

                        End If
                    Next
                    ' The 本工事費 row continues to the counter step as a level-1 heading and is
                    ' recorded like any other row.
                    row = row + extraRows

                ElseIf (_DirectFlg = 1 AndAlso CommonFunctions.MatchingValues( _
                                    wStr _
                              , {"運搬費" _
                              , "準備費" _
                              , "安全費" _
                              , "仮設費" _
                              , "役務費" _
                              , "営繕費" _
                              , "技術管理費" _
                              , "事業損失防止施設費" _
                              } _
                              )) _
                          OrElse (InStr(wStr, "一括計上価格") > 0 OrElse InStr(wStr, "無償貸与機械･支給品費") > 0) Then

                    '建設費直接計上品

                    Ky = _npo.GetCellString(row, columnIndex.Construction, False, False)
                    For i = 1 To Ky.Length
                        wStr = Mid(Ky, i, 1)
                        If Not wStr.Equals(" ") AndAlso Not wStr.Equals("　") Then
                            Exit For
                        Else
                            If wStr.Equals(" ") Then
                                Sn = Sn + 1
                            Else
                                Sn = Sn + 2
                            End If

                        End If
                    Next


                    ' Second group: names with the two contained phrases are always taken by the
                    ' first group, so this branch sees only a listed name once _DirectFlg is 1. If
                    ' it is indented deeper than the last heading, it nests one level down.
                    ' Otherwise the level resets to 1 and the call returns True with no record.
                    If Sn > _BeforeSpace Then
                        _Level = _Level + 1
                        '一般管理以降がある場合
                    Else
                        _Level = 1

                        GetDetailDirectData = True
                        Exit Function

                    End If

                    _SkipFlg = False

                    ' row advances by extraRows, the offset of the line that held the unit; for
                    ' example, from 10 to 12 when the unit was two rows down.
                    row = row + extraRows


                ElseIf Ty.Equals(String.Empty) Then

                    Ky = _npo.GetCellString(row, columnIndex.Construction, False, False)


                    For i = 1 To Ky.Length
                        wStr = Mid(Ky, i, 1)
                        If Not wStr.Equals(" ") AndAlso Not wStr.Equals("　") Then
                            Exit For
                        Else
                            If wStr.Equals(" ") Then
                                Sn = Sn + 1
                            Else
                                Sn = Sn + 2
                            End If

                        End If
                    Next

                    ' A row with no code nests one below the current level when it is indented
                    ' deeper than the last heading. Otherwise it takes the first level from 1 to 6
                    ' whose stored indent is at least Sn; with _Space(1..3) = 0, 2, 4 and Sn = 2
                    ' it becomes level 2. If no stored indent is large enough, _Level keeps its
                    ' value.
                    If Sn > _BeforeSpace Then
                        '２行目の場合
                        _Level = _Level + 1
                    ElseIf Sn <= _BeforeSpace Then
                        For sni = 1 To 6
                            If Sn <= _Space(sni) Then
                                _Level = sni
                                Exit For
                            End If
                        Next
                    End If

                    _SkipFlg = False

                    row = row + extraRows


                ElseIf Ty.Substring(0, 1).Equals("K") Then

                    ' A code starting with K is a top-level heading. Sn is not counted on this
                    ' path and is 0 in both layouts, so 0 becomes the reference indent.
                    _Level = 1
                    _SkipFlg = False
                    row = row + extraRows

                ElseIf Not _SkipFlg Then
                    Dim tyariTy1 As String = String.Empty
                    Dim tyariTy2 As String = String.Empty
                    Dim tyariTy3 As String = String.Empty

                    '(例)⑧代価表No.を一行に記載
                    If Ty.Length > 0 Then
                        tyariTy1 = Ty.Substring(0, 1)
                    End If

                    ' Substring(1, 1) is never empty, so tyariTy3 ends non-empty only when Ty has
                    ' at least two characters and Kk has text. Only the V rule below uses it.
                    If Ty.Length > 1 Then
                        tyariTy2 = Ty.Substring(0, 2)
                        tyariTy3 = Ty.Substring(1, 1)
                        If Not tyariTy3.Equals(String.Empty) And Kk.Equals(String.Empty) Then
                            tyariTy3 = String.Empty
                        End If
                    End If


                    Ky = _npo.GetCellString(row, columnIndex.Construction, False, False)
                    For i = 1 To Ky.Length
                        wStr = Mid(Ky, i, 1)
                        If Not wStr.Equals(" ") AndAlso Not wStr.Equals("　") Then
                            Exit For
                        Else
                            If wStr.Equals(" ") Then
                                Sn = Sn + 1
                            Else
                                Sn = Sn + 2
                            End If

                        End If
                    Next

                    ' Fixed levels by the first code letter: S, L, E and T are detail lines (6). U
                    ' is level 2 and sets _VFlg to 3, and V is level 2 or 3 and sets _VFlg to 1.
                    ' _VFlg carries over, so later W, X and Y rows shift by it; after a U row a W
                    ' row gets 3 + 3 = 6, and after a V row it gets 4.
                    If tyariTy1 = "S" OrElse _
                        tyariTy1 = "L" OrElse _
                        tyariTy1 = "E" OrElse _
                            tyariTy1 = "T" Then

                        _Level = 6

                    ElseIf tyariTy1 = "U" Then
                        _Level = 2
                        _VFlg = 3

                    ElseIf tyariTy1 = "V" Then

                        If tyariTy3 = "" Then
                            _Level = 3
                        Else
                            _Level = 2
                        End If
                        _VFlg = 1

                    ElseIf tyariTy1 = "W" Then

                        If tyariTy2 = "WT" Then
                            _Level = 3
                        Else
                            _Level = 3 + _VFlg
                        End If

                    ElseIf tyariTy1 = "X" Then

                        If tyariTy2 = "XT" Then
                            ' For XT the level also drops by _DirectFlg. With _DirectFlg = 1 and
                            ' _VFlg = 1 the level is 3; with _DirectFlg = 0 it is 4.
                            _Level = 3 - _DirectFlg + _VFlg
                        Else
                            _Level = 2 + _VFlg
                        End If

                    ElseIf tyariTy1 = "Y" Then
                        _Level = 3 + _VFlg
                    Else
                        ' Other codes fall back to the indent. With no price text and _VFlg still
                        ' 3 from a U row, a deeper row goes straight to level 4 instead of one
                        ' below the current level.
                        If Kt.Equals(String.Empty) Then
                            If Sn > _BeforeSpace Then
                                If _VFlg = 3 Then
                                    _Level = _VFlg + 1
                                Else
                                    _Level = _Level + 1
                                End If

                            ElseIf Sn <= _BeforeSpace Then
                                For sni = 1 To 6
                                    If Sn <= _Space(sni) Then
                                        _Level = sni
                                        Exit For
                                    End If
                                Next
                            End If
                        ElseIf Kt.Substring(0, 1) = "P" OrElse Kt.Substring(0, 1) = "Ｐ" OrElse Kt.Substring(0, 1) = "施" OrElse
                       Kt.Substring(0, 1) = "単" OrElse Kt.Substring(0, 1) = "第" OrElse
                       Kt.Substring(0, 1) = "Ａ" OrElse Kt.Substring(0, 1) = "Ｂ" OrElse Kt.Substring(0, 1) = "Ｃ" Then
                            'P999999　単999999 施第1-99-999

                            _Level = 6

                        ElseIf Sn > _BeforeSpace Then

                            ' Price text starting with P, Ｐ, 施, 単, 第, Ａ, Ｂ or Ｃ is a detail line
                            ' at level 6 whatever its indent. Otherwise a deeper row nests one
                            ' level down, but one whose price text starts with 明 is held at 5.
                            ' That keeps it below 6 for the GetWorkClassItem call.
                            _Level = _Level + 1

                            If Kt.Substring(0, 1) = "明" AndAlso _Level >= 6 Then
                                '明細書がある場合5段目
                                _Level = 5
                            End If

                        ElseIf Sn <= _BeforeSpace Then
                            For sni = 1 To 6
                                If Sn <= _Space(sni) Then
                                    _Level = sni
                                    Exit For
                                End If
                            Next
                        End If

                    End If
                    row = row + extraRows
                End If

                ' A row one level below a detail line (6) is a detail line too.
                If _Level > 6 Then _Level = 6

                ' _Space keeps the indent last seen at each level, which the lookups above compare
                ' against on later rows.
                _Space(_Level) = Sn

                ' A heading at level n increments blockNumbers(n-1), zeroes every deeper counter and
                ' meisai, and becomes the new reference indent. Level 6 only increments meisai, so
                ' detail rows never move _BeforeSpace. For example, levels 1, 2, 6, 6, 2 leave
                ' blockNumbers(1) = 2 and meisai = 0.
                Select Case _Level
                    Case 1
                        blockNumbers(0) = blockNumbers(0) + 1
                        blockNumbers(1) = 0
                        blockNumbers(2) = 0
                        blockNumbers(3) = 0
                        blockNumbers(4) = 0
                        meisai = 0
                        _BeforeSpace = Sn

                    Case 2
                        blockNumbers(1) = blockNumbers(1) + 1
                        blockNumbers(2) = 0
                        blockNumbers(3) = 0
                        blockNumbers(4) = 0
                        meisai = 0
                        _BeforeSpace = Sn

                    Case 3
                        blockNumbers(2) = blockNumbers(2) + 1
                        blockNumbers(3) = 0
                        blockNumbers(4) = 0
                        meisai = 0
                        _BeforeSpace = Sn

                    Case 4
                        blockNumbers(3) = blockNumbers(3) + 1
                        blockNumbers(4) = 0
                        meisai = 0
                        _BeforeSpace = Sn

                    Case 5
                        blockNumbers(4) = blockNumbers(4) + 1
                        meisai = 0
                        _BeforeSpace = Sn

                    Case 6
                        meisai = meisai + 1

                End Select

                If Not _SkipFlg Then
                    ' Header fields come from Hent, and KeihiKubun is the same fixed text for
                    ' every direct-cost record made here.
                    Hs = New KoujiUchiwakeDEntity
                    '処理区分
                    Hs.WorkKubun = Hent.WorkKubun
                    '工事番号
                    Hs.KoujiNumber = Hent.KoujiNumber
                    '書式番号
                    Hs.TypeNumber = Hent.TypeNumber
                    '単価摘要日
                    Hs.TankaTekiyoubi = Hent.TanTekYmd
                    '経費区分
                    Hs.KeihiKubun = "10000000"
                    _directDetail.Add(Hs)

                    ' number is ByRef and is also passed to GetWorkClassItem below, so the record
                    ' numbering runs on across calls.
                    number = number + 1
                    Hs.Number = number
                    ' The counters copied here already include this row's own increment. For
                    ' example, the second detail line under a level-2 block gets MeisaiNumber 2
                    ' along with that block's numbers.
                    Hs.MeisaiNumber = meisai
                    Hs.BlockNumber1 = blockNumbers(0)
                    Hs.BlockNumber2 = blockNumbers(1)
                    Hs.BlockNumber3 = blockNumbers(2)
                    Hs.BlockNumber4 = blockNumbers(3)
                    Hs.BlockNumber5 = blockNumbers(4)
                    Hs.KousyuNumber = GetKindOfConstructionNumber(blockNumbers, meisai)
                    Hs.Meisyo = Tortalix.Standard.CommonFunctions.Substring(meisyoStr, 0, 100)

                    ' When Kk is empty, which is always the case in the second layout, Ts becomes
                    ' Kikaku. Otherwise Kk is Kikaku and Ts moves to Tekiyo1.
                    If Kk.Equals(String.Empty) Then
                        Hs.Kikaku = Ts
                        Hs.Tekiyo1 = String.Empty
                    Else
                        Hs.Kikaku = Kk
                        Hs.Tekiyo1 = Ts
                    End If

                    Hs.Suryo1 = Sr
                    Hs.TaniName = unit
                    Hs.TikuCode = Hent.TikuCode

                    ' Bikou1 holds the code unless it equals the price text, so the same value is
                    ' not stored in both Bikou1 and Bikou2.
                    If Kt = Ty Then
                        Hs.Bikou1 = String.Empty
                    Else
                        Hs.Bikou1 = Ty
                    End If

                    ' Bikou2 rewrites marked price text: the marker becomes 第, all spaces are
                    ' removed, and a suffix names the table. For example, "施 1-99-999" becomes
                    ' "第1-99-999施工単価表". Replace changes every occurrence of the marker, not only
                    ' the first.
                    If Kt.Equals(String.Empty) Then

                        Hs.Bikou2 = Kt

                    ElseIf Kt.Substring(0, 1).Equals("施") Then

                        Dim workStr As String = String.Empty
                        workStr = Replace(Kt, "施", "第")
                        workStr = Replace(workStr, "　", "")
                        workStr = Replace(workStr, " ", "")
                        Hs.Bikou2 = workStr + "施工単価表"

                    ElseIf Kt.Substring(0, 1).Equals("単") Then
                        Dim workStr As String = String.Empty
                        workStr = Replace(Kt, "単", "第")
                        workStr = Replace(workStr, "　", "")  '消しきれてない為
                        workStr = Replace(workStr, " ", "")
                        Hs.Bikou2 = workStr + "単価表"


                        'A0のアルファベットを全角数字に変換してくれるStrsConv関数が、AutoShop事前見積ではじかれる為
                    ElseIf CommonFunctions.MatchingValues(Kt.Substring(0, 1), {"Ａ", "Ｂ", "Ｃ"}) Then

                        ' For Ａ, Ｂ or Ｃ the letter is also kept as a half-width suffix through
                        ' StrConv(vbNarrow), so "Ａ 5" gives "第5A代価表".
                        Dim ZENKAKU_STR As String = Kt.Substring(0, 1)
                        Dim workStr As String = String.Empty
                        workStr = Replace(Kt, ZENKAKU_STR, "第")
                        workStr = Replace(workStr, "　", "")
                        workStr = Replace(workStr, " ", "")

                        Hs.Bikou2 = workStr + StrConv(ZENKAKU_STR, vbNarrow) + "代価表"

                    Else
                        Hs.Bikou2 = Kt
                    End If

                    ' Sub-sheet handling runs only in the first layout. The code, or the price
                    ' text when there is no code, must start with M or 明.
                    If _AiraFlg = 0 Then

                        Dim work_bikou As String

                        If Ty.Equals(String.Empty) Then
                            work_bikou = Kt
                        Else
                            work_bikou = Ty
                        End If

                        If Not work_bikou.Equals(String.Empty) Then

                            If work_bikou.Substring(0, 1).Equals("M") _
                            OrElse work_bikou.Substring(0, 1).Equals("明") Then  '明細

                                ' A 明 reference is rewritten, so "明 3" becomes "第3明細書"; an M code
                                ' is passed on as read.
                                If work_bikou.Substring(0, 1).Equals("明") Then
                                    '明細->第
                                    work_bikou = Replace(work_bikou, "明", "第")
                                    work_bikou = Replace(work_bikou, "　", "")
                                    work_bikou = Replace(work_bikou, " ", "")
                                    work_bikou = String.Concat(work_bikou, "明細書")
                                End If

                                ' A heading below level 6 passes the name, the counters, number
                                ' and the level to GetWorkClassItem together with
                                ' itemPriceSheetStart. A True result switches _npo back to this
                                ' sheet.
                                If _Level < 6 Then
                                    '下層の明細処理を実施
                                    If GetWorkClassItem(itemPriceSheetStart, work_bikou, blockNumbers, number, _Level, meisai) Then
                                        _npo.SetWorksheet(sheet)
                                    End If

                                Else

                                    ' At level 6, Bikou2 is rebuilt from Kt rather than from
                                    ' work_bikou. GetConstructionBreakdown is then called with the
                                    ' code, and _npo is always switched back to this sheet
                                    ' afterwards.
                                    work_bikou = Replace(Kt, "明", "第")
                                    work_bikou = Replace(work_bikou, "　", "")
                                    work_bikou = Replace(work_bikou, " ", "")
                                    Hs.Bikou2 = String.Concat(work_bikou, "明細書")

                                    GetConstructionBreakdown(itemPriceSheetStart, Ty)
                                    _npo.SetWorksheet(sheet)
                                End If
                            End If
                        End If
                    End If

                End If


            Catch ex As Exception
                ' The result stays False after an exception, because True is only ever assigned
                ' right before an Exit Function.
                Logger.WriteError(ex)
            End Try

        End Function
#End Region

    End Class

End Namespace
