' Reads the 工事内訳書 sheets of a workbook through _npo, row by row across consecutive sheets.
' GetDetailDirect drives the loop and calls GetSheetColumnIndex on each sheet to find the header
' row and column positions. It passes rows to GetDetailDirectData until that returns True, then
' passes rows to GetDetailTemporaryData. _temporaryFlg records which reader is active, and the
' serial number is kept in _DetailNumber and _CommonNumber.
Imports Tortalix.Standard

Namespace Utility
    Partial Public Class PrefectureEngniaringWorksReader
        Implements IDisposable

#Region "工事内訳書"

        ''' <summary>
        ''' Reading stops past EndSheet, at a sheet of another kind, or once the temporary list is
        ''' complete.
        ''' </summary>
        Private Sub GetDetailDirect(detailSheetStart As Integer, EndSheet As Integer)
            Try
                ' Element 0 is the row where each sheet's header search starts; element 1 holds
                ' the current sheet's last row and decides when to move to the next sheet.
                Dim detailRowIndex() As Integer = {2, 0}
                Dim sheet As Integer = detailSheetStart
                Dim row As Integer = detailRowIndex(0)
                ' The local number serves GetDetailDirectData until it returns True, then switches
                ' to _CommonNumber; each value is written back to its field when that reader
                ' finishes.
                Dim number As Integer = _DetailNumber
                Dim columnIndex As DetailColumnIndex
                _npo.SetWorksheet(sheet)
                _temporaryFlg = False
                Do
                    ' Row only grows after the header search, so row 2 means a fresh sheet and
                    ' this block runs once per sheet.
                    If row = 2 Then
                        detailRowIndex(1) = _npo.LastRowNum
                        columnIndex = New DetailColumnIndex(sheet)	'工事内訳書項目用
                        If Not GetSheetColumnIndex(row, columnIndex) Then  '項目行検索
                            ' If no header is found after data was taken, reading just ends; on
                            ' the first sheet the throw is caught below, so nothing is imported.
                            If number > 0 Then  'データ取込が済んでいれば、posterもしくは、最初のシートの場合有り得る
                                Exit Do
                            End If
                            Throw New Exception("工事内訳書データではありません！")
                        End If
                        row += 1									'項目の次の行にポジションを設定する 
                        ' Set to the column just before quantity; for example, quantity in column
                        ' 8 gives 7.
                        columnIndex.KindOfConstructionMax = columnIndex.Quantity - 1
                    End If
                    If Not _temporaryFlg Then
                        '#15 _temporaryFlgフラグにより複数行小計機能の混乱を防ぐ
                        If GetDetailDirectData(number, sheet, row, columnIndex) Then
                            _temporaryFlg = True									'複数行小計リストの取込開始
                            _DetailNumber = number									'一時連番更新
                            number = _CommonNumber
                        End If
                        ' The = comparison binds before And, so two extra rows are skipped when
                        ' _HimokuTekiFlg holds and _KagoFlg is zero.
                        If _HimokuTekiFlg And _KagoFlg = 0 Then
                            row += 2
                        End If
                    End If
                    '一時複数行小計リスト取込
                    '科目・工種・種目・細目リスト取込
                    If _temporaryFlg Then
                        ' After the flag is set it stays set across later rows and sheets; True
                        ' here ends reading after the serial is saved.
                        If GetDetailTemporaryData(number, sheet, row, columnIndex) Then
                            _CommonNumber = number
                            Exit Do
                        End If
                    End If
                    row += 1
                    If row > detailRowIndex(1) Then				'内訳シートの最終行を超えた場合
                        sheet += 1
                        If sheet > _npo.NumberOfSheets Then				'最終シートを超えた
                            Exit Do
                        Else
                            _npo.SetWorksheet(sheet)
                            If CommonFunctions.MatchingValues(_npo.GetCellString(3, 2, True, True),
                                                             {"工事設計書", "工事等設計書", "設計基本情報"}) OrElse
                                (_npo.GetCellString(2, 1, True, True).Equals("設計基本情報")) OrElse
                                    (sheet > EndSheet) Then		'工事内訳書シートではない
                                Exit Do
                            Else
                                ' Going back to row 2 makes the next pass rerun the header search
                                ' on the new sheet.
                                row = detailRowIndex(0)
                            End If
                        End If
                    End If
                Loop
            Catch ex As Exception
                ' Every failure ends here, including the thrown error; the caller gets no result
                ' beyond the log.
                Logging.Logger.WriteError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Scans columns 1 to 26 of each row from the given row through row 8. Row is ByRef, so on
        ''' success the caller gets the header row. Labels to the right of 備考 are never read.
        ''' </summary>
        Private Function GetSheetColumnIndex(ByRef row As Integer, ByRef columnIndex As DetailColumnIndex) As Boolean
            Dim res As Boolean = True
            Try
                Dim rowList() As Integer = {row, 8}
                Dim colIndex() As Integer = {1, 26}
                Dim c As Integer = colIndex(0)
                Do
                    Select Case _npo.GetCellString(row, c, False, True)
                        Case "数量"
                            columnIndex.Quantity = c							'数量列
                        Case "単位"
                            columnIndex.Unit = c                            '単位列
                        Case "単価"
                            columnIndex.UnitPrice = c                           '単価列
                        Case "金額"
                            columnIndex.Amount = c                              '金額列
                        Case "備考"
                            columnIndex.Note = c                            '備考列
                            ' A column whose label was not seen still holds 0, so it is placed
                            ' relative to 備考; with 備考 in column 12 this gives quantity 8, unit 9,
                            ' unit price 10 and amount 11.
                            If columnIndex.Quantity = 0 Then
                                columnIndex.Quantity = columnIndex.Note - 4		'数量列
                            End If
                            If columnIndex.Unit = 0 Then
                                columnIndex.Unit = columnIndex.Note - 3					'単位列
                            End If
                            If columnIndex.UnitPrice = 0 Then
                                columnIndex.UnitPrice = columnIndex.Note - 2			'単価列
                            End If
                            If columnIndex.Amount = 0 Then
                                columnIndex.Amount = columnIndex.Note - 1				'金額列
                            End If
                            ' Exit Try skips the res = False below, so True is returned.
                            Exit Try
                    End Select
                    c += 1
                    If c > colIndex(1) Then
                        row += 1
                        c = 1
                        If row > rowList(1) Then
                            Exit Do
                        End If
                    End If
                Loop
                ' Reached only when no 備考 label appears through row 8; row is then 9.
                res = False
            Catch ex As Exception
                Logging.Logger.WriteError(ex)
                res = False
            End Try
            Return res
        End Function

#End Region

    End Class
End Namespace
