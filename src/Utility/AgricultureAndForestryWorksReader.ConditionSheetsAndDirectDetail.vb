' Reads an Excel workbook through the _npo wrapper, filling the shared Hent header entity from
' fixed label cells and working out the column layout of the detail sheets. The basic-information
' routines scan a small top-left block of the current sheet for known Japanese labels. They read
' the value a fixed number of columns to the right and turn dates, region names and flags into
' codes. GetDetailDirect walks the detail sheets from a start index and calls GetSheetColumnIndex
' from row 2 of each sheet to learn where each field sits. It then passes each following row to
' the direct-cost reader until that reader reports completion, and after that to the
' temporary-cost reader. The _temporaryFlg and _AiraFlg fields carry state between these calls and
' choose the reading mode and the header labels.
Imports Tortalix.Standard.Data
Imports NPOI.SS.UserModel
Imports NPOI.SS.Converter
Imports Tortalix.Standard.Logging
Imports Tortalix.Standard
Imports Robin.PDFImporter.Entities
Imports Robin.Common.Entities
Imports NPOI.SS.Formula.Functions

Namespace Utility
    Partial Public Class AgricultureAndForestryWorksReader
        Implements IDisposable


#Region "工事内訳書基本情報処理パターン5"

        ''' <summary>'''''
        ''' 工事内訳書の基本情報を取得する処理(パターン5)
        ''' </summary>
        ''' <param name="wkEndFlg">シート最終行フラグ</param>
        ''' <remarks></remarks>
        Private Sub GetBasicInformationPartten5(ByRef wkEndFlg As Boolean)
            ' Only rows 1 to 10 and columns 1 to 3 are searched for labels, and each value is read
            ' two columns to the right of its label. Any exception, such as a date string too
            ' short for the Substring calls below, is logged and the sub returns with Hent only
            ' partly filled.
            Try
                Dim wroutputstring As String = String.Empty
                Dim RowIndex() As Integer = {1, 10}
                Dim ColumnIndex() As Integer = {1, 3}
                Dim Efentity As New CodeDataEntity()
                Dim pdfcmn As New PdfImportCommon()
                For i = RowIndex(0) To RowIndex(1)
                    'データ取得可能一杯まで繰り返す

                    For j = ColumnIndex(0) To ColumnIndex(1)
                        'データ取得可能一杯まで繰り返す
                        Dim CheckData As String = _npo.GetCellString(i, j, False, True)

                        Select Case CheckData
                            Case "単価適用年月日"


                                wroutputstring = _npo.GetCellString(i, j + 2, True, True)


                                '2022/8/30追加 合併セル部分の左側の属性しか取得できない修正を行う。

                                wroutputstring = StrConv(wroutputstring, VbStrConv.Narrow).Substring(1)

                                ' Pads the era year to two digits so that later fixed positions
                                ' hold. With the first character already dropped, 令和4年5月1日 has 年
                                ' at index 3, so a 0 is inserted at index 2, giving 令和04年5月1日;
                                ' 令和元年 becomes 令和01年 because 元 is replaced by 01.
                                If wroutputstring.Substring(3, 1).Equals("年") And (Not wroutputstring.Substring(2, 1).Equals("元")) Then
                                    wroutputstring = wroutputstring.Substring(0, 2) + "0" + wroutputstring.Substring(2)

                                ElseIf wroutputstring.Substring(2, 1).Equals("元") Then
                                    wroutputstring = wroutputstring.Replace("元", "01")
                                End If

                                ' Once the year has two digits, 月 at index 6 means a one-digit
                                ' month, and inserting 0 at index 5 turns 令和04年5月1日 into
                                ' 令和04年05月1日.
                                If wroutputstring.Substring(6, 1).Equals("月") Then
                                    wroutputstring = wroutputstring.Substring(0, 5) + "0" + wroutputstring.Substring(5)
                                End If
                                ' 日 at index 9 means a one-digit day, so a 0 goes before the digit
                                ' at index 8, giving 令和04年05月01日. Otherwise the first 11
                                ' characters are kept, which is exactly era, two-digit year, month
                                ' and day with their markers, and anything after 日 is dropped.
                                If wroutputstring.Substring(9, 1).Equals("日") Then
                                    wroutputstring = wroutputstring.Substring(0, 8) + "0" + wroutputstring.Substring(8, 1) + "日"
                                Else
                                    wroutputstring = wroutputstring.Substring(0, 11)
                                End If

                                ' The normalized string is handed to GetEffectiveDate together
                                ' with Hent's unit-price date fields and year fields.
                                GetEffectiveDate(wroutputstring, Hent.TanTekYmd, Hent.TanTekYmd2,
                                                               Hent.ProductivityYears, Hent.CostsYears, Hent.MachineYears)
                                ' Exit For leaves only the column loop, so scanning resumes on the
                                ' next row.
                                Exit For
                            Case "単価"
                                ' The value two columns right of 単価 becomes TikuName, and TikuCode
                                ' is cleared so that no code from an earlier read remains
                                ' alongside it.
                                wroutputstring = _npo.GetCellString(i, j + 2, True, True)
                                Hent.TikuCode = String.Empty
                                Hent.TikuName = wroutputstring
                                Exit For

                        End Select

                    Next

                Next

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

