' Turns worksheet rows read through _npo into KoujiUchiwakeKEntity records appended to
' _commonTemporary, one row per call of GetDetailTemporaryData, and fills a WorkClassColumnIndex
' from a header area. GetDetailTemporaryData decides from the first character of the row's note
' cell whether the row opens a block, opens a sub-block, adds a detail record, sets the expense
' code or adds to the current record. Static locals carry the current record, the five block
' counters, the expense code and any held quantity from one call to the next on the same reader,
' so rows must be given in sheet order. GetWorkClassColumnIndex is independent of that state and
' only records column positions.
Imports Robin.PDFImporter.Entities
Imports Tortalix.Standard
Imports Tortalix.Standard.Controls
Imports Tortalix.Standard.Logging
Imports NPOI.SS.UserModel

Namespace Utility
Partial Public Class PrefectureEngniaringWorksReader
    Implements IDisposable


    ''' <summary>
    ''' Handles one row. Records are appended to _commonTemporary and number rises by one for each
    ''' record added. It returns True only for the total and heading rows skipped near the top;
    ''' every other path, including a caught error, returns False. sheet is used only to reselect
    ''' the worksheet after helper calls.
    ''' </summary>
    Private Function GetDetailTemporaryData(ByRef number As Integer, ByVal sheet As Integer, ByVal row As Integer, ByVal columnIndex As DetailColumnIndex) As Boolean


        '単価行か？
        Dim result As Boolean = False
        ' Count before this row, so the Catch knows which records, if any, this call appended.
        Dim listCount As Integer = _commonTemporary.Count

        ' The record that later continuation rows and quantity rows write into. It stays set
        ' between calls until the next block, sub-block or detail row replaces it.
        Static KoujiUchiwakeK0 As KoujiUchiwakeKEntity = Nothing

        ' Block counters for levels 1 to 5. They are copied into BlockNumber1 to BlockNumber5 of
        ' each new record, and a higher level resets the levels below it.
        Static idx(4) As Integer
        Static item As String = String.Empty
        ' Expense code given to records. X, Y and cost-name rows set it, and "#" rows overwrite it
        ' for the detail rows that follow.
        Static keihiKubun As String = "10110000"
        Static KousyuNumber As Integer = 0
        '明細番号
        Static meisaiNumber As Integer = 0
        Static pendingQuantity As Double = 0
        ' Set on each X or Z row and kept for the Y rows of that block, where it chooses
        ' "10000000" over "10110000".
        Static renshoFlag As Boolean = False
        ' A row that fails gives back the block counters, expense code and detail counter it
        ' changed, so the rows after it do not follow a record that was dropped.
        Dim lastIdx() As Integer = CType(idx.Clone(), Integer())
        Dim lastKeihiKubun As String = keihiKubun
        Dim lastMeisaiNumber As Integer = meisaiNumber

        Try

            Dim pc As New PdfImportCommon
            Dim kousyuname As String = String.Empty
            Dim ws As String
            Dim workClass As String = String.Empty

            Dim s As String = String.Empty
            ' The name text of the row is all cells from column 1 to KindOfConstructionMax joined
            ' together. The block headings and the heading and total checks below are matched
            ' against it.
            For loop1 As Integer = 1 To columnIndex.KindOfConstructionMax
                s = s & _npo.GetCellString(row, loop1, True, True)
            Next loop1

            ' Heading and total rows return True before any static state changes, so they leave no
            ' record and no counter change.
            If s.Equals("現場環境") Then
                Return True
            End If

            If s.Equals("＊＊共通仮設費計＊＊") OrElse s.Equals("共通仮設費") Then
                Return True

            End If

            If CommonFunctions.MatchingValues(s, "共通仮設費（", "率分）") Then
                Return True
            End If

            ' A row that passes both checks adds nothing and returns False.
            If CommonFunctions.MatchingValues(s, "＊＊純工事費＊＊", "＊＊工場管理費＊＊", "＊＊工場原価＊＊") AndAlso _
                CommonFunctions.MatchingValues(s, "純工事費", "工場管理費", "工場原価") Then
                Exit Try
            End If
            '項目ブロック
            Dim note As String = _npo.GetCellString(row, columnIndex.Note, True, False)
            ' The first character of the note selects the row kind: X/Z block, Y sub-block, detail
            ' letter, "#" expense code, or anything else as a continuation row.
            Dim nword As String = CommonFunctions.Substring(note, 0, 1)
            Select Case nword
                Case "X", "Z"
                    If CommonFunctions.MatchingValues(s, "事業損失防止費", "事業損失施設防止費", "事業損失防止施設費") Then
                        renshoFlag = True
                    Else
                        renshoFlag = False
                    End If
                    ' A Z row whose note converts to 10 from position 1 onward creates no record,
                    ' but renshoFlag has already been updated for the rows after it.
                    If nword = "Z" AndAlso pc.StringToInteger(CommonFunctions.Substring(note, 1)) = 10 Then
                        Exit Select
                    End If
                    KoujiUchiwakeK0 = New KoujiUchiwakeKEntity
                    KoujiUchiwakeK0.WorkKubun = Hent.WorkKubun                  '工事区分
                    KoujiUchiwakeK0.KoujiNumber = Hent.KoujiNumber              '工事番号
                    KoujiUchiwakeK0.TypeNumber = Hent.TypeNumber                '種別番号
                    KoujiUchiwakeK0.TankaTekiyoubi = Hent.TanTekYmd            '単価適用日
                    _commonTemporary.Add(KoujiUchiwakeK0)
                    number += 1
                    item = String.Empty
                    keihiKubun = String.Empty
                    meisaiNumber = 0
                    kousyuname = s


                    KoujiUchiwakeK0.Number = number '番号
                    KoujiUchiwakeK0.MeisaiNumber = meisaiNumber '明細番号
                    ' A new top-level block. For example, counters (2,3,1,0,0) become (3,0,0,0,0).
                    idx(0) += 1
                    idx(1) = 0
                    idx(2) = 0
                    idx(3) = 0
                    idx(4) = 0

                    KoujiUchiwakeK0.BlockNumber1 = idx(0)
                    KoujiUchiwakeK0.BlockNumber2 = idx(1)
                    KoujiUchiwakeK0.BlockNumber3 = idx(2)
                    KoujiUchiwakeK0.BlockNumber4 = idx(3)
                    KoujiUchiwakeK0.BlockNumber5 = idx(4)
                    ' meisaiNumber is 0 here, so the number is computed for the block row itself
                    ' and not for a detail.
                    KoujiUchiwakeK0.KousyuNumber = GetKindOfConstructionNumber(idx, meisaiNumber) '工種No.
                    KoujiUchiwakeK0.Meisyo = CommonFunctions.Substring(s, 0, 100)
                    ' Block rows always get quantity 1 and unit "式" regardless of the sheet.
                    KoujiUchiwakeK0.Suryo1 = "1.000"    '数量１
                    KoujiUchiwakeK0.Suryo2 = "0.000"    ' 数量２
                    KoujiUchiwakeK0.TaniName = "式"
                    KoujiUchiwakeK0.Bikou1 = note
                    KoujiUchiwakeK0.TikuCode = Hent.TikuCode

                    ' item "X" is in neither the detail list nor "Y". Continuation rows of this
                    ' block therefore reach the last Else branch, where a cost-name row opens a
                    ' new top-level block.
                    item = "X"
                    If renshoFlag Then
                        keihiKubun = "10000000"
                    Else
                        keihiKubun = "10110000"
                    End If
                    KoujiUchiwakeK0.KeihiKubun = keihiKubun

                Case "Y"

                    KoujiUchiwakeK0 = New KoujiUchiwakeKEntity
                    KoujiUchiwakeK0.WorkKubun = Hent.WorkKubun                  '工事区分
                    KoujiUchiwakeK0.KoujiNumber = Hent.KoujiNumber              '工事番号
                    KoujiUchiwakeK0.TypeNumber = Hent.TypeNumber                '種別番号
                    KoujiUchiwakeK0.TankaTekiyoubi = Hent.TanTekYmd            '単価適用日
                    _commonTemporary.Add(KoujiUchiwakeK0)
                    number += 1
                    item = String.Empty
                    keihiKubun = String.Empty
                    meisaiNumber = 0

                    KoujiUchiwakeK0.Number = number '番号
                    KoujiUchiwakeK0.MeisaiNumber = meisaiNumber '明細番号

                    ' Only levels 2 to 5 move the counters. Any other level leaves idx as it is,
                    ' so the record repeats the previous block numbers. For example, level 3 turns
                    ' (1,2,0,0,0) into (1,2,1,0,0).
                    Dim indexLevel As Integer = GetKindOfConstructionLevel(2, note)      '工種階層No.
                    Select Case indexLevel
                        Case 2
                            idx(1) += 1
                            idx(2) = 0
                            idx(3) = 0
                            idx(4) = 0
                        Case 3
                            idx(2) += 1
                            idx(3) = 0
                            idx(4) = 0
                        Case 4
                            idx(3) += 1
                            idx(4) = 0
                        Case 5
                            idx(4) += 1
                    End Select

                    KoujiUchiwakeK0.BlockNumber1 = idx(0)
                    KoujiUchiwakeK0.BlockNumber2 = idx(1)
                    KoujiUchiwakeK0.BlockNumber3 = idx(2)
                    KoujiUchiwakeK0.BlockNumber4 = idx(3)
                    KoujiUchiwakeK0.BlockNumber5 = idx(4)
                    KoujiUchiwakeK0.KousyuNumber = GetKindOfConstructionNumber(idx, meisaiNumber) '工種No.
                    KoujiUchiwakeK0.Meisyo = CommonFunctions.Substring(s, 0, 100)

                    ' The spec text of a Y record is taken from the name cells of the row below
                    ' it.
                    For i As Integer = 1 To columnIndex.KindOfConstructionMax
                        KoujiUchiwakeK0.Kikaku &= _npo.GetCellString(row + 1, i, True, False)
                    Next
                    KoujiUchiwakeK0.Kikaku = CommonFunctions.Substring(KoujiUchiwakeK0.Kikaku, 0, 100)

                    Dim lastunit As String = String.Empty
                    Dim lastsuryo1 As String = String.Empty
                    ' The unit and quantity come from the first of this row and the three rows
                    ' below it that has a unit. For example, an empty unit here and "m" on row + 1
                    ' takes unit and quantity from row + 1.
                    If Not _npo.GetCellString(row, columnIndex.Unit, True, True).Equals(String.Empty) Then
                        lastunit = StrConv(_npo.GetCellString(row, columnIndex.Unit, True, False), VbStrConv.Wide)
                        lastsuryo1 = pc.NullValueToString(_npo.GetCellString(row, columnIndex.Quantity, False, False))
                    ElseIf Not _npo.GetCellString(row + 1, columnIndex.Unit, True, True).Equals(String.Empty) Then
                        lastunit = StrConv(_npo.GetCellString(row + 1, columnIndex.Unit, True, False), VbStrConv.Wide)
                        lastsuryo1 = pc.NullValueToString(_npo.GetCellString(row + 1, columnIndex.Quantity, False, False))
                    ElseIf Not _npo.GetCellString(row + 2, columnIndex.Unit, True, True).Equals(String.Empty) Then
                        lastunit = StrConv(_npo.GetCellString(row + 2, columnIndex.Unit, True, False), VbStrConv.Wide)
                        lastsuryo1 = pc.NullValueToString(_npo.GetCellString(row + 2, columnIndex.Quantity, False, False))
                    ElseIf Not _npo.GetCellString(row + 3, columnIndex.Unit, True, True).Equals(String.Empty) Then
                        lastunit = StrConv(_npo.GetCellString(row + 3, columnIndex.Unit, True, False), VbStrConv.Wide)
                        lastsuryo1 = pc.NullValueToString(_npo.GetCellString(row + 3, columnIndex.Quantity, False, False))
                    End If
                    ' With no unit within those four rows, the record falls back to "式" and
                    ' quantity "1.000".
                    If lastunit.Equals(String.Empty) Then
                        lastunit = "式"
                    End If
                    KoujiUchiwakeK0.TaniName = lastunit

                    Dim suryo1 As String = pc.DeleteUnnecessaryCharacter(lastsuryo1, PdfImportCommon.DeleteCharacterPattern.Six)
                    If suryo1.Equals(String.Empty) Then
                        suryo1 = "1.000"
                    End If
                    ' A quantity that is not a number throws here. The catch logs it and takes
                    ' the record already added to _commonTemporary out again.
                    Dim suryok1 As Decimal = Convert.ToDecimal(suryo1)
                    If suryok1.ToString("#,##0.0000").EndsWith("0") Then

                    Else

                    End If

                    KoujiUchiwakeK0.Suryo1 = Convert.ToDouble(suryo1)   '数量１
                    KoujiUchiwakeK0.Suryo2 = "0.000"    ' 数量２

                    ' Only the first 9 characters of the note are kept as Bikou1.
                    KoujiUchiwakeK0.Bikou1 = CommonFunctions.Substring(note, 0, 9)
                    KoujiUchiwakeK0.TikuCode = Hent.TikuCode
                    ' Setting item to "Y" sends the following continuation rows into the Y
                    ' quantity branch.
                    item = nword

                    If renshoFlag Then
                        keihiKubun = "10000000"
                    Else
                        keihiKubun = "10110000"
                    End If
                    KoujiUchiwakeK0.KeihiKubun = keihiKubun
                    ' The held quantity belongs to a detail row of an earlier sub-block, so it
                    ' must not carry into this one.
                    pendingQuantity = 0

                    '工種行
                Case "F", "M", "R", "S", "T", "V", "W"
                    '項目ブロックであることを確認

                    KoujiUchiwakeK0 = New KoujiUchiwakeKEntity
                    KoujiUchiwakeK0.WorkKubun = Hent.WorkKubun                  '工事区分
                    KoujiUchiwakeK0.KoujiNumber = Hent.KoujiNumber              '工事番号
                    KoujiUchiwakeK0.TypeNumber = Hent.TypeNumber                '種別番号
                    KoujiUchiwakeK0.TankaTekiyoubi = Hent.TanTekYmd            '単価適用日
                    _commonTemporary.Add(KoujiUchiwakeK0)
                    number += 1
                    item = String.Empty
                    ' Detail rows number themselves 1, 2, 3 and so on within the current block
                    ' through MeisaiNumber, and the block counters stay unchanged. Every X, Y or
                    ' cost-name block row resets meisaiNumber to 0.
                    meisaiNumber += 1

                    KoujiUchiwakeK0.Number = number '番号
                    KoujiUchiwakeK0.MeisaiNumber = meisaiNumber '明細番号
                    KoujiUchiwakeK0.BlockNumber1 = idx(0)
                    KoujiUchiwakeK0.BlockNumber2 = idx(1)
                    KoujiUchiwakeK0.BlockNumber3 = idx(2)
                    KoujiUchiwakeK0.BlockNumber4 = idx(3)
                    KoujiUchiwakeK0.BlockNumber5 = idx(4)
                    KoujiUchiwakeK0.KousyuNumber = GetKindOfConstructionNumber(idx, meisaiNumber) '工種No.
                    KoujiUchiwakeK0.Meisyo = CommonFunctions.Substring(s, 0, 100)
                    KoujiUchiwakeK0.KeijyoRitsu = 1
                    KoujiUchiwakeK0.Roumu = 1
                    ' The fixed value is replaced a few lines below by the static keihiKubun,
                    ' which is the code set by the block row or a later "#" row.
                    KoujiUchiwakeK0.KeihiKubun = "10110000"
                    KoujiUchiwakeK0.TikuCode = Hent.TikuCode

                    ' For S and V rows the note cells are scanned downward from this row. For each
                    ' row only the text before the first space is used. A token containing "="
                    ' starts collecting tokens into Bikou3, later tokens are added once collection
                    ' has started, and a token ending in "号表" supplies the number for Bikou2 and
                    ' ends the scan.
                    If CommonFunctions.MatchingValues(nword, "S", "V") Then
                        Dim bikou1 As String = CommonFunctions.Substring(note, 0, 6).Trim
                        Dim bikou2 As String = String.Empty
                        Dim workRowNumber As String = String.Empty
                        Dim noteFlag As Boolean = False
                        ' The scan begins at this row, so a unit already on the S or V row ends it
                        ' after this row's note.
                        For i As Integer = row To _npo.LastRowNum
                            Dim arrySource() As String = Split(_npo.GetCellString(i, columnIndex.Note, True, False), " ")

                            workClass = Trim(arrySource(0))

                            If workClass.Contains("=") Then
                                workRowNumber &= workClass
                                noteFlag = True
                            Else
                                If CommonFunctions.Substring(workClass, workClass.Length - 2).Equals("号表") Then
                                    ' For example, a token "工事12-3456号表" keeps its last 8
                                    ' characters "2-3456号表", then the first 6 "2-3456", and drops
                                    ' the hyphen, which gives Bikou2 "施工23456号".
                                    bikou2 = CommonFunctions.Substring(workClass, workClass.Length - 8)
                                    bikou2 = CommonFunctions.Substring(bikou2, 0, 6).Replace("-", String.Empty)
                                    Exit For
                                Else
                                    If noteFlag Then
                                        workRowNumber &= workClass
                                    End If
                                End If
                            End If
                            ' A unit cell marks the row that closes this detail, so the note scan
                            ' does not run into the next item.
                            If Not _npo.GetCellString(i, columnIndex.Unit, True, False).Equals(String.Empty) Then
                                Exit For
                            End If
                        Next
                        KoujiUchiwakeK0.Bikou1 = bikou1
                        If Not bikou2.Equals(String.Empty) Then
                            KoujiUchiwakeK0.Bikou2 = String.Format("施工{0}号", bikou2)
                        End If
                        KoujiUchiwakeK0.Bikou3 = workRowNumber
                    Else
                        KoujiUchiwakeK0.Bikou1 = CommonFunctions.Substring(note, 0, 9)
                    End If
                    item = nword
                    ' Each detail row takes the expense code in force when it is read, which is
                    ' the block's default or the code from the latest "#" row.
                    KoujiUchiwakeK0.KeihiKubun = keihiKubun
                    KousyuNumber = 1

                Case "#"

                    '単価
                    ws = CommonFunctions.Substring(_npo.GetCellString(row, columnIndex.Note, True, False), 1)
                    Select Case pc.StringToInteger(ws)
                        Case 20
                            keihiKubun = "65000101"
                        Case 30
                            keihiKubun = "44000000"
                        Case 40
                            keihiKubun = "41110000"
                        Case 41
                            keihiKubun = "42111000"
                        Case 42, 43
                            keihiKubun = "20100000"
                        Case 44
                            '予備
                        Case 45
                            '先行測量試験費 20150301
                            '予備
                        Case 46, 47, 48
                            If kousyuname.Equals("事業損失防止費") Then
                                keihiKubun = "43111100"
                            Else
                                keihiKubun = "43111100"
                            End If
                    End Select
                    item = nword

                Case Else
                    ' "M" is not in this list, so continuation rows after an M row go to the last
                    ' Else branch instead of adding to the M record.
                    If CommonFunctions.MatchingValues(item, "F", "R", "S", "T", "V", "W") Then
                        ' Name text fills the current record in order. If Meisyo is empty it goes
                        ' to Meisyo, or to Tekiyo1 joined with a space when Kikaku is already set.
                        ' Otherwise it fills Kikaku first, then is appended to Tekiyo1 with no
                        ' separator.
                        If Not s.Equals(String.Empty) AndAlso Not CommonFunctions.MatchingValues(s, "＊＊直接工事費＊＊", "＊＊附帯工事費＊＊", "＊＊補償工事費＊＊") Then
                            If KoujiUchiwakeK0.Meisyo.Equals(String.Empty) Then
                                If KoujiUchiwakeK0.Kikaku.Equals(String.Empty) Then
                                    KoujiUchiwakeK0.Meisyo = s
                                    KoujiUchiwakeK0.Kikaku = ""
                                Else

                                    If Not KoujiUchiwakeK0.Tekiyo1.Equals(String.Empty) Then
                                        KoujiUchiwakeK0.Tekiyo1 &= Space(1)
                                    End If
                                    KoujiUchiwakeK0.Tekiyo1 &= s
                                End If
                            Else
                                If KoujiUchiwakeK0.Kikaku.Equals(String.Empty) Then
                                    KoujiUchiwakeK0.Kikaku = s
                                Else
                                    KoujiUchiwakeK0.Tekiyo1 &= s
                                End If
                            End If


                        End If

                        ' Only a positive quantity changes anything. Zero, empty or unreadable
                        ' quantity text leaves the record and pendingQuantity untouched.
                        ws = pc.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity, False, True), PdfImportCommon.DeleteCharacterPattern.Six)
                        Dim Quantity As Decimal = pc.NullValueToDouble(ws)
                        Dim Unit As String = _npo.GetCellString(row, columnIndex.Unit, True, False)
                        If Quantity > 0 AndAlso Not Unit.Equals(String.Empty) Then
                            ' Without a held quantity, Suryo2 takes pendingQuantity, which is 0
                            ' here.
                            If pendingQuantity > 0 Then
                                KoujiUchiwakeK0.Suryo1 = pendingQuantity
                                KoujiUchiwakeK0.Suryo2 = Quantity
                            Else
                                KoujiUchiwakeK0.Suryo1 = Quantity   '数量１
                                KoujiUchiwakeK0.Suryo2 = pendingQuantity
                            End If

                            KoujiUchiwakeK0.TaniName = StrConv(Unit, VbStrConv.Wide)
                        Else
                            ' A positive quantity with no unit is held in pendingQuantity and
                            ' becomes Suryo1 of the next row that has both quantity and unit. For
                            ' example, a row "2.5" followed by a row "10 m" gives Suryo1 2.5, Suryo2
                            ' 10 and unit "ｍ". Only a Y row resets it to 0.
                            If Quantity > 0 AndAlso Unit.Equals(String.Empty) Then
                                pendingQuantity = Quantity
                            End If
                        End If
                    ElseIf item.Equals("Y") Then
                        ' Quantity rows under a Y record: 1 expands the note into work items
                        ' through GetWorkClassItem, and any other positive value must name "工種明細"
                        ' in the note.
                        ws = pc.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity, False, True), PdfImportCommon.DeleteCharacterPattern.Six)
                        Dim suryo As Decimal = pc.NullValueToDouble(ws)
                        Dim unit As String = _npo.GetCellString(row, columnIndex.Unit, True, False)
                        If suryo > 0 Then
                            Dim bikou As String = _npo.GetCellString(row, columnIndex.Note, False, True)
                            Dim workSheet As Integer = sheet + 1
                            If suryo.Equals(1) Then
                                GetWorkClassItem(_WorkClassStart, bikou, idx, number)
                                ' The helper may switch to another sheet, so this call's sheet is
                                ' selected again before the next row is read.
                                _npo.SetWorksheet(sheet)
                            Else
                                If InStr(bikou, "工種明細") > 0 Then
                                    KoujiUchiwakeK0.Suryo1 = suryo   '数量１
                                    KoujiUchiwakeK0.Suryo2 = 0    ' 数量２
                                    KoujiUchiwakeK0.TaniName = StrConv(unit, VbStrConv.Wide)
                                    ' KousyuNumber is fixed at 6 here, replacing the number
                                    ' computed when the Y record was created.
                                    KoujiUchiwakeK0.KousyuNumber = 6
                                    KoujiUchiwakeK0.KeijyoRitsu = 1
                                    KoujiUchiwakeK0.Roumu = 1
                                    KoujiUchiwakeK0.KeihiKubun = keihiKubun
                                    KoujiUchiwakeK0.TikuCode = Hent.TikuCode
                                    Dim bikou2 As String = String.Empty
                                    ' For example, a note "ABCDEFGHI" gives Bikou1 "MEFGH" and
                                    ' Bikou2 "ABCDEFGH"; a note shorter than 8 characters gives a
                                    ' shorter Bikou1.
                                    bikou2 = CommonFunctions.Substring(bikou, 4, 4)
                                    KoujiUchiwakeK0.Bikou1 = "M" & bikou2
                                    ' Bikou2 is the note without its final character.
                                    KoujiUchiwakeK0.Bikou2 = bikou.Substring(0, bikou.Length - 1)
                                    GetWorkClassBreakdown(_WorkClassStart, bikou, KoujiUchiwakeK0.Meisyo)
                                    _npo.SetWorksheet(sheet)

                                Else
                                    Logger.WriteInformation("未実装の処理を通過しました。2")
                                    ' This exception is caught by this method's own Catch, which
                                    ' logs it, restores the counters and returns False for the
                                    ' row.
                                    Throw New Exception("未実装の処理を通過しました。2")
                                End If
                            End If
                        End If
                    Else
                        ws = pc.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity, False, True), PdfImportCommon.DeleteCharacterPattern.Six)
                        Dim suryo As Decimal = pc.NullValueToDouble(ws)
                        Dim unit As String = _npo.GetCellString(row, columnIndex.Unit, True, False)
                        ' Outside detail and Y context, one of these cost names opens a new
                        ' top-level block like an X row. It always uses expense code "10000000",
                        ' and item is set to "Z".
                        If CommonFunctions.MatchingValues(s, "運搬費", "準備費", "安全費", "仮設費", "役務費", "営繕費", "技術管理費", "事業損失防止施設費") Then
                            KoujiUchiwakeK0 = New KoujiUchiwakeKEntity
                            KoujiUchiwakeK0.WorkKubun = Hent.WorkKubun                  '工事区分
                            KoujiUchiwakeK0.KoujiNumber = Hent.KoujiNumber              '工事番号
                            KoujiUchiwakeK0.TypeNumber = Hent.TypeNumber                '種別番号
                            KoujiUchiwakeK0.TankaTekiyoubi = Hent.TanTekYmd            '単価適用日
                            _commonTemporary.Add(KoujiUchiwakeK0)
                            number += 1
                            item = String.Empty
                            keihiKubun = String.Empty
                            meisaiNumber = 0
                            kousyuname = s

                            KoujiUchiwakeK0.Number = number '番号
                            KoujiUchiwakeK0.MeisaiNumber = meisaiNumber '明細番号
                            idx(0) += 1
                            idx(1) = 0
                            idx(2) = 0
                            idx(3) = 0
                            idx(4) = 0

                            KoujiUchiwakeK0.BlockNumber1 = idx(0)
                            KoujiUchiwakeK0.BlockNumber2 = idx(1)
                            KoujiUchiwakeK0.BlockNumber3 = idx(2)
                            KoujiUchiwakeK0.BlockNumber4 = idx(3)
                            KoujiUchiwakeK0.BlockNumber5 = idx(4)
                            KoujiUchiwakeK0.KousyuNumber = GetKindOfConstructionNumber(idx, meisaiNumber) '工種No.
                            KoujiUchiwakeK0.Meisyo = CommonFunctions.Substring(s, 0, 100)
                            KoujiUchiwakeK0.Suryo1 = "1.000"    '数量１
                            KoujiUchiwakeK0.Suryo2 = "0.000"    ' 数量２
                            KoujiUchiwakeK0.TaniName = "式"
                            KoujiUchiwakeK0.Bikou1 = note
                            KoujiUchiwakeK0.TikuCode = Hent.TikuCode

                            item = "Z"
                            keihiKubun = "10000000"
                            KoujiUchiwakeK0.KeihiKubun = keihiKubun
                        End If
                    End If
            End Select


        Catch ex As Exception
            Logger.WriteError(ex)
            ' A record this row added is not kept half filled, and its number is given back.
            DropUnfinishedRecord(_commonTemporary, listCount, number)
            lastIdx.CopyTo(idx, 0)
            keihiKubun = lastKeihiKubun
            meisaiNumber = lastMeisaiNumber
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Scans the header area cell by cell, columns 1 to 26 on each row, from the given row down to
    ''' row 8, and records where "数量", "単位", "単価", "金額" and "備考" appear. Finding "備考" ends the scan
    ''' with True and leaves row at that header row. For example, a call with row 3 and "備考" in row
    ''' 5 returns True with row = 5. If "備考" is not found, it returns False with row at 9 or one
    ''' past the start row, whichever is larger.
    ''' </summary>
    Private Function GetWorkClassColumnIndex(ByRef row As Integer, ByRef columnIndex As WorkClassColumnIndex) As Boolean

        Dim result As Boolean = True


        Try
            ' rows(1) is the last row scanned and cols gives the column range. A start row above 8
            ' still has its own 26 columns scanned once.
            Dim rows(1) As Integer
            rows(0) = row
            rows(1) = 8
            Dim cols(1) As Integer
            cols(0) = 1
            cols(1) = 26

            Dim c As Integer = cols(0)
            Do

                ' Columns found before "備考" in scan order, including on earlier rows, stay set.
                ' Headers to the right of "備考" on its row are never read.
                Dim s As String = _npo.GetCellString(row, c, False, True)

                Select Case s
                    Case "数量"
                        columnIndex.Quantity = c
                    Case "単位"
                        columnIndex.Unit = c
                    Case "単価"
                        columnIndex.UnitPrice = c
                    Case "金額"
                        columnIndex.Amount = c
                    Case "備考"
                        columnIndex.Note = c
                        Exit Try
                End Select

                c += 1
                If c > cols(1) Then
                    row += 1
                    c = 1
                    If row > rows(1) Then
                        Exit Do
                    End If
                End If
            Loop

            ' Reached only when the loop runs out of rows without seeing "備考".
            result = False
        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

        Return result
    End Function

End Class
End Namespace
