' Reads a construction estimate workbook through NpoiOperator and fills lists of header,
' direct-work, breakdown and unit-price entities, one header per construction found. Sheets are
' told apart only by title text in the top-left cells, checked from sheet 1 upward. Read opens the
' workbook and calls GetConstruction to fix _StartSheet and _EndSheet. It then loops once per
' construction: it creates Hent, fills its name and place, finds the item, unit-price and
' local-master sheets, and passes those indexes to the reading methods. Errors are logged rather
' than rethrown, so a finder that fails returns 0 and the loop keeps whatever it had already
' added.
Imports Tortalix.Standard
Imports Tortalix.Standard.Controls
Imports Tortalix.Standard.Logging
Imports Tortalix.Standard.Utilities
Imports Robin.Common
Imports Robin.PDFImporter.Entities


Namespace Utility
    Partial Public Class AgricultureAndForestryWorksReader
        Implements IDisposable


        ''' <summary>
        ''' IdxMin and IdxMax index the two-element {first, last} range arrays that every scan loop
        ''' uses.
        ''' </summary>
        Private Const IdxMin = 0 ' 配列インデックスの最小
        Private Const IdxMax = 1 ' 配列インデックスの最大

        ''' <summary>
        ''' Copied into both WorkKubun and TypeNumber of every header that Read creates.
        ''' </summary>
        Private _estimateDivision As String = String.Empty ' 見積書区分
        Private _excelFileAddress As String = String.Empty ' Excelファイルアドレス
        ''' <summary>
        ''' Stays Nothing if the path constructor's NpoiOperator call throws; Read then fails at
        ''' Open inside its Try, and that failure is only logged.
        ''' </summary>
        Private _npo As NpoiOperator = Nothing ' NPOI
        ''' <summary>
        ''' Only a value of 0 is tested, in GetConstrunctionNameAndPlace, where 0 lets a "工事設計書"
        ''' title mark the name sheet.
        ''' </summary>
        Private _dobokuNorinFlg As Integer = 0 ' 土木建築区分
        Private _uchiwakeNumber As String = String.Empty ' 内訳設計書種別名
        Private _temporaryFlg As Boolean ' 仮設工区分の内訳段かを表す
        ''' <summary>
        ''' Set by GetConstruction to the first sheet whose title starts a summary; it stays 0 when
        ''' no such sheet is found, and Read then stops after one empty header.
        ''' </summary>
        Private _StartSheet As Integer = 0 ' 工事集計シート開始行
        ''' <summary>
        ''' The sheet just before the first detail-type title that follows _StartSheet; Read ends
        ''' its loop against this value.
        ''' </summary>
        Private _EndSheet As Integer = 0 ' 工事集計シートの終了行
        Private _AiraFlg As Integer = 0
        Private _DirectFlg As Integer = 0
        Private _VFlg As Integer = 0
        Private _SkipFlg As Boolean = False
        ''' <summary>
        ''' Set to True by GetConstrunctionNameAndPlace on a "工事設計書" match. Read calls
        ''' GetAgricultureAndForestrySpecification only while this is False, so once it is True it
        ''' stays True for later constructions.
        ''' </summary>
        Private _NourinFlg As Boolean = False


        ''' <summary>
        ''' The header being built; GetConstrunctionNameAndPlace appends to its name and place, so
        ''' Read must assign it before that call.
        ''' </summary>
        Private Hent As KoujiHEntity = Nothing
        ''' <summary>
        ''' The row of the 単価表/代価表 title found by FindConstSheetStartIndex; it keeps its old value
        ''' when no sheet matches.
        ''' </summary>
        Private _TitleRow As Integer
        ''' <summary>
        ''' When not empty, this name and _KoujiPlace replace the values read from the sheet; only
        ''' the path constructor sets them.
        ''' </summary>
        Private _KoujiName As String = String.Empty
        Private _KoujiPlace As String = String.Empty
        ''' <summary>
        ''' Row and column of the "ローカルマスタ一覧表" title, set by FindUnitSheetStartIndex; they keep
        ''' their old values when no sheet matches.
        ''' </summary>
        Private _UnitPriceRow As Integer = 0
        Private _UnitPriceCol As Integer = 0
        Private _SendaiFlg As Boolean = False

        ''' <summary>
        ''' All result lists are Nothing until Read recreates them, so the properties return Nothing
        ''' before Read has run.
        ''' </summary>
        Private _header As List(Of KoujiHEntity) = Nothing
        Private _directDetail As List(Of KoujiUchiwakeDEntity) = Nothing
        Private _commonTemporary As List(Of KoujiUchiwakeKEntity) = Nothing
        Private _constHeader As List(Of KoujiSekoUchiwakeEntity) = Nothing
        Private _constDetail As List(Of KoujiSekouUchiwakeDEntity) = Nothing
        Private _unitPrice As List(Of KoujiTankaTokuteiEntity) = Nothing
        Private _unitList As List(Of KoujiTankaIchiranEntity) = Nothing

        Private disposedValue As Boolean