#End Region

#Region "工事内訳書基本情報処理パターン6"

        ''' <summary>'''''
        ''' 工事内訳書の基本情報を取得する処理(パターン6)
        ''' </summary>
        ''' <param name="wkEndFlg">シート最終行フラグ</param>
        ''' <remarks></remarks>
        Private Sub GetBasicInformationPartten6(ByRef wkEndFlg As Boolean)
            ' Uses the same fixed-block scan as pattern 5 but starts at row 2. Unlike the other
            ' labels, the work-area value is read one column to the right of its label rather than
            ' two.
            Try

                Dim wroutputstring As String = String.Empty
                Dim RowIndex() As Integer = {2, 10}
                Dim ColumnIndex() As Integer = {1, 3}
                Dim Efentity As New CodeDataEntity()
                Dim pdfcmn As New PdfImportCommon()
                For i = RowIndex(0) To RowIndex(1)
                    'データ取得可能一杯まで繰り返す

                    For j = ColumnIndex(0) To ColumnIndex(1)
                        'データ取得可能一杯まで繰り返す
                        Dim CheckData As String = _npo.GetCellString(i, j, False, True)


                        Select Case CheckData
                            Case "工種区分"
                                wroutputstring = _npo.GetCellString(i, j + 2, True, True)


                                Hent.Kousyu = GetKindOfConstructionCode(wroutputstring)


                            Case "施工地域・工事場所"

                                ' The cell text is cleaned with the pattern Five cleanup before
                                ' the exact comparisons below. Only these five spellings map to
                                ' specific TikuHosei codes; any other text falls through to 008.
                                wroutputstring = pdfcmn.DeleteUnnecessaryCharacter(_npo.GetCellString(i, j + 1, False, True), PdfImportCommon.DeleteCharacterPattern.Five)


                                If wroutputstring = "市街地(1)" Then
                                    Hent.TikuHosei = "003"
                                ElseIf wroutputstring = "市街地(2)" Then
                                    Hent.TikuHosei = "006"
                                ElseIf wroutputstring = "山間僻地及び離島" Then
                                    Hent.TikuHosei = "007"
                                ElseIf wroutputstring = "一般交通影響有り(1)" Then
                                    Hent.TikuHosei = "004"
                                ElseIf wroutputstring = "一般交通影響有り(2)" Then
                                    Hent.TikuHosei = "005"
                                Else
                                    Hent.TikuHosei = "008"
                                End If

                            Case "現場環境改善費の補正", "イメージアップ経費の補正"
                                wroutputstring = _npo.GetCellString(i, j + 2, False, False)
                                ' The last two characters decide the flag.
                                If CommonFunctions.Substring(wroutputstring, wroutputstring.Length - 2).Equals("なし") Then
                                    Hent.ImageUp = "0"
                                Else
                                    Hent.ImageUp = "1"
                                End If

                            Case "前払金支出割合区分"
                                ' Converting to full width lets the first-character checks compare
                                ' against full-width digits whatever width the sheet used, so a
                                ' value starting with 2 becomes one starting with ２ and maps to
                                ' S30.
                                wroutputstring = StrConv(_npo.GetCellString(i, j + 2, True, True), VbStrConv.Wide)


                                ' 補正無し and any value whose first character is not ３, ２, １ or ５
                                ' both fall back to S40.
                                If wroutputstring = "補正無し" Then
                                    Hent.Maebarai = KoujiHEntity.KoujiHMaebarai.S40
                                Else
                                    If CommonFunctions.Substring(wroutputstring, 0, 1) = "３" Then
                                        Hent.Maebarai = KoujiHEntity.KoujiHMaebarai.S40
                                    ElseIf CommonFunctions.Substring(wroutputstring, 0, 1) = "２" Then
                                        Hent.Maebarai = KoujiHEntity.KoujiHMaebarai.S30
                                    ElseIf CommonFunctions.Substring(wroutputstring, 0, 1) = "１" Then
                                        Hent.Maebarai = KoujiHEntity.KoujiHMaebarai.S20
                                    ElseIf CommonFunctions.Substring(wroutputstring, 0, 1) = "５" Then
                                        Hent.Maebarai = KoujiHEntity.KoujiHMaebarai.S10
                                    Else
                                        Hent.Maebarai = KoujiHEntity.KoujiHMaebarai.S40
                                    End If
                                End If
                            Case "契約保証補正の有無"
                                wroutputstring = _npo.GetCellString(i, j + 2, False, True)
                                ' Only a value ending in 要す sets Hosyou to 1; every other ending
                                ' gives 9.
                                If CommonFunctions.Substring(wroutputstring, wroutputstring.Length - 2).Equals("要す") Then
                                    Hent.Hosyou = "1"
                                Else
                                    Hent.Hosyou = "9"
                                End If

                            ' Finding the tax-rate label signals the end of the basic information
                            ' through the ByRef wkEndFlg. Exit For ends only the column loop, so
                            ' the remaining rows up to 10 are still scanned.
                            Case "消費税率の選択"
                                wkEndFlg = True
                                Exit For
                        End Select
                    Next
                Next
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

