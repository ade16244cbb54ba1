' Reads work-type detail sheets of a workbook into KoujiUchiwakeDEntity records appended to
' _directDetail. GetWorkClassItem finds the sheet and column whose rows 3 to 6 hold a given
' heading and reads the column layout from row 4. It then hands each following row to
' GetWorkClassData, or to GetWorkClassKData when _temporaryFlg is set, until a row reports the
' unit-total marker, carrying on across later sheets. GetWorkClassData keeps the current record,
' block counters, symbol and expense category in Static locals, so rows must arrive in sheet
' order. A "Y" row with quantity 1 calls GetWorkClassItem again, so the two methods recurse over
' the same Static state and the same running number.
Imports Robin.PDFImporter.Entities
Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports Tortalix.Standard.Data
Imports Tortalix.Standard.CommonFunctions
Imports PDFAnalyze
Imports Tortalix.Standard.Utilities
Imports System.Windows

Namespace Utility
Partial Public Class PrefectureEngniaringWorksReader
    Implements IDisposable

#Region "フィールド"
    ' Privateフィールド宣言

#End Region

#Region "内訳内容を格納するメンバー"
#Region "工種種目"
#Region "工種・種目の抽出"
    ''' <summary>
    ''' 工種種目
    ''' </summary>
    ''' <param name="KoshuSheet"></param>
    ''' <param name="KoshuMeisai"></param>
    ''' <param name="wkBlock"></param>
    ''' <param name="number"></param>
    ''' <remarks></remarks>
    Private Sub GetWorkClassItem(ByRef KoshuSheet As Integer, ByVal KoshuMeisai As String, ByVal wkBlock() As Integer, ByRef number As Integer)
        Dim columnIndex As DetailColumnIndex
        ' wkrow(0) is the header row 4, which row goes back to on every new sheet. wkrow(1)
        ' receives the sheet's last row when that header is read and bounds the row loop.
        Dim wkrow As Integer() = {4, 0}
        Try
            Dim sheet As Integer = KoshuSheet
            Dim row As Integer = wkrow(0)
            Dim fstSheet As Integer = 0
            ' col walks columns 1 to 26 of rows 3 to 6, looking for the heading; past 26 the next
            ' sheet is searched.
            Dim col As Integer = 1
            While True
                ' The sheet being read is compared with the first construction sheet and the
                ' first unit-list sheet. A start of 0 turns that limit off.
                If sheet >= _ConstSheetStart And _ConstSheetStart > 0 Then
                    Exit While
                End If

                If sheet >= _UnitListSheetStart And _UnitListSheetStart > 0 Then
                    Exit While
                End If

                _npo.SetWorksheet(sheet)

                ' The heading must equal a cell exactly, in one of rows 3 to 6 of the current
                ' column. Each cell is tested for Nothing before Equals is called on it.
                If (_npo.GetCellString(3, col, True, False) IsNot Nothing AndAlso _npo.GetCellString(3, col, True, False).Equals(KoshuMeisai)) OrElse
                    (_npo.GetCellString(4, col, True, False) IsNot Nothing AndAlso _npo.GetCellString(4, col, True, False).Equals(KoshuMeisai)) OrElse
                    (_npo.GetCellString(5, col, True, False) IsNot Nothing AndAlso _npo.GetCellString(5, col, True, False).Equals(KoshuMeisai)) OrElse
                    (_npo.GetCellString(6, col, True, False) IsNot Nothing AndAlso _npo.GetCellString(6, col, True, False).Equals(KoshuMeisai)) Then
                    While True
                        ' row is 4 only on entering a matching sheet or just after moving to a new
                        ' one, so the header and column layout are reread for every sheet of the
                        ' block.
                        If row = 4 Then
                            wkrow(1) = _npo.LastRowNum
                            columnIndex = New DetailColumnIndex(sheet)
                            ' With fstSheet at 0, a header whose layout cannot be found throws;
                            ' the Catch below logs it and the scan ends.
                            If GetSheetColumnIndex(row, columnIndex) = False Then
                                If fstSheet > 0 Then
                                    Exit While
                                End If
                                Throw New Exception("工種明細データではありません！")
                            End If
                            row += 1
                            ' Name cells are taken as columns 1 up to the one before the quantity
                            ' column; for example, a quantity in column 7 gives name columns 1 to
                            ' 6.
                            columnIndex.KindOfConstructionMax = columnIndex.Quantity - 1
                        End If

                        ' A True result means the unit-total row was reached, which ends this
                        ' block and resumes the column scan.
                        If _temporaryFlg = False Then
                            If Not GetWorkClassData(number, sheet, row, columnIndex) Then
                                'None
                            Else
                                Exit While
                            End If
                        Else
                            If Not GetWorkClassKData(number, sheet, row, columnIndex) Then
                                'None
                            Else
                                Exit While
                            End If
                        End If
                        row += 1

                        ' Past the sheet's last row the block goes on in the next sheet, but it
                        ' stops at the end of the workbook or at either boundary sheet. Resetting
                        ' row to 4 makes the next pass read that sheet's header.
                        If row > wkrow(1) Then
                            sheet += 1
                            If sheet > _npo.NumberOfSheets Then
                                Exit While '範囲外
                            End If

                            _npo.SetWorksheet(sheet)

                            If sheet >= _ConstSheetStart And _ConstSheetStart > 0 Then
                                Exit While
                            End If

                            If sheet >= _UnitListSheetStart And _UnitListSheetStart > 0 Then
                                Exit While
                            End If
                            row = wkrow(0) 'R=5
                        End If
                    End While
                End If

                ' After a block ends, or when nothing matched, the scan goes on from the next
                ' column of the sheet the block ended on.
                col += 1
                If col > 26 Then
                    ' If the last block ended on the row just before the sheet's last row, the
                    ' search stops here rather than moving to the next sheet.
                    If row = wkrow(1) - 1 Then
                        row = wkrow(0)
                        Exit While
                    End If
                    sheet += 1
                    ' And binds tighter than OrElse, so each start value is tested together with
                    ' its own sheet comparison.
                    If sheet > _npo.NumberOfSheets OrElse sheet >= _ConstSheetStart And _ConstSheetStart > 0 OrElse sheet >= _UnitListSheetStart And _UnitListSheetStart > 0 Then
                        Exit While
                    End If
                    col = 1
                End If

            End While
        Catch ex As Exception
            ' Errors end the whole scan; records already added stay in _directDetail and number
            ' keeps its count.
            Logger.WriteError(ex)
        End Try
    End Sub

    ''' <summary>データの取得</summary>
    ''' <param name="number">工種通番</param>
    ''' <param name="row">行数</param>
    ''' <returns>True:単位当り計の行 False:それ以外</returns>
    ''' <remarks></remarks>
    Private Function GetWorkClassData(ByRef number As Integer, sheet As Integer, row As Integer, columnIndex As DetailColumnIndex) As Boolean
        ' result is never set to True, so only the early Return on the unit-total row gives True.
        Dim result As Boolean = False
        ' The list size on entry marks where records added by this row begin, for the rollback in
        ' the Catch.
        Dim listCount As Integer = _directDetail.Count
        ' Static locals keep their values between calls on the same instance. That includes nested
        ' calls made through GetWorkClassItem, which change them before control comes back.
        Static de As KoujiUchiwakeDEntity = Nothing
        Static wkBlockNumber(4) As Integer
        Static wkSymbol As String = String.Empty
        ' WkKeihiKubun is the category code given to each new detail record. It goes back to this
        ' default on the unit-total row and after each Y row.
        Static WkKeihiKubun As String = "10000000" '経費区分(1:現場管理費 2:一般管理費 3:工事原価
        Static partitionNumber As Integer = 0
        ' meisaiNumber counts detail records inside the current block; a Y row sets it back to 0.
        Static meisaiNumber As Integer = 0
        ' A row that fails gives back the block counters, category and detail counter it changed,
        ' so the rows after it do not follow a record that was dropped.
        Dim lastBlockNumber() As Integer = CType(wkBlockNumber.Clone(), Integer())
        Dim lastKeihiKubun As String = WkKeihiKubun
        Dim lastMeisaiNumber As Integer = meisaiNumber
        Try
            Dim sNo As String = String.Empty

            Dim wkRobin As New PdfImportCommon

            Dim workItemGroup As String = String.Empty
            ' The row's name is the concatenation of the name columns, read trimmed, with no
            ' separator.
            For i = 1 To columnIndex.KindOfConstructionMax
                workItemGroup += _npo.GetCellString(row, i, True, True)
            Next

            ' The marker row closes the block, and the category reset keeps a '#' code from
            ' carrying into the next block.
            If workItemGroup.Equals("＊＊＊単位当り計＊＊＊") Then
                WkKeihiKubun = "10000000"
                Return True
            End If

            Dim wkNote As String = _npo.GetCellString(row, columnIndex.Note, True, False)
            ' The first character of the note cell decides how the row is handled.
            Dim wkSymbol1 As String = Substring(wkNote, 0, 1) '記号

            Select Case wkSymbol1
                Case "#"
                    '工種項目
                    sNo = Substring(_npo.GetCellString(row, columnIndex.Note, True, False), 1)
                    ' The number after '#' picks the category for the detail rows that follow. For
                    ' example, "#41" gives "42111000", and 42 or 43 depend on _temporaryFlg. For
                    ' 44, 45 or any other number the earlier category stays.
                    Select Case wkRobin.StringToInteger(sNo)
                        Case 20
                            WkKeihiKubun = "65000101"
                        Case 30
                            WkKeihiKubun = "44000000"
                        Case 40
                            WkKeihiKubun = "41110000"
                        Case 41
                            WkKeihiKubun = "42111000"
                        Case 42, 43
                            If _temporaryFlg = True Then
                                WkKeihiKubun = "20100000"
                            Else
                                WkKeihiKubun = "20000000"
                            End If

                        Case 46, 47, 48
                            WkKeihiKubun = "43111100"
                        Case 44
                            '組文項目44
                        Case 45
                            '組文項目45
                        Case Else
                            'None
                    End Select
                    ' Setting wkSymbol to "#" means the following unmarked rows no longer add
                    ' their text to the last detail record.
                    wkSymbol = wkSymbol1
                Case "F", "M", "R", "S", "T", "V", "W"
                    ' Each lettered row starts a new record and adds it to the list at once. Later
                    ' continuation rows then edit it in place through de.
                    de = New KoujiUchiwakeDEntity
                    de.WorkKubun = Hent.WorkKubun
                    de.KoujiNumber = Hent.KoujiNumber
                    de.TypeNumber = Hent.TypeNumber
                    de.TankaTekiyoubi = Hent.TanTekYmd
                    _directDetail.Add(de)
                    ' number is the serial shared by all records. It is ByRef, so the count
                    ' carries through the caller and through nested scans.
                    number += 1

                    wkSymbol = String.Empty
                    meisaiNumber += 1
                    de.Number = number
                    de.MeisaiNumber = meisaiNumber

                    de.BlockNumber1 = wkBlockNumber(0)
                    de.BlockNumber2 = wkBlockNumber(1)
                    de.BlockNumber3 = wkBlockNumber(2)
                    de.BlockNumber4 = wkBlockNumber(3)
                    de.BlockNumber5 = wkBlockNumber(4)
                    ' The block numbers come from the latest Y row; the kind number is built from
                    ' them and this row's detail count.
                    de.KousyuNumber = GetKindOfConstructionNumber(wkBlockNumber, meisaiNumber)
                    de.Meisyo = Substring(workItemGroup, 0, 100)
                    de.KeijyoRitsu = 1
                    de.Roumu = 1
                    de.KeihiKubun = WkKeihiKubun

                    de.TikuCode = Hent.TikuCode


                    ' For S and V rows the note can run over several rows and may end with a table
                    ' reference.
                    If MatchingValues(wkSymbol1, {"S", "V"}) Then
                        '明細内訳は、全体工種の差損値を摘要毎に分けて表示します。
                        Dim bikouCode As String = Substring(wkNote, 0, 6).Trim
                        Dim symbol As String = String.Empty
                        Dim symbolNote As String = String.Empty

                        Dim EquString As Boolean = False
                        Dim ri As Integer = row
                        Dim matchIndex As Integer = 0
                        ' The scan runs downward from this row. It stops at a cell ending in 号表,
                        ' at the first row whose unit cell is filled (which can be this row), or
                        ' at the sheet's last row. Text from the first cell containing "=" onward
                        ' is gathered into symbolNote.
                        Do
                            Dim symbolNoteBand As String = _npo.GetCellString(ri, columnIndex.Note, False, True)
                            matchIndex = symbolNoteBand.IndexOf("号表")
                            ' When 号表 is followed by more than two characters, the last character
                            ' is cut off before the ending test below.
                            If matchIndex > 0 Then
                                If Len(symbolNoteBand) - matchIndex > 2 Then
                                    symbolNoteBand = Substring(symbolNoteBand, 0, Len(symbolNoteBand) - 1)
                                End If
                            End If

                            If symbolNoteBand.Contains("=") Then
                                symbolNote += symbolNoteBand
                                EquString = True
                            Else
                                If Substring(symbolNoteBand, symbolNoteBand.Length - 2).Equals("号表") Then
                                    ' Example: if the last eight characters are "12-345号表", the
                                    ' first six are "12-345", and removing the hyphen gives
                                    ' "12345", so Bikou2 becomes "施工12345号".
                                    symbol = Substring(symbolNoteBand, symbolNoteBand.Length - 8)
                                    symbol = Substring(symbol, 0, 6).Replace("-", String.Empty)
                                    Exit Do
                                ElseIf EquString Then
                                    symbolNote += symbolNoteBand
                                End If
                            End If
                            If Not _npo.GetCellString(ri, columnIndex.Unit, True, False).Equals(String.Empty) Then
                                Exit Do
                            End If
                            ri += 1
                        Loop While ri <= _npo.LastRowNum

                        de.Bikou1 = bikouCode
                        If Not symbol.Equals(String.Empty) Then
                            de.Bikou2 = String.Format("施工{0}号", symbol)
                        End If
                        de.Bikou3 = symbolNote
                    Else
                        ' The other letters keep the first nine characters of the note as Bikou1.
                        de.Bikou1 = Substring(wkNote, 0, 9)

                    End If

                    wkSymbol = wkSymbol1
                    partitionNumber = 1
                Case "Y"
                    '前払金及び出来高部分払
                    de = New KoujiUchiwakeDEntity
                    de.WorkKubun = Hent.WorkKubun
                    de.KoujiNumber = Hent.KoujiNumber
                    de.TypeNumber = Hent.TypeNumber
                    de.TankaTekiyoubi = Hent.TanTekYmd
                    _directDetail.Add(de)
                    number += 1

                    wkSymbol = String.Empty

                    WkKeihiKubun = String.Empty
                    meisaiNumber = 0
                    de.Number = number
                    de.MeisaiNumber = meisaiNumber

                    Dim wkLevel As Integer = GetKindOfConstructionLevel(1, wkNote)
                    ' The level raises that block counter and clears the deeper ones. For example,
                    ' {0,2,1,3,0} at level 3 becomes {0,2,2,0,0}. Level 1 or any other value
                    ' leaves the counters unchanged, and wkBlockNumber(0) is never raised here.
                    Select Case wkLevel
                        Case 2
                            wkBlockNumber(1) += 1
                            wkBlockNumber(2) = 0
                            wkBlockNumber(3) = 0
                            wkBlockNumber(4) = 0
                        Case 3
                            wkBlockNumber(2) += 1
                            wkBlockNumber(3) = 0
                            wkBlockNumber(4) = 0
                        Case 4
                            wkBlockNumber(3) += 1
                            wkBlockNumber(4) = 0
                        Case 5
                            wkBlockNumber(4) += 1
                        Case 1
                            'None
                    End Select


                    de.BlockNumber1 = wkBlockNumber(0)
                    de.BlockNumber2 = wkBlockNumber(1)
                    de.BlockNumber3 = wkBlockNumber(2)
                    de.BlockNumber4 = wkBlockNumber(3)
                    de.BlockNumber5 = wkBlockNumber(4)
                    de.KousyuNumber = GetKindOfConstructionNumber(wkBlockNumber, meisaiNumber)
                    de.Meisyo = Substring(workItemGroup, 0, 100)

                    '規格
                    For i = 1 To columnIndex.KindOfConstructionMax
                        ' The specification is read from the name columns of the row below the Y
                        ' row, then cut to 100 characters.
                        de.Kikaku += _npo.GetCellString(row + 1, i, True, False)
                    Next
                    de.Kikaku = Substring(de.Kikaku, 0, 100)


                    Dim wkUnitName As String = String.Empty
                    Dim qty As String = String.Empty
                    'ブロック3で取得を優先していたため、単位欄をブロック3から取得。後続で結合された単位と数量を取得している。（1～4すべて）
                    If Not wkRobin.NullValueToString(_npo.GetCellString(row, columnIndex.Unit, False, False)).Equals(String.Empty) Then
                        wkUnitName = StrConv(_npo.GetCellString(row, columnIndex.Unit, True, False), VbStrConv.Wide, 0)
                        qty = wkRobin.NullValueToString(_npo.GetCellString(row, columnIndex.Quantity, False, False))
                    ElseIf Not wkRobin.NullValueToString(_npo.GetCellString(row + 1, columnIndex.Unit, False, False)).Equals(String.Empty) Then
                        wkUnitName = StrConv(_npo.GetCellString(row + 1, columnIndex.Unit, True, False), VbStrConv.Wide, 0)
                        qty = wkRobin.NullValueToString(_npo.GetCellString(row + 1, columnIndex.Quantity, False, False))
                    ElseIf Not wkRobin.NullValueToString(_npo.GetCellString(row + 2, columnIndex.Unit, False, False)).Equals(String.Empty) Then
                        wkUnitName = StrConv(_npo.GetCellString(row + 2, columnIndex.Unit, True, False), VbStrConv.Wide, 0)
                        qty = wkRobin.NullValueToString(_npo.GetCellString(row + 2, columnIndex.Quantity, False, False))
                    ElseIf Not wkRobin.NullValueToString(_npo.GetCellString(row + 3, columnIndex.Unit, False, False)).Equals(String.Empty) Then
                        wkUnitName = StrConv(_npo.GetCellString(row + 3, columnIndex.Unit, True, False), VbStrConv.Wide, 0)
                        qty = wkRobin.NullValueToString(_npo.GetCellString(row + 3, columnIndex.Quantity, False, False))
                    End If

                    ' A row with no unit found falls back to "式" with a quantity of 1.000.
                    If wkUnitName.Equals(String.Empty) Then wkUnitName = "式"
                    de.TaniName = wkUnitName
                    qty = wkRobin.DeleteUnnecessaryCharacter(qty, PdfImportCommon.DeleteCharacterPattern.Six)
                    If qty.Equals(String.Empty) Then qty = "1.000"
                    ' A quantity that is not numeric throws here. The Catch logs it and takes
                    ' the half-filled record out of _directDetail again.
                    Dim wkSuryo As Decimal = Convert.ToDecimal(qty)
                    Dim wkSuryoStr As String = wkSuryo.ToString("#,##0.0000")
                    Dim notSymbol As Boolean = wkSuryoStr.EndsWith("0")
                    ' Suryo1 takes the same cleaned text, parsed again as Double; Suryo2 is always
                    ' "0.000" here.
                    de.Suryo1 = Convert.ToDouble(qty)
                    de.Suryo2 = "0.000"

                    de.Bikou1 = Substring(wkNote, 0, 9)
                    de.TikuCode = Hent.TikuCode

                    wkSymbol = wkSymbol1
                    ' Resetting the category here makes the Y record itself carry the default
                    ' code, which the following detail rows also get until a '#' row changes it.
                    WkKeihiKubun = "10000000"
                    de.KeihiKubun = WkKeihiKubun
                Case Else
                    ' Unmarked rows extend the last lettered record. M is not in this list, so
                    ' rows after an M row add nothing to it.
                    If MatchingValues(wkSymbol, {"F", "R", "S", "T", "V", "W"}) Then
                        '明細行の摘要加算

                        If workItemGroup.Equals(String.Empty) = False Then
                            ' The first non-empty text fills Kikaku. Later text is appended to
                            ' Tekiyo1, with one space between parts.
                            If de.Kikaku.Equals(String.Empty) Then
                                de.Kikaku = workItemGroup
                            Else
                                If de.Tekiyo1.Equals(String.Empty) = False Then
                                    de.Tekiyo1 += Space(1)
                                End If
                                de.Tekiyo1 += workItemGroup
                            End If
                        End If

                        Dim wkRyo As String = wkRobin.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity, False, True), PdfImportCommon.DeleteCharacterPattern.Six)
                        Dim dRyo As Double = wkRobin.NullValueToDouble(wkRyo)
                        Dim wkTani As String = _npo.GetCellString(row, columnIndex.Unit, True, False)
                        ' Only a positive quantity replaces Suryo1, and only a non-empty unit
                        ' replaces TaniName, so blank continuation rows keep the earlier values.
                        If dRyo > 0 Then
                            de.Suryo1 = dRyo
                            de.Suryo2 = "0.000"
                        End If
                        If wkTani.Equals(String.Empty) = False Then
                            de.TaniName = StrConv(wkTani, VbStrConv.Wide, 0)
                        End If

                    ElseIf wkSymbol.Equals("Y") Then
                        Dim wkRyo As String = wkRobin.DeleteUnnecessaryCharacter(_npo.GetCellString(row, columnIndex.Quantity, False, True), PdfImportCommon.DeleteCharacterPattern.Six)

                        Dim dRyo As Decimal = wkRobin.NullValueToDouble(wkRyo)
                        Dim wkTani As String = wkRobin.NullValueToString(_npo.GetCellString(row, columnIndex.Unit, False, True))
                        If dRyo > 0 Then
                            Dim wkNo As String = _npo.GetCellString(row, columnIndex.Note, False, True)
                            Dim sht As Integer = sheet + 1
                            If dRyo.Equals(1D) Then
                                Call GetWorkClassItem(sht, wkNo, wkBlockNumber, number)
                                _npo.SetWorksheet(sheet)  'GetWorkClassItemコール後にシートがアクティブシートの変更されている為、再設定
                            Else
                                ' Any other positive quantity throws, so the Catch logs it and
                                ' restores the state saved on entry.
                                Logger.WriteInformation("未実装の処理を通過しました。2")
                                Throw New Exception("未実装の処理を通過しました。2")
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            Logger.WriteError(ex)
            ' A record this row added is not kept half filled, and its number is given back.
            DropUnfinishedRecord(_directDetail, listCount, number)
            lastBlockNumber.CopyTo(wkBlockNumber, 0)
            WkKeihiKubun = lastKeihiKubun
            meisaiNumber = lastMeisaiNumber
        End Try
        ' Every row other than the unit-total marker reaches this point and returns False, which
        ' tells the caller to read on.
        Return result
    End Function
#End Region
#End Region
#End Region
End Class


End Namespace
