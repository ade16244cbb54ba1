' Reads a unit-price list out of workbook sheets through _npo and turns the rows into
' KoujiTankaIchiranEntity items in _unitList and KoujiTankaTokuteiEntity items in _unitPrice, and
' adds helpers that classify construction codes, look up master tables and close the workbook.
' GetUnitPriceList drives the reading: for each sheet it calls GetProceListColumnIndex to find the
' heading row and the column of each caption, then calls GetPriceListData once per row. The
' reading depends on shared state: the sheet selected on _npo, the header values in Hent, the
' counters _UnitCodeSeq and _PluralKoujiNumber, and the code remembered from the previous row.
' Dispose closes and releases _npo, so every read must happen before it.
Imports Robin.Common.DataOperators
Imports Robin.PDFImporter.Entities
Imports Robin.PDFImporter.DataOperators
Imports Robin.PDFImporter.Utility
Imports System.Windows.Forms
Imports Tortalix.Standard
Imports Tortalix.Standard.BaseClass
Imports Tortalix.Standard.Logging

Namespace Utility

    Partial Public Class PrefectureEngniaringWorksReader
        Implements IDisposable

#Region "内部定義"
        ''' <summary>
        ''' Column numbers for a detail sheet, together with the index of the sheet they belong to;
        ''' the constructor starts every column at zero.
        ''' </summary>
        Private Structure DetailColumnIndex
            Public KindOfConstructionMax As Integer
            Public Quantity As Integer
            Public Unit As Integer
            Public UnitPrice As Integer
            Public Amount As Integer
            Public Note As Integer
            Public SheetIndex As Integer

            Public Sub New(sheetIndex As Integer)
                Me.SheetIndex = sheetIndex
                KindOfConstructionMax = 0
                Quantity = 0
                Unit = 0
                UnitPrice = 0
                Amount = 0
                Note = 0
            End Sub
        End Structure

        ''' <summary>
        ''' Same layout as DetailColumnIndex, kept as a separate type for work-class sheets; each
        ''' column starts at zero.
        ''' </summary>
        Private Structure WorkClassColumnIndex
            Public KindOfConstructionMax As Integer
            Public Quantity As Integer
            Public Unit As Integer
            Public UnitPrice As Integer
            Public Amount As Integer
            Public Note As Integer
            Public SheetIndex As Integer

            Public Sub New(sheetIndex As Integer)
                Me.SheetIndex = sheetIndex
                KindOfConstructionMax = 0
                Quantity = 0
                Unit = 0
                UnitPrice = 0
                Amount = 0
                Note = 0
            End Sub
        End Structure

        ''' <summary>
        ''' Column numbers for a construction detail sheet, plus the row where the details begin and
        ''' the layout kind (one of the WorkTypeKbn values).
        ''' </summary>
        Private Structure ConstructinColumnIndex
            Public Standard As Integer
            Public Quantity As Integer
            Public Unit As Integer
            Public UnitPrice As Integer
            Public Amount As Integer
            Public Note As Integer
            Public TokyoStandard As Integer
            Public TokyoPrice As Integer
            Public SheetIndex As Integer
            Public ConstStartRow As Integer
            Public ConstructionType As Integer

            ''' <summary>
            ''' 明細の書式区分（ConstructionType に設定する値）
            ''' </summary>
            Public Enum WorkTypeKbn
                ''' <summary>2行目から検索した見出し「名称・規格など」</summary>
                Nomal = 1
                ''' <summary>2行目から検索した見出し「代表機労材規格」</summary>
                NomalGensyu = 2
                ''' <summary>2行目以外から検索した見出し「名称・規格など」</summary>
                Shutyu = 3
                ''' <summary>2行目以外から検索した見出し「代表機労材規格」</summary>
                ShutyuGensyu = 4
            End Enum

            Public Sub New(sheetIndex As Integer)
                Me.SheetIndex = sheetIndex
                Standard = 0
                Quantity = 0
                Unit = 0
                UnitPrice = 0
                Amount = 0
                Note = 0
                TokyoStandard = 0
                TokyoPrice = 0
                ConstStartRow = 0
                ConstructionType = 0
            End Sub
        End Structure

        ''' <summary>
        ''' GetProceListColumnIndex fills these column numbers from the heading captions. A zero
        ''' means the caption was not found, and GetPriceListData reads Standard1, Standard2,
        ''' Aggregation and Quantity only when they are positive.
        ''' </summary>
        Private Structure PriceListColumnIndex
            Public Code As Integer
            Public Name As Integer
            Public Standard1 As Integer
            Public Standard2 As Integer
            Public Unit As Integer
            Public UnitPrice1 As Integer
            Public UnitPrice2 As Integer
            Public UnitPrice3 As Integer
            Public UnitPrice4 As Integer
            Public Aggregation As Integer
            Public Summary As Integer
            Public Quantity As Integer
            Public SheetIndex As Integer
            ''' <summary>
            ''' Set to the row just below the コード heading.
            ''' </summary>
            Public ListStartRow As Integer

            Public Sub New(sheetIndex As Integer)
                Me.SheetIndex = sheetIndex
                Code = 0
                Name = 0
                Standard1 = 0
                Standard2 = 0
                Unit = 0
                UnitPrice1 = 0
                UnitPrice2 = 0
                UnitPrice3 = 0
                UnitPrice4 = 0
                Aggregation = 0
                Summary = 0
                Quantity = 0
                ListStartRow = 0
            End Sub
        End Structure

        ''' <summary>
        ''' Reads setting lines of the form ID=value name, starting at row and moving down, and adds
        ''' one KoujiTankaTokuteiEntity per pair to _unitPrice. row is advanced ByRef. LastFlg is
        ''' set only when the scan runs past MaxRow. The result is False only when an exception was
        ''' logged.
        ''' </summary>
        Private Function GetUnitPriceIdentification(ByRef row As Integer, MaxRow As Integer, ByRef LastFlg As Boolean) As Boolean
            Dim success As Boolean = True
            Dim moji As String = String.Empty
            Dim entity As KoujiTankaTokuteiEntity
            Dim flg As Boolean = False


            Try
                Do
                    ' An empty column 2 ends the scan through Exit Try. This skips LastFlg = True
                    ' and leaves row on the empty row, which tells the caller the block stopped
                    ' before MaxRow.
                    If String.IsNullOrEmpty(_npo.GetCellString(row, 2, False, False)) Then
                        Exit Try
                    End If

                    moji = _npo.GetCellString(row, 2, True, False) _
                        & _npo.GetCellString(row, 3, True, False) _
                        & _npo.GetCellString(row, 4, True, False)

                    ' InStr is 1-based and gives 0 when the text is absent. The test holds when
                    ' the text has a space and "=" comes after the first one, meaning column 2
                    ' starts with a word before the pair. The text is then rebuilt from column 2 up
                    ' to its first space, plus columns 3, 4 and 5. flg is set because column 5 is
                    ' now used up.
                    If InStr(moji, " ") > 0 AndAlso InStr(moji, "=") > InStr(moji, " ") Then
                        moji = _npo.GetCellString(row, 2, True, False)
                        Dim nint As Integer = InStr(moji, " ")
                        moji = moji.Substring(0, nint - 1)

                        moji = moji & _npo.GetCellString(row, 3, True, False) _
                            & " " _
                            & _npo.GetCellString(row, 4, False, False) _
                            & _npo.GetCellString(row, 5, True, False)
                        flg = True
                    End If

                    ' First pair of the row, taken from columns 2 to 4, or from the rebuilt text
                    ' when the test above matched.
                    If InStr(moji, "=") > 0 Then 'ここは前の列に名称が入っているのかを確認中。

                        ' Each entity copies the current header keys from Hent and the current
                        ' _uchiwakeNumber, so these must be set before the call.
                        entity = New KoujiTankaTokuteiEntity
                        entity.WorkKubun = Hent.WorkKubun
                        entity.TypeNumber = Hent.TypeNumber
                        entity.KoujiNumber = Hent.KoujiNumber
                        entity.UchiwakeNumber = _uchiwakeNumber
                        _unitPrice.Add(entity)

                        ' The text before the first space is split on "=", and the trimmed rest is
                        ' the name. For example "K=2 標準" gives TypeId "K", SettingValue "2" and
                        ' SettingName "標準"; "K=2" without a space gives no name.
                        Dim sint As Integer = InStr(moji & " ", " ")
                        Dim setval As String = Substring(moji, 0, sint - 1)
                        Dim setName As String = Trim(Substring(moji, sint))
                        Dim mojv() As String = Split(setval, "=")
                        entity.TypeId = mojv(0)
                        entity.SettingValue = mojv(1)
                        entity.SettingName = setName
                    End If
                    ' A row can hold a second pair in columns 5 to 7, so a single row can yield
                    ' two entities.
                    moji = _npo.GetCellString(row, 5, True, False) _
                        & _npo.GetCellString(row, 6, True, False) _
                        & _npo.GetCellString(row, 7, True, False)

                    ' When flg is True, column 5 was already joined into the first pair, so this
                    ' second read is skipped to keep the same text from being recorded twice.
                    If InStr(moji, "=") > 0 And flg = False Then 'ここは上のブロックの続きなのかを確認中
                        entity = New KoujiTankaTokuteiEntity
                        entity.WorkKubun = Hent.WorkKubun
                        entity.TypeNumber = Hent.TypeNumber
                        entity.KoujiNumber = Hent.KoujiNumber
                        entity.UchiwakeNumber = _uchiwakeNumber
                        _unitPrice.Add(entity)

                        Dim sint As Integer = InStr(moji & " ", " ")
                        Dim setval As String = Substring(moji, 0, sint - 1)
                        Dim setName As String = Trim(Substring(moji, sint))
                        Dim mojv() As String = Split(setval, "=")
                        entity.TypeId = mojv(0)
                        entity.SettingValue = mojv(1)
                        entity.SettingName = setName
                    End If
                    ' flg is cleared for each row, so the column-5 rule applies only to the row
                    ' where it was set.
                    flg = False
                    row = row + 1
                    If row > MaxRow Then
                        Exit Do
                    End If
                Loop
                LastFlg = True
            Catch ex As Exception
                ' Entities added before the failure stay in _unitPrice.
                Logger.WriteError(ex)
                success = False
            End Try

            Return success
        End Function


        ''' <summary>
        ''' Walks the price-list sheets from detailSheetStart, reading each sheet's heading and then
        ''' its rows. It stops at the end of the workbook, at a sheet that begins a design document,
        ''' or once EndSheet is passed. Any error is logged, not raised.
        ''' </summary>
        Private Sub GetUnitPriceList(ByVal detailSheetStart As Integer, EndSheet As Integer)
            Dim sheetNumber As Integer
            Dim row As Integer
            Dim number As Integer
            Dim columnindex As PriceListColumnIndex
            ' MaxRow(0) is the row where a sheet's heading search starts (2). MaxRow(1) holds the
            ' last row of the sheet currently selected.
            Dim MaxRow As Integer() = {2, 0}
            Try

                sheetNumber = detailSheetStart
                row = MaxRow(0)
                number = 0
                _npo.SetWorksheet(sheetNumber)

                Do
                    ' row equals 2 only at the start of a sheet, so the heading is searched once
                    ' per sheet and the sheet's last row is taken at that moment.
                    If row = 2 Then
                        MaxRow(1) = _npo.LastRowNum
                        columnindex = New PriceListColumnIndex(sheetNumber)
                        ' When no heading is found, the loop ends quietly if rows were already
                        ' counted. Otherwise the exception below is raised, and the Catch at the
                        ' end of this method logs it.
                        If GetProceListColumnIndex(row, columnindex) = False Then
                            If number > 0 Then
                                Exit Do
                            Else
                                Throw New Exception("登録単価一覧表データではありません！")
                            End If
                        End If
                        ' GetProceListColumnIndex has already moved row one below the heading row.
                        ' This adds one more, so for a heading found on row 3, data reading starts
                        ' on row 5.
                        row = row + 1 '項目名行分移動
                    End If

                    ' GetPriceListData also moves row ByRef past any continuation rows it merged
                    ' into the record, so the increment below lands on the next code row.
                    If GetPriceListData(number, sheetNumber, row, columnindex) Then
                        number = number + 1
                        row = row + 1 '次の行から読み込むために移動
                    End If
                    row = row + 1
                    If row > MaxRow(1) Then
                        sheetNumber = sheetNumber + 1
                        If sheetNumber > _npo.NumberOfSheets Then
                            Exit Do
                        End If
                        _npo.SetWorksheet(sheetNumber)
                        ' The next sheet is selected first and then checked. A title in cell (3,2)
                        ' or the caption 設計基本情報 in cell (2,1) marks the start of another section,
                        ' and reading ends there.
                        If (MatchingValues(_npo.GetCellString(3, 2, False, True), "工事設計書", "工事等設計書", "設計基本情報")) OrElse _npo.GetCellString(2, 1, False, True).Equals("設計基本情報") OrElse sheetNumber > EndSheet Then
                            Exit Do
                        End If

                        row = MaxRow(0)
                    End If
                Loop

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Scans rows from row through 6 and columns 1 to 26, matching each cell to a heading
        ''' caption by exact text and storing its column. The search succeeds at the first 集計 or 製品
        ''' caption, which also moves row one down. It fails when row 6 is passed without finding
        ''' one.
        ''' </summary>
        Private Function GetProceListColumnIndex(ByRef row As Integer, ByRef columnIndex As PriceListColumnIndex) As Boolean
            Dim retSuccess As Boolean = True
            Try
                Dim MaxRow As Integer() = {row, 6}
                Dim MaxColumn As Integer() = {1, 26}
                Dim col As Integer = MaxColumn(0)
                Dim l_str As String

                Do
                    l_str = _npo.GetCellString(row, col, False, True)
                    Select Case l_str
                        Case "コード"
                            columnIndex.Code = col
                            columnIndex.ListStartRow = row + 1
                        Case "名称・規格１・規格２", "名称", "名称・規格１"
                            columnIndex.Name = col
                        Case "規格１・規格２・摘要"
                            columnIndex.Standard1 = col
                        Case "規格２・摘要"
                            columnIndex.Standard2 = col
                        Case "数量"
                            columnIndex.Quantity = col
                        Case "単位"
                            columnIndex.Unit = col
                        Case "単価"
                            ' Repeated 単価 captions fill UnitPrice1 to UnitPrice4 from left to
                            ' right. For example, captions in columns 8, 9 and 10 give 8, 9 and
                            ' 10. A fifth or later caption overwrites UnitPrice4.
                            If columnIndex.UnitPrice1 = 0 Then
                                columnIndex.UnitPrice1 = col
                            ElseIf columnIndex.UnitPrice1 <> 0 And columnIndex.UnitPrice2 = 0 Then
                                columnIndex.UnitPrice2 = col
                            ElseIf columnIndex.UnitPrice1 <> 0 And columnIndex.UnitPrice2 <> 0 And columnIndex.UnitPrice3 = 0 Then
                                columnIndex.UnitPrice3 = col
                            Else
                                columnIndex.UnitPrice4 = col
                            End If

                        Case "特殊"
                            columnIndex.Aggregation = col
                        ' This caption is taken as the last heading, so any captions to its right
                        ' on the same row are never matched.
                        Case "集計", "製品"
                            columnIndex.Summary = col
                            row = row + 1
                            Exit Do
                        Case Else
                    End Select
                    col = col + 1

                    ' After column 26 the scan wraps to column 1 of the next row.
                    If col > MaxColumn(1) Then
                        row = row + 1
                        col = 1
                        If row > MaxRow(1) Then
                            retSuccess = False
                            Exit Do
                        End If
                    End If
                Loop

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return retSuccess
        End Function

        ''' <summary>
        ''' Turns the row at row into one KoujiTankaIchiranEntity in _unitList. It can merge up to
        ''' two following rows that have no code into the record, and then moves row ByRef past
        ''' them.
        ''' </summary>
        Private Function GetPriceListData(ByRef number As Integer, ByVal sheet As Integer, ByRef row As Integer, columnindex As PriceListColumnIndex) As Boolean
            Dim success As Boolean = False
            Dim entity As KoujiTankaIchiranEntity
            Dim l_str As String = String.Empty
            ' A Static local keeps its value between calls on the same instance, so it holds the
            ' code of the previously accepted row and links one row's call to the next.
            Static haveUnitCode As String = String.Empty
            Dim offsetRow As Integer = 0
            Try
                ' A row is skipped when it has no code, or when both its unit and its first unit
                ' price are empty.
                If _npo.GetCellString(row, columnindex.Code, True, False) = String.Empty Or (_npo.GetCellString(row, columnindex.Unit, True, False) = String.Empty _
                    And _npo.GetCellString(row, columnindex.UnitPrice1, True, False) = String.Empty) Then
                    Return False
                End If
                l_str = _npo.GetCellString(row, columnindex.Code, True, False)
                ' A code repeated from the previous accepted row is dropped, unless the Kouji
                ' number in Hent has changed since the last repeat. In that case the new Kouji
                ' number is recorded and the row is kept.
                If l_str = haveUnitCode Then
                    If _PluralKoujiNumber.Equals(String.Empty) OrElse _PluralKoujiNumber.Equals(Hent.KoujiNumber) Then
                        Return False
                    Else
                        _PluralKoujiNumber = Hent.KoujiNumber
                    End If
                End If

                entity = New KoujiTankaIchiranEntity
                entity.WorkKubun = Hent.WorkKubun
                entity.TypeNumber = Hent.TypeNumber
                entity.KoujiNumber = Hent.KoujiNumber


                _unitList.Add(entity)
                ' Codes longer than 7 characters are numbered by their first 6. For example,
                ' "1234567890" after "1234560000" shares "123456", so the sequence goes from 0 to
                ' 1 and common_code becomes "UF" & KoujiNumber & "|1234561". A code of 7 or fewer
                ' characters sets the sequence to -1 and uses the code itself.
                If Len(l_str) > 7 Then
                    If Left(haveUnitCode, 6) = Left(l_str, 6) Then
                        _UnitCodeSeq = _UnitCodeSeq + 1
                    Else
                        _UnitCodeSeq = 0
                    End If
                Else
                    _UnitCodeSeq = -1
                End If
                If _UnitCodeSeq < 0 Then
                    entity.common_code = "UF" & entity.KoujiNumber & "|" & Left(l_str, 7)
                Else
                    entity.common_code = "UF" & entity.KoujiNumber & "|" & Left(l_str, 6) & _UnitCodeSeq.ToString.PadLeft(1, "0"c)
                End If

                entity.TankaCode = l_str
                ' The previous code is updated only after common_code has been built, so the
                ' 6-character comparison above always uses the prior row.
                haveUnitCode = entity.TankaCode

                l_str = _npo.GetCellString(row, columnindex.Name, True, False)
                entity.Meisyo = l_str

                ' With a standard column, Kikaku1 comes from that column on this row, and up to
                ' two following rows with an empty code are only skipped.
                If columnindex.Standard1 > 0 Then
                    l_str = _npo.GetCellString(row, columnindex.Standard1, True, False)
                    entity.Kikaku1 = l_str
                    If String.IsNullOrEmpty(_npo.GetCellString(row + 1, columnindex.Code, True, False)) Then
                        offsetRow = offsetRow + 1
                        If String.IsNullOrEmpty(_npo.GetCellString(row + 2, columnindex.Code, True, False)) Then
                            offsetRow = offsetRow + 1
                        End If
                    End If
                Else
                    ' Without a standard column, the name cells of up to two following code-less
                    ' rows become Kikaku1 and Kikaku2. When only one such row exists, Kikaku2
                    ' falls back to the Standard2 column of this row, if that column is present.
                    If String.IsNullOrEmpty(_npo.GetCellString(row + 1, columnindex.Code, True, False)) Then
                        l_str = _npo.GetCellString(row + 1, columnindex.Name, True, False)
                        entity.Kikaku1 = l_str
                        offsetRow = offsetRow + 1
                        If String.IsNullOrEmpty(_npo.GetCellString(row + 2, columnindex.Code, True, False)) Then
                            l_str = _npo.GetCellString(row + 2, columnindex.Name, True, False)
                            entity.Kikaku2 = l_str
                            offsetRow = offsetRow + 1
                        ElseIf columnindex.Standard2 > 0 Then
                            l_str = _npo.GetCellString(row, columnindex.Standard2, True, False)
                            entity.Kikaku2 = l_str
                        End If
                    End If
                End If

                l_str = _npo.GetCellString(row, columnindex.Unit, True, False)
                entity.TaniName = l_str

                ' The text value is tried first, then the numeric-cell text. An empty result in
                ' both gives a unit price of 0.
                l_str = _npo.GetCellString(row, columnindex.UnitPrice1, True, False)
                If l_str.Equals(String.Empty) Then
                    l_str = _npo.GetCellNumString(row, columnindex.UnitPrice1, True, False)
                    If Not l_str.Equals(String.Empty) Then
                        entity.Tanka = CDbl(l_str)
                    Else
                        entity.Tanka = 0
                    End If
                Else
                    entity.Tanka = CDbl(l_str)
                End If


                If columnindex.Aggregation > 0 Then
                    l_str = _npo.GetCellString(row, columnindex.Aggregation, True, False)
                    entity.TokusyuSyukei = l_str
                End If

                l_str = _npo.GetCellString(row, columnindex.Summary, True, False)
                entity.SyukeiKbn = l_str

                If columnindex.Quantity > 0 Then
                    l_str = _npo.GetCellString(row, columnindex.Quantity, True, False)
                    ' The quantity column's text is stored as Bikou.
                    entity.Bikou = l_str
                End If
                ' offsetRow is 0, 1 or 2. With the caller's own increment, this puts the next read
                ' on the row after the last merged row.
                row = row + offsetRow

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return success
        End Function
#End Region

#Region "部品情報読込"

        ''' <summary>
        ''' With lastDetailNumber at 0, returns the 1-based position of the last positive entry in
        ''' blockInfo; for example, {3,5,0,0} gives 2, and an array with no positive entry gives 0.
        ''' Any other lastDetailNumber gives 6.
        ''' </summary>
        Private Function GetKindOfConstructionNumber(blockInfo() As Integer, lastDetailNumber As Integer) As Integer
            Dim retInt As Integer = 0

            Try
                If lastDetailNumber = 0 Then
                    For i As Integer = blockInfo.GetUpperBound(0) To blockInfo.GetLowerBound(0) Step -1
                        If blockInfo(i) > 0 Then
                            retInt = i + 1
                            Exit For
                        End If
                    Next
                Else
                    retInt = 6
                End If

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return retInt
        End Function

        ''' <summary>
        ''' Works out a hierarchy level from a code held in value. Text from A= onward is removed
        ''' first. The length of what remains, with kind, picks the rule, and any length other than
        ''' 5 or 9, or a kind other than 1 or 2, gives 0.
        ''' </summary>
        Private Function GetKindOfConstructionLevel(kind As Integer, value As String) As Integer
            Dim retInt As Integer = 0
            Dim checkString As String = value.Trim
            Dim PCommon As New PdfImportCommon
            Dim periodStart As Integer = InStr(value, "A=")
            Dim siyouSubEntitiParam As String = String.Empty

            If periodStart > 0 Then
                checkString = Trim(Mid(value, 1, periodStart - 1))
            End If


            ' For codes starting with Y00S, the 5th character of the whole value can force level
            ' 1, 2 or 3 in the kind-1 rule below.
            If Left(checkString, 4).Equals("Y00S") Then
                siyouSubEntitiParam = value.Trim
            End If


            Try

                Select Case kind
                    Case 1

                        Select Case checkString.Length
                            Case 5
                                ' A 5-character code takes its level from the one-character slice
                                ' at offset 1, parsed by PdfImportCommon.StringToInteger.
                                retInt = PCommon.StringToInteger(Substring(checkString, 1, 1))
                            Case 9
                                ' A 9-character code with a numeric 2nd character counts trailing
                                ' zeros. For example, "A10000000" ends in six zeros and gives 1,
                                ' "A12340000" ends in four and gives 2, "A12345600" ends in two
                                ' and gives 3, and "A12345678" gives 4.
                                If IsNumeric(Mid(checkString, 2, 1)) Then
                                    checkString = checkString.Substring(checkString.Length - 6)
                                    If checkString.Equals("0".PadLeft(6, "0"c)) Or Mid(siyouSubEntitiParam, 5, 1).Equals("1") Then
                                        retInt = 1
                                    Else
                                        checkString = checkString.Substring(checkString.Length - 4)
                                        If checkString.Equals("0".PadLeft(4, "0"c)) Or Mid(siyouSubEntitiParam, 5, 1).Equals("2") Then
                                            retInt = 2
                                        Else
                                            checkString = checkString.Substring(checkString.Length - 2)
                                            If checkString.Equals("00") Or Mid(siyouSubEntitiParam, 5, 1).Equals("3") Then
                                                retInt = 3
                                            Else
                                                retInt = 4
                                            End If
                                        End If
                                    End If

                                Else

                                    ' Same idea when the 2nd character is not a digit, with 5 and
                                    ' 3 trailing zeros. For example, "AB1200000" gives 1 and
                                    ' "AB1234000" gives 2.
                                    checkString = checkString.Substring(checkString.Length - 5)
                                    If checkString.Equals("0".PadLeft(5, "0"c)) Then
                                        retInt = 1
                                    Else
                                        checkString = checkString.Substring(checkString.Length - 3)
                                        If checkString.Equals("0".PadLeft(3, "0"c)) Then
                                            retInt = 2
                                        Else
                                            retInt = 3
                                        End If
                                    End If
                                End If
                        End Select

                    Case 2

                        ' Kind 2 uses only the 4- and 2-zero tests, so a 9-character code never
                        ' returns 1 here.
                        Select Case checkString.Length
                            Case 5
                                retInt = PCommon.StringToInteger(Substring(checkString, 1, 1))
                            Case 9
                                checkString = checkString.Substring(checkString.Length - 4)
                                If checkString.Equals("0".PadLeft(4, "0"c)) Then
                                    retInt = 2
                                Else
                                    checkString = checkString.Substring(checkString.Length - 2)
                                    If checkString.Equals("00") Then
                                        retInt = 3
                                    Else
                                        retInt = 4
                                    End If
                                End If
                        End Select
                End Select

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return retInt
        End Function


        ''' <summary>
        ''' Fills the ByRef outputs from the unit-cost effective-date master for the date given in
        ''' condition. If the table cannot be read, the failure is logged and the outputs keep the
        ''' values the caller passed in.
        ''' </summary>
        Private Sub GetEffectiveDate(condition As String, ByRef effectiveDate As String, ByRef publicationsDate As String, ByRef productivityYears As Integer, ByRef costsYears As Integer, ByRef machineYears As Integer)
            Dim unitEffectiveDataTable As DataTable = Nothing
            Using destdb As New Robin.Common.DataOperators.UnitCostEffectiveDateMasterDataOperator("local")

                Try
                    unitEffectiveDataTable = destdb.GetUnitCostEffectiveDateMasterData(0, "", "", "")
                Catch ex As Exception
                    Logger.WriteError(ex)
                End Try
            End Using

            If Not unitEffectiveDataTable Is Nothing AndAlso
                unitEffectiveDataTable.Rows.Count > 0 Then

                For i As Integer = 0 To unitEffectiveDataTable.Rows.Count - 1
                    Dim jpCal As New System.Globalization.CultureInfo("ja-JP", True)
                    jpCal.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar()

                    Dim adminEffectiveDate As Date
                    adminEffectiveDate = CDate(unitEffectiveDataTable.Rows(i).Item("anno_domini_date"))
                    Dim admEffectiveDateStr As String = adminEffectiveDate.ToString("ggyy年MM月dd日", jpCal)
                    ' 元年 (first year of an era) is replaced with 01年 so that CDate can parse the
                    ' condition date.
                    Dim cnditionDate As Date = CDate(Replace(condition, "元年", "01年"))
                    Dim month As Integer = DateAndTime.Month(adminEffectiveDate)
                    ' Rows are visited in table order and the loop stops at the first date later
                    ' than the condition. Each earlier row overwrites the outputs, so the last row
                    ' visited before that point is the one that counts.
                    If adminEffectiveDate > cnditionDate Then
                        Exit For
                    End If
                    effectiveDate = unitEffectiveDataTable.Rows(i).Item("anno_domini_date").ToString
                    publicationsDate = unitEffectiveDataTable.Rows(i).Item("ad_publications_date").ToString

                    '年を数字に変換
                    Dim years As Integer = 0
                    ' One year is subtracted when the effective month is 4 to 9. For example,
                    ' years 5 with a June date gives 4, and with an October date stays 5. All
                    ' three year outputs get the same value, and a years value that does not parse
                    ' leaves them unchanged.
                    If Integer.TryParse(CStr(unitEffectiveDataTable.Rows(i).Item("years")), years) Then
                        If month > 3 AndAlso month < 10 Then
                            years = years - 1
                        End If
                        productivityYears = years
                        costsYears = years
                        machineYears = years
                    End If
                Next
            End If
            If unitEffectiveDataTable IsNot Nothing Then unitEffectiveDataTable.Dispose()
            unitEffectiveDataTable = Nothing
        End Sub
        ''' <summary>
        ''' Looks up the division number for a construction-kind name. It first changes some names
        ''' and sets the shared _typeNumber, then queries the master with TargetDate taken from
        ''' Hent. The result is the first row's division_number, or empty when nothing matches.
        ''' </summary>
        Private Function GetKindOfConstructionCode(value As String) As String
            Dim retString As String = String.Empty
            Dim workid As Integer = 2
            Dim entity As New PdfImportEntity
            entity.EstimateDivision = _estimateDivision

            ' Division 4 replaces the name with a broader category when it contains one of three
            ' keywords, and keeps the division as the type number.
            If _estimateDivision = "4" Then

                If InStr(value, "開削工事") > 0 Then
                    value = "開削及び小口径推進"
                ElseIf InStr(value, "シールド") > 0 Then
                    value = "シールド及び推進"
                ElseIf InStr(value, "構造物工") > 0 Then
                    value = "構造物（浄水場等）"
                End If

                _typeNumber = _estimateDivision
            Else
                ' Listed harbour names map to type 5 and building names to type 6. The sewerage
                ' and erosion-control names are rewritten to the form the master uses, and every
                ' other name keeps the division as its type number.
                If MatchingValues(value, "港湾浚渫", "港湾構造物", "海岸工事", "防舷材電気防食") Then
                    _typeNumber = "5"
                ElseIf MatchingValues(value, "新営建築工事", "改修建築工事", "新営電気設備工事", "改修電気設備工事",
                                      "新営機械設備工事", "改修機械設備工事") Then
                    _typeNumber = "6"
                ElseIf MatchingValues(value, "下水道（１）", "下水道（２）", "下水道（３）") Then
                    value = Replace(value, "下水道", "下水道工事")
                    _typeNumber = _estimateDivision
                ElseIf MatchingValues(value, "砂防地滑り等") Then
                    value = "砂防・地滑り等"
                    _typeNumber = _estimateDivision
                Else
                    _typeNumber = _estimateDivision
                End If
            End If
            entity.KindOfConstructionName = value
            entity.TypeNumber = _typeNumber
            entity.TargetDate = Hent.TanTekYmd

            Dim divisionDataTable As DataTable = Nothing
            Using dest As New PdfImportDataOperator("local")
                Try
                    ' Query errors are passed up to the caller, unlike most methods in this class,
                    ' which only log them.
                    divisionDataTable = dest.GetKindOfConstructionMasterData(entity, workid)
                Catch ex As Exception
                    Throw ex
                End Try
            End Using

            If Not divisionDataTable Is Nothing AndAlso
                divisionDataTable.Rows.Count > 0 Then

                retString = divisionDataTable.Rows(0).Item("division_number").ToString

            End If
            divisionDataTable.Dispose()
            divisionDataTable = Nothing
            Return retString
        End Function

        ''' <summary>
        ''' Maps the text to an extra-charge label. 1.06 is checked before 1.14, and any 夜 in the
        ''' text gives the night variant. Text with neither rate but containing 夜間作業 gives 夜間割増.
        ''' Empty text gives empty, and Nothing also gives empty after the resulting exception is
        ''' logged.
        ''' </summary>
        Private Function GetLaborKund(serchString As String) As String
            Dim retString As String = String.Empty


            Try
                If Not serchString.Equals(String.Empty) Then
                    If serchString.Contains("1.06") Then
                        If Not serchString.Contains("夜") Then
                            retString = "1.060割増"
                        Else
                            retString = "夜1.060割増"
                        End If
                    ElseIf serchString.Contains("1.14") Then
                        If Not serchString.Contains("夜") Then
                            retString = "1.140割増"
                        Else
                            retString = "夜1.140割増"
                        End If
                    ElseIf serchString.Contains("夜間作業") Then
                        retString = "夜間割増"
                    End If
                End If

            Catch ex As Exception
                Tortalix.Standard.Logging.Logger.WriteError(ex)
            End Try

            Return retString

        End Function
#End Region

#Region "IDisposable Support"

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' _npo is closed before it is released. Once disposedValue is set, later calls do
            ' nothing, so it is never closed twice.
            If Not Me.disposedValue Then
                If Not _npo Is Nothing Then
                    _npo.Close()
                    _npo.Dispose()
                    _npo = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' このコードはオプションです。Dispose メソッドを正しく実装できるように追加されました。
        Public Sub Dispose() Implements IDisposable.Dispose
            ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(disposing As Boolean) に記述します。
            Dispose(True)
        End Sub

#End Region

    End Class
End Namespace
