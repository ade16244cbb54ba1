' Reads the construction breakdown sheets (施工内訳表) through the _npo worksheet reader and turns them
' into header and detail entities gathered in _constHeader and _constDetail.
' GetConstructionBreakdown is the driver: it walks sheets and rows with a GoTo loop, finds the
' title, and maps the header labels to columns through GetConstructColumnIndex. It then hands
' header rows, detail rows and totals rows to their helpers. GetWorkClassBreakdownData builds
' detail entities one row at a time, and MakeWorkClassBreakdownHeadr adds one header entity. All
' of them read whichever sheet _npo.SetWorksheet last selected, so a sheet must be set before its
' cells or LastRowNum are read, and column indexes must be mapped before any row is read by
' column. Keys come from Hent, and detail line numbers come from the shared _BreakDownNumber
' counter.
Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports PDFAnalyze
Imports Robin.Common
Imports Robin.PDFImporter.Entities

Namespace Utility

    Partial Public Class PrefectureEngniaringWorksReader
        Implements IDisposable

        ''' <summary>
        ''' Handles one sheet row. A row whose note starts with F, M, R, S, T, V or W opens a new
        ''' detail entity, and any other row adds its name, quantity and unit to the detail opened
        ''' last.
        ''' </summary>
        Private Function GetWorkClassBreakdownData(ByVal sheet As Integer, ByVal row As Integer, ByVal columnIndex As DetailColumnIndex, ByVal KoshuMeisai As String) As Boolean
            ' Returns True only when the unit-total marker row is reached. Every other path
            ' returns False, including a normal row and a row whose exception is logged.
            GetWorkClassBreakdownData = False
            Try
                ' 処理中の明細
                Static detail As KoujiSekouUchiwakeDEntity
                ' 最後に処理したレコード種別
                Static Oldrectype As String = String.Empty
                ' 単位の行数
                Static Kicakkyoyoji As String = "10000000"
                Static tsubamax As Integer = 0
                Static tsubanflgindex As Integer = 0

                Dim data As String = String.Empty
                Dim com As New PdfImportCommon
                Dim name As String = String.Empty
                Dim i As Integer
                Dim note As String
                Dim recType As String
                Dim bikou1 As String

                ' 名称取得用ループ
                For i = 1 To columnIndex.KindOfConstructionMax
                    ' The name can be split across the kind-of-construction columns 1 to
                    ' KindOfConstructionMax, so their trimmed texts are joined in column order.
                    name = name + _npo.GetCellString(row, i, True, True)
                Next

                ' "＊＊＊単位当り計＊＊＊"が来たらそれ以降明細には取込まない
                If name.Equals("＊＊＊単位当り計＊＊＊") Then
                    Return True
                End If

                note = _npo.GetCellString(row, columnIndex.Note, True, False)
                ' The first character of the note cell picks the record type. An empty note goes
                ' to Case Else and is treated as a continuation row.
                recType = Substring(note, 0, 1)

                Select Case recType
                    Case "F", "M", "R", "S", "T", "V", "W"

                        ' detail is Static, so this entity stays current across later calls until
                        ' the next F to W row replaces it.
                        detail = New KoujiSekouUchiwakeDEntity
                        detail.WorkKubun = Hent.WorkKubun
                        detail.TypeNumber = Hent.TypeNumber
                        detail.KoujiNumber = Hent.KoujiNumber
                        ' Drops the last character of the breakdown key, so "1230" gives "123". An
                        ' empty key makes Substring throw, and the exception is logged by the
                        ' Catch.
                        detail.UchiwakeNumber = KoshuMeisai.Substring(0, KoshuMeisai.Length - 1) ' 末尾の0を切り落とす
                        detail.MeisaiGyoNumber = _BreakDownNumber
                        ' The entity is added to the list before its remaining fields are filled,
                        ' and the assignments below go to that same object.
                        _constDetail.Add(detail)
                        ' Detail line numbers come from the shared _BreakDownNumber counter, so
                        ' they keep counting across calls and breakdowns.
                        _BreakDownNumber += 1
                        Oldrectype = String.Empty
                        tsubanflgindex = tsubanflgindex + 1

                        detail.Meisyo = Substring(name, 0, 100)
                        If MatchingValues(recType, "S", "V") Then

                            ' S and V rows keep the first six note characters as Bikou1. The loop
                            ' below gathers Bikou3 and the table number from this row and the note
                            ' cells of the rows under it.
                            bikou1 = Substring(note, 0, 6).Trim
                            Dim tableNumber As String = String.Empty
                            Dim bikou3 As String = String.Empty
                            Dim bikou3firstfg As Boolean = False
                            i = row
                            Do
                                data = _npo.GetCellString(i, columnIndex.Note, False, True)
                                ' A note containing "=" starts or continues the Bikou3 text. The
                                ' text is joined without separators.
                                If data.Contains("=") Then
                                    bikou3 = bikou3 + data
                                    bikou3firstfg = True
                                Else
                                    If Substring(data, data.Length - 2).Equals("号表") Then
                                        ' The last eight characters hold a table label. For
                                        ' "12-345号表" the first six characters are "12-345", and
                                        ' removing the hyphen gives "12345", so Bikou2 becomes
                                        ' "施工12345号".
                                        tableNumber = Substring(data, data.Length - 8)
                                        tableNumber = Substring(tableNumber, 0, 6).Replace("-", String.Empty)
                                        Exit Do
                                    Else
                                        ' Note lines met before the first "=" line are not kept.
                                        If bikou3firstfg = False Then

                                        Else
                                            bikou3 = bikou3 + data
                                        End If

                                    End If
                                End If

                                ' 数量、単位チェック
                                Dim unit As String = _npo.GetCellString(i, columnIndex.Unit, True, False)
                                ' The scan stops at the first row with a unit, and that row may be
                                ' the record row itself. In that case only its own note is read.
                                If unit.Equals(String.Empty) Then

                                Else

                                    Exit Do

                                End If
                                i = i + 1
                            Loop While i <= _npo.LastRowNum
                            detail.Bikou1 = bikou1
                            If tableNumber.Equals(String.Empty) Then

                            Else
                                detail.Bikou2 = String.Format("施工{0}号", tableNumber)
                            End If
                            detail.Bikou3 = bikou3
                        Else
                            ' Record types other than S and V keep the first nine note characters
                            ' as Bikou1 and have no Bikou2 or Bikou3.
                            detail.Bikou1 = Substring(note, 0, 9)
                        End If

                        Oldrectype = recType

                        tsubamax = 1
                        Exit Select
                    ' If a row with a name comes before any F to W row, detail is still Nothing. The
                    ' exception is logged and False is returned.
                    Case Else
                        ' 規格が名称に係る場合
                        If name.Equals(String.Empty) Then
                        Else

                            ' On continuation rows the first non-empty name becomes Kikaku, and
                            ' later names go to Tekiyo separated by one space. For example, rows
                            ' "A", "B" and "C" give Kikaku "A" and Tekiyo "B C".
                            If detail.Kikaku.Equals(String.Empty) Then
                                detail.Kikaku = name
                            Else
                                If detail.Tekiyo.Equals(String.Empty) Then

                                Else
                                    detail.Tekiyo += Space(1)
                                End If
                                detail.Tekiyo += name
                            End If

                        End If

                        data = _npo.GetCellString(row, columnIndex.Quantity, False, True)
                        ' Characters are removed by the shared cleaning pattern Six before the
                        ' quantity is turned into a number.
                        data = com.DeleteUnnecessaryCharacter(data, PdfImportCommon.DeleteCharacterPattern.Six)
                        Dim qua As Double = com.NullValueToDouble(data)
                        Dim tanis As String = _npo.GetCellString(row, columnIndex.Unit, True, False)
                        ' A quantity is stored only when it is positive and the row has a unit. A
                        ' later row that meets both tests overwrites Suryo and TaniName.
                        If qua > 0 Then
                            If tanis.Equals(String.Empty) Then

                            Else
                                detail.Suryo = qua
                                ' The unit is stored in full-width characters.
                                detail.TaniName = StrConv(tanis, VbStrConv.Wide)
                            End If

                        End If

                End Select

            Catch ex As Exception
                ' Errors are logged and not rethrown, so the caller only sees False.
                WriteError(ex)
            End Try

        End Function

        ''' <summary>
        ''' Creates the header entity for one work-class breakdown. The keys come from Hent, the
        ''' name from KoushuName, the region code from a fixed cell, and the quantity and unit from
        ''' the row below the given row.
        ''' </summary>
        Private Function MakeWorkClassBreakdownHeadr(ByVal sheet As Integer, ByVal row As Integer, ByVal columnIndex As DetailColumnIndex, ByVal KoshuMeisai As String, ByVal KoushuName As String) As Boolean
            ' 初期化
            MakeWorkClassBreakdownHeadr = True

            Dim Kijyokankei As String = String.Empty
            Dim ishuzn As String = String.Empty
            Dim hinmei As String = String.Empty
            Dim kizyu As String = String.Empty
            Dim gennebi As String = String.Empty
            Dim detfnd() As String = {String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty}

            Try
                ' 工事設計書工種別内訳Ｈデータの登録
                Dim header As New KoujiSekoUchiwakeEntity
                header.KoujiNumber = Hent.KoujiNumber
                header.WorkKubun = Hent.WorkKubun
                header.TypeNumber = Hent.TypeNumber
                header.KoujiNumber = Hent.KoujiNumber
                ' The header is added before its remaining fields are set, and the assignments
                ' below change that same object.
                _constHeader.Add(header)

                ' Drops the last character of the breakdown key, so "1230" gives "123". An empty
                ' key throws, and the function then returns False.
                header.UchiwakeNumber = KoshuMeisai.Substring(0, KoshuMeisai.Length - 1) ' 末尾の0を切り落とす
                header.Meisyo = KoushuName

                ' The region code is always read from row 4, column 3 of the current sheet,
                ' whatever row was passed in.
                Kijyokankei = _npo.GetCellString(4, 3, True, False)
                header.LocalCode = Kijyokankei


                header.Kikaku = ""
                header.Tekiyo = ""
                ' The quantity and unit come from the row right after the one passed in.
                header.Suryo = _npo.GetCellString(row + 1, columnIndex.Quantity, True, False)
                header.TaniName = _npo.GetCellString(row + 1, columnIndex.Unit, True, False)

            Catch ex As Exception
                WriteError(ex)
                MakeWorkClassBreakdownHeadr = False
            End Try


        End Function

        ''' <summary>
        ''' Walks the breakdown sheets from detailSheetStart onward. For each breakdown it maps the
        ''' columns, reads its header once, emits detail records in row blocks, and reads unit-price
        ''' conditions after the totals row. It moves to the next sheet at each sheet end, and stops
        ''' after the last sheet, at a design-document cover sheet, or past EndSheet.
        ''' </summary>
        Private Sub GetConstructionBreakdown(ByVal detailSheetStart As Integer, ByVal EndSheet As Integer)
            Try
                ' 構造体設定
                Dim _ConstIndex As ConstructinColumnIndex
                ' _rows(0) is the first row to scan on a sheet, which is 2, or 3 when the title
                ' sits on row 3. _rows(1) is that sheet's last row.
                Dim _rows() As Integer = {2, 0}

                '詳細シート
                Dim DetailSheet As Integer = detailSheetStart

                Dim DetailStartRow As Integer = _rows(0)

                ' 施工内訳書情報の設定

                ' 施工内訳書工種別内訳Ｈデータ採番 
                Dim _ConstbetaNumber As Integer = _BreakDownNumber

                ' 合計出力区分  
                Dim _SummoryDisp As Boolean = True

                'ブレイク日付用 
                Dim _BreakDate As Boolean = False

                ' headerPending is True while the header of the current breakdown still has to be
                ' read from the next title area.
                Dim headerPending As Boolean = True
                ' Each detail record takes _Meisaigyou rows: three at first, and one after a
                ' totals row has been met.
                Dim _Meisaigyou As Integer = 3
                Dim prevUchiwakeNumber As String = ""
                Dim uchiwakeNumber As String = ""
                Dim _bettuGeneHyo As Boolean = False
                Dim titleRow As Integer = 2

                _npo.SetWorksheet(DetailSheet)
                _rows(1) = _npo.LastRowNum