#End Region

#Region "工事内訳書明細取得インデックス取得処理"

        ''' <summary>'''''
        ''' 工事内訳書明細取得インデックス取得処理
        ''' </summary>
        ''' <param name="row">行</param>
        ''' <param name="columnIndex">列インデックス格納配列</param>
        ''' <returns>True:終了、False:続行</returns>
        ''' <remarks></remarks>
        Private Function GetSheetColumnIndex(ByRef row As Integer, ByRef columnIndex As DetailColumnIndex) As Boolean
            ' The result defaults to True, meaning a header row was found. Only running past row
            ' 10 without meeting the note column sets False.
            GetSheetColumnIndex = True
            Try
                Dim rowIndex() As Integer = {row, 10}
                Dim colIndex() As Integer = {1, 50}
                Dim j As Integer = colIndex(0)
                Do While True
                    ' _AiraFlg selects the header labels. The first branch accepts several
                    ' alternative texts per field, while the second uses a single fixed set in
                    ' which 備考 serves as both the item-price column and the note column.
                    If _AiraFlg = False Then

                        Dim cellString As String = _npo.GetCellString(row, j, False, True)
                        Select Case cellString
                            Case "費目・工種・種別・細目", "費目 ・ 工種 ・ 施工名称など"
                                columnIndex.Construction = j
                            Case "単位", "量単位"
                                columnIndex.Unit = j
                            Case "数量", "数"
                                columnIndex.Quantity = j
                            Case "単価"
                                columnIndex.UnitPrice = j
                            Case "明細単価番号", "額明細単価番"
                                columnIndex.ItemPrice = j
                            ' The note column is treated as the last header, so reaching it ends
                            ' the search. Headers to its right are never read, and row keeps
                            ' pointing at this header row for the caller.
                            Case "摘要", "基準", "号摘"
                                columnIndex.Note = j
                                Exit Do
                            Case Else
                        End Select
                        j = j + 1

                        ' After column 50 the scan wraps to column 1 of the next row. For example,
                        ' starting at row 2 with no note label anywhere, rows 2 to 10 are tried
                        ' and the function returns False with row left at 11.
                        If j > colIndex(1) Then
                            row = row + 1
                            j = colIndex(0)
                            If row > rowIndex(1) Then
                                GetSheetColumnIndex = False
                                Exit Do
                            End If
                        End If

                    Else
                        Dim cellString As String = _npo.GetCellString(row, j, False, True)
                        Select Case cellString
                            Case "費目・工種・施工名称など"
                                columnIndex.Construction = j
                            Case "数量"
                                columnIndex.Quantity = j
                            Case "単位"
                                columnIndex.Unit = j
                            Case "単価"
                                columnIndex.UnitPrice = j
                            Case "備考"
                                columnIndex.ItemPrice = j
                                columnIndex.Note = j
                                Exit Do
                            Case Else
                        End Select
                        j = j + 1

                        If j > colIndex(1) Then
                            row = row + 1
                            j = colIndex(0)
                            If row > rowIndex(1) Then
                                GetSheetColumnIndex = False
                                Exit Do
                            End If
                        End If
                    End If
                Loop

                ' When no construction label matched, the column just left of quantity is assumed,
                ' so quantity found in column 7 gives construction column 6.
                If columnIndex.Construction = 0 Then
                    columnIndex.Construction = columnIndex.Quantity - 1
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Function
#End Region

