' Reads a priced construction spreadsheet through the _npo workbook reader and turns its cells
' into entity lists, with help from database lookups. GetUnitPriceList walks the sheets: on each
' sheet GetProceListColumnIndex finds the header columns, then GetPriceListData reads two-row
' records into _unitList, and the three methods move through the sheet by sharing one row counter
' passed ByRef. GetUnitPriceIdentification parses bracketed condition text into _unitPrice
' entries, taking the key fields from Hent. GetEffectiveDate and GetKindOfConstructionCode query
' master tables on the "local" connection. Dispose closes and releases _npo, so all reading must
' happen before it.
Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports System.Globalization
Imports Robin.Common.DataOperators
Imports Robin.PDFImporter.DataOperators
Imports Robin.PDFImporter.Entities

Namespace Utility
    Partial Public Class AgricultureAndForestryWorksReader
        Implements IDisposable

        ''' <summary>
        ''' 明細内訳番号で内訳の開始行を調べ条件、名称・規格、項目Noを取得し
        ''' データをシングルトンに格納する
        ''' </summary>
        ''' <param name="row">対象行の位置を保持する変数</param>
        ''' <param name="MaxRow">シートの対象行の最大値</param>
        ''' <returns>True:成功 False:失敗</returns>
        Private Function GetUnitPriceIdentification(
                ByRef row As Integer,
                MaxRow As Integer,
                ByRef LastFlg As Boolean) As Boolean
            ' Reads from row down, and each row gives up to two entities: one from columns 2 and 3
            ' and one from columns 4 to 7. The loop stops at the first row whose column 2 is
            ' empty, leaving row on that row, or after MaxRow, setting LastFlg. The result is
            ' False only when an exception was logged.
            Dim result As Boolean = True
            Dim wkTarget As String = String.Empty
            Dim com As New PdfImportCommon
            Dim worksEntity As KoujiTankaTokuteiEntity
            Try
                Do
                    If String.IsNullOrEmpty(_npo.GetCellString(row, 2, False, False)) Then
                        Exit Do
                    End If
                    ' Tokenizer rules: an opening "[" starts the token list, the first "]" closes
                    ' the id token, "=" marks that the value part follows, and half- or full-width
                    ' spaces split tokens. For "[A01]=5 xyz" this gives A01, 5 and xyz, which
                    ' become TypeId, SettingValue and SettingName.
                    wkTarget = _npo.GetCellString(row, 2, False, False) & _npo.GetCellString(row, 3, False, False)
                    If Not wkTarget.Equals(String.Empty) Then
                        Dim wkChangeLst() As String = Nothing
                        Dim itemIndex As Integer = 0
                        Dim CheckFlg As Boolean = False
                        Dim AddFlg As Boolean = False
                        For i As Integer = 0 To wkTarget.Length - 1 Step 1
                            Select Case wkTarget.Substring(i, 1)
                                Case "["
                                    ' Only a "[" before any token text creates the array. If the
                                    ' text starts with another character, wkChangeLst is still
                                    ' Nothing, the first append throws, and the Catch logs it and
                                    ' returns False.
                                    If Not AddFlg And itemIndex = 0 Then
                                        ReDim wkChangeLst(itemIndex)
                                    ElseIf AddFlg And CheckFlg Then
                                        wkChangeLst(itemIndex) &= wkTarget.Substring(i, 1)
                                    End If
                                ' Before any "=" has been seen, "]" ends the current token and
                                ' opens a new empty slot. After "=", a "]" is kept as text inside
                                ' a token and skipped between tokens.
                                Case "]"
                                    If AddFlg And CheckFlg Then
                                        wkChangeLst(itemIndex) &= wkTarget.Substring(i, 1)
                                    ElseIf CheckFlg = True Then
                                        Continue For
                                    Else
                                        itemIndex += 1
                                        ReDim Preserve wkChangeLst(itemIndex)
                                        AddFlg = False
                                    End If
                                ' A space only ends a token that already holds characters, so a
                                ' run of spaces gives a single split and leading spaces are
                                ' dropped.
                                Case " ", "　"
                                    If AddFlg = True Then
                                        itemIndex += 1
                                        ReDim Preserve wkChangeLst(itemIndex)
                                        AddFlg = False
                                    Else
                                        Continue For
                                    End If
                                ' An "=" that comes between tokens sets CheckFlg for the rest of
                                ' the cell text. An "=" inside a token is kept as a character.
                                Case "="
                                    If AddFlg = False Then
                                        CheckFlg = True
                                    Else
                                        wkChangeLst(itemIndex) &= wkTarget.Substring(i, 1)
                                    End If
                                Case Else
                                    wkChangeLst(itemIndex) &= wkTarget.Substring(i, 1)
                                    AddFlg = True
                            End Select
                        Next
                        worksEntity = New KoujiTankaTokuteiEntity()
                        worksEntity.WorkKubun = Hent.WorkKubun
                        worksEntity.TypeNumber = Hent.TypeNumber
                        worksEntity.KoujiNumber = Hent.KoujiNumber
                        worksEntity.UchiwakeNumber = _uchiwakeNumber
                        _unitPrice.Add(worksEntity)
                        ' There must be at least two tokens. With fewer, reading index 1 throws
                        ' and the handler logs it and returns False.
                        worksEntity.TypeId = wkChangeLst(0)
                        worksEntity.SettingValue = wkChangeLst(1)
                        Dim Range As Integer
                        ' When the text ends in a space, the last slot was opened but never
                        ' filled, so it is left out of the range. For "[A01]=5 xyz " the array has
                        ' 4 slots and Range is 2. Without the trailing space it has 3 slots and
                        ' Range is also 2.
                        If AddFlg Then
                            Range = wkChangeLst.Length() - 1
                        Else
                            Range = wkChangeLst.Length() - 2
                        End If
                        ' Tokens from index 2 onward are joined with no separator, so the spaces
                        ' between words of the name are lost.
                        For i As Integer = 2 To Range Step 1
                            worksEntity.SettingName &= wkChangeLst(i)
                        Next
                    End If
                    ' Columns 4 to 7 are parsed with the same rules, giving a second entity for
                    ' the same row and the same _uchiwakeNumber.
                    wkTarget = _npo.GetCellString(row, 4, False, False) & _npo.GetCellString(row, 5, False, False) & _npo.GetCellString(row, 6, False, False) & _npo.GetCellString(row, 7, False, False)
                    If Not wkTarget.Equals(String.Empty) Then
                        Dim wkChangeLst() As String = Nothing
                        Dim itemIndex As Integer = 0
                        Dim CheckFlg As Boolean = False
                        Dim AddFlg As Boolean = False
                        For i As Integer = 0 To wkTarget.Length - 1 Step 1
                            Select Case wkTarget.Substring(i, 1)
                                Case "["
                                    If Not AddFlg And itemIndex = 0 Then
                                        ReDim wkChangeLst(itemIndex)
                                    ElseIf AddFlg And CheckFlg Then
                                        wkChangeLst(itemIndex) &= wkTarget.Substring(i, 1)
                                    End If
                                Case "]"
                                    If AddFlg And CheckFlg Then
                                        wkChangeLst(itemIndex) &= wkTarget.Substring(i, 1)
                                    ElseIf CheckFlg = True Then
                                        Continue For
                                    Else
                                        itemIndex += 1
                                        ReDim Preserve wkChangeLst(itemIndex)
                                        AddFlg = False
                                    End If
                                Case " ", "　"
                                    If AddFlg = True Then
                                        itemIndex += 1
                                        ReDim Preserve wkChangeLst(itemIndex)
                                        AddFlg = False
                                    Else
                                        Continue For
                                    End If
                                Case "="
                                    If AddFlg = False Then
                                        CheckFlg = True
                                    Else
                                        wkChangeLst(itemIndex) &= wkTarget.Substring(i, 1)
                                    End If
                                Case Else
                                    wkChangeLst(itemIndex) &= wkTarget.Substring(i, 1)
                                    AddFlg = True
                            End Select
                        Next
                        worksEntity = New KoujiTankaTokuteiEntity()
                        worksEntity.WorkKubun = Hent.WorkKubun
                        worksEntity.TypeNumber = Hent.TypeNumber
                        worksEntity.KoujiNumber = Hent.KoujiNumber
                        worksEntity.UchiwakeNumber = _uchiwakeNumber
                        _unitPrice.Add(worksEntity)
                        worksEntity.TypeId = wkChangeLst(0)
                        worksEntity.SettingValue = wkChangeLst(1)
                        Dim Range As Integer
                        If AddFlg Then
                            Range = wkChangeLst.Length() - 1
                        Else
                            Range = wkChangeLst.Length() - 2
                        End If
                        For i As Integer = 2 To Range Step 1
                            worksEntity.SettingName &= wkChangeLst(i)
                        Next

                    End If
                    ' Row only advances after both parts are parsed, so a row that throws ends the
                    ' whole read at that row.
                    row += 1
                    If row > MaxRow Then
                        LastFlg = True
                        Exit Do
                    End If
                Loop
            Catch ex As Exception
                Logger.WriteError(ex)
                result = False
            End Try
            Return result
        End Function

        ''' <summary>
        ''' 登録単価を取得する
        ''' </summary>
        ''' <param name="detailSheetStart">明細シートの開始位置</param>
        Private Sub GetUnitPriceList(detailSheetStart As Integer)
            ' Index 0 is the row where each sheet's scan starts. Index 1 holds the last row of the
            ' current sheet.
            Dim PricerowArr() As Integer = {2, 0} '行の位置を表す配列
            Dim sheetNo As Integer = detailSheetStart
            Dim row As Integer = PricerowArr(0)
            Dim number As Integer = 0
            Dim pricecol As PriceListColumnIndex
            Try
                _npo.SetWorksheet(sheetNo)
                Do
                    ' A row of 2 means a new sheet has just been selected, so its last row and its
                    ' header columns are read again.
                    If row = 2 Then
                        'すぐ下に列数取得する
                        PricerowArr(1) = _npo.LastRowNum
                        pricecol = New PriceListColumnIndex(sheetNo)
                        ' Without a header on a later sheet, the read ends. On the first sheet the
                        ' exception below is logged by the handler, and the read ends too.
                        If Not GetProceListColumnIndex(row, pricecol) Then
                            If number > 0 Then
                                Exit Do
                            Else
                                Throw New Exception("登録単価一覧表データではありません！")
                            End If
                        End If
                        ' GetProceListColumnIndex leaves row on the header row it matched, so this
                        ' step moves to the first data row below it.
                        row += 1
                    End If
                    If GetPriceListData(number, sheetNo, row, pricecol) Then
                        number += 1
                        row += 1
                    End If
                    ' GetPriceListData moves row down by one itself when it reads a record,
                    ' because a record spans a code row and a price row. This step then moves to
                    ' the next row not yet read.
                    row += 1
                    ' Past the last row of the sheet, the read moves to the next sheet and stops
                    ' once sheetNo is greater than NumberOfSheets.
                    If row > PricerowArr(1) Then
                        sheetNo += 1
                        If sheetNo > _npo.NumberOfSheets Then
                            Exit Do
                        End If
                        _npo.SetWorksheet(sheetNo)
                        ' Only the sheets after the first are checked for this title at
                        ' _UnitPriceRow/_UnitPriceCol. The first sheet without it ends the whole
                        ' read, and any sheets after it stay unread.
                        If Not _npo.GetCellString(_UnitPriceRow, _UnitPriceCol, False, True).Equals("ローカルマスタ一覧表") Then
                            Exit Sub
                        End If
                        ' Going back to row 2 makes the next pass scan the headers again, so each
                        ' sheet may place its columns differently.
                        row = PricerowArr(0)
                    End If
                Loop
            Catch ex As Exception
                ' Errors are only logged, so the caller gets no failure signal.
                Logger.WriteError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' 登録単価の列位置を取得する
        ''' </summary>
        ''' <param name="row"></param>
        ''' <returns></returns>
        Private Function GetProceListColumnIndex(ByRef row As Integer, ByRef columnIndex As PriceListColumnIndex) As Boolean
            ' Scans a grid of up to 26 columns, from the given row down to row 6, for the exact
            ' header labels. For each label found it stores the column number in columnIndex,
            ' which is ByRef so the caller receives the positions.
            Dim endFlg As Boolean = True
            Try
                Dim rowArr() As Integer = {row, 6}
                Dim colArr() As Integer = {1, 26}
                Dim col As Integer = colArr(0)
                Dim worktext As String
                Do
                    worktext = _npo.GetCellString(row, col, False, True)
                    ' Labels are compared with the whole cell text. If a label appears twice
                    ' before the summary label, the later cell's column is the one kept.
                    Select Case worktext
                        Case "名称・規格"
                            columnIndex.Standard = col
                            ' Data is taken to start on the row right after the name/spec header.
                            columnIndex.ConstStartRow = row + 1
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
                            ' Finding the summary label ends the scan and skips the endFlg = False
                            ' step, so the function returns True with row left on that header row.
                            ' For example, with 名称・規格 in column 3, 単価 in column 8 and 摘要 in column
                            ' 12 on row 4: Standard=3, ConstStartRow=5, UnitPrice=8, Summary=12
                            ' and row stays 4.
                            Exit Try
                    End Select
                    col += 1
                    If col > colArr(1) Then
                        row += 1
                        col = 1
                        If row > rowArr(1) Then
                            Exit Do
                        End If
                    End If
                Loop
                ' The scan only gets here when no summary label appeared up to row 6. Row is then
                ' 7 and the result is False.
                endFlg = False
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return endFlg
        End Function
        ''' <summary>
        ''' 登録単価のデータを取得する
        ''' </summary>
        ''' <param name="row"></param>
        ''' <returns></returns>
        Private Function GetPriceListData(ByRef number As Integer, sheet As Integer, ByRef row As Integer, columnindex As PriceListColumnIndex) As Boolean
            ' A record spans two rows. The code row holds the detail price number and the name or
            ' spec. The row below holds the unit and the price, and a name may also sit on the row
            ' above.
            Dim endFlg As Boolean = False
            Dim worksList As KoujiTankaIchiranEntity
            Dim wStr As String = String.Empty
            Static wkMeisyo As String = String.Empty
            Dim wkFlg As Boolean = False
            ' The skip test below comes down to the ItemPrice cell being empty. With Standard
            ' filled and ItemPrice empty it is (False Or True) AndAlso True, so the row is
            ' skipped. A row starts a record only when it has a detail price number.
            Try
                '値が入ってる場合単価設を作る
                If (_npo.GetCellString(row, columnindex.Standard, True, False) = String.Empty _
                    Or _npo.GetCellString(row, columnindex.ItemPrice, True, False) = String.Empty) _
                    AndAlso _npo.GetCellString(row, columnindex.ItemPrice, True, False) = String.Empty Then
                    'ヘッダ行をとらえた場合リバート

                Else
                    ' A code row whose row below has no price adds nothing and leaves row
                    ' unchanged.
                    wStr = _npo.GetCellString(row + 1, columnindex.UnitPrice, True, False)
                    If wStr.Equals(String.Empty) Then

                    Else
                        worksList = New KoujiTankaIchiranEntity()
                        worksList.WorkKubun = Hent.WorkKubun
                        worksList.TypeNumber = Hent.TypeNumber
                        worksList.KoujiNumber = Hent.KoujiNumber
                        _unitList.Add(worksList)

                        wStr = _npo.GetCellString(row, columnindex.ItemPrice, True, False)
                        worksList.TankaCode = wStr

                        ' The name is looked for first on the row above the code row.
                        wStr = _npo.GetCellString(row - 1, columnindex.Standard, True, False)
                        worksList.Meisyo = wStr
                        '名称規格が求めた値は空白かを判断する
                        If worksList.Meisyo.Equals(String.Empty) Then
                            worksList.Meisyo = _npo.GetCellString(row, columnindex.Standard, True, False)
                            wkFlg = True
                        End If
                        ' If the name came from the row above, Kikaku1 is the code row's Standard
                        ' cell, or the row below when that is empty. If the row above was empty,
                        ' the code row supplies the name and the row below supplies Kikaku1.
                        ' Example: rows 9, 10 and 11 hold "Pipe", "D300" and "Grade A" gives
                        ' Meisyo=Pipe and Kikaku1=D300. With row 9 empty it gives Meisyo=D300 and
                        ' Kikaku1=Grade A.
                        If wkFlg Then
                            wStr = _npo.GetCellString(row + 1, columnindex.Standard, True, False)
                            worksList.Kikaku1 = wStr
                        Else
                            wStr = _npo.GetCellString(row, columnindex.Standard, True, False)
                            worksList.Kikaku1 = wStr
                            If worksList.Kikaku1.Equals(String.Empty) Then
                                wStr = _npo.GetCellString(row + 1, columnindex.Standard, True, False)
                                worksList.Kikaku1 = wStr
                            End If


                        End If
                        ' The unit and the price are read from the price row below the code row.
                        wStr = _npo.GetCellString(row + 1, columnindex.Unit, True, False)
                        worksList.TaniName = wStr

                        wStr = _npo.GetCellString(row + 1, columnindex.UnitPrice, True, False)
                        ' A price that is no number leaves Tanka at 0, and the rest of the record
                        ' is still read.
                        If IsNumeric(wStr) Then worksList.Tanka = CDbl(wStr)
                        ' Kikaku2 joins the summary cells of both rows with no separator.
                        wStr = _npo.GetCellString(row, columnindex.Summary, True, False)
                        wStr &= _npo.GetCellString(row + 1, columnindex.Summary, True, False)
                        worksList.Kikaku2 = wStr
                        ' Moving past the price row tells GetUnitPriceList, through the ByRef row,
                        ' that two rows were used.
                        row += 1
                    End If
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return endFlg
        End Function


        ''' <summary>
        ''' ブロック情報から工種区分フォルダの数を調べる
        ''' </summary>
        ''' <param name="blockInfo">工種区分の情報を持つ配列</param>
        ''' <param name="lastDetailNumber">明細票のシート数</param>
        ''' <returns>工種区分数</returns>
        Private Function GetKindOfConstructionNumber(blockInfo() As Integer,
                                                     lastDetailNumber As Integer) As Integer
            ' When lastDetailNumber is 0, the result is one more than the index of the last
            ' positive entry in blockInfo. For {3, 0, 5, 0}, index 2 holds 5, so the result is 3.
            ' All entries 0 or below give 0.
            Dim result As Integer = 0

            Try
                If lastDetailNumber = 0 Then
                    For i As Integer = blockInfo.GetUpperBound(0) To blockInfo.GetLowerBound(0) Step -1
                        If blockInfo(i) > 0 Then
                            result = i + 1
                            Exit For
                        End If
                    Next
                Else
                    ' Any nonzero lastDetailNumber gives 6, whatever blockInfo holds.
                    result = 6
                End If
            Catch ex As Exception
                ' An exception, such as one from a Nothing blockInfo, is logged and 0 is returned.
                Logger.WriteError(ex)
            End Try

            Return result
        End Function
        ''' <summary>
        ''' 施行日に適用される有効日付、有効ID、歩掛係数使用開始月を取り出す
        ''' </summary>
        ''' <param name="condition">判定の基準となる工事条件の施行日</param>
        ''' <param name="effectiveDate">適用される有効日付</param>
        ''' <param name="productivityYears">適用される年数(歩掛用)</param>
        ''' <param name="costsYears">適用される年数(費用用)</param>
        ''' <param name="machineYears">適用される年数(機械単価用)</param>
        Private Sub GetEffectiveDate(condition As String, ByRef effectiveDate As String, ByRef publicationsDate As String, ByRef productivityYears As Integer,
                                     ByRef costsYears As Integer,
                                     ByRef machineYears As Integer)
            ' Reads every row of the effective-date master and fills the ByRef outputs from the
            ' rows dated on or before the condition date. If no row qualifies, the outputs keep
            ' the values the caller passed in.
            Dim table As DataTable = Nothing
            Using dao As New Robin.Common.DataOperators.UnitCostEffectiveDateMasterDataOperator("local")
                Try
                    table = dao.GetUnitCostEffectiveDateMasterData(0, "", "", "")
                Catch ex As Exception
                    Logger.WriteError(ex)
                End Try
            End Using

            ' A failed read leaves table as Nothing, so all outputs stay unchanged.
            If table IsNot Nothing Then
                If table.Rows.Count > 0 Then
                    For i As Integer = 0 To table.Rows.Count - 1 Step 1
                        Dim br As Date = CDate(table.Rows(i)("anno_domini_date"))
                        Dim c As New CultureInfo("ja-JP", True)
                        c.DateTimeFormat.Calendar = New JapaneseCalendar()
                        Dim s As String = br.ToString("ggyy年MM月", c)
                        ' An era's first year is written as 元年. It is rewritten as year 01 before
                        ' CDate parses it. A string CDate cannot parse throws here, outside the
                        ' Try, and the exception reaches the caller.
                        Dim baseDat As Date = CDate(Replace(condition, "元年", "01年"))
                        Dim M As Integer = DateAndTime.Month(br)
                        ' The loop stops at the first row dated after the condition date. Each
                        ' earlier row overwrites the outputs, so they hold the values of the last
                        ' row read before the stop.
                        If br > baseDat Then
                            Exit For
                        End If
                        effectiveDate = table.Rows(i)("anno_domini_date").ToString()
                        publicationsDate = table.Rows(i)("ad_publications_date").ToString()
                        Dim value As Integer = 0
                        ' If "years" does not parse as an integer, the three year outputs keep
                        ' their earlier values while the two date outputs still take this row's
                        ' values.
                        If Integer.TryParse(CStr(table.Rows(i)("years")), value) Then
                            ' Rows dated in months April to September count one year fewer. With
                            ' years = 5, a June date gives 4 and an October date gives 5.
                            If 3 < M AndAlso M < 10 Then
                                value -= 1
                            End If
                            productivityYears = value
                            costsYears = value
                            machineYears = value
                        End If
                    Next
                End If
            End If
            If table IsNot Nothing Then table.Dispose()
            table = Nothing
        End Sub

        ''' <summary>
        ''' 工種区分名称から工種区分コードを求める
        ''' </summary>
        ''' <param name="value">工種区分名称</param>
        ''' <returns>工種区分コード、求めらない場合はString.Empty</returns>
        Private Function GetKindOfConstructionCode(value As String) As String
            ' Looks up the code for a construction kind by name at level 2, filtered by
            ' _estimateDivision, Hent.TypeNumber and Hent.TanTekYmd. Returns String.Empty when no
            ' row matches.
            Dim result As String = String.Empty
            Dim Level As Integer = 2
            Dim entity As New PdfImportEntity
            entity.EstimateDivision = _estimateDivision
            ' Any name starting with 開削工事 is looked up as 開削.
            If CommonFunctions.Substring(value, 0, 4).Equals("開削工事") Then
                value = "開削"
            End If
            entity.KindOfConstructionName = value
            entity.TypeNumber = Hent.TypeNumber
            entity.TargetDate = Hent.TanTekYmd
            Dim table As DataTable = Nothing

            Using dao As New PdfImportDataOperator("local")
                Try
                    table = dao.GetKindOfConstructionMasterData(entity, Level)
                Catch ex As Exception
                    ' Lookup errors are rethrown to the caller after Using disposes dao.
                    Throw ex
                End Try

            End Using

            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                ' When several rows match, only the first one's division_number is used.
                result = table.Rows(0)("division_number").ToString()
            End If

            table.Dispose()
            table = Nothing

            Return result
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' disposedValue makes repeat calls do nothing. The workbook is closed before it is
            ' disposed, and the field is cleared so it is not used again.
            If Not Me.disposedValue Then
                If _npo IsNot Nothing Then
                    _npo.Close()
                    _npo.Dispose()
                    _npo = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub


        ''' <summary>
        ''' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
            Dispose(True)
        End Sub

        ''' <summary>
        ''' Column positions for one sheet, together with its sheet index. The constructor sets the
        ''' index and zeroes the columns it lists.
        ''' </summary>
        Private Structure DetailColumnIndex
            Public KindOfConstructionMax As Integer
            Public Construction As Integer
            Public Quantity As Integer
            Public Unit As Integer
            Public UnitPrice As Integer
            Public ItemPrice As Integer
            Public Note As Integer
            Public SheetIndex As Integer

            Public Sub New(targetSheetIndex As Integer)
                SheetIndex = targetSheetIndex
                KindOfConstructionMax = 0
                Quantity = 0
                Unit = 0
                UnitPrice = 0
                ItemPrice = 0
                Note = 0
            End Sub
        End Structure

        ''' <summary>
        ''' Column positions for one sheet, together with its sheet index. The constructor sets the
        ''' index and zeroes the columns it lists.
        ''' </summary>
        Private Structure ItemColumnIndex
            Public Construction As Integer
            Public Quantity As Integer
            Public Unit As Integer
            Public UnitPrice As Integer
            Public Amount As Integer
            Public ItemPrice As Integer
            Public Summary As Integer
            Public SheetIndex As Integer

            Public Sub New(targetSheetIndex As Integer)
                SheetIndex = targetSheetIndex
                Quantity = 0
                Unit = 0
                UnitPrice = 0
                Amount = 0
                ItemPrice = 0
                Summary = 0
            End Sub
        End Structure

        ''' <summary>
        ''' Like PriceListColumnIndex, it also keeps the row where data starts, in ConstStartRow.
        ''' The constructor zeroes every field except SheetIndex.
        ''' </summary>
        Private Structure ConstructinColumnIndex
            Public Standard As Integer
            Public Quantity As Integer
            Public Unit As Integer
            Public UnitPrice As Integer
            Public Amount As Integer
            Public ItemPrice As Integer
            Public Summary As Integer
            Public SheetIndex As Integer
            Public ConstStartRow As Integer

            Public Sub New(targetSheetIndex As Integer)
                SheetIndex = targetSheetIndex
                Standard = 0
                Quantity = 0
                Unit = 0
                UnitPrice = 0
                Amount = 0
                ItemPrice = 0
                Summary = 0
                ConstStartRow = 0
            End Sub
        End Structure

        ''' <summary>
        ''' Filled in by GetProceListColumnIndex, which numbers columns from 1. A header it does not
        ''' find keeps the value the field had at construction.
        ''' </summary>
        Private Structure PriceListColumnIndex
            Public Standard As Integer
            Public Quantity As Integer
            Public Unit As Integer
            Public UnitPrice As Integer
            Public Amount As Integer
            Public ItemPrice As Integer
            Public Summary As Integer
            Public SheetIndex As Integer
            Public ConstStartRow As Integer

            Public Sub New(targetSheetIndex As Integer)
                SheetIndex = targetSheetIndex
                Quantity = 0
                Unit = 0
                UnitPrice = 0
                Amount = 0
                ItemPrice = 0
                Summary = 0
            End Sub
        End Structure

    End Class
End Namespace