' Main loop. Every path below either leaves the Sub or jumps back here with the row, sheet and
' header state updated.
p10:
                ' A sheet counts as a breakdown sheet only when "施工内訳表" appears in rows 2 or 3,
                ' columns 3 to 5.
                If _npo.GetCellString(2, 3, False, True).Equals("施工内訳表") _
                  OrElse _npo.GetCellString(2, 4, False, True).Equals("施工内訳表") _
                  OrElse _npo.GetCellString(2, 5, False, True).Equals("施工内訳表") _
                  OrElse _npo.GetCellString(3, 3, False, True).Equals("施工内訳表") _
                  OrElse _npo.GetCellString(3, 4, False, True).Equals("施工内訳表") _
                  OrElse _npo.GetCellString(3, 5, False, True).Equals("施工内訳表") Then
                    ' titleRow is 2 on the first pass, rises by one on each fall-through to p10
                    ' and returns to 2 after a totals row or at a sheet that starts another
                    ' breakdown. The start row and column layout are re-read only when the title
                    ' sits on that row.
                    If _npo.GetCellString(titleRow, 3, False, True).Equals("施工内訳表") _
                      OrElse _npo.GetCellString(titleRow, 4, False, True).Equals("施工内訳表") _
                      OrElse _npo.GetCellString(titleRow, 5, False, True).Equals("施工内訳表") Then
                        If titleRow = 2 Then
                            _rows = {2, 0}
                        Else
                            _rows = {3, 0}
                        End If
                        DetailStartRow = _rows(0)
                        _BreakDate = True
                    End If
                    If _BreakDate = True Then
                        _BreakDate = False
                        _rows(1) = _npo.LastRowNum

                        ' GetConstructColumnIndex takes DetailStartRow ByRef and leaves it on the
                        ' header row where the note column was found.
                        _ConstIndex = New ConstructinColumnIndex(DetailSheet)

                        If GetConstructColumnIndex(DetailStartRow, _ConstIndex) = False Then ' 列インデックスの取得
                            ' スタートが取れない場合エラー終了
                            Throw New Exception("施工内訳表の書式が不明です！")
                        End If

                        If headerPending Then
                            ' 工種名称を記録
                            prevUchiwakeNumber = uchiwakeNumber

                            ' When this header check succeeds and sets _bettuGeneHyo, the sheet is
                            ' skipped and the title search starts again on the next sheet.
                            If GetConstHeadersabunn(DetailSheet, DetailStartRow, _ConstIndex, prevUchiwakeNumber, _bettuGeneHyo) Then
                                ' ヘッダーを取得
                                If _bettuGeneHyo Then
                                    DetailSheet = DetailSheet + 1
                                    If DetailSheet > _npo.NumberOfSheets Then
                                        Exit Sub
                                    End If
                                    _npo.SetWorksheet(DetailSheet)
                                    _rows(1) = _npo.LastRowNum
                                    DetailStartRow = _rows(0)
                                    headerPending = True
                                    GoTo p10
                                End If
                            End If

                            If GetConstructionHeader(DetailSheet,
                                                      DetailStartRow, _ConstIndex, _bettuGeneHyo) Then
                                ' ヘッダーを取得
                                headerPending = False
                                ' Detail reading never starts above the first row under the column
                                ' headings.
                                If DetailStartRow < _ConstIndex.ConstStartRow Then
                                    DetailStartRow = _ConstIndex.ConstStartRow
                                End If
                                ' _uchiwakeNumber is read back from the class after the header
                                ' helper has run, and it becomes the key for the next header
                                ' comparison.
                                uchiwakeNumber = _uchiwakeNumber
                                prevUchiwakeNumber = uchiwakeNumber
                                If _bettuGeneHyo Then
                                    DetailSheet = DetailSheet + 1
                                    If DetailSheet > _npo.NumberOfSheets Then
                                        Exit Sub
                                    End If
                                    _npo.SetWorksheet(DetailSheet)
                                    _rows(1) = _npo.LastRowNum
                                    DetailStartRow = _rows(0)
                                    headerPending = True
                                    GoTo p10
                                End If

                            Else
                                Throw New Exception("施工内訳表の書式が不明です！")
                            End If
                        End If
                    End If

                    ' A detail record is read only at or below the heading rows. On success the
                    ' row advances by _Meisaigyou in total, together with the increment below:
                    ' with 3, a block at row 10 moves the next read to row 13.
                    If _SummoryDisp And _ConstIndex.ConstStartRow <= DetailStartRow Then
                        ' 工種別内訳レコード出力処理
                        If GetConstructionDetail(_ConstbetaNumber,
                                                  DetailStartRow, _ConstIndex, _Meisaigyou) Then
                            _ConstbetaNumber += 1
                            DetailStartRow += _Meisaigyou - 1
                        End If
                    End If
                    ' 頭出し数をカウント
                    DetailStartRow += 1
                    ' Past the sheet's last row, the scan moves to the next sheet or ends normally
                    ' when none is left.
                    If DetailStartRow > _rows(1) Then
                        DetailSheet = DetailSheet + 1
                        If DetailSheet > _npo.NumberOfSheets Then
                            ' 無事に抜けられた
                            Exit Sub
                        Else
                            _npo.SetWorksheet(DetailSheet)
                            ' DetailStartRow here still points past the previous sheet's end. If
                            ' the header check fails, the next sheet is treated as a new breakdown
                            ' from row 2.
                            If Not GetConstHeadersabunn(DetailSheet, DetailStartRow, _ConstIndex, prevUchiwakeNumber, _bettuGeneHyo) Then
                                titleRow = 2
                                _rows(1) = _npo.LastRowNum
                                DetailStartRow = _rows(0)
                                headerPending = True
                                GoTo p10
                            End If

                            If _bettuGeneHyo Then
                                _rows(1) = _npo.LastRowNum
                                DetailStartRow = _rows(0)
                                headerPending = True
                                GoTo p10
                            Else
                                headerPending = False
                                uchiwakeNumber = _uchiwakeNumber
                            End If

                            _rows(1) = _npo.LastRowNum
                            DetailStartRow = _rows(0)

                            If headerPending Then
                            Else
                                ' headerPending is False on this path, so the scan always resumes
                                ' at the first detail row of the mapped columns.
                                DetailStartRow = _ConstIndex.ConstStartRow
                            End If

                            GoTo p10
                        End If
                    End If
                    ' A per-square-metre marker row skips one full detail block.
                    If _npo.GetCellString(DetailStartRow, 2, False, True).Equals("＊１㎡当り＊") Then
                        DetailStartRow = DetailStartRow + _Meisaigyou
                    End If

                    ' A totals row ends this breakdown. The unit-price conditions below it are
                    ' read, later detail reads take one row each, and the title probe starts again
                    ' at row 2 on the next sheet.
                    If _npo.GetCellString(DetailStartRow, 2, False, True).Equals("＊＊＊合計＊＊＊") _
                      OrElse _npo.GetCellString(DetailStartRow, 2, False, True).Equals("＊＊＊単位当り計＊＊＊") Then
                        ' The rows from just below the totals row to the sheet end are handed over
                        ' for unit-price conditions.
                        GetUnitPriceIdentification(DetailStartRow + 1, _npo.LastRowNum, False)
                        _Meisaigyou = 1
                        titleRow = 2
                        DetailSheet = DetailSheet + 1
                        If DetailSheet > _npo.NumberOfSheets Then
                            ' 無事に抜けられた
                            Exit Sub
                        Else
                            _npo.SetWorksheet(DetailSheet)
                            ' When the next sheet passes the header check, it is skipped and the
                            ' scan starts again on the sheet after it.
                            If GetConstHeadersabunn(DetailSheet, DetailStartRow, _ConstIndex, prevUchiwakeNumber, _bettuGeneHyo) Then
                                DetailSheet = DetailSheet + 1
                                If DetailSheet > _npo.NumberOfSheets Then
                                    ' 無事に抜けられた
                                    Exit Sub
                                End If
                                _npo.SetWorksheet(DetailSheet)
                                _rows(1) = _npo.LastRowNum
                                DetailStartRow = _rows(0)
                                headerPending = True
                                GoTo p10
                            Else

                                If _bettuGeneHyo Then
                                Else
                                End If
                                _rows(1) = _npo.LastRowNum
                                DetailStartRow = _rows(0)
                                headerPending = True
                                GoTo p10
                            End If
                        End If
                    Else
                        _BreakDate = False
                    End If

                Else

                    ' A sheet without the title is skipped. The scan ends when the sheets run out,
                    ' when a design-document or basic-information cover sheet appears, or when
                    ' EndSheet is passed.
                    DetailSheet = DetailSheet + 1
                    If DetailSheet > _npo.NumberOfSheets Then
                        ' 無事に抜けられた
                        Exit Sub
                    End If
                    _npo.SetWorksheet(DetailSheet)
                    _rows(1) = _npo.LastRowNum
                    If MatchingValues(_npo.GetCellString(3, 2, False, True), "工事設計書", "工事等設計書", "設計基本情報") OrElse
                       _npo.GetCellString(2, 1, False, True).Equals("設計基本情報") OrElse DetailSheet > EndSheet Then
                        Exit Sub
                    End If
                    ' The start row goes back to _rows(0), which may still be 3 from a title found
                    ' on row 3.
                    DetailStartRow = _rows(0)
                End If

                ' titleRow also rises on each ordinary row advance, so the title row check only
                ' matches again after titleRow is reset.
                titleRow = titleRow + 1

                GoTo p10

            Catch ex As Exception
                ' Errors, including the format exceptions thrown above, end the scan here with
                ' only a log entry.
                WriteError(ex)
            End Try

        End Sub

        ''' <summary>
        ''' 列インデックスの取得
        ''' </summary>
        Private Function GetConstructColumnIndex(ByRef row As Integer,
                                             ByRef columnindex As ConstructinColumnIndex) As Boolean
            ' Finds the column of each heading label from the given row downward. It returns True
            ' as soon as the note column is found, and leaves row on that heading row.
            GetConstructColumnIndex = True

            Try
                ' Rows up to 7 and columns 1 to 26 are searched, one row at a time from left to
                ' right.
                Dim rows() As Integer = {row, 7}, colum() As Integer = {1, 26}

                Dim retstr As String
                Dim okrowstart As Integer = row

                Dim i As Integer = colum(0)
                Do
                    retstr = _npo.GetCellString(row, i, False, True)
                    Select Case retstr
                        Case "名称・規格など"
                            columnindex.Standard = i
                            ' The layout type depends on where the search started: row 2 gives the
                            ' normal types, and any other start gives the Shutyu types.
                            columnindex.ConstructionType = If(okrowstart = 2, ConstructinColumnIndex.WorkTypeKbn.Nomal, ConstructinColumnIndex.WorkTypeKbn.Shutyu)
                            ' Detail rows start on the row right under the headings. If both
                            ' standard labels appear, the one found later wins.
                            columnindex.ConstStartRow = row + 1

                        Case "代表機労材規格"
                            columnindex.Standard = i
                            columnindex.ConstructionType = If(okrowstart = 2, ConstructinColumnIndex.WorkTypeKbn.NomalGensyu, ConstructinColumnIndex.WorkTypeKbn.ShutyuGensyu)
                            columnindex.ConstStartRow = row + 1

                        Case "数量"
                            columnindex.Quantity = i

                        Case "単位"
                            columnindex.Unit = i

                        Case "単価"
                            columnindex.UnitPrice = i

                        Case "金額"
                            columnindex.Amount = i

                        Case "代表機労材規格(東京地区)"
                            columnindex.TokyoStandard = i

                        Case "単価(東京地区)"
                            columnindex.TokyoPrice = i

                        ' The note column ends the search at once, so any label to the right of it
                        ' on that row is not mapped.
                        Case "備考", ")備考"
                            columnindex.Note = i
                            Exit Function

                    End Select

                    i = i + 1


                    ' After column 26 the search wraps to column 1 of the next row, and it stops
                    ' once row passes 7.
                    If i > colum(1) Then
                        row = row + 1
                        i = 1
                        If row > rows(1) Then
                            Exit Do
                        End If
                    End If
                Loop

                ' No note column was found, and row is left one past the last row searched.
                Return False
            Catch ex As Exception
                ' An exception is only logged, and the function returns the True set at entry.
                WriteError(ex)
            End Try

        End Function

    End Class
End Namespace
