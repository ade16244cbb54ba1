' Turns the rows of a direct construction cost breakdown sheet, read through _npo one row per
' call, into KoujiUchiwakeDEntity records added to _directDetail. The first character of each
' row's note column picks the row kind. X and Z rows open a heading. Y rows open a numbered block
' at one of five levels. F to W rows open a detail line, and # rows switch the expense category.
' Uncoded rows add text, quantities or units to the record opened before them, or open a
' first-level block after a heading. Static locals carry the current record, the five block
' counters, the detail counter, the last code, the category and a pending quantity from one call
' to the next, so rows must be passed in sheet order. When a row throws, the record it added is
' removed and its counters and category are put back.
Imports Tortalix.Standard
Imports Tortalix.Standard.BaseClass
Imports Tortalix.Standard.Data
Imports Tortalix.Standard.Logging
Imports NPOI.SS.UserModel
Imports PDFAnalyze
Imports Robin.Common
Imports Robin.PDFImporter.Entities
Imports System.Linq

Namespace Utility

    Partial Public Class PrefectureEngniaringWorksReader

        Implements IDisposable

#Region "詳細画面"

        ''' <summary>
        ''' 請負代金の内訳書　使用可
        ''' </summary>
        ''' <param name="number"></param>
        ''' <param name="sheet"></param>
        ''' <param name="row"></param>
        ''' <param name="columnIndex"></param>
        ''' <returns></returns>
        Private Function GetDetailDirectData(ByRef number As Integer, sheet As Integer, row As Integer, columnIndex As DetailColumnIndex) As Boolean

            ' Stays False on every path that reaches the end, including a row that failed, so only
            ' the direct construction cost header row returns True.
            Dim returnFlg As Boolean = False
            ' The list size before this row is read; the Catch compares against it to tell whether
            ' this row added a record.
            Dim listCount As Integer = _directDetail.Count

            ' The record that continuation rows write into. It lives across calls, so an uncoded
            ' row always edits whatever the last coded row created.
            Static koujiUchiwakeDEntity As KoujiUchiwakeDEntity = Nothing
            ' Hierarchy counters for five block levels. A Y row bumps the counter for its level
            ' and zeroes every deeper one, and X, Z and 本工事費 headings zero all five.
            Static blockNumbers(4) As Integer ' 0:1次,1:2次,2:3次,3:4次,4:5次
            ' Code of the last row that opened or retargeted a record. Uncoded rows branch on it,
            ' so it decides how a following row is read.
            Static kindOfConstructionCode As String = String.Empty
            ' Expense category stamped into KeihiKubun. X, Y and uncoded heading rows set it to
            ' 10000000, and a # row can change it for the F to W detail rows that follow.
            Static kindOfConstructionNumber As String = "10000000"
            Static detailFlg As Integer = 0
            ' Detail line counter within the current block. It is zeroed by each heading or block
            ' row and raised by each F to W row.
            Static meisaiNumber As Integer = 0
            ' Quantity seen on an uncoded row that had no unit. It is held for the next row that
            ' brings a unit, and reset by each new F to W detail row.
            Static pendingQuantity As Double = 0.0#
            ' A row that fails gives back the block counters, expense category and detail counter
            ' it changed, so the rows after it do not follow a record that was dropped.
            Dim lastBlockNumbers() As Integer = CType(blockNumbers.Clone(), Integer())
            ' Clone makes a separate array, so the increments below leave this snapshot untouched
            ' for the Catch.
            Dim lastKindOfConstructionNumber As String = kindOfConstructionNumber
            Dim lastMeisaiNumber As Integer = meisaiNumber
            Try

                Dim wkStr As String = String.Empty

                Dim pdfimporter As New PdfImportCommon
                ' Cleared for every row; only the heading branch below sets it again, so it
                ' describes the row just read.
                _HimokuTekiFlg = False
                Dim hyoushoumei As String = String.Empty
                ' The name can span several cells, so columns 1 to KindOfConstructionMax are
                ' joined into one string before it is compared or stored.
                For cnt = 1 To columnIndex.KindOfConstructionMax
                    hyoushoumei += _npo.GetCellString(row, cnt, True, True)
                Next


                ' The section header itself makes no record; this is the one case that returns
                ' True.
                If hyoushoumei.Equals("＊＊直接工事費＊＊") OrElse hyoushoumei.Equals("直接工事費") Then
                    Return True
                End If
                ' Total and summary rows produce no record and leave every counter and the current
                ' record as they were.
                If MatchingValues(hyoushoumei, New String() {"＊＊純工事費＊＊", "＊＊工場管理費＊＊", "＊＊工場原価＊＊"}) OrElse
                    MatchingValues(hyoushoumei, New String() {"純工事費", "工場管理費", "工場原価"}) Then
                    Return returnFlg
                End If

                Dim noteStr = _npo.GetCellString(row, columnIndex.Note, True, False)
                Dim noteStr2 = _npo.GetCellString(row + 1, columnIndex.Note, True, False)
                ' The first character of the note cell is the row kind code listed below.
                Dim codeStr As String = Substring(noteStr, 0, 1)
                noteStr2 = GetLaborKund(noteStr2)

                '工種コード
                '   X:直接費内訳見出行
                '   S:資材
                '   V:労務費
                '　 Y:単価、単位(幅の関係で先頭に"."が付いているが、小数点の点ではない)
                '　 Z:小計行

                Select Case codeStr
                    Case "X", "Z"
                        ' A Z row whose text after the letter reads as 10 makes no record and
                        ' changes no state. Any other Z row is handled exactly like an X heading.
                        If codeStr = "Z" AndAlso pdfimporter.StringToInteger(Substring(noteStr, 1)) = 10 Then
                            Exit Select
                        End If

                        ' Opens a heading record that sits above all blocks. It gets quantity 1 of
                        ' unit 式 and all five block numbers zero.
                        koujiUchiwakeDEntity = New KoujiUchiwakeDEntity
                        koujiUchiwakeDEntity.WorkKubun = Hent.WorkKubun
                        koujiUchiwakeDEntity.KoujiNumber = Hent.KoujiNumber
                        koujiUchiwakeDEntity.TypeNumber = Hent.TypeNumber
                        koujiUchiwakeDEntity.TankaTekiyoubi = Hent.TanTekYmd
                        ' The entity is added to _directDetail before its fields are set, and the
                        ' static reference keeps pointing at it. Later continuation rows therefore
                        ' fill in the same list item. If anything below throws, the Catch logs it,
                        ' takes the item out of the list again and gives its number back.
                        _directDetail.Add(koujiUchiwakeDEntity)
                        number += 1

                        '新規
                        kindOfConstructionCode = String.Empty

                        kindOfConstructionNumber = String.Empty
                        meisaiNumber = 0
                        koujiUchiwakeDEntity.Number = number
                        koujiUchiwakeDEntity.MeisaiNumber = meisaiNumber

                        blockNumbers(0) = 0
                        blockNumbers(1) = 0
                        blockNumbers(2) = 0
                        blockNumbers(3) = 0
                        blockNumbers(4) = 0

                        koujiUchiwakeDEntity.BlockNumber1 = blockNumbers(0)
                        koujiUchiwakeDEntity.BlockNumber2 = blockNumbers(1)
                        koujiUchiwakeDEntity.BlockNumber3 = blockNumbers(2)
                        koujiUchiwakeDEntity.BlockNumber4 = blockNumbers(3)
                        koujiUchiwakeDEntity.BlockNumber5 = blockNumbers(4)

                        ' With every block counter and the detail counter at zero, this is the
                        ' number for the top-level heading.
                        koujiUchiwakeDEntity.KousyuNumber = GetKindOfConstructionNumber(blockNumbers, meisaiNumber)
                        koujiUchiwakeDEntity.Meisyo = Substring(hyoushoumei, 0, 100)
                        koujiUchiwakeDEntity.Suryo1 = CDbl("1.000")
                        koujiUchiwakeDEntity.Suryo2 = CDbl("0.000")
                        koujiUchiwakeDEntity.TaniName = "式"
                        koujiUchiwakeDEntity.Bikou1 = noteStr
                        koujiUchiwakeDEntity.Bikou2 = noteStr2
                        koujiUchiwakeDEntity.TikuCode = Hent.TikuCode

                        ' For these three headings, when _KagoFlg is 0, the next row's name cells
                        ' are read as the heading's Kikaku. _HimokuTekiFlg then records whether
                        ' the heading carried such extra text.
                        If (hyoushoumei.Equals("＊＊本工事費＊＊") OrElse hyoushoumei.Equals("＊＊附帯工事費＊＊") OrElse hyoushoumei.Equals("＊＊補償工事費＊＊")) And _KagoFlg = 0 Then
                            For cnt = 1 To columnIndex.KindOfConstructionMax
                                koujiUchiwakeDEntity.Kikaku += _npo.GetCellString(row + 1, cnt, False, False)
                            Next
                            If koujiUchiwakeDEntity.Kikaku.Equals(String.Empty) = False OrElse koujiUchiwakeDEntity.Tekiyo1.Equals(String.Empty) = False Then
                                _HimokuTekiFlg = True
                            End If
                        End If

                        '新規
                        kindOfConstructionCode = "X"

                        ' Resets the category, so a # setting from an earlier section does not
                        ' carry into this heading's detail rows.
                        kindOfConstructionNumber = "10000000"
                        koujiUchiwakeDEntity.KeihiKubun = kindOfConstructionNumber
                    Case "Y"
                        ' Opens a block record. Its depth comes from the note text, and its detail
                        ' counter starts again at zero.
                        koujiUchiwakeDEntity = New KoujiUchiwakeDEntity
                        koujiUchiwakeDEntity.WorkKubun = Hent.WorkKubun
                        koujiUchiwakeDEntity.KoujiNumber = Hent.KoujiNumber
                        koujiUchiwakeDEntity.TypeNumber = Hent.TypeNumber
                        koujiUchiwakeDEntity.TankaTekiyoubi = Hent.TanTekYmd
                        _directDetail.Add(koujiUchiwakeDEntity)
                        number += 1

                        '新規
                        kindOfConstructionCode = String.Empty

                        kindOfConstructionNumber = String.Empty
                        meisaiNumber = 0
                        koujiUchiwakeDEntity.Number = number
                        koujiUchiwakeDEntity.MeisaiNumber = meisaiNumber

                        ' Worked example: counters {2,3,1,0,0} and level 2 give {2,4,0,0,0}. A
                        ' level outside 1 to 5 leaves the counters as they are, so the record
                        ' shares numbers with the block before it.
                        Dim level As Integer = GetKindOfConstructionLevel(1, noteStr)

                        Select Case level
                            Case 1
                                blockNumbers(0) += 1
                                blockNumbers(1) = 0
                                blockNumbers(2) = 0
                                blockNumbers(3) = 0
                                blockNumbers(4) = 0
                            Case 2
                                blockNumbers(1) += 1
                                blockNumbers(2) = 0
                                blockNumbers(3) = 0
                                blockNumbers(4) = 0
                            Case 3
                                blockNumbers(2) += 1
                                blockNumbers(3) = 0
                                blockNumbers(4) = 0
                            Case 4
                                blockNumbers(3) += 1
                                blockNumbers(4) = 0
                            Case 5
                                blockNumbers(4) += 1
                        End Select

                        koujiUchiwakeDEntity.BlockNumber1 = blockNumbers(0)
                        koujiUchiwakeDEntity.BlockNumber2 = blockNumbers(1)
                        koujiUchiwakeDEntity.BlockNumber3 = blockNumbers(2)
                        koujiUchiwakeDEntity.BlockNumber4 = blockNumbers(3)
                        koujiUchiwakeDEntity.BlockNumber5 = blockNumbers(4)

                        koujiUchiwakeDEntity.KousyuNumber = GetKindOfConstructionNumber(blockNumbers, meisaiNumber)
                        koujiUchiwakeDEntity.Meisyo = Substring(hyoushoumei, 0, 100)


                        '工事の規格にあたる部分の取得
                        For cnt = 1 To columnIndex.KindOfConstructionMax
                            ' The name cells of the row below hold the block's specification text;
                            ' they are joined and then cut to 100 characters.
                            koujiUchiwakeDEntity.Kikaku += _npo.GetCellString(row + 1, cnt, True, False)
                        Next

                        koujiUchiwakeDEntity.Kikaku = Substring(koujiUchiwakeDEntity.Kikaku, 0, 100)

                        Dim unit As String = String.Empty
                        Dim unitQuantity As String = String.Empty
                        ' The unit may be printed on this row or on one of the three rows below
                        ' it. The first of the four rows with a unit supplies both unit and
                        ' quantity.
                        If _npo.GetCellString(row, columnIndex.Unit, True, True).Equals(String.Empty) = False Then
                            unit = StrConv(_npo.GetCellString(row, columnIndex.Unit, True, False), VbStrConv.Wide)
                            unitQuantity = _npo.GetCellString(row, columnIndex.Quantity, True, True)
                        ElseIf _npo.GetCellString(row + 1, columnIndex.Unit, True, True).Equals(String.Empty) = False Then
                            unit = StrConv(_npo.GetCellString(row + 1, columnIndex.Unit, True, False), VbStrConv.Wide)
                            unitQuantity = _npo.GetCellString(row + 1, columnIndex.Quantity, True, True)
                            ' When the unit is one row down and this row had no name, the text
                            ' from that row is the name rather than the specification.
                            If koujiUchiwakeDEntity.Meisyo.Equals(String.Empty) Then
                                koujiUchiwakeDEntity.Meisyo = koujiUchiwakeDEntity.Kikaku
                                koujiUchiwakeDEntity.Kikaku = ""
                            End If
                            row += 1
                        ElseIf _npo.GetCellString(row + 2, columnIndex.Unit, True, True).Equals(String.Empty) = False Then
                            unit = StrConv(_npo.GetCellString(row + 2, columnIndex.Unit, True, False), VbStrConv.Wide)
                            unitQuantity = _npo.GetCellString(row + 2, columnIndex.Quantity, True, True)
                            row += 2
                        ElseIf _npo.GetCellString(row + 3, columnIndex.Unit, True, True).Equals(String.Empty) = False Then
                            unit = StrConv(_npo.GetCellString(row + 3, columnIndex.Unit, True, False), VbStrConv.Wide)
                            unitQuantity = _npo.GetCellString(row + 3, columnIndex.Quantity, True, True)
                            row += 3
                        End If

                        ' No unit in any of the four rows means a lump sum, so 式 is used.
                        If unit.Equals(String.Empty) Then
                            unit = "式"
                        End If
                        koujiUchiwakeDEntity.TaniName = unit

                        ' Pattern Six of DeleteUnnecessaryCharacter cleans the quantity text, and
                        ' an empty result is read as a quantity of 1.
                        unitQuantity = pdfimporter.DeleteUnnecessaryCharacter(unitQuantity, PdfImportCommon.DeleteCharacterPattern.Six)

                        If unitQuantity.Equals(String.Empty) Then
                            unitQuantity = "1.000"
                        End If

                        ' A quantity that is not a number after cleanup throws here, and the Catch
                        ' drops this entity.
                        Dim qDecimal As Decimal = Convert.ToDecimal(unitQuantity)

                        koujiUchiwakeDEntity.Suryo1 = Convert.ToDouble(unitQuantity)
                        koujiUchiwakeDEntity.Suryo2 = CDbl("0.000")

                        ' Only the first nine characters of the note are kept as the code.
                        koujiUchiwakeDEntity.Bikou1 = Substring(noteStr, 0, 9)
                        koujiUchiwakeDEntity.Bikou2 = noteStr2
                        koujiUchiwakeDEntity.TikuCode = Hent.TikuCode

                        '新規
                        kindOfConstructionCode = codeStr

                        ' The code is now Y, so the next uncoded row is read as this block's unit
                        ' cost row.
                        kindOfConstructionNumber = "10000000"
                        koujiUchiwakeDEntity.KeihiKubun = kindOfConstructionNumber
                    Case "F", "M", "R", "S", "T", "V", "W"
                        ' Opens a detail line under the current block. It takes the block counters
                        ' as they stand and the next detail counter, so no counter is reset here.
                        koujiUchiwakeDEntity = New KoujiUchiwakeDEntity
                        koujiUchiwakeDEntity.WorkKubun = Hent.WorkKubun
                        koujiUchiwakeDEntity.KoujiNumber = Hent.KoujiNumber
                        koujiUchiwakeDEntity.TypeNumber = Hent.TypeNumber
                        koujiUchiwakeDEntity.TankaTekiyoubi = Hent.TanTekYmd
                        _directDetail.Add(koujiUchiwakeDEntity)
                        number += 1

                        '新規
                        kindOfConstructionCode = String.Empty

                        ' Worked example: after a Y block with counters {1,2,0,0,0}, three S rows
                        ' get detail numbers 1, 2 and 3, all with those block numbers.
                        meisaiNumber += 1
                        koujiUchiwakeDEntity.Number = number
                        koujiUchiwakeDEntity.MeisaiNumber = meisaiNumber

                        koujiUchiwakeDEntity.BlockNumber1 = blockNumbers(0)
                        koujiUchiwakeDEntity.BlockNumber2 = blockNumbers(1)
                        koujiUchiwakeDEntity.BlockNumber3 = blockNumbers(2)
                        koujiUchiwakeDEntity.BlockNumber4 = blockNumbers(3)
                        koujiUchiwakeDEntity.BlockNumber5 = blockNumbers(4)

                        koujiUchiwakeDEntity.KousyuNumber = GetKindOfConstructionNumber(blockNumbers, meisaiNumber)
                        koujiUchiwakeDEntity.Meisyo = Substring(hyoushoumei, 0, 100)
                        koujiUchiwakeDEntity.KeijyoRitsu = 1.0#
                        koujiUchiwakeDEntity.Roumu = 1.0#
                        ' Takes the category last set by a heading, block or # row.
                        koujiUchiwakeDEntity.KeihiKubun = kindOfConstructionNumber
                        koujiUchiwakeDEntity.TikuCode = Hent.TikuCode

                        ' For S and V rows the note column is scanned downward to gather a formula
                        ' and a construction table number. The scan starts at this row and ends at
                        ' the first row whose unit cell is filled, at a token ending in 号表, or at
                        ' the last sheet row.
                        If MatchingValues(codeStr, New String() {"S", "V"}) Then
                            Dim bikouCode As String = Substring(noteStr, 0, 6).Trim()
                            Dim sekouNumber As String = String.Empty
                            Dim formulaStr As String = String.Empty
                            Dim formulaFlg As Boolean = False
                            Dim readRow As Integer = row
                            Do
                                ' Only the first space-separated token of the note cell is used.
                                wkStr = Trim(Split(_npo.GetCellString(readRow, columnIndex.Note, True, False), " ")(0))
                                ' Once a token with = has been seen, every later token before the
                                ' stop is appended, so a formula that wraps over rows is kept
                                ' whole.
                                If wkStr.Contains("=") Then
                                    formulaStr += wkStr
                                    formulaFlg = True
                                Else
                                    ' Worked example: the token "12-345号表" gives its last eight
                                    ' characters "12-345号表", then "12-345", then "12345", stored
                                    ' below as 施工12345号.
                                    If Substring(wkStr, wkStr.Length - 2).Equals("号表") Then
                                        sekouNumber = Substring(wkStr, wkStr.Length - 8)
                                        sekouNumber = Substring(sekouNumber, 0, 6).Replace("-", String.Empty)
                                        Exit Do
                                    End If
                                    If formulaFlg Then
                                        formulaStr += wkStr
                                    End If
                                End If
                                ' The unit cell is checked after the note, so a unit on this same
                                ' row ends the scan after one row.
                                If _npo.GetCellString(readRow, columnIndex.Unit, True, False).Equals(String.Empty) = False Then
                                    Exit Do
                                End If
                                readRow += 1
                            Loop While readRow <= _npo.LastRowNum

                            ' The first six note characters, trimmed, are the code for S and V
                            ' rows; other detail codes keep nine.
                            koujiUchiwakeDEntity.Bikou1 = bikouCode
                            If sekouNumber.Equals(String.Empty) = False Then
                                koujiUchiwakeDEntity.Bikou2 = String.Format("施工{0}号", sekouNumber)
                            End If
                            koujiUchiwakeDEntity.Bikou3 = formulaStr
                        Else
                            koujiUchiwakeDEntity.Bikou1 = Substring(noteStr, 0, 9)
                        End If

                        '新規
                        kindOfConstructionCode = codeStr

                        koujiUchiwakeDEntity.KeihiKubun = kindOfConstructionNumber
                        ' A new detail line starts without any quantity held from the line before.
                        pendingQuantity = 0.0#
                        detailFlg = 1
                    Case "#"
                        ' The text after # selects the expense category used by the following
                        ' detail rows.
                        wkStr = Substring(_npo.GetCellString(row, columnIndex.Note, True, False), 1)
                        ' Worked example: #30 sets 44000000, and every F to W row after it gets
                        ' that KeihiKubun until a heading, block or other # row changes it.
                        Select Case pdfimporter.StringToInteger(wkStr)
                            Case 20
                                kindOfConstructionNumber = "65000101"
                            Case 30
                                kindOfConstructionNumber = "44000000"
                            Case 40
                                kindOfConstructionNumber = "41110000"
                            Case 41
                                kindOfConstructionNumber = "42111000"
                            Case 42
                                kindOfConstructionNumber = "20000000"
                            Case 43
                                kindOfConstructionNumber = "20000000"
                            Case 46
                                kindOfConstructionNumber = "43111100"
                            Case 47     '中工事現場（機）電力量
                                kindOfConstructionNumber = "43111100"
                            Case 48     '中工事現場（機）水道使用料
                                kindOfConstructionNumber = "43111100"
                            ' 44, 45 and any unlisted number leave the category as it was.
                            Case 44

                            Case 45

                            Case Else

                        End Select
                        '新規
                        kindOfConstructionCode = codeStr
                    Case Else
                        ' An uncoded 本工事費 row opens a heading just like an X row, with counters
                        ' zeroed and code X.
                        If hyoushoumei.Equals("本工事費") Then
                            koujiUchiwakeDEntity = New KoujiUchiwakeDEntity
                            koujiUchiwakeDEntity.WorkKubun = Hent.WorkKubun
                            koujiUchiwakeDEntity.KoujiNumber = Hent.KoujiNumber
                            koujiUchiwakeDEntity.TypeNumber = Hent.TypeNumber
                            koujiUchiwakeDEntity.TankaTekiyoubi = Hent.TanTekYmd
                            _directDetail.Add(koujiUchiwakeDEntity)
                            number += 1

                            '新規
                            kindOfConstructionCode = String.Empty

                            kindOfConstructionNumber = String.Empty
                            meisaiNumber = 0
                            koujiUchiwakeDEntity.Number = number
                            koujiUchiwakeDEntity.MeisaiNumber = meisaiNumber

                            blockNumbers(0) = 0
                            blockNumbers(1) = 0
                            blockNumbers(2) = 0
                            blockNumbers(3) = 0
                            blockNumbers(4) = 0

                            koujiUchiwakeDEntity.BlockNumber1 = blockNumbers(0)
                            koujiUchiwakeDEntity.BlockNumber2 = blockNumbers(1)
                            koujiUchiwakeDEntity.BlockNumber3 = blockNumbers(2)
                            koujiUchiwakeDEntity.BlockNumber4 = blockNumbers(3)
                            koujiUchiwakeDEntity.BlockNumber5 = blockNumbers(4)

                            koujiUchiwakeDEntity.KousyuNumber = GetKindOfConstructionNumber(blockNumbers, meisaiNumber)
                            koujiUchiwakeDEntity.Meisyo = Substring(hyoushoumei, 0, 100)
                            koujiUchiwakeDEntity.Suryo1 = CDbl("1.000")
                            koujiUchiwakeDEntity.Suryo2 = CDbl("0.000")
                            koujiUchiwakeDEntity.TaniName = "式"
                            koujiUchiwakeDEntity.Bikou1 = noteStr
                            koujiUchiwakeDEntity.TikuCode = Hent.TikuCode

                            '新規
                            kindOfConstructionCode = "X"

                            kindOfConstructionNumber = "10000000"
                            koujiUchiwakeDEntity.KeihiKubun = kindOfConstructionNumber
                        ElseIf MatchingValues(kindOfConstructionCode, New String() {"F", "R", "S", "T", "V", "W"}) Then        'F:請負工事費    R:見積                  S:直工資材費       T:複合工事材料費   V:労務費          
                            ' Quantity column text after cleanup; it can be replaced below by a
                            ' number taken from the end of the name text.
                            Dim kind0 As String = pdfimporter.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity, False, True), PdfImportCommon.DeleteCharacterPattern.Six)
                            If hyoushoumei.Equals(String.Empty) = False Then
                                ' The first text row fills the specification. Later rows are
                                ' appended to Tekiyo1, joined by one space, and numeric-only text
                                ' is skipped.
                                If koujiUchiwakeDEntity.Kikaku.Equals(String.Empty) Then
                                    If IsNumeric(hyoushoumei) = False Then
                                        koujiUchiwakeDEntity.Kikaku = hyoushoumei
                                    End If
                                Else
                                    If koujiUchiwakeDEntity.Tekiyo1.Equals(String.Empty) = False Then
                                        koujiUchiwakeDEntity.Tekiyo1 += Space(1)
                                    End If
                                    If IsNumeric(hyoushoumei) = False Then
                                        If kind0.Equals(String.Empty) Then
                                            ' With the quantity column empty, a last name cell of
                                            ' more than two space-separated tokens is taken to end
                                            ' with the quantity. That token is cut from the end of
                                            ' the text before appending and also serves as the
                                            ' quantity below. If it is not numeric, the text is
                                            ' not appended.
                                            Dim cntLabor = Split(_npo.GetCellString(row, columnIndex.KindOfConstructionMax, False, False), " ").Count
                                            If cntLabor > 2 Then
                                                kind0 = Split(_npo.GetCellString(row, columnIndex.KindOfConstructionMax, True, False), " ")(cntLabor - 1)
                                                If IsNumeric(kind0) Then
                                                    koujiUchiwakeDEntity.Tekiyo1 += Left(hyoushoumei, hyoushoumei.Length - kind0.Length)
                                                End If
                                            Else
                                                koujiUchiwakeDEntity.Tekiyo1 += hyoushoumei
                                            End If
                                        Else
                                            koujiUchiwakeDEntity.Tekiyo1 += hyoushoumei
                                        End If
                                    End If
                                End If
                            End If
                            '北海道用
                            wkStr = pdfimporter.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity, False, True), PdfImportCommon.DeleteCharacterPattern.Six)

                            ' The cleaned quantity column is the same as kind0 before the name
                            ' fallback, so this only takes effect when kind0 was taken from the
                            ' name cell.
                            If wkStr.Equals(String.Empty) Then
                                wkStr = kind0
                            End If

                            Dim workQuantity As Decimal = pdfimporter.NullValueToDouble(wkStr)
                            Dim workUnit As String = _npo.GetCellString(row, columnIndex.Unit, True, False)

                            ' Worked example: a row with 2.5 and no unit stores 2.5 in both
                            ' quantities with unit ＊. A next row with 4 and m then gives Suryo1
                            ' 2.5, Suryo2 4 and unit ｍ.
                            If wkStr.Equals(String.Empty) = False And workUnit.Equals(String.Empty) = False Then
                                If pendingQuantity > 0.0# Then
                                    koujiUchiwakeDEntity.Suryo1 = pendingQuantity
                                    koujiUchiwakeDEntity.Suryo2 = workQuantity
                                Else
                                    koujiUchiwakeDEntity.Suryo1 = workQuantity
                                    koujiUchiwakeDEntity.Suryo2 = pendingQuantity
                                End If
                                koujiUchiwakeDEntity.TaniName = StrConv(workUnit, VbStrConv.Wide)
                            ElseIf (wkStr.Equals(String.Empty) = False And workUnit.Equals(String.Empty)) Then
                                ' Because pendingQuantity is set to this row's value just before,
                                ' both quantity fields get the same number on this path.
                                pendingQuantity = workQuantity
                                If pendingQuantity > 0.0# Then
                                    koujiUchiwakeDEntity.Suryo1 = pendingQuantity
                                    koujiUchiwakeDEntity.Suryo2 = workQuantity
                                Else
                                    koujiUchiwakeDEntity.Suryo1 = workQuantity
                                    koujiUchiwakeDEntity.Suryo2 = pendingQuantity
                                End If
                                koujiUchiwakeDEntity.TaniName = "＊"
                            ElseIf (workUnit.Equals(String.Empty) = False) AndAlso (wkStr.Equals(String.Empty)) Then
                                ' 2019/05/31 単位には数量がつくのが
                                ' かなり高い確率なので、該当単位の前にある数量を 
                                ' 拾ってみます。 
                                wkStr = pdfimporter.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity - 1, False, True), PdfImportCommon.DeleteCharacterPattern.Six)
                                ' A unit with no quantity beside it takes the quantity from the
                                ' column left of the quantity column. The unit here is kept as
                                ' read, not widened.
                                workQuantity = pdfimporter.NullValueToDouble(wkStr)
                                If pendingQuantity > 0.0# Then
                                    koujiUchiwakeDEntity.Suryo1 = pendingQuantity
                                    koujiUchiwakeDEntity.Suryo2 = workQuantity
                                Else
                                    koujiUchiwakeDEntity.Suryo1 = workQuantity
                                    koujiUchiwakeDEntity.Suryo2 = pendingQuantity
                                End If
                                koujiUchiwakeDEntity.TaniName = workUnit
                            End If

                        ElseIf kindOfConstructionCode.Equals("Y") Then      '単価、単位
                            ' On the row after a Y block, the quantity column holds the unit cost,
                            ' and the note column names where the breakdown is.
                            wkStr = pdfimporter.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity, False, True), PdfImportCommon.DeleteCharacterPattern.Six)
                            Dim unitCost As Decimal = pdfimporter.NullValueToDouble(wkStr)
                            Dim workUnit As String = _npo.GetCellString(row, columnIndex.Unit, True, False)
                            If unitCost > 0 Then
                                Dim workName As String = _npo.GetCellString(row, columnIndex.Note, False, True)
                                ' A cost of exactly 1 hands the name, the block counters and the
                                ' record number to GetWorkClassItem, starting from
                                ' _WorkClassStart.
                                If unitCost.Equals(1D) Then
                                    GetWorkClassItem(_WorkClassStart, workName, blockNumbers, number)
                                    ' The reader is set back to the given sheet so the caller's
                                    ' next rows are read from this sheet.
                                    _npo.SetWorksheet(sheet)
                                ElseIf InStr(workName, "工種明細") > 0 Then
                                    koujiUchiwakeDEntity.Suryo1 = unitCost
                                    koujiUchiwakeDEntity.Suryo2 = Nothing
                                    koujiUchiwakeDEntity.TaniName = StrConv(workUnit, VbStrConv.Wide)
                                    ' Marks this block record with work type number 6 in place of
                                    ' the number built from the counters.
                                    koujiUchiwakeDEntity.KousyuNumber = 6
                                    koujiUchiwakeDEntity.KeijyoRitsu = 1.0#
                                    koujiUchiwakeDEntity.Roumu = 1.0#
                                    koujiUchiwakeDEntity.KeihiKubun = kindOfConstructionNumber
                                    koujiUchiwakeDEntity.TikuCode = Hent.TikuCode
                                    Dim code = String.Empty

                                    ' A name shorter than eight characters gives a shorter code.
                                    code = Substring(workName, 4, 4)
                                    ' Worked example: the name "ABCDEFGH" gives code EFGH and
                                    ' Bikou1 MEFGH.
                                    koujiUchiwakeDEntity.Bikou1 = "M" & code
                                    ' The whole name except its last character is kept as the
                                    ' second note.
                                    koujiUchiwakeDEntity.Bikou2 = workName.Substring(0, workName.Length - 1)
                                    GetWorkClassBreakdown(_WorkClassStart, workName, koujiUchiwakeDEntity.Meisyo)
                                    _npo.SetWorksheet(sheet)
                                Else
                                    ' The exception goes to the Catch below. No record was added
                                    ' on this path, so nothing is removed and this row is only
                                    ' logged and skipped.
                                    Logger.WriteInformation("未実装の処理を通過しました。2")
                                    Throw New Exception("未実装の処理を通過しました。2")
                                End If
                            End If
                        Else
                            wkStr = _npo.GetCellString(row, columnIndex.Quantity, True, False)
                            Dim workAmount As Decimal = pdfimporter.NullValueToDouble(wkStr)
                            Dim workUnit As String = _npo.GetCellString(row, columnIndex.Unit, True, False)
                            Dim workName As String = _npo.GetCellString(row, columnIndex.Note, True, False)
                            ' Only the first name-only row after a heading opens a first-level
                            ' block. The code is then set to this row's note code, which is never
                            ' X here, so a second plain row is ignored.
                            If workUnit.Equals(String.Empty) AndAlso
                               wkStr.Equals(String.Empty) AndAlso
                               hyoushoumei.Equals(String.Empty) = False AndAlso
                               kindOfConstructionCode.Equals("X") Then
                                '新規データ
                                koujiUchiwakeDEntity = New KoujiUchiwakeDEntity
                                koujiUchiwakeDEntity.WorkKubun = Hent.WorkKubun
                                koujiUchiwakeDEntity.KoujiNumber = Hent.KoujiNumber
                                koujiUchiwakeDEntity.TypeNumber = Hent.TypeNumber
                                koujiUchiwakeDEntity.TankaTekiyoubi = Hent.TanTekYmd
                                _directDetail.Add(koujiUchiwakeDEntity)
                                number += 1

                                '新規
                                kindOfConstructionCode = String.Empty

                                kindOfConstructionNumber = String.Empty
                                meisaiNumber = 0
                                koujiUchiwakeDEntity.Number = number
                                koujiUchiwakeDEntity.MeisaiNumber = meisaiNumber

                                ' Worked example: after a heading with counters at zero, this row
                                ' becomes block {1,0,0,0,0}, and the next one opened this way
                                ' becomes {2,0,0,0,0}.
                                blockNumbers(0) += 1
                                blockNumbers(1) = 0
                                blockNumbers(2) = 0
                                blockNumbers(3) = 0
                                blockNumbers(4) = 0

                                koujiUchiwakeDEntity.BlockNumber1 = blockNumbers(0)
                                koujiUchiwakeDEntity.BlockNumber2 = blockNumbers(1)
                                koujiUchiwakeDEntity.BlockNumber3 = blockNumbers(2)
                                koujiUchiwakeDEntity.BlockNumber4 = blockNumbers(3)
                                koujiUchiwakeDEntity.BlockNumber5 = blockNumbers(4)

                                koujiUchiwakeDEntity.KousyuNumber = GetKindOfConstructionNumber(blockNumbers, meisaiNumber)
                                koujiUchiwakeDEntity.Meisyo = Substring(hyoushoumei, 0, 100)
                                koujiUchiwakeDEntity.Suryo1 = CDbl("1.000")
                                koujiUchiwakeDEntity.Suryo2 = CDbl("0.000")
                                koujiUchiwakeDEntity.TaniName = "式"
                                koujiUchiwakeDEntity.Bikou1 = noteStr
                                koujiUchiwakeDEntity.TikuCode = Hent.TikuCode

                                '新規
                                kindOfConstructionCode = codeStr

                                ' Each new first-level block starts again from the default
                                ' category.
                                kindOfConstructionNumber = "10000000"
                                koujiUchiwakeDEntity.KeihiKubun = kindOfConstructionNumber
                            End If
                        End If
                End Select

            Catch ex As Exception
                ' The error is only logged; the caller gets False and goes on to the next row.
                Logger.WriteError(ex)
                ' An entity this row added is not kept half filled, and its number is given back.
                DropUnfinishedRecord(_directDetail, listCount, number)
                ' Counters, category and detail number return to their values before this row, so
                ' the next record numbers follow the last record kept.
                lastBlockNumbers.CopyTo(blockNumbers, 0)
                kindOfConstructionNumber = lastKindOfConstructionNumber
                meisaiNumber = lastMeisaiNumber
            End Try

            ' False here also covers rows that made records, so the return value tells only
            ' whether the row was the section header.
            Return returnFlg

        End Function

        ''' <summary>
        ''' Takes out the record that a row read added to list after it held listCount records, when
        ''' the read failed, so none is kept half filled, and gives its number back.
        ''' </summary>
        Private Sub DropUnfinishedRecord(Of T)(list As List(Of T), listCount As Integer, ByRef number As Integer)
            ' Worked example: listCount 12 with 13 items removes the item at index 12 and turns
            ' number 13 back into 12. A list that did not grow is left as it is.
            If list.Count > listCount Then
                list.RemoveAt(list.Count - 1)
                number -= 1
            End If
        End Sub

#End Region


    End Class

End Namespace
