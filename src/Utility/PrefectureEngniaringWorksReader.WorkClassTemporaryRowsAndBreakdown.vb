' Turns worksheet rows, read cell by cell through _npo, into KoujiUchiwakeKEntity records in
' _commonTemporary. GetWorkClassKData handles one row per call and keeps its place in Static
' locals: the last record, five block counters, the expense category and the detail counter. Those
' locals belong to the instance and carry over between calls, so the method relies on being called
' row by row in sheet order. The first character of the note picks the row kind: "Y" opens a
' heading, F to W letters open a detail record, "#" switches the expense category, and other rows
' add text or quantities to the last record. GetWorkClassBreakdown searches sheets for a cell
' holding a given detail name, then feeds rows to GetWorkClassBreakdownData until one is accepted
' and MakeWorkClassBreakdownHeadr is tried.
Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports Robin.PDFImporter.Entities

Namespace Utility
    Partial Public Class PrefectureEngniaringWorksReader
        Implements IDisposable

#Region "県単(工種明細単価作成)"
        ''' <summary>
        ''' 工種明細単価作成
        ''' </summary>
        Private Function GetWorkClassKData(ByRef number As Integer,
                                           sheet As Integer, row As Integer,
                                           columnIndex As DetailColumnIndex) As Boolean
            ' Returns True only for the per-unit total line; every other path, failures included,
            ' ends with ret still False.
            Dim ret As Boolean = False
            ' The list size before this row lets the catch remove whatever this call added.
            Dim listCount As Integer = _commonTemporary.Count
            'static declare==================================================
            Static st_prev As KoujiUchiwakeKEntity = Nothing
            ' One counter per heading level. This method changes only indexes 1 to 4, and the same
            ' array is passed to GetWorkClassItem.
            Static st_blockIndexs As Integer() = New Integer(4) {}
            ' The kind letter of the last row that set it; Case Else uses it to decide whether a
            ' plain row belongs to a detail record, a heading, or neither.
            Static st_prevKindOfConstructionKind As String = String.Empty
            ' The expense category code stamped on each new detail record; "#" rows change it and
            ' Y rows reset it.
            Static st_prevKeihiKubun As String = "10110000"
            Static st_IsPrevRowTanItemHeader As Integer = 0
            ' The detail counter under the current heading: Y rows set it to 0 and each detail
            ' record adds 1.
            Static st_meisaiNumber As Integer = 0
            'static declare==================================================
            ' A row that fails gives back the block counters, category and detail counter it
            ' changed, so the rows after it do not follow a record that was dropped.
            Dim lastBlockIndexs As Integer() = CType(st_blockIndexs.Clone(), Integer())
            Dim lastKeihiKubun As String = st_prevKeihiKubun
            Dim lastMeisaiNumber As Integer = st_meisaiNumber
            Try

                Dim data As String = String.Empty
                Dim pc As New PdfImportCommon
                Dim name As String = String.Empty

                '項目内容のAからCまで
                For i As Integer = 1 To columnIndex.KindOfConstructionMax
                    ' Name parts are joined with no separator, from column 1 up to
                    ' KindOfConstructionMax.
                    name &= _npo.GetCellString(row, i, True, True)
                Next

                ' Returns before any Static state changes, so a total line leaves the counters and
                ' the last record as they were.
                If name.Equals("＊＊＊単位当り計＊＊＊") Then
                    Return True
                End If

                Dim note As String = _npo.GetCellString(row, columnIndex.Note)
                ' Only the first character of the note selects the row kind; an empty note falls
                ' to Case Else.
                Dim matchVal As String = CommonFunctions.Substring(note, 0, 1)

                Select Case matchVal
                    Case "#"
                        data = CommonFunctions.Substring(_npo.GetCellString(row, columnIndex.Note), 1)
                        ' Worked example: the note "#30" gives data "30", so the detail records
                        ' that follow get 44000000. Codes 44 and 45, and values not listed, keep
                        ' the previous category.
                        Select Case pc.StringToInteger(data)
                            Case 20 '労務費
                                st_prevKeihiKubun = "65000101"
                            Case 30 '材料費
                                st_prevKeihiKubun = "44000000"
                            Case 40 '機械経費
                                st_prevKeihiKubun = "41110000"
                            Case 41 '機械経費(その他の機械運転費)
                                st_prevKeihiKubun = "42111000"
                            Case 42, 43 '機械経費(しゅんせつ機械運転費)
                                ' _temporaryFlg chooses between two codes for 42 and 43.
                                If (_temporaryFlg) Then
                                    st_prevKeihiKubun = "20100000"
                                Else
                                    st_prevKeihiKubun = "20000000"
                                End If
                            Case 46, 47, 48 '直接経費
                                st_prevKeihiKubun = "43111100"
                            Case 44 '標準産廃
                            Case 45 '建災防
                        End Select

                        ' With the kind set to "#", the plain rows that follow match neither Case
                        ' Else branch and add nothing until the next F to W or Y row.
                        st_prevKindOfConstructionKind = matchVal

                    ' M opens a record like the others, but M is not in Case Else's list, so plain
                    ' rows after an M row add nothing to it.
                    Case "F", "M", "R", "S", "T", "V", "W"
                        st_prev = New KoujiUchiwakeKEntity
                        st_prev.WorkKubun = Hent.WorkKubun
                        st_prev.KoujiNumber = Hent.KoujiNumber
                        st_prev.TypeNumber = Hent.TypeNumber
                        st_prev.TankaTekiyoubi = Hent.TanTekYmd
                        ' The entity is added to the list and number is advanced before its fields
                        ' are filled. An exception further down takes the row out again and gives
                        ' its number back.
                        _commonTemporary.Add(st_prev)
                        number += 1
                        st_prevKindOfConstructionKind = String.Empty
                        st_meisaiNumber += 1
                        st_prev.Number = number
                        st_prev.MeisaiNumber = st_meisaiNumber
                        st_prev.BlockNumber1 = st_blockIndexs(0)
                        st_prev.BlockNumber2 = st_blockIndexs(1)
                        st_prev.BlockNumber3 = st_blockIndexs(2)
                        st_prev.BlockNumber4 = st_blockIndexs(3)
                        st_prev.BlockNumber5 = st_blockIndexs(4)
                        ' KousyuNumber is built from the current block counters and the detail
                        ' counter, so records under one heading differ only by MeisaiNumber.
                        st_prev.KousyuNumber = GetKindOfConstructionNumber(st_blockIndexs, st_meisaiNumber)
                        st_prev.Meisyo = CommonFunctions.Substring(name, 0, 100)
                        st_prev.KeijyoRitsu = 1
                        st_prev.Roumu = 1
                        st_prev.KeihiKubun = st_prevKeihiKubun
                        st_prev.TikuCode = Hent.TikuCode
                        If CommonFunctions.MatchingValues(matchVal, "S", "V") Then
                            ' S and V rows scan the Note column from this row down. Once a line
                            ' with "=" has been seen, every line goes into Bikou3, and a line
                            ' ending in 号表 supplies the table number.
                            Dim tekiyou1 As String = CommonFunctions.Substring(note, 0, 6).Trim
                            Dim tableNumber As String = String.Empty
                            Dim bikou3 As String = String.Empty
                            Dim isAddCommnet As Boolean = False
                            Dim index As Integer = row
                            Do
                                data = _npo.GetCellString(index, columnIndex.Note, False, True)
                                If data.Contains("=") Then
                                    bikou3 &= data
                                    isAddCommnet = True
                                Else
                                    ' Worked example: the line "第12-345号表" has last eight
                                    ' characters "12-345号表". Its first six are "12-345", and with
                                    ' the hyphen removed Bikou2 becomes 施工12345号.
                                    If CommonFunctions.Substring(data, data.Length - 2).Equals("号表") Then
                                        tableNumber = CommonFunctions.Substring(data, data.Length - 8)
                                        tableNumber = CommonFunctions.Substring(tableNumber, 0, 6).Replace("-", String.Empty)
                                        Exit Do
                                    Else
                                        If isAddCommnet Then
                                            bikou3 &= data
                                        End If
                                    End If
                                End If
                                ' The scan stops at the first row whose Unit cell is filled, after
                                ' that row's note has been used, so a unit on the S row itself
                                ' limits the scan to that one row.
                                If Not _npo.GetCellString(index, columnIndex.Unit).Equals(String.Empty) Then
                                    Exit Do
                                End If
                                index += 1
                            Loop While index <= _npo.LastRowNum
                            st_prev.Bikou1 = tekiyou1
                            If Not tableNumber.Equals(String.Empty) Then
                                st_prev.Bikou2 = String.Format("施工{0}号", tableNumber)
                            End If
                            st_prev.Bikou3 = bikou3
                        Else
                            ' Other kinds keep the first nine characters of the note, the code
                            ' letter included.
                            st_prev.Bikou1 = CommonFunctions.Substring(note, 0, 9)
                        End If

                        st_prevKindOfConstructionKind = matchVal
                        st_IsPrevRowTanItemHeader = 1
                    Case "Y"
                        st_prev = New KoujiUchiwakeKEntity
                        st_prev.WorkKubun = Hent.WorkKubun
                        st_prev.KoujiNumber = Hent.KoujiNumber
                        st_prev.TypeNumber = Hent.TypeNumber
                        st_prev.TankaTekiyoubi = Hent.TanTekYmd
                        ' As with detail rows, the heading is in the list before its fields are
                        ' set, so the catch can take it out.
                        _commonTemporary.Add(st_prev)
                        number += 1
                        st_prevKindOfConstructionKind = String.Empty
                        ' The category is cleared here and set to 10110000 at the end of this
                        ' branch. If an exception comes in between, the catch restores the earlier
                        ' value.
                        st_prevKeihiKubun = String.Empty
                        st_meisaiNumber = 0
                        st_prev.Number = number
                        st_prev.MeisaiNumber = st_meisaiNumber
                        ' Worked example: counters {0,2,1,3,0} and level 3 give {0,2,2,0,0}. Level
                        ' 1, or any value outside 2 to 5, leaves them unchanged.
                        Dim level As Integer = GetKindOfConstructionLevel(1, note)
                        Select Case level
                            Case 2
                                st_blockIndexs(1) += 1
                                st_blockIndexs(2) = 0
                                st_blockIndexs(3) = 0
                                st_blockIndexs(4) = 0
                            Case 3
                                st_blockIndexs(2) += 1
                                st_blockIndexs(3) = 0
                                st_blockIndexs(4) = 0
                            Case 4
                                st_blockIndexs(3) += 1
                                st_blockIndexs(4) = 0
                            Case 5
                                st_blockIndexs(4) += 1
                        End Select

                        st_prev.BlockNumber1 = st_blockIndexs(0)
                        st_prev.BlockNumber2 = st_blockIndexs(1)
                        st_prev.BlockNumber3 = st_blockIndexs(2)
                        st_prev.BlockNumber4 = st_blockIndexs(3)
                        st_prev.BlockNumber5 = st_blockIndexs(4)
                        st_prev.KousyuNumber = GetKindOfConstructionNumber(st_blockIndexs, st_meisaiNumber)
                        st_prev.Meisyo = CommonFunctions.Substring(name, 0, 100)
                        ' The specification is made from the next row's name columns, cut to 100
                        ' characters.
                        For index As Integer = 1 To columnIndex.KindOfConstructionMax
                            st_prev.Kikaku &= _npo.GetCellString(row + 1, index)
                        Next
                        st_prev.Kikaku = CommonFunctions.Substring(st_prev.Kikaku, 0, 100)
                        Dim unit As String = String.Empty
                        Dim quantity As String = String.Empty
                        ' Unit and quantity both come from the first of this row and the three
                        ' below it whose Unit cell is not empty.
                        If Not pc.NullValueToString(_npo.GetCellString(row, columnIndex.Unit, False)).Equals(String.Empty) Then
                            unit = StrConv(_npo.GetCellString(row, columnIndex.Unit), vbWide)
                            quantity = pc.NullValueToString(_npo.GetCellString(row, columnIndex.Quantity, False))
                        ElseIf Not pc.NullValueToString(_npo.GetCellString(row + 1, columnIndex.Unit, False)).Equals(String.Empty) Then
                            unit = StrConv(_npo.GetCellString(row + 1, columnIndex.Unit), vbWide)
                            quantity = pc.NullValueToString(_npo.GetCellString(row + 1, columnIndex.Quantity, False))
                        ElseIf Not pc.NullValueToString(_npo.GetCellString(row + 2, columnIndex.Unit, False)).Equals(String.Empty) Then
                            unit = StrConv(_npo.GetCellString(row + 2, columnIndex.Unit), vbWide)
                            quantity = pc.NullValueToString(_npo.GetCellString(row + 2, columnIndex.Quantity, False))
                        ElseIf Not pc.NullValueToString(_npo.GetCellString(row + 3, columnIndex.Unit, False)).Equals(String.Empty) Then
                            unit = StrConv(_npo.GetCellString(row + 3, columnIndex.Unit), vbWide)
                            quantity = pc.NullValueToString(_npo.GetCellString(row + 3, columnIndex.Quantity, False))
                        End If

                        ' With no unit found, the heading counts as one lump sum: unit 式 and
                        ' quantity 1.000.
                        If unit.Equals(String.Empty) Then
                            unit = "式"
                        End If
                        st_prev.TaniName = unit

                        quantity = pc.DeleteUnnecessaryCharacter(quantity, PdfImportCommon.DeleteCharacterPattern.Six)
                        If quantity.Equals(String.Empty) Then
                            quantity = "1.000"
                        End If
                        ' Convert.ToDecimal throws on text that is not a number. The catch below
                        ' logs it and takes this half-filled heading out of the list.
                        Dim wkSuryo As Decimal = Convert.ToDecimal(quantity)
                        Dim wkSuryoKeta As Boolean = wkSuryo.ToString("#,##0.0000").EndsWith("0")

                        ' Suryo1 holds the Double of the same text that passed the Decimal
                        ' conversion, and Suryo2 is set to the string 0.000.
                        st_prev.Suryo1 = Convert.ToDouble(quantity)
                        st_prev.Suryo2 = "0.000"
                        st_prev.Bikou1 = CommonFunctions.Substring(note, 0, 9)
                        st_prev.TikuCode = Hent.TikuCode
                        st_prevKindOfConstructionKind = matchVal
                        st_prevKeihiKubun = "10110000"
                        st_prev.KeihiKubun = st_prevKeihiKubun
                    Case Else
                        ' Plain rows after F, R, S, T, V or W add to the last detail record. After
                        ' Y they may lead into a nested item list.
                        If CommonFunctions.MatchingValues(st_prevKindOfConstructionKind, "F", "R", "S", "T", "V", "W") Then
                            If Not name.Equals(String.Empty) Then
                                ' The first name line becomes the specification. Later lines are
                                ' appended to Tekiyo1, separated by a single space.
                                If st_prev.Kikaku.Equals(String.Empty) Then
                                    st_prev.Kikaku = name
                                Else
                                    If Not st_prev.Tekiyo1.Equals(String.Empty) Then
                                        st_prev.Tekiyo1 &= Space(1)
                                    End If
                                    st_prev.Tekiyo1 &= name
                                End If
                            End If
                            data = pc.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity, False, True), PdfImportCommon.DeleteCharacterPattern.Six)
                            Dim quantity As Double = pc.NullValueToDouble(data)
                            Dim unit As String = _npo.GetCellString(row, columnIndex.Unit)
                            ' Quantity and unit are taken only when the quantity is positive and
                            ' the unit is present, so a later qualifying row overwrites an earlier
                            ' one.
                            If quantity > 0 AndAlso Not unit.Equals(String.Empty) Then
                                st_prev.Suryo1 = quantity
                                st_prev.Suryo2 = "0.000"
                                st_prev.TaniName = StrConv(unit, vbWide)
                            End If
                        ElseIf st_prevKindOfConstructionKind.Equals("Y") Then
                            data = pc.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity, False, True), PdfImportCommon.DeleteCharacterPattern.Six)
                            ' The Double from NullValueToDouble is widened into a Decimal here.
                            Dim quantity As Decimal = pc.NullValueToDouble(data)
                            Dim unit As String = pc.NullValueToString(_npo.GetCellString(row, columnIndex.Unit, False, True))
                            If quantity > 0 Then
                                Dim note2 As String = _npo.GetCellString(row, columnIndex.Note, False, True)
                                ' Only a quantity of exactly 1 goes on: GetWorkClassItem receives
                                ' sheet + 1, this row's note, the shared block counters and
                                ' number, and afterwards the reader is set back to sheet. Any
                                ' other positive quantity throws, and the catch logs it.
                                If quantity.Equals(1) Then
                                    GetWorkClassItem(sheet + 1, note2, st_blockIndexs, number)
                                    _npo.SetWorksheet(sheet)
                                Else
                                    Logger.WriteInformation("未実装の処理を通過しました。2")
                                    Throw New Exception("未実装の処理を通過しました。2")
                                End If
                            End If
                        End If
                End Select
            Catch ex As Exception
                ' Errors are logged and swallowed, so the caller only sees False. A row this
                ' call added is not kept half filled, and its number is given back.
                Logger.WriteError(ex)
                DropUnfinishedRecord(_commonTemporary, listCount, number)
                ' CopyTo writes into the same Static array, so the array handed to
                ' GetWorkClassItem is reset as well.
                lastBlockIndexs.CopyTo(st_blockIndexs, 0)
                st_prevKeihiKubun = lastKeihiKubun
                st_meisaiNumber = lastMeisaiNumber
            End Try

            Return ret
        End Function

#End Region

#Region "県単(工種明細内訳作成)"
        ''' <summary>
        ''' Searches from KoshuSheet onward for a cell in rows 3 to 6 whose text equals KoshuMeisai,
        ''' then reads rows until GetWorkClassBreakdownData accepts one. Only a successful
        ''' MakeWorkClassBreakdownHeadr ends the search. Errors are logged and not rethrown.
        ''' </summary>
        Private Sub GetWorkClassBreakdown(ByRef KoshuSheet As Integer, KoshuMeisai As String, KoushuName As String)
            ' 開始行取得
            Dim selectedRowIndex As Integer() = {4, 0}
            Dim sheetIndex As Integer = 0
            Dim dc As DetailColumnIndex = Nothing
            Try
                Dim sheet As Integer = KoshuSheet
                Dim row As Integer = selectedRowIndex(0)
                Dim nullFlg As Boolean

                nullFlg = False
                Dim col As Integer = 1

                Do While Not nullFlg
                    ' The sheet being read must lie before the first construction and unit-list
                    ' sheets. When a start index is 0, this limit is skipped.
                    If sheet >= _ConstSheetStart And _ConstSheetStart > 0 Then
                        Exit Do
                    End If
                    If sheet >= _UnitListSheetStart And _UnitListSheetStart > 0 Then
                        Exit Do
                    End If
                    _npo.SetWorksheet(sheet)
                    ' Rows 3 to 6 of the current column are compared exactly with KoshuMeisai. The
                    ' Nothing tests keep Equals from being called on a missing cell.
                    If (Not _npo.GetCellString(3, col) Is Nothing AndAlso _
                        _npo.GetCellString(3, col).Equals(KoshuMeisai)) OrElse (Not _npo.GetCellString(4, col) Is Nothing AndAlso _
                        _npo.GetCellString(4, col).Equals(KoshuMeisai)) OrElse (Not _npo.GetCellString(5, col) Is Nothing AndAlso _
                        _npo.GetCellString(5, col).Equals(KoshuMeisai)) OrElse (Not _npo.GetCellString(6, col) Is Nothing AndAlso _
                            _npo.GetCellString(6, col).Equals(KoshuMeisai)) Then

                        Do While True
                            ' Reading always restarts at row 4 on a new sheet, so the column
                            ' indexes are looked up again for every sheet.
                            If row = 4 Then
                                selectedRowIndex(1) = _npo.LastRowNum
                                dc = New DetailColumnIndex(sheet)
                                If Not GetSheetColumnIndex(row, dc) Then
                                    ' sheetIndex is 0 here, so a failed column lookup throws to
                                    ' the outer catch and ends the search.
                                    If sheetIndex > 0 Then
                                        Exit Do
                                    Else
                                        Throw New Exception("工種明細データではありません！")
                                    End If
                                Else
                                    ' Once its columns are resolved, reading moves past row 4.
                                    row += 1
                                End If
                                ' The name columns are every column before Quantity; for example,
                                ' Quantity at column 7 gives name columns 1 to 6.
                                dc.KindOfConstructionMax = dc.Quantity - 1
                            End If
                            ' The first accepted row ends the inner loop. nullFlg is set only if
                            ' the header is also built; otherwise the column scan goes on.
                            If GetWorkClassBreakdownData(sheet, row, dc, KoshuMeisai) Then
                                If MakeWorkClassBreakdownHeadr(sheet, row, dc, KoshuMeisai, KoushuName) Then
                                    row += 1
                                    nullFlg = True
                                End If
                                Exit Do
                            Else
                                row += 1
                                ' Past the last row, reading moves to the next sheet under the
                                ' same limits as the outer loop and starts again at row 4.
                                If row > selectedRowIndex(1) Then
                                    sheet += 1
                                    If sheet > _npo.NumberOfSheets Then
                                        Exit Do
                                    End If
                                    _npo.SetWorksheet(sheet)

                                    If sheet >= _ConstSheetStart And _ConstSheetStart > 0 Then
                                        Exit Do
                                    End If
                                    If sheet >= _UnitListSheetStart And _UnitListSheetStart > 0 Then
                                        Exit Do
                                    End If
                                    row = selectedRowIndex(0)
                                    Continue Do
                                End If
                            End If
                        Loop
                    End If

                    ' The inner loop leaves row and sheet where it stopped, so a later match
                    ' carries on from there rather than from row 4.
                    col += 1

                    ' Only columns 1 to 26 of each sheet are searched before moving to the next
                    ' sheet.
                    If col > 26 Then
                        sheet += 1
                        ' Sheet numbers up to and including NumberOfSheets are read.
                        If sheet > _npo.NumberOfSheets Then
                            Exit Do
                        End If

                        If sheet >= _ConstSheetStart And _ConstSheetStart > 0 Then
                            Exit Do
                        End If
                        If sheet >= _UnitListSheetStart And _UnitListSheetStart > 0 Then
                            Exit Do
                        End If
                        col = 1
                    End If
                Loop
            Catch ex As Exception
                ' Failures are only logged, and the caller gets no sign that the search failed.
                Logger.WriteError(ex)
            End Try
        End Sub

#End Region

    End Class
End Namespace