#Region "プロパティ"
        ''' <summary>
        ''' Returns the list instance itself, so changes a caller makes to it show in the reader's
        ''' own list.
        ''' </summary>
        Friend ReadOnly Property ConstructionHeaderData() As List(Of KoujiHEntity)
            Get
                Return _header
            End Get
        End Property

        Friend ReadOnly Property ConstrunctionDetailDirectData() As List(Of KoujiUchiwakeDEntity)
            Get
                Return _directDetail
            End Get
        End Property

        Friend ReadOnly Property CommonTemporaryInstallation() As List(Of KoujiUchiwakeKEntity)
            Get
                Return _commonTemporary
            End Get
        End Property
        Friend ReadOnly Property ConstructinBreakdownHeadData() As List(Of KoujiSekoUchiwakeEntity)
            Get
                Return _constHeader
            End Get
        End Property
        Friend ReadOnly Property ConstructionBreakdownDetailData() As List(Of KoujiSekouUchiwakeDEntity)
            Get
                Return _constDetail
            End Get
        End Property
        Friend ReadOnly Property UnitPriceIdentificationData() As List(Of KoujiTankaTokuteiEntity)
            Get
                Return _unitPrice
            End Get
        End Property

        Friend ReadOnly Property UnitPriceListData() As List(Of KoujiTankaIchiranEntity)
            Get
                Return _unitList
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Both public constructors chain here.
        ''' </summary>
        Private Sub New()
            ' デフォルトのコンストラクタでクラスが生成された場合、以後の処理は実施しない
        End Sub

        ''' <summary>
        ''' コンストラクタ
        ''' </summary>
        ''' <param name="estimateDivision">見積書区分</param>
        ''' <param name="excelFileAddress">Excelファイルアドレス</param>
        Friend Sub New(estimateDivision As String, excelFileAddress As String, dobokuNorinFlg As Integer, ByVal koujiName As String, ByVal koujiPlace As String)
            ' Opens the workbook from the path; a failure is logged and swallowed, which leaves
            ' _npo as Nothing.
            Me.New()
            _estimateDivision = estimateDivision
            _excelFileAddress = excelFileAddress
            _dobokuNorinFlg = dobokuNorinFlg
            _KoujiName = koujiName
            _KoujiPlace = koujiPlace
            Try
                _npo = New NpoiOperator(_excelFileAddress)
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Shares an operator the caller already holds and takes the file address from it; the name
        ''' and place stay empty, so they are read from the sheets.
        ''' </summary>
        Friend Sub New(estimateDivision As String, npo As NpoiOperator, dobokuNorinFlg As Integer)
            Me.New()
            _estimateDivision = estimateDivision
            _npo = npo
            _dobokuNorinFlg = dobokuNorinFlg
            If _npo Is Nothing Then
                Throw New NullReferenceException("Npoi Operater のインスタンスが有効ではありません。")
            End If
            _excelFileAddress = _npo.FileAddress
        End Sub

        ''' <summary>
        ''' 農林PDFの読込
        ''' </summary>
        Friend Sub Read()
            ' One Try covers the whole loop, so an exception ends the read; lists keep the entries
            ' added before it and Close below still runs.
            Try
                Dim cls As New PdfImportCommon()
                Dim koujiCnt As Integer = 0
                Dim endFlg As Boolean = False
                Dim Esheet As Integer = 0
                Dim Daicho As Integer


                ' The workbook must be open before any sheet scan.
                _npo.Open()
                ''工事一覧取得
                GetConstruction()
                ''工事情報毎ループ
                Daicho = _StartSheet

                ' The lists are made after GetConstruction but before the first header, so each
                ' Read starts from empty lists.
                _header = New List(Of KoujiHEntity)
                _directDetail = New List(Of KoujiUchiwakeDEntity)
                _commonTemporary = New List(Of KoujiUchiwakeKEntity)
                _constHeader = New List(Of KoujiSekoUchiwakeEntity)
                _constDetail = New List(Of KoujiSekouUchiwakeDEntity)
                _unitPrice = New List(Of KoujiTankaTokuteiEntity)
                _unitList = New List(Of KoujiTankaIchiranEntity)

                ''工事名取得
                While endFlg = False
                    koujiCnt += 1
                    ''ヘッダー出力
                    Hent = New KoujiHEntity
                    ' The header is added before it is filled; the fields below are set on the
                    ' same instance, and numbers run 00001, 00002 and so on.
                    _header.Add(Hent)
                    '工事番号
                    Hent.KoujiNumber = koujiCnt.ToString("00000")
                    '作成日 
                    Hent.Sakusei = DateTime.Now.ToString("yyyy/MM/dd")
                    '工事区分
                    Hent.WorkKubun = _estimateDivision
                    '工種種別選択
                    Hent.TypeNumber = _estimateDivision
                    '工事価格区分
                    Hent.KoujiKubun = "1"
                    '消費税率
                    Hent.ShohiZei = cls.GetTaxRate

                    ' Empty for the first construction; for later ones it is the count in full
                    ' width, so koujiCnt 2 gives "２", which is appended to the name.
                    Dim konoFig As String = ""
                    If koujiCnt > 1 Then
                        konoFig = StrConv(koujiCnt.ToString, vbWide)
                    End If

                    '工事名取得
                    Dim NameSheet As Integer
                    NameSheet = GetConstrunctionNameAndPlace(konoFig)

                    ' A Daicho of 0 means GetConstruction found no summary sheet; the loop exits,
                    ' leaving only the one header just added.
                    If Daicho <> 0 Then
                        ' If the name was found on the current summary sheet itself, sheet 1 is
                        ' passed on as the name sheet instead.
                        If Daicho = NameSheet Then
                            NameSheet = 1
                        End If
                        ''明細シートがある場合の処理
                        Dim ItemSheet As Integer
                        ' Each finder scans from sheet 1 and is not bounded by Daicho, so every
                        ' pass of the loop gets the same indexes.
                        ItemSheet = FindItemPriceSheetStartIndex()

                        Dim KosiSheet As Integer
                        KosiSheet = FindConstSheetStartIndex()

                        Dim UnitListSheet As Integer
                        UnitListSheet = FindUnitSheetStartIndex()


                        Dim VFlg1 As Boolean = False

                        ' Chooses where FindImageUp stops: at the item sheet if one exists,
                        ' otherwise at UnitListSheet when a 単価表/代価表 sheet exists, otherwise at 0,
                        ' which means the last sheet.
                        If ItemSheet > 0 Then
                            VFlg1 = FindImageUp(Daicho, ItemSheet)
                        ElseIf KosiSheet > 0 Then
                            VFlg1 = FindImageUp(Daicho, UnitListSheet)
                        Else
                            VFlg1 = FindImageUp(Daicho, 0)
                        End If


                        ' Receives the name sheet, the start of this construction and whether
                        ' "現場環境改善費" came before "純工事費".
                        GetBasicInformation(NameSheet, Daicho, VFlg1)


                        If _NourinFlg = False Then
                            _NourinFlg = GetAgricultureAndForestrySpecification()
                        End If

                        ''直接工事読込
                        GetDetailDirect(Daicho, ItemSheet, Esheet)

                        ''施工内訳読込
                        If KosiSheet > 0 Then
                            GetConstructionBreakdown(KosiSheet, "")
                        End If
                        ''単価表読込
                        If UnitListSheet > 0 Then
                            GetUnitPriceList(UnitListSheet)
                        End If
                        ' Esheet, as it stands after GetDetailDirect, decides what comes next.
                        ' With _EndSheet 10, an Esheet of 6 starts the next construction at sheet
                        ' 7, while an Esheet of 9 ends the loop.
                        If Esheet + 1 >= _EndSheet Then
                            endFlg = True
                        Else
                            Daicho = Esheet + 1
                        End If
                    Else
                        Exit While
                    End If
                End While
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try


            ' Runs after both success and a logged failure; it is skipped only when no operator
            ' exists.
            If Not _npo Is Nothing Then _npo.Close()
        End Sub

        ''工事一覧を取得する
        Private Sub GetConstruction()
            ' Walks sheets upward from sheet 1, checking rows 2–5 and columns 1–2 of each one.
            Dim cntSheet As Integer = 1
            Dim totalSheetFlg As Boolean = False

            Try
                ''総括表シートを読込
                Dim JRange As Integer() = {1, _npo.NumberOfSheets}
                Dim IRange As Integer() = {2, 5}
                Dim KRange As Integer() = {1, 2}
                ' There is no sheet limit, so the loop ends only at Exit While or when a call
                ' throws, which the Catch logs.
                While True
                    For I As Integer = IRange(IdxMin) To IRange(IdxMax)
                        For K As Integer = KRange(IdxMin) To KRange(IdxMax)

                            ''何枚目のシート調査か？
                            _npo.SetWorksheet(cntSheet)

                            ''行I、列Kの値を取得する
                            Dim cellString As String = _npo.GetCellString(I, K, False, True)

                            ''「【明細書】」を捜す
                            If CommonFunctions.Substring(cellString, 0, 6).Equals("本工事費内訳") Or CommonFunctions.Substring(cellString, 0, 6).Equals("本工事内訳書") Then
                                If totalSheetFlg = False Then
                                    totalSheetFlg = True
                                    _StartSheet = cntSheet
                                End If
                            ElseIf InStr(cellString, "明細書", CompareMethod.Binary) > 0 Or InStr(cellString, "単価表", CompareMethod.Binary) > 0 Or InStr(cellString, "代価表", CompareMethod.Binary) Or InStr(cellString, "施工パッケージ", CompareMethod.Binary) > 0 Then
                                If totalSheetFlg = True Then
                                    _EndSheet = cntSheet - 1
                                    Exit While
                                End If
                            End If
                        Next
                    Next
                    cntSheet += 1
                End While
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

        End Sub

        Private Function GetConstrunctionNameAndPlace(KoujNo As String) As Integer

            ' The result defaults to sheet 1, which is what a "総括表" match returns.
            Dim cntSheet As Integer = 1
            Dim SheetNum As Integer = 1


            Try
                ''総括表シートを読込
                Dim IRange As Integer() = {2, 6}
                Dim KRange As Integer() = {1, 4}
                ' Scans rows 2–6 and columns 1–4 from sheet 1 upward. The first marker that
                ' matches sets the returned sheet: a summary title gives the sheet two before it,
                ' at least 1 (sheet 4 gives 2), and "設計書データ一覧表" gives its own sheet.
                While True
                    For I As Integer = IRange(IdxMin) To IRange(IdxMax)
                        For K As Integer = KRange(IdxMin) To KRange(IdxMax)

                            ''何枚目のシート調査か？
                            _npo.SetWorksheet(SheetNum)

                            ''行I、列Kの値を取得する
                            Dim cellString As String = _npo.GetCellString(I, K, False, True)

                            ''「【明細書】」を捜す
                            If CommonFunctions.Substring(cellString, 0, 6).Equals("本工事費内訳") Or CommonFunctions.Substring(cellString, 0, 6).Equals("本工事内訳書") Then
                                cntSheet = SheetNum - 2
                                If cntSheet <= 0 Then
                                    cntSheet = 1
                                End If
                                Exit While
                            ElseIf cellString.Equals("総括表") Then
                                Exit While
                            ElseIf cellString.Equals("設計書データ一覧表") Then
                                cntSheet = SheetNum
                                Exit While
                            ElseIf CommonFunctions.Substring(cellString, 0, 5).Equals("工事設計書") And _dobokuNorinFlg = 0 Then
                                cntSheet = SheetNum - 2
                                If cntSheet <= 0 Then
                                    cntSheet = 1
                                End If
                                _NourinFlg = True
                                Exit While
                            End If
                        Next
                    Next
                    SheetNum += 1
                End While

                ' A name given to the constructor skips the sheet read; the returned sheet is the
                ' one found by the scan above.
                If _KoujiName.Equals(String.Empty) = False Then
                    Hent.KoujiName &= _KoujiName & KoujNo
                    Hent.KoujiBasyo &= _KoujiPlace
                Else
                    '工事名
                    _npo.SetWorksheet(cntSheet)
                    'Sheetthを読み込む
                    IRange(IdxMax) = _npo.LastRowNum

                    For I As Integer = IRange(IdxMin) To IRange(IdxMax)
                        For K As Integer = KRange(IdxMin) To KRange(IdxMax)


                            ''行I、列Kの値を取得する

                            Dim cellString As String = _npo.GetCellString(I, K, False, True)

                            ''「工事」を捜す
                            If cellString.Equals("工事名") Then
                                For Z As Integer = K + 1 To 5

                                    Hent.KoujiName &= _npo.GetCellString(I, Z, True, False)
                                Next
                                Hent.KoujiName &= KoujNo
                                Exit For
                            ElseIf cellString.Equals("施工位置") Or cellString.Equals("工事個所") Then
                                ''「施工位置」

                                For Z As Integer = K + 1 To 5
                                    Hent.KoujiBasyo &= _npo.GetCellString(I, Z, True, False)
                                Next

                                Exit For

                            End If
                        Next

                        ''各シートの設計書データ一覧表から工事名が拾えた場合
                        ' The scan goes on below the name for the place, up to the last row.
                        If Hent.KoujiName.Equals(String.Empty) = False AndAlso (Hent.KoujiBasyo.Equals(String.Empty) = False OrElse I = IRange(IdxMax)) Then

                            cntSheet += 1
                            Exit For

                        End If

                    Next
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return cntSheet
        End Function

        '' 明細シートのインデックス取得
        '' <returns>シートインデックス</returns>
        Private Function FindDetailSheetStartIndex() As Integer
            ' Returns the first sheet with an exact 本工事費内訳書/内訳表 title in rows 2–3, columns 1–2.
            ' The throw on no match is caught and logged, so the caller sees 0.
            Dim dsIdx As Integer = 0
            Try
                ''総括表シートを読込
                Dim JRange As Integer() = {1, _npo.NumberOfSheets}
                Dim IRange As Integer() = {2, 3}
                Dim KRange As Integer() = {1, 2}
                ' Each inner Exit For leaves only one loop, so the index is checked again after
                ' each loop to break out of all three.
                For J As Integer = JRange(IdxMin) To _npo.NumberOfSheets
                    ''何枚目のシート調査か？
                    _npo.SetWorksheet(J)
                    For I As Integer = IRange(IdxMin) To IRange(IdxMax)
                        For K As Integer = KRange(IdxMin) To KRange(IdxMax)

                            ''行I、列Kの値を取得する
                            Dim cellString As String = _npo.GetCellString(I, K, False, True)

                            ''「本工事費内訳書」を捜す
                            If cellString.Equals("本工事費内訳書") Or
                                    cellString.Equals("本工事費内訳表") Then
                                dsIdx = J
                                Exit For
                            End If

                        Next
                        If dsIdx > 0 Then
                            Exit For
                        End If
                    Next
                    If dsIdx > 0 Then
                        Exit For

                    End If
                Next

                If dsIdx = 0 Then
                    Throw New Exception("本工事費内訳書シートが見つかりません。")
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return dsIdx

        End Function

        ''' 明細書シートのインデックス取得
        ''' <returns>シートインデックス</returns>
        ''' 
        Private Function FindItemPriceSheetStartIndex() As Integer
            ' Returns the first sheet whose rows 2–6, columns 1–2 contain "明細書". When none exists
            ' the throw is logged and 0 is returned, and Read tests this with ItemSheet > 0.
            Dim isIdx As Integer = 0
            Try
                ''総括表シートを読込
                Dim JRange As Integer() = {1, _npo.NumberOfSheets}
                Dim IRange As Integer() = {2, 6}
                Dim KRange As Integer() = {1, 2}
                For J As Integer = JRange(IdxMin) To _npo.NumberOfSheets
                    ''何枚目のシート調査か？
                    _npo.SetWorksheet(J)
                    For I As Integer = IRange(IdxMin) To IRange(IdxMax)
                        For K As Integer = KRange(IdxMin) To KRange(IdxMax)

                            ''行I、列Kの値を取得する
                            Dim cellString As String = _npo.GetCellString(I, K, False, True)

                            ''「明細書」を捜す
                            If InStr(cellString, "明細書", CompareMethod.Binary) > 0 Then
                                isIdx = J
                                Exit For
                            End If

                        Next
                        If isIdx > 0 Then
                            Exit For

                        End If
                    Next
                    If isIdx > 0 Then
                        Exit For
                    End If
                Next

                If isIdx = 0 Then
                    Throw New Exception("明細書シートが見つかりません。")
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return isIdx

        End Function
        Private Function FindImageUp(detailSheetStart As Integer, Sheetend As Integer) As Boolean

            ' Walks row by row from detailSheetStart through Sheetend. It returns True only when a
            ' "現場環境改善費" row comes before any "純工事費" row.
            Dim columnIdx As DetailColumnIndex = Nothing
            Try
                Dim flg As Integer
                flg = 0
                ''総括表シートを読込
                Dim JRange As Integer() = {1, _npo.NumberOfSheets}
                Dim IRange As Integer() = {2, 6}
                Dim KRange As Integer() = {1, 2}
                ''何枚目のシート調査か？
                Dim j As Integer = detailSheetStart
                Dim i As Integer = IRange(IdxMin)

                ' A Sheetend of 0 means the scan may run to the last sheet.
                _npo.SetWorksheet(j)
                If Sheetend = 0 Then
                    Sheetend = _npo.NumberOfSheets
                End If


                Do
                    '' 1行ごとのループ開始
                    If i = 2 Then
                        IRange(IdxMax) = _npo.LastRowNum - 1
                        columnIdx = New DetailColumnIndex(j)
                        If GetSheetColumnIndex(i, columnIdx) = False Then
                            Return (flg <> 0)
                        End If
                        ' Together with the increment below, this skips row 3, so data starts at
                        ' row 4.
                        i += 1
                        ' The type text covers columns 1 up to one before the Quantity column.
                        columnIdx.KindOfConstructionMax = columnIdx.Quantity - 1

                    End If

                    i += 1

                    ''次の行へ
                    If i > IRange(IdxMax) Then
                        j = j + 1

                        If j > Sheetend Then
                            Exit Do
                        End If

                        ''次のシート読込
                        _npo.SetWorksheet(j)
                        i = 2
                    Else
                        Dim strKotei As String = String.Empty

                        ' Joins the type columns of the row, so a label split across cells still
                        ' matches.
                        For z As Integer = 1 To columnIdx.KindOfConstructionMax


                            ''施工種別のセル内容連結
                            strKotei &= _npo.GetCellString(i, z, True, False)

                        Next

                        If InStr(strKotei, "現場環境改善費", CompareMethod.Binary) > 0 Then
                            flg = -1
                            Exit Do
                        ElseIf InStr(strKotei, "純工事費", CompareMethod.Binary) > 0 Then


                            Exit Do


                        End If


                    End If
                Loop

                ' flg is -1 only after a "現場環境改善費" match; "純工事費" or the end of the range leaves it
                ' 0.
                Return flg <> 0

            Catch ex As Exception
                Logger.WriteError(ex)

            End Try
            ' Reached only after a logged exception, so a failure counts as no match.
            Return False
        End Function

        ''' <summary>
        '''  施工単価表のインデックス
        ''' </summary>
        ''' <returns></returns>
        ''' 
        Private Function FindConstSheetStartIndex() As Integer
            ' Returns the first sheet whose rows 2–6, columns 1–2 contain 単価表 or 代価表, and records
            ' that row in _TitleRow. When none exists the throw is logged and 0 is returned.
            Dim csIdx As Integer = 0
            Try
                ''総括表シートを読込
                Dim JRange As Integer() = {1, _npo.NumberOfSheets}
                Dim IRange As Integer() = {2, 6}
                Dim KRange As Integer() = {1, 2}
                For J As Integer = JRange(IdxMin) To _npo.NumberOfSheets
                    ''何枚目のシート調査か？
                    _npo.SetWorksheet(J)
                    For I As Integer = IRange(IdxMin) To IRange(IdxMax)
                        For K As Integer = KRange(IdxMin) To KRange(IdxMax)

                            ''行I、列Kの値を取得する
                            Dim cellString As String = _npo.GetCellString(I, K, False, True)

                            ''「単価表」「代価表」を捜す
                            If InStr(cellString, "単価表", CompareMethod.Binary) > 0 Or
                                InStr(cellString, "代価表", CompareMethod.Binary) > 0 Then
                                csIdx = J
                                _TitleRow = I
                                Exit For
                            End If

                        Next
                        If csIdx > 0 Then
                            Exit For
                        End If
                    Next
                    If csIdx > 0 Then
                        Exit For

                    End If
                Next

                If csIdx = 0 Then
                    Throw New Exception("施工単価表シートが見つかりません。")
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return csIdx
        End Function

        Private Function FindUnitSheetStartIndex() As Integer
            ' Looks for an exact "ローカルマスタ一覧表" in rows 2–6, columns 1–4. Unlike the other finders,
            ' no match returns 0 without logging.
            Dim usIdx As Integer = 0
            Try
                ''総括表シートを読込
                Dim JRange As Integer() = {1, _npo.NumberOfSheets}
                Dim IRange As Integer() = {2, 6}
                Dim KRange As Integer() = {1, 4}
                For J As Integer = JRange(IdxMin) To _npo.NumberOfSheets
                    ''何枚目のシート調査か？
                    _npo.SetWorksheet(J)
                    For I As Integer = IRange(IdxMin) To IRange(IdxMax)
                        For K As Integer = KRange(IdxMin) To KRange(IdxMax)

                            ''行I、列Kの値を取得する
                            Dim cellString As String = _npo.GetCellString(I, K, False, True)

                            ''「ローカルマスタ一覧表」を捜す
                            If cellString.Equals("ローカルマスタ一覧表") Then
                                ' The title position is kept for the unit-price read that follows.
                                _UnitPriceRow = I
                                _UnitPriceCol = K
                                usIdx = J
                                Exit For
                            End If

                        Next
                        If usIdx > 0 Then
                            Exit For

                        End If
                    Next
                    If usIdx > 0 Then
                        Exit For
                    End If
                Next

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return usIdx
        End Function

    End Class

End Namespace