#Region "農林工事仕様書読み込み処理 "

        ''' <summary>
        ''' 農林工事仕様書読み込み処理 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetAgricultureAndForestrySpecification() As Boolean
            Dim wkEndFlg As Boolean = False
            Dim RowIndex As Integer = 2
            Dim ColumnIndex As Integer = 1
            Dim strCellData As String = String.Empty
            Dim TanTekYmd As String = String.Empty
            Dim TanTekYmd2 As String = String.Empty
            Dim LastRowIndex As Integer = _npo.LastRowNum

            While True
                'データを取得する
                strCellData = _npo.GetCellString(RowIndex, ColumnIndex, False, True)

                Select Case strCellData
                    Case "費目・工種・種別・細目"

                    Case "明細単価番号"

                End Select

                ColumnIndex = ColumnIndex + 1
                ' Cells are visited row by row over columns 1 to 26 of rows 2 to 7. Passing column
                ' 26 moves to column 1 of the next row, and passing row 7 ends the loop.
                If 26 < ColumnIndex Then
                    RowIndex = RowIndex + 1
                    If 7 < RowIndex Then
                        Exit While
                    Else
                        ColumnIndex = 1
                    End If

                End If

            End While

            Return wkEndFlg
        End Function

#End Region

#Region "工事内訳書明細取得処理（直工）　"

        ''' <summary>'''''
        ''' 工事内訳書明細取得処理
        ''' </summary>
        ''' <param name="detailSheetStart">工事内訳データの最初のシート</param>
        ''' <param name="TargetSheet"></param>
        ''' <remarks></remarks>
        Private Sub GetDetailDirect(ByVal detailSheetStart As Integer, itemPriceSheetStart As Integer, ByRef TargetSheet As Integer)
            ' RowIndex(0) is the row where each sheet's header search begins, and RowIndex(1) is
            ' reset for each sheet to the last row to read.
            Dim RowIndex() As Integer = {2, 0}
            Dim sheetCounter As Integer = detailSheetStart
            Dim Rowcnt As Integer = RowIndex(0)
            Dim AddRowCnt As Integer = 0
            Try
                sheetCounter = detailSheetStart
                Rowcnt = RowIndex(0)
                AddRowCnt = 0
                _npo.SetWorksheet(sheetCounter)
                Dim columnIndex As DetailColumnIndex
                ' TargetSheet is ByRef and follows sheetCounter, so the caller learns which sheet
                ' reading stopped on.
                TargetSheet = sheetCounter
                Do While True
                    ' Rowcnt equals 2 only on entering a new sheet, so column positions are
                    ' detected again for each sheet, and GetSheetColumnIndex moves Rowcnt to the
                    ' header row.
                    If Rowcnt = RowIndex(0) Then
                        RowIndex(1) = (_npo.LastRowNum - 1)
                        columnIndex = New DetailColumnIndex(sheetCounter)
                        ' A sheet with no recognizable header ends reading quietly once AddRowCnt
                        ' is positive. With AddRowCnt at 0, the thrown exception is caught below
                        ' and logged, and reading stops at this sheet.
                        If Not GetSheetColumnIndex(Rowcnt, columnIndex) Then
                            If AddRowCnt > 0 Then
                                Exit Do
                            Else
                                Throw New Exception("工事内訳書データではありません！")
                            End If
                        End If
                        ' Steps past the header row so that the first data row is read next.
                        Rowcnt += 1

                        ' KindOfConstructionMax is set to the column before quantity, for example
                        ' 6 when quantity is in column 7, the same rule used for a missing
                        ' construction column.
                        columnIndex.KindOfConstructionMax = columnIndex.Quantity - 1

                    End If

                    ' _temporaryFlg decides which reader handles the current row. When the direct
                    ' reader returns True, later rows, including those on later sheets, go to the
                    ' temporary reader and AddRowCnt is reset to 0, so a later headerless sheet
                    ' throws unless AddRowCnt becomes positive again.
                    If _temporaryFlg = False Then

                        If GetDetailDirectData(AddRowCnt, sheetCounter, Rowcnt, columnIndex, itemPriceSheetStart) Then
                            _temporaryFlg = True
                            AddRowCnt = 0
                        End If

                    Else
                        ' When the temporary reader returns True, the whole walk ends and
                        ' _temporaryFlg is cleared so the next call starts in direct mode.
                        If GetDetailTemporaryData(AddRowCnt, sheetCounter, Rowcnt, columnIndex, itemPriceSheetStart) Then
                            _temporaryFlg = False
                            Exit Do

                        End If

                    End If


                    Rowcnt = Rowcnt + 1
                    ' Past the sheet's last data row, the next sheet is selected and Rowcnt is
                    ' reset to 2 so that its header is located again. Exceeding NumberOfSheets
                    ' ends the loop.
                    If Rowcnt > RowIndex(1) Then
                        sheetCounter = sheetCounter + 1
                        TargetSheet = sheetCounter
                        If sheetCounter > _npo.NumberOfSheets Then Exit Do
                        _npo.SetWorksheet(sheetCounter)
                        Rowcnt = RowIndex(0)
                    End If

                Loop

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

#End Region

    End Class
End Namespace
