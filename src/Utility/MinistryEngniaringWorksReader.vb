' Reads an estimate workbook through an NpoiOperator and turns it into in-memory lists:
' construction headers, direct-cost and common temporary-cost lines, breakdown headers and
' details, unit-price specifications and a registered unit-price list. Read drives the whole
' process. For each construction it adds a header, finds the conditions sheet and the detail sheet
' by their title text, and fills header fields from the conditions sheet. It then walks the detail
' rows, first the direct-cost section and then the temporary-cost section, and finally reads the
' unit-price list sheets. The helpers share state through instance fields: Hent is the header
' being filled, a set of text fields holds the logical line GetEngineeringType last assembled, and
' _sekoNumber numbers the breakdowns. GetDetailDirect uses _NewFlg and _StartSheet to tell Read
' whether another pass follows for a further construction, and most helpers log their own
' exceptions, so a read keeps whatever it gathered before a failure.
Imports Tortalix.Standard
Imports Tortalix.Standard.Data
Imports Tortalix.Standard.Logging
Imports Tortalix.Standard.Utilities
Imports Robin.Common.Entities
Imports Robin.PDFImporter.Entities
Namespace Utility
    ''' <summary>
    ''' Each instance holds one workbook operator and the lists from its latest Read. The private
    ''' helpers are not independent: they read and write the same fields, and the cell reads without
    ''' a sheet argument use whichever worksheet was last selected on _npo, so the order in which
    ''' Read calls them matters.
    ''' </summary>
    Public Class MinistryEngniaringWorksReader
        Implements IDisposable

        ''' <summary>
        ''' Indexes into two-element {first, last} range arrays.
        ''' </summary>
        Private Const IdxMin = 0
        Private Const IdxMax = 1

#Region "メンバー変数"
#Region "一般情報"
        ''' <summary>
        ''' Copied into the WorkKubun and TypeNumber of every header. GetKindOfConstructionCode also
        ''' passes it as the estimate division of its master lookup.
        ''' </summary>
        Private _estimateDivision As String = String.Empty
        ''' <summary>
        ''' The path the operator was opened from, or the FileAddress of an operator supplied by the
        ''' caller.
        ''' </summary>
        Private _excelFileAddress As String = String.Empty
        ''' <summary>
        ''' Every cell read goes through this operator. Calls that take no sheet argument read the
        ''' worksheet last chosen with SetWorksheet, so each helper selects its sheet before
        ''' reading. Dispose closes and disposes it even when the caller supplied it.
        ''' </summary>
        Private _npo As NpoiOperator = Nothing
#End Region

#Region "工事情報"
        ''' <summary>
        ''' The breakdown number last issued by GetConstructionHeader, for example 施工00003号. The
        ''' detail rows and unit-price specifications created for the same line carry this number.
        ''' </summary>
        Private _uchiwakeNumber As String = String.Empty                       '内訳番号
        ''' <summary>
        ''' False while GetDetailDirect passes rows to GetDetailDirectData. It turns True once the
        ''' direct-cost section has ended, and from then on rows go to GetDetailTemporaryData.
        ''' </summary>
        Private _temporaryFlg As Boolean                                       '仮設費フラグ
        ''' <summary>
        ''' The counter behind the 施工 numbers. Read resets it to 0 for each construction.
        ''' GetConstructionHeader and GetConstructionDetail both increment it, so headers and new
        ''' detail rows share one sequence.
        ''' </summary>
        Private _sekoNumber As Integer = 0                                     '施工番号
        ''' <summary>
        ''' The header of the construction Read is currently processing. Every entity the helpers
        ''' build copies its KoujiNumber, WorkKubun and TypeNumber, and detail lines also copy
        ''' TanTekYmd.
        ''' </summary>
        Private Hent As Entities.KoujiHEntity = Nothing                        'ヘッダーデータインスタンス
        ''' <summary>
        ''' Read keeps looping while this is True. GetDetailDirect sets it when the temporary
        ''' section ends, then clears it or leaves it set depending on whether a further
        ''' construction follows. While it is True, GetDetailDirect only scans rows for the labels
        ''' that close a construction.
        ''' </summary>
        Private _NewFlg As Boolean                                             '２元場所判定フラグ
        ''' <summary>
        ''' Reset to 1 for each construction. GetEngineeringType sets it to 2 when a row has a
        ''' numeric value in the Quantity3 column, and Read stores the final value in
        ''' Hent.KoujiKubun.
        ''' </summary>
        Private _KoujiKbn As Integer = 0                                       '工事区分
        ''' <summary>
        ''' The first sheet the title searches look at. Read sets it to 2, and GetDetailDirect moves
        ''' it to the sheet where the next construction starts.
        ''' </summary>
        Private _StartSheet As Integer                                         ' シート番号の初期位置

        ''' <summary>
        ''' The fields from _meisyo through _suryo2 hold the logical line GetEngineeringType
        ''' assembled most recently. The two section readers reset most of them before each line, so
        ''' their values are only meaningful between that call and the entity filled from them.
        ''' </summary>
        Private _meisyo As String
        Private _kikaku As String
        Private _tekiyo As String
        Private _tani1 As String
        Private _tani2 As String
        Private _suryo1 As String
        Private _suryo2 As String
        Private _koshu As String
        ''' <summary>
        ''' Holds the same text as _koshu but keeps the leading spaces. The indent width measured
        ''' from it decides the block level of the line.
        ''' </summary>
        Private _koshuIndented As String
        ''' <summary>
        ''' The quantity and unit taken from a name cell written as ＜… 当り＞. When these are set,
        ''' GetConstructionHeader and CheckConstructinData use them in place of _suryo1 and _tani1.
        ''' </summary>
        Private _SekoSuryo As String
        Private _SekoTani As String

#Region "シートの位置関連"
        ''' <summary>
        ''' The cell where the last title search found its title. GetDetailDirect reads this same
        ''' cell on later sheets to decide whether they still belong to the detail form, so each
        ''' Find call overwrites the position left by the previous one.
        ''' </summary>
        Private _TitleRow As Integer
        Private _TitleCol As Integer
        ''' <summary>
        ''' Set once a sheet following a 工事費計 row carries the detail title. After that, a 工事原価 row
        ''' also moves the read on to the next sheet.
        ''' </summary>
        Private _PluralFlg As Boolean = False
        ''' <summary>
        ''' Set only when FindUnitSheetStartIndex finds a list sheet. Read calls GetUnitPriceList
        ''' only when this value is above 0.
        ''' </summary>
        Private _UnitListSheetStart As Integer = 0 '登録単価一覧表開始シートインデックス
        Private _UnitListSheetEnd As Integer = 0 '登録単価一覧表最終シートインデックス
#End Region

#Region "登録単価一覧表"
        ''' <summary>
        ''' The running suffix for common_code in GetPriceListData. It is 0 for a six-character code
        ''' prefix seen for the first time, increases while consecutive codes share that prefix, and
        ''' is -1 for codes of five characters or fewer.
        ''' </summary>
        Private _UnitCodeSeq As Integer = 0 '登録単価一覧表共通コード連番
#End Region

#Region "明細書入力用関連"
        Private _StartSheetUnit() As Integer = {1}  '登録単価一覧表開始シート番号
        Private _EndSheetUnit(0) As Integer           '登録単価一覧表最終シート番号

#End Region

#End Region

#End Region

#Region "プロパティ"
        ''' <summary>
        ''' The count of _constDetail at the start of the current construction, set from the second
        ''' construction on. GetConstructionDetail starts its search for a reusable 施工 number at
        ''' this index.
        ''' </summary>
        Private _Dtailcnt As Integer = Nothing              '明細空白行処理

        ''' <summary>
        ''' Holds the construction counter from the second construction on. While it is below 2,
        ''' GetConstructionDetail searches every detail collected so far.
        ''' </summary>
        Private _Constcnt2 As Integer = Nothing

#Region "工事ヘッダーデータの取得/SET"
        ''' <summary>
        ''' Stays Nothing until Read runs. Read replaces all seven result lists with new empty lists
        ''' at its start, so a second Read discards the result of the first.
        ''' </summary>
        Private _header As List(Of KoujiHEntity) = Nothing
        ''' <summary>
        ''' Each of these properties returns the reader's own list rather than a new list, so a
        ''' caller that changes the list changes the reader's result.
        ''' </summary>
        Friend ReadOnly Property ConstructionHeaderData As List(Of Entities.KoujiHEntity)
            Get
                Return _header
            End Get
        End Property
#End Region

#Region "工事明細データの取得/SET"
        Private _directDetail As List(Of KoujiUchiwakeDEntity) = Nothing
        Friend ReadOnly Property ConstrunctionDetailDirectData As List(Of Entities.KoujiUchiwakeDEntity)
            Get
                Return _directDetail
            End Get
        End Property
#End Region

#Region "共通仮設費データの取得/SET"
        Private _commonTemporary As List(Of KoujiUchiwakeKEntity) = Nothing
        Friend ReadOnly Property CommonTemporaryInstallation As List(Of Entities.KoujiUchiwakeKEntity)
            Get
                Return _commonTemporary
            End Get
        End Property
#End Region

#Region "工事施工内訳データの取得/SET"
        Private _constHeader As List(Of KoujiSekoUchiwakeEntity) = Nothing
        Friend ReadOnly Property ConstructinBreakdownHeadData As System.Collections.Generic.List(Of Entities.KoujiSekoUchiwakeEntity)
            Get
                Return _constHeader
            End Get
        End Property
#End Region

#Region "工事施工内訳明細データの取得/SET"
        Private _constDetail As List(Of KoujiSekouUchiwakeDEntity) = Nothing
        Friend ReadOnly Property ConstructionBreakdownDetailData As List(Of Entities.KoujiSekouUchiwakeDEntity)
            Get
                Return _constDetail
            End Get
        End Property

#End Region

#Region "工事単価特定データの取得/SET"
        Private _unitPrice As List(Of KoujiTankaTokuteiEntity) = Nothing
        Friend ReadOnly Property UnitPriceIdentificationData As List(Of KoujiTankaTokuteiEntity)
            Get
                Return _unitPrice
            End Get
        End Property
#End Region

#Region "工事単価一覧データの取得/SET"
        Private _unitList As List(Of KoujiTankaIchiranEntity) = Nothing
        Friend ReadOnly Property UnitPriceListData As List(Of Entities.KoujiTankaIchiranEntity)
            Get
                Return _unitList
            End Get
        End Property
#End Region

#End Region

        ''' <summary>
        ''' Column numbers of the registered unit-price list, as found by GetProceListColumnIndex. A
        ''' value of 0 means the heading was not found, and GetPriceListData reads Remarks only when
        ''' that column is above 0.
        ''' </summary>
        Private Structure PriceListColumnIndex
            Dim Code As Integer           'コード
            Dim Name As Integer           '資材名
            Dim Standard1 As Integer      '規格1
            Dim Standard2 As Integer      '規格2
            Dim Unit As Integer           '単位
            Dim UnitPrice1 As Integer     '市中単価
            Dim UnitPrice2 As Integer     '市中単価２
            Dim UnitPrice3 As Integer     '市中単価３
            Dim UnitPrice4 As Integer     '市中単価４
            Dim Remarks As Integer        '特記事項
            Dim Quantity As Integer       '数量
            Dim CityZone As Integer       '市況ゾーン
            Dim ZumenNo As Integer        '図面番号
            Dim StrPrice As Integer       '金額
            Dim SheetIndex As Integer     'シートインデックス
            Dim ListStartRow As Integer   'リスト開始行位置
            Sub New(ByVal indexOfSheet As Integer)
                Me.SheetIndex = indexOfSheet
                Me.Code = 0
                Me.Name = 0
                Me.Standard1 = 0
                Me.Standard2 = 0
                Me.Unit = 0
                Me.UnitPrice1 = 0
                Me.UnitPrice2 = 0
                Me.UnitPrice3 = 0
                Me.UnitPrice4 = 0
                Me.Remarks = 0
                Me.Quantity = 0
                Me.CityZone = 0
                Me.ZumenNo = 0
                Me.ListStartRow = 0

            End Sub
        End Structure
        ''' <summary>
        ''' The column layout of a detail sheet, as found by GetSheetColumnIndex. The caller sets
        ''' KindOfConstructionMax to one column left of the standard column, so the construction
        ''' text is all columns before that one joined together. Price records that the standard
        ''' column was found under the price-condition heading.
        ''' </summary>
        Private Structure DetailColumnIndex
            Dim KindOfConstructionMax As Integer    '工種最終縦位置
            Dim Construction As Integer             '工事区分・工種・種別・細別・積算要素
            Dim standard As Integer                 '規格
            Dim Quantity1 As Integer                '数量1
            Dim Quantity3 As Integer                '数量3
            Dim Unit1 As Integer                    '単位1
            Dim Name As Integer                     '名称
            Dim Quantity2 As Integer                '数量2
            Dim Unit2 As Integer                    '単位2
            Dim Price As Boolean
            Dim SheetIndex As Integer               'シートインデックス
            Dim RowIndex As Integer                 'データ開始ROW位置

            Sub New(ByVal indexOfSheet As Integer)
                Me.SheetIndex = indexOfSheet
                Me.KindOfConstructionMax = 0
                Me.Construction = 0
                Me.Quantity1 = 0
                Me.Quantity3 = 0
                Me.Unit1 = 0
                Me.Name = 0
                Me.Quantity2 = 0
                Me.Unit2 = 0
                Me.Price = False
                Me.RowIndex = 0
            End Sub
        End Structure
        ''' <summary>
        ''' Private, so that every instance is created through one of the two constructors that set
        ''' the operator.
        ''' </summary>
        Private Sub New()


        End Sub

        ''' <summary>
        ''' Creates an operator for the given file path. A failure is logged and rethrown, so no
        ''' instance exists without an operator. Read still has to call Open on it.
        ''' </summary>
        Friend Sub New(estimateDivision As String, excelFileAddress As String)
            Me.New()
            _estimateDivision = estimateDivision
            _excelFileAddress = excelFileAddress
            Try
                _npo = New NpoiOperator(_excelFileAddress)
            Catch ex As Exception
                Logger.WriteError(ex)
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Uses an operator the caller already created and takes the file path from it. A Nothing
        ''' operator raises NullReferenceException. Dispose will close and dispose this operator as
        ''' well.
        ''' </summary>
        Friend Sub New(estimateDivision As String, npo As NpoiOperator)
            Me.New()
            _estimateDivision = estimateDivision
            _npo = npo
            If _npo Is Nothing Then
                Throw New NullReferenceException("Npoi Operater のインスタンスが有効ではありません。")
            End If
            _excelFileAddress = _npo.FileAddress
        End Sub

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      : エクセル形式プランから内訳明細データを生成            */
        ''/*  関数名    : Read                                                  */
        ''/*  備考      :                                                       */
        ''/*--------------------------------------------------------------------*/
        Friend Sub Read()
            Dim pic As New PdfImportCommon
            Dim ConstCnt As Integer = 0
            Try
                _npo.Open()

                ''工事データの取得
                _header = New List(Of Entities.KoujiHEntity)()
                _directDetail = New List(Of Entities.KoujiUchiwakeDEntity)()
                _commonTemporary = New List(Of Entities.KoujiUchiwakeKEntity)()
                _constHeader = New List(Of Entities.KoujiSekoUchiwakeEntity)()
                _constDetail = New List(Of Entities.KoujiSekouUchiwakeDEntity)()
                _unitPrice = New List(Of Entities.KoujiTankaTokuteiEntity)()
                _unitList = New List(Of Entities.KoujiTankaIchiranEntity)()

                ' Setting _NewFlg to True only lets the first pass start; each pass clears it, and
                ' GetDetailDirect sets it again when another construction follows. Sheet 1 is read
                ' for the construction name, so the title searches begin at sheet 2.
                _NewFlg = True
                _StartSheet = 2

                Dim jyokenSheetStart As Integer = 0
                While _NewFlg

                    _NewFlg = False
                    _sekoNumber = 0
                    _KoujiKbn = 1
                    ' From the second construction on, this records where the construction's
                    ' details begin, which limits the duplicate search in GetConstructionDetail.
                    ConstCnt = ConstCnt + 1

                    If ConstCnt > 1 Then
                        _Dtailcnt = _constDetail.Count
                        _Constcnt2 = ConstCnt
                    End If

                    Hent = New Entities.KoujiHEntity()
                    _header.Add(Hent)
                    ' KoujiNumber is the construction counter written with five digits, so the
                    ' first construction gets 00001. Sakusei holds the current date in yyyy/MM/dd
                    ' form.
                    Hent.KoujiNumber = ConstCnt.ToString("00000")
                    Hent.Sakusei = DateTime.Now.ToString("yyyy/MM/dd")
                    Hent.WorkKubun = _estimateDivision
                    Hent.TypeNumber = _estimateDivision
                    Hent.ShohiZei = pic.GetTaxRate()
                    '工事名、工事場所の取得
                    GetConstrunctionNameAndPlace()


                    If ConstCnt > 1 Then
                        ' Appends the counter in full-width digits, so the second construction's
                        ' name ends in ２.
                        Hent.KoujiName &= StrConv(ConstCnt, VbStrConv.Wide)
                    End If

                    ' Only the first pass searches for the conditions sheet. Later passes reuse
                    ' that index, and GetBasicInformation offsets from it by ConstCnt.
                    If ConstCnt = 1 Then
                        jyokenSheetStart = FindJyokenSheetStartIndex()
                    End If

                    ' When no detail title is found from _StartSheet on, FindDetailSheetStartIndex
                    ' logs the problem and returns 0. That leaves the loop before any detail is
                    ' read, so the header added above keeps only its name and basic fields.
                    Dim detailSheetStart As Integer = FindDetailSheetStartIndex()
                    If detailSheetStart = 0 Then
                        Exit While
                    End If

                    GetBasicInformation(ConstCnt, jyokenSheetStart, detailSheetStart)

                    '明細書入力用直接工事データ・共通仮設データの取得
                    GetDetailDirect(detailSheetStart)

                    '登録単価一覧表開始シートの検索
                    FindUnitSheetStartIndex()
                    ' FindUnitSheetStartIndex writes _UnitListSheetStart only when it finds a list
                    ' sheet, so the value stays 0 when the workbook has none.
                    If _UnitListSheetStart > 0 Then
                        ''単価一覧取得
                        GetUnitPriceList(_UnitListSheetStart, _UnitListSheetEnd)
                    End If

                    '工種区分を保存する
                    Hent.KoujiKubun = _KoujiKbn
                End While
            Catch ex As Exception
                '必要な情報は全て取得、エラーは抑止する
                Logger.WriteError(ex)
            End Try

            ' The Catch above swallows every exception raised inside the Try, so this Close is
            ' reached after a failed read as well.
            _npo.Close()
        End Sub
        Private Function GetConstrunctionNameAndPlace() As Integer
            '---------------------------------------------------------------------------------------------------------------------------
            ' 工事名、工事場所の取得処理
            '---------------------------------------------------------------------------------------------------------------------------
            ' 処理概要     : なし
            ' 戻り値       : 成功　開始行位置
            '----------------------------------------------------------------------------------------------------------------------------
            Dim intReturn As Integer = 1
            Try
                ' The sheet index is fixed at 1, and the method returns this same index rather
                ' than a found row.
                Dim sheetIndex As Integer = intReturn

                ' 工事名取得
                _npo.SetWorksheet(sheetIndex)
                Dim constructsName As String = _npo.GetCellString(3, 2, False, True)

                ' The label is expected at the start of cell (3,2). A text longer than four
                ' characters supplies everything after the label; a shorter one means the name
                ' sits in column 3. A cell shorter than three characters makes Substring throw,
                ' and the exception is logged with the name left unchanged.
                If (constructsName.Substring(0, 3).Equals("工事名")) Then
                    If (constructsName.Length > 4) Then
                        Hent.KoujiName &= constructsName.Substring(3)
                    Else
                        Hent.KoujiName &= _npo.GetCellString(3, 3, True, False)
                    End If
                Else
                    ' When (3,2) does not start with the label, the name is the text of (4,2) from
                    ' its fifth character on. A shorter text throws, and the exception is logged.
                    constructsName = _npo.GetCellString(4, 2, True, False)
                    Hent.KoujiName &= constructsName.Substring(4)
                End If

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return intReturn
        End Function

        ''' <summary>
        ''' Returns the first sheet from _StartSheet on whose rows 2–4 and columns 2–20 contain the
        ''' exact text 見積参考資料, and stores that cell in _TitleRow and _TitleCol. When no sheet
        ''' matches, the method raises an exception that it catches and logs itself, and returns 0.
        ''' </summary>
        Private Function FindDetailSheetStartIndex() As Integer
            Dim iRet As Integer = 0
            Dim iRow() As Integer = {2, 4}
            Dim iCol() As Integer = {2, 20}
            Try
                Dim sheet() As Integer = {_StartSheet, _npo.NumberOfSheets}

                For iSheet As Integer = sheet(IdxMin) To _npo.NumberOfSheets
                    _npo.SetWorksheet(iSheet)
                    For iRows As Integer = iRow(IdxMin) To iRow(IdxMax)
                        For iCols As Integer = iCol(IdxMin) To iCol(IdxMax)
                            If _npo.GetCellString(iRows, iCols, False, True).Equals("見積参考資料") Then
                                ' A title found at (2,2) is passed over, so a sheet whose only
                                ' title sits in that cell is not taken as the detail start.
                                ' GetDetailDirect separately uses a title at (2,2) to recognise a
                                ' following construction.
                                If (iRows <> 2) OrElse (iCols <> 2) Then
                                    _TitleRow = iRows
                                    _TitleCol = iCols
                                    iRet = iSheet
                                    ' Exit For leaves only the column loop. The two checks below
                                    ' carry the hit out of the row loop and the sheet loop.
                                    Exit For
                                End If
                            End If
                        Next
                        If Not iRet = 0 Then
                            Exit For
                        End If
                    Next
                    If Not iRet = 0 Then
                        Exit For
                    End If
                Next
                If iRet = 0 Then
                    Throw New Exception("見積参考資料が見つかりません。")
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return iRet
        End Function

        ''' <summary>
        ''' Returns the first sheet from _StartSheet on with 見積参考資料（積算条件） in rows 2–4 and columns
        ''' 2–16. It returns 0, after logging, when no sheet has it. It also overwrites _TitleRow
        ''' and _TitleCol, which FindDetailSheetStartIndex sets again afterwards in Read.
        ''' </summary>
        Private Function FindJyokenSheetStartIndex() As Integer
            Dim iRet As Integer = 0
            Dim iRow() As Integer = {2, 4}
            Dim iCol() As Integer = {2, 16}
            Try
                Dim sheet() As Integer = {_StartSheet, _npo.NumberOfSheets}
                For iSheet As Integer = sheet(IdxMin) To _npo.NumberOfSheets
                    _npo.SetWorksheet(iSheet)
                    For iRows As Integer = iRow(IdxMin) To iRow(IdxMax)
                        For iCols As Integer = iCol(IdxMin) To iCol(IdxMax)
                            If _npo.GetCellString(iRows, iCols, False, True).Equals("見積参考資料（積算条件）") Then
                                _TitleRow = iRows
                                _TitleCol = iCols
                                iRet = iSheet
                                Exit For
                            End If
                        Next
                        If Not iRet = 0 Then
                            Exit For
                        End If
                    Next
                    If Not iRet = 0 Then
                        Exit For
                    End If
                Next
                If iRet = 0 Then
                    Throw New Exception("見積参考資料（積算条件）が見つかりません。")
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return iRet
        End Function

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      : 単価一覧開始シートインデックスを返す                  */
        ''/*  関数名    : FindUnitSheetStartIndex                               */
        ''/*  備考      :                                                       */
        ''/*--------------------------------------------------------------------*/
        Private Sub FindUnitSheetStartIndex()
            ' Scans rows 1 to 3 and columns 2 to 4 from _StartSheet for 登録単価一覧表, and sets
            ' _UnitListSheetStart, and _UnitListSheetEnd to the last sheet, only on a hit.
            Dim iRet As Integer = 0
            Dim iRow() As Integer = {1, 3}
            Dim iCol() As Integer = {2, 4}
            Try
                Dim sheet() As Integer = {_StartSheet, _npo.NumberOfSheets}
                For iSheet As Integer = sheet(IdxMin) To _npo.NumberOfSheets
                    _npo.SetWorksheet(iSheet)
                    For iRows As Integer = iRow(IdxMin) To iRow(IdxMax)
                        For iCols As Integer = iCol(IdxMin) To iCol(IdxMax)
                            If _npo.GetCellString(iRows, iCols, False, True).Equals("登録単価一覧表") Then
                                _TitleRow = iRows
                                _TitleCol = iCols

                                _UnitListSheetStart = iSheet
                                ' The end index is the workbook's last sheet. GetUnitPriceList
                                ' itself stops earlier when it reaches a sheet laid out as a
                                ' design form.
                                _UnitListSheetEnd = _npo.NumberOfSheets
                                iRet = iSheet
                                Exit For
                            End If
                        Next
                        If Not iRet = 0 Then
                            Exit For
                        End If
                    Next
                    If Not iRet = 0 Then
                        Exit For
                    End If
                Next
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      : 工事情報データ取得                                    */
        ''/*  関数名    : GetBasicInformation                                   */
        ''/*  備考      : 現在のシートから工事データを取得                      */
        ''/*--------------------------------------------------------------------*/
        Private Sub GetBasicInformation(ConstCnt As Integer, jyokenSheetStart As Integer, detailSheetStart As Integer)
            ' Fills the header's dates, kind of construction, and rate and correction settings.
            ' Fixed defaults are assigned first, so any label missing from the conditions sheet
            ' keeps its default. When jyokenSheetStart is 0, only the defaults and the kind read
            ' from sheet 2 are set.
            Dim step1 As Integer
            '工事ヘッダーデータの取得
            Dim wkData As String = String.Empty
            Dim iRow() As Integer = {3, 32}
            Dim iCol() As Integer = {1, 36}

            Dim ShowStr As String = String.Empty
            Dim sheetIndex As Integer = jyokenSheetStart

            Dim detailSheetOffset As Integer = 0

            Try
                '年号を取得するための文化圏設定
                Dim culture As New System.Globalization.CultureInfo("ja-JP", True)
                culture.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar

                wkData = Now.ToString("ggyy年MM月dd日", culture)

                GetEffectiveDate(wkData,
                                 Hent.TanTekYmd, Hent.TanTekYmd2,
                                 Hent.ProductivityYears, Hent.CostsYears, Hent.MachineYears)

                '工事の種別を取得
                If _npo.GetCellString(2, 3, 9, True, False) = "工種区分" Then
                    wkData = _npo.GetCellString(2, 3, 10, True, False)
                Else
                    wkData = _npo.GetCellString(2, 4, 10, True, False)
                End If

                If wkData.Equals(String.Empty) Then

                    wkData = _npo.GetCellString(2, 3, 6, True, False)

                    If wkData.Equals(String.Empty) Then
                        wkData = _npo.GetCellString(2, 6, 29, True, False)
                    End If
                End If

                ' GetKindOfConstructionCode returns an empty string when the master has no match.
                ' A failed query is rethrown from there and ends this method through the Catch
                ' below, before the defaults that follow are set.
                Hent.Kousyu = GetKindOfConstructionCode(wkData)
                ' Defaults that remain when the conditions sheet has no matching row: an
                ' advance-payment rate of 40, and 0 for both weekly-holiday flags.
                Hent.Hatyu = "01"
                Hent.Kurai = "2"
                Hent.Maebarai = 40
                Hent.ShukyuFlag = "0"
                Hent.ShukyuFlag2 = "0"

                ' jyokenSheetStart is 0 when no conditions sheet was found, and in that case
                ' nothing further is read.
                If Not jyokenSheetStart <= 0 Then

                    'シートの再セット
                    sheetIndex = jyokenSheetStart
                    ' detailSheetOffset is local and computed only for the first construction, so later
                    ' constructions always read jyokenSheetStart + ConstCnt. With conditions on
                    ' sheet 3 and details on sheet 4, construction 1 reads sheet 3 and
                    ' construction 2 reads sheet 5. If details start two or more sheets after the
                    ' conditions sheet, construction 1 reads sheet 4.
                    If ConstCnt = 1 Then
                        detailSheetOffset = detailSheetStart - jyokenSheetStart
                    End If
                    If detailSheetOffset = 1 Then
                        sheetIndex = jyokenSheetStart
                    Else
                        sheetIndex = jyokenSheetStart + ConstCnt
                    End If

                    _npo.SetWorksheet(sheetIndex)

                    '見積示資料（条件）シートから取得する情報
                    For iYLoop As Integer = iRow(IdxMin) To iRow(IdxMax)
                        For iXLoop As Integer = iCol(IdxMin) To iCol(IdxMax)
                            ShowStr = _npo.GetCellString(iYLoop, iXLoop, False, True)
                            Select Case ShowStr
                                ' 工事名 only fills a name that is still empty. This case has no Exit
                                ' For, so the scan continues along the same row.
                                Case "工事名"
                                    'すでに、取得してある場合には上書きしない
                                    If Hent.KoujiName.Equals("") Then

                                        If iYLoop < 5 Then
                                            wkData = _npo.GetCellString(iYLoop, iXLoop + 1, False, True)
                                        Else
                                            wkData = _npo.GetCellString(iYLoop, iXLoop + 7, False, True)
                                        End If
                                        Hent.KoujiName = wkData
                                    End If
                                ' Above row 5 the value is one column to the right, otherwise
                                ' three. The code looked up from it replaces the kind read earlier
                                ' from sheet 2.
                                Case "主たる工種"
                                    If iYLoop < 5 Then
                                        wkData = _npo.GetCellString(iYLoop, iXLoop + 1, False, True)
                                    Else
                                        wkData = _npo.GetCellString(iYLoop, iXLoop + 3, False, True)
                                    End If
                                    Hent.Kousyu = GetKindOfConstructionCode(wkData)
                                    Exit For

                                ' Above row 9 the value is three columns to the right and one
                                ' extra row is skipped; lower down it is 24 columns to the right
                                ' and two rows are skipped. Any text not listed below, including
                                ' an empty cell, maps to 012.
                                Case "共通仮設費（率計上）"
                                    If iYLoop < 9 Then
                                        wkData = _npo.GetCellString(iYLoop, iXLoop + 3, True, True)
                                        step1 = 1
                                    Else
                                        wkData = _npo.GetCellString(iYLoop, iXLoop + 24, True, True)
                                        step1 = 2
                                    End If
                                    Select Case wkData
                                        Case "市街地（ＤＩＤ補正）（１）－１"
                                            Hent.TikuHosei = "003"  '市街地（ＤＩＤ補正）（１）－１
                                        Case "市街地（ＤＩＤ補正）（１）－２"
                                            Hent.TikuHosei = "006"  '市街地（ＤＩＤ補正）（１）－２
                                        Case "市街地（ＤＩＤ補正）（１）－３"
                                            Hent.TikuHosei = "009"  '市街地（ＤＩＤ補正）（１）－３
                                        Case "一般交通影響有り（１）－１"
                                            Hent.TikuHosei = "004"  '一般交通影響有り（１）－１
                                        Case "一般交通影響有り（１）－２"
                                            Hent.TikuHosei = "007"  '一般交通影響有り（１）－２
                                        Case "一般交通影響有り（２）－１"
                                            Hent.TikuHosei = "005"  '一般交通影響有り（２）－１
                                        Case "一般交通影響有り（２）－２"
                                            Hent.TikuHosei = "008"  '一般交通影響有り（２）－２
                                        Case "山間僻地及び離島"
                                            Hent.TikuHosei = "010"  '山間僻地及び離島
                                        Case Else
                                            Hent.TikuHosei = "012"
                                    End Select
                                    iYLoop = iYLoop + step1
                                    Exit For
                                ' Uses the same two layouts with a threshold of row 10. 市街地以外
                                ' gives 1, 市街地 gives 2, and any other text gives 0.
                                Case "現場環境改善費（率計上）"

                                    If iYLoop < 10 Then
                                        wkData = _npo.GetCellString(iYLoop, iXLoop + 3, True, True)
                                        step1 = 0
                                    Else
                                        wkData = _npo.GetCellString(iYLoop, iXLoop + 24, True, True)
                                        step1 = 1
                                    End If
                                    If wkData = "市街地以外" Then       '2-4)市街地以外（国道又は事業用地内）
                                        Hent.ImageUp = "1"
                                    ElseIf wkData = "市街地" Then       '2-3)市街地（国道・事業用地）
                                        Hent.ImageUp = "2"
                                    Else                        '上のどれでも無い場合はゼロクリア
                                        Hent.ImageUp = "0"
                                    End If
                                    iYLoop = iYLoop + step1
                                    Exit For
                                ' Nothing is read for this label. The rows after it are skipped:
                                ' four when it is above row 15, five otherwise.
                                Case "現場管理費"
                                    If iYLoop < 15 Then
                                        step1 = 4
                                    Else
                                        step1 = 5
                                    End If
                                    iYLoop = iYLoop + step1
                                    Exit For
                                ' The two rows below hold labelled corrections. Above row 20, the
                                ' label is two columns right and the value three. Lower down, each
                                ' label sits one row further down, nine columns right, with its
                                ' value 24 columns right.
                                Case "一般管理費等"
                                    If iYLoop < 20 Then
                                        wkData = _npo.GetCellString(iYLoop + 1, iXLoop + 2, False, True)
                                    Else
                                        wkData = _npo.GetCellString(iYLoop + 2, iXLoop + 9, False, True)
                                    End If
                                    If wkData.Equals("前払金割合による補正") Then

                                        If iYLoop < 20 Then
                                            wkData = _npo.GetCellString(iYLoop + 1, iXLoop + 3, True, True)
                                        Else
                                            wkData = _npo.GetCellString(iYLoop + 2, iXLoop + 24, False, True)
                                        End If

                                        ' The first character sets the rate: full-width ３ gives
                                        ' 40, ２ gives 30, １ gives 20, and anything else,
                                        ' half-width digits included, gives 0.
                                        Select Case Substring(wkData, 0, 1)
                                            Case "３"
                                                Hent.Maebarai = 40
                                            Case "２"
                                                Hent.Maebarai = 30
                                            Case "１"
                                                Hent.Maebarai = 20
                                            Case Else
                                                Hent.Maebarai = 0
                                        End Select
                                    End If

                                    If iYLoop < 20 Then
                                        wkData = _npo.GetCellString(iYLoop + 2, iXLoop + 2, False, True)
                                    Else
                                        wkData = _npo.GetCellString(iYLoop + 3, iXLoop + 9, False, True)
                                    End If

                                    ' step1 is only assigned inside this branch. Without the
                                    ' guarantee row, the row skip uses whatever value an earlier
                                    ' case left in step1, or 0 if no earlier case ran.
                                    If wkData.Equals("契約保証に係る補正") Then

                                        If iYLoop < 20 Then
                                            wkData = _npo.GetCellString(iYLoop + 2, iXLoop + 3, False, True)
                                            step1 = 2
                                        Else
                                            wkData = _npo.GetCellString(iYLoop + 3, iXLoop + 24, False, True)
                                            step1 = 4
                                        End If

                                        ' Hosyou is 1 for a monetary guarantee, 2 for a service
                                        ' guarantee and 9 for any other text. It is left unchanged
                                        ' when the label is missing.
                                        If wkData = "発注者が金銭的保証を必要とする場合" Then
                                            Hent.Hosyou = 1
                                        ElseIf wkData = "発注者が役務的保証を必要とする場合" Then
                                            Hent.Hosyou = 2
                                        Else
                                            Hent.Hosyou = 9

                                        End If
                                    End If
                                    iYLoop = iYLoop + step1
                                    Exit For
                                ' The last block of the conditions sheet. The ICT correction is on
                                ' this row and the weekly-holiday correction on the next. Each is
                                ' found by its label two or nine columns right and read three or
                                ' 24 columns right.
                                Case "その他"
                                    If iYLoop < 20 Then
                                        wkData = _npo.GetCellString(iYLoop, iXLoop + 2, False, True)
                                    Else
                                        wkData = _npo.GetCellString(iYLoop, iXLoop + 9, False, True)
                                    End If

                                    If wkData.Equals("ＩＣＴ施工補正") Then

                                        If iYLoop < 20 Then
                                            wkData = _npo.GetCellString(iYLoop, iXLoop + 3, True, True)
                                        Else
                                            wkData = _npo.GetCellString(iYLoop, iXLoop + 24, True, True)
                                        End If

                                        ' Any value other than 補正しない, including an empty cell,
                                        ' turns the ICT flag on.
                                        If wkData.Equals("補正しない") Then
                                            Hent.IctFlagFirst = "0"
                                        Else
                                            Hent.IctFlagFirst = "1"
                                        End If
                                    End If
                                    '変更後も同じ値にする
                                    Hent.IctFlagChange = Hent.IctFlagFirst


                                    If iYLoop < 20 Then
                                        wkData = _npo.GetCellString(iYLoop + 1, iXLoop + 2, True, True)
                                    Else
                                        wkData = _npo.GetCellString(iYLoop + 1, iXLoop + 9, True, True)
                                    End If

                                    If wkData.Equals("週休２日の補正") Then

                                        If iYLoop < 20 Then
                                            wkData = _npo.GetCellString(iYLoop + 1, iXLoop + 3, True, True)
                                        Else
                                            wkData = _npo.GetCellString(iYLoop + 1, iXLoop + 24, True, True)
                                        End If

                                        ' The six recognised patterns map to 1 through 6 in the
                                        ' order listed, and any other text gives 0. Only this
                                        ' branch copies the value to ShukyuFlag2, so without the
                                        ' label both flags keep their default of 0.
                                        Select Case wkData
                                            Case "４週６休以上"
                                                Hent.ShukyuFlag = "1"
                                            Case "４週７休以上"
                                                Hent.ShukyuFlag = "2"
                                            Case "４週８休以上"
                                                Hent.ShukyuFlag = "3"
                                            Case "交替制工事(４週６休)"
                                                Hent.ShukyuFlag = "4"
                                            Case "交替制工事(４週７休)"
                                                Hent.ShukyuFlag = "5"
                                            Case "交替制工事(４週８休)"
                                                Hent.ShukyuFlag = "6"
                                            Case Else
                                                Hent.ShukyuFlag = "0"
                                        End Select
                                        Hent.ShukyuFlag2 = Hent.ShukyuFlag
                                    End If
                                    ' Setting iYLoop to the last row makes Next end the row loop
                                    ' once this block is done.
                                    iYLoop = iRow(IdxMax)
                                    Exit For  'ＩＣＴ施工補正行がなくても補正が取得できるように
                            End Select
                        Next
                    Next
                End If


            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

        End Sub

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      : 明細データ取得                                        */
        ''/*  関数名    : GetDetailDirect                                       */
        ''/*  備考      : 現在のシートから明細データを取得                      */
        ''/*--------------------------------------------------------------------*/
        Private Sub GetDetailDirect(detailSheetStart As Integer)
            ' Walks the detail rows starting at detailSheetStart and continuing across the
            ' following sheets. Rows go to GetDetailDirectData until it reports the end of the
            ' direct-cost section, then to GetDetailTemporaryData until it reports a rate-based
            ' row. After that, _NewFlg is True and rows are only scanned for the labels that close
            ' the construction. Any exception ends the walk and is logged.
            Dim colIdx As DetailColumnIndex
            ' Holds {first row, last row} of the current sheet. The first entry is also the row
            ' each later sheet starts from.
            Dim iCells() As Integer = {4, 0}
            Try
                Dim wkSheet As Integer = detailSheetStart
                Dim wkRow As Integer = iCells(IdxMin)
                Dim wkPtr As Integer = 0
                ' The indent width of each block level in Shift_JIS bytes, with -1 meaning the
                ' level has not been learned yet. The section readers receive this same array,
                ' because an array passed ByVal is still shared, and they fill it as they meet
                ' deeper lines.
                Dim wkBlock() As Integer = {-1, -1, -1, -1, -1}
                Dim intKubunRow As Integer    '工事区分・工種・種別・細別・細目の行の位置
                _temporaryFlg = False

                _npo.SetWorksheet(wkSheet)


                '最大行数で縦位置を判定する
                Dim intSheetMaxRows As Integer = _npo.LastRowNum

                ' A sheet whose LastRowNum is 30 has its headings looked for from row 4, and one
                ' with 60 from row 8. GetEngineeringType applies the same rule again.
                If (intSheetMaxRows < 42) Then    'ページ内行数（長いもの）＊２（ページ行、間に空行）＋２
                    intKubunRow = 4     'ページ行数＝１２＊２＝２４　+　空行数＝１２＋　ヘッダー行数＝２
                    iCells = {4, 0}     '列の縦位置を取得するセルアドレス
                Else
                    intKubunRow = 8
                    iCells = {8, 0}
                End If
                wkRow = iCells(IdxMin)

                Dim wkString As String

                Do

                    ' Until the temporary section ends, each row is offered to the current section
                    ' reader. The readers move wkRow, wkSheet and intSheetMaxRows by reference
                    ' when a line spans several rows or sheets.
                    If Not _NewFlg Then
                        If wkRow = intKubunRow Then
                            iCells(IdxMax) = _npo.LastRowNum
                            colIdx = New DetailColumnIndex(wkSheet)
                            ' GetSheetColumnIndex moves wkRow down to the row holding the 数量
                            ' heading, so the row after it is the first data row. If that heading
                            ' is not found by row 13, the sheet is rejected and the Catch ends the
                            ' whole detail read.
                            If Not GetSheetColumnIndex(wkRow, colIdx) Then
                                Throw New Exception(wkSheet & "シートは、見積参考資料ではありません！")
                            End If
                            wkRow = wkRow + 1
                            ' All columns left of the standard column make up the construction
                            ' text. For example, with 規格 in column 9, columns 1–8 are joined.
                            colIdx.KindOfConstructionMax = colIdx.standard - 1
                        End If

                        '工種区分が取得できている場合明細データを取得する
                        If Not _temporaryFlg AndAlso GetDetailDirectData(wkPtr, wkSheet, wkRow, colIdx, wkBlock, intSheetMaxRows) Then
                            '共通仮設データへ
                            _temporaryFlg = True
                            ' GetDetailDirectData returned True on the 直接工事費 row, which ends the
                            ' direct section. The indent levels and the line counter start afresh
                            ' for the temporary section. The same row is then offered to
                            ' GetDetailTemporaryData below, which skips it.
                            wkBlock(0) = -1
                            wkBlock(1) = -1
                            wkBlock(2) = -1
                            wkBlock(3) = -1
                            wkBlock(4) = -1
                            wkPtr = 0
                        End If
                        ' True here means a rate-based row ended the temporary section. From the
                        ' next row on, only the closing labels are looked for.
                        If _temporaryFlg AndAlso GetDetailTemporaryData(wkPtr, wkSheet, wkRow, colIdx, wkBlock, intSheetMaxRows) Then

                            _NewFlg = True
                            wkBlock(0) = -1
                            wkBlock(1) = -1
                            wkBlock(2) = -1
                            wkBlock(3) = -1
                            wkBlock(4) = -1
                            wkPtr = 0
                        End If
                    End If

                    ' Past the sheet's last row, the walk moves to the next sheet. Running out of
                    ' sheets ends the read with _NewFlg False, which also stops Read.
                    wkRow = wkRow + 1
                    ' A line over a page break has moved wkSheet and intSheetMaxRows to a later sheet.
                    iCells(IdxMax) = intSheetMaxRows
                    If wkRow > iCells(IdxMax) Then
                        wkSheet = wkSheet + 1
                        If wkSheet > _npo.NumberOfSheets Then
                            _NewFlg = False
                            Exit Do
                        End If

                        _npo.SetWorksheet(wkSheet)

                        '最大行数で縦位置を判定する
                        intSheetMaxRows = _npo.LastRowNum
                        ' The start row is still the one chosen from the first sheet's size. The
                        ' next pass reaches the header-row check with it and reads the column
                        ' headings of the new sheet there.
                        wkRow = iCells(IdxMin)

                        iCells(IdxMax) = _npo.LastRowNum

                    End If


                    ' After the temporary section, each row's construction text is compared with
                    ' the labels that close a construction, while the title cell shows whether the
                    ' sheet still belongs to the detail form. Summary and heading rows are
                    ' ignored; only 工事費計 and 工事原価 take effect.
                    If _NewFlg Then
                        wkString = String.Empty
                        Dim wkKindOfWork As String = String.Empty   '工種区分・工種・種別・細別・積算要素
                        Dim wkKikaku As String = String.Empty       '規格

                        wkString = _npo.GetCellString(wkSheet, _TitleRow, _TitleCol, True, False)
                        For iLoop As Integer = 1 To colIdx.KindOfConstructionMax Step 1
                            wkKindOfWork &= _npo.GetCellString(wkSheet, wkRow, iLoop, True, False)
                            wkKikaku &= _npo.GetCellString(wkSheet, wkRow + 1, iLoop, True, False)
                        Next

                        ' A sheet without the detail title at the recorded title cell ends the
                        ' read, and no further construction follows.
                        If Not wkString.Equals("見積参考資料") Then
                            _NewFlg = False
                            Exit Do
                        Else
                            If Not wkKindOfWork.Equals(String.Empty) Then
                                If Not wkKindOfWork.MatchingValues({"共通仮設費（率計上）", "純工事費", "現場管理費", "一般管理費等", "業務委託料", "工事価格", "消費税相当額",
                                        "工事区分・工種・種別・細別・積算要素", "工事区分・工種・種別・ユニット区分"}) Then

                                    ' 工事費計 closes the construction. On the last sheet, Continue Do
                                    ' keeps scanning rows until the sheets run out, which ends the
                                    ' read with _NewFlg False. Otherwise the following sheet
                                    ' decides whether another construction starts.
                                    If wkKindOfWork.MatchingValues({"工事費計"}) Then
                                        '見積参考資料を再検索するため、シートを１足した後
                                        '見積参考資料の最下行まで空行が続く
                                        If wkSheet >= _npo.NumberOfSheets Then
                                            Continue Do
                                        End If
                                        wkSheet = wkSheet + 1
                                        _npo.SetWorksheet(wkSheet)      '該当シートの読込みを実行

                                        wkString = Parse.ToString(_npo.GetCellString(wkSheet, _TitleRow, _TitleCol, True, True), False)
                                        ' When the next sheet lacks the detail title at the
                                        ' recorded cell, another construction follows only if the
                                        ' sheet shows the detail title at (2,2) or the conditions
                                        ' title at (2,4).
                                        If Not wkString.Equals("見積参考資料") Then
                                            If Parse.ToString(_npo.GetCellString(wkSheet, 2, 2, True, True), False).Equals("見積参考資料") OrElse Parse.ToString(_npo.GetCellString(wkSheet, 2, 4, True, True), False).Equals("見積参考資料（積算条件）") Then
                                                _NewFlg = True                  '現在処理中のシートがまだ見つかっていない
                                            Else
                                                _NewFlg = False
                                            End If
                                        End If
                                        ' When the next sheet does carry the title, a value in its
                                        ' cell (3,8) means no further construction follows. In
                                        ' either case _PluralFlg is set, which makes 工事原価 rows
                                        ' count from now on.
                                        If wkString.Equals("見積参考資料") And wkKindOfWork.MatchingValues({"工事費計"}) Then
                                            If Not _npo.GetCellString(wkSheet, 3, 8, True, False).Equals(String.Empty) Then
                                                _NewFlg = False
                                            End If

                                            _PluralFlg = True
                                        End If
                                        ' Read's next pass starts its title searches at this
                                        ' sheet.
                                        _StartSheet = wkSheet
                                        Exit Do
                                    ElseIf wkKindOfWork.MatchingValues({"工事原価"}) And _PluralFlg AndAlso Not wkSheet >= _npo.NumberOfSheets Then
                                        '見積参考資料を再検索するため、シートを１足す
                                        wkSheet = wkSheet + 1
                                        ' 工事原価 closes a construction only once _PluralFlg is set
                                        ' and a later sheet exists. The next construction follows
                                        ' only when that sheet carries the detail title at the
                                        ' recorded cell.
                                        _npo.SetWorksheet(wkSheet)      '該当シートの読込みを実行
                                        wkString = _npo.GetCellString(wkSheet, _TitleRow, _TitleCol, True, False)
                                        If Not wkString.Equals("見積参考資料") Then
                                            _NewFlg = False
                                        End If
                                        _StartSheet = wkSheet
                                        Exit Do
                                    End If
                                End If
                            End If
                        End If

                    End If


                Loop


            Catch ex As Exception
                '必要な情報は全て取得、エラーは抑止する
                Logger.WriteError(ex)
            End Try

        End Sub

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      : 明細データの列位置取得処理                            */
        ''/*  関数名    : GetSheetColumnIndex                                   */
        ''/*  備考      :                                                       */
        ''/*--------------------------------------------------------------------*/
        Private Function GetSheetColumnIndex(ByRef row As Integer,
                                             ByRef columnIndex As DetailColumnIndex) As Boolean
            ' Finds the detail columns by heading text. It scans columns 1–60 of the row and moves
            ' down one row at a time until it finds 数量. row is passed by reference and is left on
            ' the row where 数量 was found. Past row 13 the result is False.
            Dim iRet As Boolean = True
            Dim iCol() As Integer = {1, 60}

            Try
                Dim iLoop As Integer = iCol(IdxMin)

                Do
                    Dim wkString As String = _npo.GetCellString(row, iLoop, False, True)

                    Select Case wkString
                        Case "工事区分・工種・種別・細別・積算要素", "工事区分・工種・種別・ユニット区分"
                            columnIndex.Construction = iLoop
                        Case "規格"
                            columnIndex.standard = iLoop
                        ' The price-condition heading is also used as the standard column, and
                        ' Price records that it was this heading.
                        Case "ﾌﾟﾗｲｽ条件・ﾌﾟﾗｲｽ条件区分"
                            columnIndex.Price = True
                            columnIndex.standard = iLoop
                        ' The first 単位 or 契約単位 column becomes Unit1 and any later one becomes
                        ' Unit2, so the left-to-right order decides which one holds the line unit.
                        Case "単位", "契約単位"
                            If columnIndex.Unit1 = 0 Then
                                columnIndex.Unit1 = iLoop
                            Else
                                columnIndex.Unit2 = iLoop
                            End If
                        Case "数量(前回)", "数量(前回）", "数量（前回)", "数量（前回）"
                            columnIndex.Quantity3 = iLoop
                        ' These shortened forms also match a cell holding only the first part of
                        ' the heading.
                        Case "数量(前", "数量（前"
                            columnIndex.Quantity3 = iLoop
                        Case "数量(今回)", "数量(今回）", "数量（今回)", "数量（今回）"
                            columnIndex.Quantity1 = iLoop
                        Case "数量(今", "数量（今"
                            columnIndex.Quantity1 = iLoop
                        Case "名称"
                            columnIndex.Name = iLoop
                        ' 数量 must come last among the headings, because finding it stops the scan;
                        ' headings to its right are never read.
                        Case "数量"
                            columnIndex.Quantity2 = iLoop
                            Exit Do
                    End Select

                    iLoop = iLoop + 1
                    If iLoop > iCol(IdxMax) Then
                        row = row + 1
                        iLoop = 1
                        If row > 13 Then
                            iRet = False
                            Exit Do
                        End If
                    End If

                Loop
                columnIndex.RowIndex = row + 1
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return iRet
        End Function

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      : 直接工事データ                                        */
        ''/*  関数名    : GetDetailDirectData                                   */
        ''/*  備考      :                                                       */
        ''/*--------------------------------------------------------------------*/
        Private Function GetDetailDirectData(ByRef number As Integer,
                                             ByRef sheet As Integer,
                                             ByRef row As Integer,
                                             ByVal columnIndex As DetailColumnIndex,
                                             ByVal wkBlock() As Integer,
                                             ByRef max As Integer) As Boolean

            ' Reads one direct-cost line starting at row and adds it to _directDetail. row, sheet
            ' and max are by reference because GetEngineeringType can move them across rows and
            ' sheets. number counts lines within the section. The function returns True only on
            ' the 直接工事費 row, which tells the caller the section has ended.
            Dim iRet As Boolean = False
            ' These Static locals belong to the instance and keep their values across every call,
            ' including calls for later constructions. The first line after wkBlock is reset
            ' restarts the block counters, so each construction's blocks count from 1.
            Static wkData As Entities.KoujiUchiwakeDEntity = Nothing
            Static wkBlockNumber(4) As Integer
            Dim sekou As Integer = 0
            Dim wkSekouNumber As String = String.Empty
            Static sekouNumber As Integer = 0
            Dim pic As New PdfImportCommon


            Dim dt As New DataTable
            Dim wkKoshu As String = String.Empty

            Try
                _koshu = String.Empty
                _koshuIndented = String.Empty
                _meisyo = String.Empty
                _kikaku = String.Empty
                _tekiyo = String.Empty
                _tani1 = String.Empty
                _tani2 = String.Empty
                _suryo1 = "0"
                _suryo2 = "0"

                wkKoshu = String.Empty

                '工種区分・工種・種別・細別・積算要素行の文字列を取得
                For iLoop As Integer = 1 To columnIndex.KindOfConstructionMax Step 1
                    wkKoshu &= _npo.GetCellString(sheet, row, iLoop, True, False)
                Next
                '工種・種別の取得
                wkSekouNumber = _npo.GetCellString(sheet, row, columnIndex.Construction, False, False)
                wkSekouNumber = pic.DeleteUnnecessaryCharacter(wkSekouNumber, PdfImportCommon.DeleteCharacterPattern.Three)    'スペース(半角、全角)を削除

                ' An empty construction text skips the row without touching any counter. 直接工事費
                ' returns True before any entity is created.
                If wkKoshu.Equals(String.Empty) Then
                    GoTo EXIT_HANDLER
                ElseIf wkKoshu.Equals("直接工事費") Then
                    Return True
                End If

                '直接工事費行の編集
                wkData = New Entities.KoujiUchiwakeDEntity()
                wkData.WorkKubun = Hent.WorkKubun      '工事区分（固定値?）
                wkData.TypeNumber = Hent.TypeNumber     '工事番号
                wkData.KoujiNumber = Hent.KoujiNumber    '工種・種別・細別・細目番号
                wkData.TankaTekiyoubi = Hent.TanTekYmd   '単価適用日
                wkData.KeihiKubun = "10000000"          '経費区分・価格区分（直接工事費）

                ' number is the caller's wkPtr, so line numbers run 1, 2, 3 and so on within a
                ' section and restart when the section changes.
                number += 1
                wkData.Number = number                    '明細№

                ' GetEngineeringType assembles the whole logical line into the text fields and dt,
                ' possibly over several rows. It returns False only after a logged exception; then
                ' the number above is used up but no entity is added.
                If GetEngineeringType(sheet, row, columnIndex, max, dt) Then
                    wkData.Meisyo = _koshu      '工事区分・工種・種別・細別・積算要素
                    wkData.Kikaku = _kikaku     '規格

                    wkData.TaniName = _tani1    '単位
                    wkData.Suryo1 = _suryo1
                    wkData.Suryo2 = _suryo2

                    _directDetail.Add(wkData)

                    ' Counts leading spaces by their Shift_JIS byte length, 1 for a half-width
                    ' space and 2 for a full-width space. Two full-width spaces therefore give an
                    ' indent of 4.
                    For iLoop As Integer = 1 To _koshuIndented.Length Step 1
                        Dim wkstr As String = Mid(_koshuIndented, iLoop, 1)
                        If (wkstr = " ") OrElse (wkstr = "　") Then
                            sekou = sekou + System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(wkstr)
                        Else
                            Exit For
                        End If
                    Next

                    ' Learns indent widths one level at a time. The first line fixes level 0 and
                    ' the first deeper line fixes level 1. After that, a line with a priced name
                    ' (_meisyo set) is forced to indent 6 as level 3 and counted in sekouNumber.
                    ' The first other deeper line becomes level 2 at indent 4.
                    If wkBlock(0) < 0 Then
                        wkBlock(0) = sekou
                        wkBlockNumber(0) = 0
                        sekouNumber = 0
                    ElseIf (sekou > wkBlock(0)) AndAlso
                        (wkBlock(1) < 0) Then
                        wkBlock(1) = sekou
                        sekouNumber = 0
                    ElseIf (sekou > wkBlock(1)) AndAlso (wkBlock(2) < 0) Then


                        If (Not String.IsNullOrEmpty(_meisyo)) Then
                            sekou = 6
                            wkBlock(3) = sekou
                            sekouNumber += 1
                        Else
                            sekou = 4
                            wkBlock(2) = 4
                            sekouNumber = 0
                        End If

                    Else
                        If (Not String.IsNullOrEmpty(_meisyo)) Then
                            sekou = 6
                            wkBlock(3) = sekou
                            sekouNumber += 1
                        Else
                            sekouNumber = 0
                        End If
                    End If


                    ' Select Case takes the first level whose learned width equals sekou,
                    ' increments its counter and zeroes the deeper ones. A width that matches no
                    ' level counts at level 4. For example, indents 0, 2, 2 and 0 give counters
                    ' 1-0-0-0-0, 1-1-0-0-0, 1-2-0-0-0 and 2-0-0-0-0.
                    Select Case sekou
                        Case wkBlock(0)
                            wkBlockNumber(0) += 1
                            wkBlockNumber(1) = 0
                            wkBlockNumber(2) = 0
                            wkBlockNumber(3) = 0
                            wkBlockNumber(4) = 0
                        Case wkBlock(1)
                            wkBlockNumber(1) += 1
                            wkBlockNumber(2) = 0
                            wkBlockNumber(3) = 0
                            wkBlockNumber(4) = 0
                        Case wkBlock(2)
                            wkBlockNumber(2) += 1
                            wkBlockNumber(3) = 0
                            wkBlockNumber(4) = 0
                        Case wkBlock(3)
                            wkBlockNumber(3) += 1
                            wkBlockNumber(4) = 0
                        Case Else
                            wkBlockNumber(4) += 1
                    End Select

                    wkData.BlockNumber1 = wkBlockNumber(0)
                    wkData.BlockNumber2 = wkBlockNumber(1)
                    wkData.BlockNumber3 = wkBlockNumber(2)
                    wkData.BlockNumber4 = wkBlockNumber(3)
                    wkData.BlockNumber5 = wkBlockNumber(4)

                    ' With no priced name, the kind number is the deepest level whose counter is
                    ' non-zero, plus one. A line counted in sekouNumber gets 6.
                    wkData.KousyuNumber = GetKindOfConstructionNumber(wkBlockNumber, sekouNumber)

                    ' dt has rows only when the line had priced detail rows. A breakdown header,
                    ' its details and the unit-price specifications are then created. deline is
                    ' always empty here, so a direct-cost line never reuses an earlier breakdown.
                    If dt.Rows.Count > 0 Then
                        'ここで後処理をする

                        Dim deline As String

                        deline = String.Empty

                        If deline.Equals(String.Empty) Then
                            ' GetConstructionHeader and GetConstructionDetail return True on every
                            ' path, including after a logged exception, so Bikou2 receives
                            ' _uchiwakeNumber whenever dt has rows.
                            If GetConstructionHeader() AndAlso
                                GetConstructionDetail(dt) Then
                                wkData.Bikou2 = _uchiwakeNumber
                            End If

                            GetConstructionBreakdown(dt)
                        Else
                            wkData.Bikou2 = deline
                        End If

                    End If

                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
EXIT_HANDLER:
            ' Every path except the 直接工事費 row ends here with False: skipped rows, stored lines and
            ' logged exceptions alike.
            iRet = False

            Return iRet

        End Function

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      : 共通仮設・端数データ                                  */
        ''/*  関数名    : GetDetailTemporaryData                                */
        ''/*  備考      :                                                       */
        ''/*--------------------------------------------------------------------*/
        Private Function GetDetailTemporaryData(ByRef number As Integer,
                                                ByRef sheet As Integer,
                                                ByRef row As Integer,
                                                ByVal columnIndex As DetailColumnIndex,
                                                ByVal wkBlock() As Integer,
                                                ByRef max As Integer) As Boolean

            ' Reads one common temporary-cost line into _commonTemporary, following the same steps
            ' as GetDetailDirectData. It returns True only on a rate-based row: 共通仮設費（率計上） or
            ' either 現場環境改善 label. Section heading rows are skipped. A line identical to an
            ' earlier breakdown reuses that breakdown's 施工 number through CheckConstructinData.
            Dim iRet As Boolean = False
            ' These Static locals are separate from those in GetDetailDirectData but persist in
            ' the same way across calls and constructions.
            Static wkData As Entities.KoujiUchiwakeKEntity = Nothing
            Static wkBlockNumber(4) As Integer
            Dim sekou As Integer = Nothing

            Dim wkSekouNumber As String = String.Empty
            Dim pic As New PdfImportCommon
            Dim dt As New DataTable
            Dim wkKoshu As String = String.Empty

            Static sekouNumber As Integer = 0
            Dim deline As String

            Try
                _koshu = String.Empty
                _koshuIndented = String.Empty
                _meisyo = String.Empty
                _kikaku = String.Empty
                _tani1 = String.Empty
                _tani2 = String.Empty
                _suryo1 = "0"
                _suryo2 = "0"

                wkKoshu = String.Empty

                '工種区分・工種・種別・細別・積算要素行の文字列を取得
                For iLoop As Integer = 1 To columnIndex.KindOfConstructionMax Step 1
                    wkKoshu &= _npo.GetCellString(sheet, row, iLoop, True, False)
                Next
                If wkKoshu.Equals(String.Empty) Then
                    GoTo EXIT_HANDLER
                End If
                '工種・種別の取得
                wkSekouNumber = _npo.GetCellString(sheet, row, columnIndex.Construction, False, False)
                wkSekouNumber = pic.DeleteUnnecessaryCharacter(wkSekouNumber, PdfImportCommon.DeleteCharacterPattern.Three)   'スペース(半角、全角)を削除
                ' Section headings are skipped without using up a line number.
                If wkKoshu.Equals("直接工事費") OrElse
                 wkKoshu.Equals("共通仮設費") OrElse
                 wkKoshu.Equals("間接工事費（ユニット）") Then
                    GoTo EXIT_HANDLER
                End If
                If number = 0 And String.IsNullOrEmpty(wkKoshu) Then
                    GoTo EXIT_HANDLER
                End If
                '共通仮設費開始行
                If wkKoshu.Equals("現場環境改善費（率計上）") OrElse
                    wkKoshu.Equals("現場環境改善経費（率計上）") OrElse
                    wkKoshu.Equals("共通仮設費（率計上）") Then
                    ' Returns before any entity is created, so the rate row itself is not stored.
                    Return True
                End If


                wkData = New Entities.KoujiUchiwakeKEntity()

                wkData.WorkKubun = Hent.WorkKubun     '工事区分（固定値?）
                wkData.TypeNumber = Hent.TypeNumber    '工事番号
                wkData.KoujiNumber = Hent.KoujiNumber   '工種・種別・細別・細目番号
                wkData.TankaTekiyoubi = Hent.TanTekYmd  '単価適用日
                wkData.KeihiKubun = "10110000"         '経費区分・価格区分（間接工事費）

                number += 1
                wkData.Number = number                   '明細№


                If GetEngineeringType(sheet, row, columnIndex, max, dt) Then
                    wkData.Meisyo = _koshu      '工事区分・工種・種別・細別・積算要素
                    wkData.Kikaku = _kikaku     '規格

                    wkData.TaniName = _tani1    '単位
                    wkData.Suryo1 = _suryo1
                    wkData.Suryo2 = _suryo2

                    _commonTemporary.Add(wkData)

                    For iLoop As Integer = 1 To _koshuIndented.Length Step 1
                        Dim wkstr As String = Mid(_koshuIndented, iLoop, 1)
                        If (wkstr = " ") OrElse (wkstr = "　") Then
                            sekou = sekou + System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(wkstr)
                        Else
                            Exit For
                        End If
                    Next

                    If wkBlock(0) < 0 Then
                        wkBlock(0) = sekou
                        wkBlockNumber(0) = 0
                        sekouNumber = 0
                    ElseIf (sekou > wkBlock(0)) AndAlso
                                (wkBlock(1) < 0) Then
                        ' Unlike the direct-cost reader, here the first deeper line with a priced
                        ' name becomes level 2 at indent 6 instead of level 1.
                        If (Not String.IsNullOrEmpty(_meisyo)) Then
                            sekou = 6
                            wkBlock(2) = sekou
                            sekouNumber += 1
                        Else
                            wkBlock(1) = sekou
                            sekouNumber = 0
                        End If
                    ElseIf (sekou > wkBlock(1)) AndAlso
                                (wkBlock(2) < 0) Then
                        If (Not String.IsNullOrEmpty(_meisyo)) Then
                            sekou = 6
                            wkBlock(3) = sekou
                            sekouNumber += 1
                        Else
                            sekou = 4
                            wkBlock(2) = 4
                            sekouNumber = 0
                        End If
                    Else
                        If (Not String.IsNullOrEmpty(_meisyo)) Then
                            sekou = 6
                            wkBlock(3) = sekou
                            sekouNumber += 1
                        Else
                            sekouNumber = 0
                        End If
                    End If

                    Select Case sekou
                        Case wkBlock(0)
                            wkBlockNumber(0) += 1
                            wkBlockNumber(1) = 0
                            wkBlockNumber(2) = 0
                            wkBlockNumber(3) = 0
                            wkBlockNumber(4) = 0
                        Case wkBlock(1)
                            wkBlockNumber(1) += 1
                            wkBlockNumber(2) = 0
                            wkBlockNumber(3) = 0
                            wkBlockNumber(4) = 0
                        Case wkBlock(2)
                            wkBlockNumber(2) += 1
                            wkBlockNumber(3) = 0
                            wkBlockNumber(4) = 0
                        Case wkBlock(3)
                            wkBlockNumber(3) += 1
                            wkBlockNumber(4) = 0
                        Case Else
                            wkBlockNumber(4) += 1
                    End Select

                    wkData.BlockNumber1 = wkBlockNumber(0)
                    wkData.BlockNumber2 = wkBlockNumber(1)
                    wkData.BlockNumber3 = wkBlockNumber(2)
                    wkData.BlockNumber4 = wkBlockNumber(3)
                    wkData.BlockNumber5 = wkBlockNumber(4)

                    wkData.KousyuNumber = GetKindOfConstructionNumber(wkBlockNumber, sekouNumber)

                    If dt.Rows.Count > 0 Then

                        ' CheckConstructinData returns the number of an earlier breakdown whose
                        ' header and every detail row match this line. In that case no new
                        ' breakdown is created, and Bikou2 refers to the existing one.
                        deline = CheckConstructinData(dt)
                        If deline.Equals(String.Empty) Then

                            If GetConstructionHeader() AndAlso
                                GetConstructionDetail(dt) Then
                                wkData.Bikou2 = _uchiwakeNumber
                            End If

                            GetConstructionBreakdown(dt)
                        Else
                            wkData.Bikou2 = deline
                        End If

                    End If
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
EXIT_HANDLER:
            iRet = False

            Return iRet
        End Function

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      : 工事区分・工種・種別・細別・積算要素を取得する        */
        ''/*  関数名    : GetEngineeringType                                    */
        ''/*  備考      :                                                       */
        ''/*--------------------------------------------------------------------*/
        Private Function GetEngineeringType(ByRef sheet As Integer,
                                            ByRef row As Integer,
                                            ByVal columnIndex As DetailColumnIndex,
                                            ByRef max As Integer,
                                            ByRef dt As DataTable) As Boolean
            ' Assembles one logical line starting at the current row. It fills _koshu,
            ' _koshuIndented, _kikaku, _tekiyo, _tani1 and the quantities, and adds one dt row for
            ' each name row with a numeric quantity. It returns True on reaching a row with a unit
            ' in the Unit1 column and leaves row on that row. row, sheet and max move by reference
            ' across rows and sheets.
            Dim iRet As Boolean = False
            Dim wkValue1 As String = String.Empty
            Dim wkValue2 As String = String.Empty
            Dim row1 As DataRow = Nothing
            Dim tmpWorkName As String = String.Empty
            Dim wkFirstCheck As Boolean = False
            Dim wkSubCheck As Boolean = True
            Dim deline As Boolean = False
            ' The columns are added to the table the caller created for this line. Each call
            ' therefore needs a new DataTable, because adding the same column names a second time
            ' throws.
            dt.Columns.Add("KOSHU")       '工事区分・工種・種別・細別・積算要素
            dt.Columns.Add("TEKIYO")      '規格
            dt.Columns.Add("KIKAKU")      '規格
            dt.Columns.Add("TANI2")       '単位2
            dt.Columns.Add("SURYO2")      '数量2


            Dim intKubunRow As Integer

            ' Uses the same header-row rule as GetDetailDirect: row 4 for sheets with fewer than
            ' 42 rows, row 8 otherwise.
            If max < 42 Then
                intKubunRow = 4
            Else
                intKubunRow = 8
            End If

            Try
                _SekoSuryo = String.Empty
                _SekoTani = String.Empty

                Do

                    ' The header row is reached after a sheet change, and the headings are read
                    ' again there. columnIndex is passed by value, so the re-read layout applies
                    ' only within this call.
                    If row = intKubunRow Then
                        If Not GetSheetColumnIndex(row, columnIndex) Then
                            Throw New Exception(sheet & "シートは、見積参考資料ではありません！")
                        End If
                        row = row + 1
                    End If

                    Dim wkText As String = String.Empty
                    Dim pic As New PdfImportCommon
                    Dim wkkikaku As String = String.Empty
                    Dim wktanni As String = String.Empty
                    Dim wksuryo1 As String = String.Empty
                    Dim wksuryo2 As String = String.Empty
                    Dim wksuryoValue As String = String.Empty

                    ' One logical line may span several rows. The construction text, the raw
                    ' indented text and the standard are concatenated until a row carries a unit
                    ' in the Unit1 column, which ends the line. _koshuIndented keeps the leading spaces
                    ' for the indent measurement, while _koshu has them removed.
                    wkText = _npo.GetCellString(sheet, row, columnIndex.Construction, True, False)
                    _koshu &= pic.DeleteUnnecessaryCharacter(wkText, PdfImportCommon.DeleteCharacterPattern.Three)
                    _koshuIndented &= _npo.GetCellString(sheet, row, columnIndex.Construction, False, False)
                    _kikaku &= _npo.GetCellString(sheet, row, columnIndex.standard, True, False)
                    _tekiyo = _kikaku
                    wktanni = StrConv(_npo.GetCellString(sheet, row, columnIndex.Unit1, True, False), VbStrConv.Wide)
                    If Not String.IsNullOrEmpty(wktanni) Then
                        _tani1 = wktanni
                    End If
                    ' Without a value in the Quantity3 column, a numeric Quantity1 value becomes
                    ' _suryo1 and _suryo2 is set to 0.000. With a value there, Quantity3 becomes
                    ' _suryo1 and Quantity1 becomes _suryo2, and a numeric Quantity3 sets
                    ' _KoujiKbn to 2 for the whole construction. Non-numeric values keep the
                    ' earlier quantity, which is 0 at the start.
                    wksuryo1 = _npo.GetCellString(sheet, row, columnIndex.Quantity1, True, False)
                    wksuryo2 = _npo.GetCellString(sheet, row, columnIndex.Quantity3, True, False)
                    If wksuryo2.Equals(String.Empty) Then
                        If IsNumeric(wksuryo1) Then
                            _suryo1 = wksuryo1
                        End If
                        _suryo2 = "0.000"
                    Else
                        If IsNumeric(wksuryo1) Then
                            _suryo2 = wksuryo1
                        End If
                        If IsNumeric(wksuryo2) Then
                            _suryo1 = wksuryo2
                            _KoujiKbn = 2
                        End If
                    End If

                    ' The name column holds the priced detail rows. wksuryoValue, taken from the
                    ' Quantity2 column, decides whether a row starts a new detail.
                    wkText = _npo.GetCellString(sheet, row, columnIndex.Name, False, False)
                    wksuryoValue = _npo.GetCellString(sheet, row, columnIndex.Quantity2, True, False)

                    If Not wkText.Equals(String.Empty) Then
                        Dim sekoSet(1) As String
                        sekoSet = {String.Empty, String.Empty}

                        ' A name written as ＜quantity unit当り＞ gives the quantity basis of the
                        ' line. The brackets and 当り are removed and the rest is split at the first
                        ' half-width space, so ＜10 m2当り＞ gives 10 and m2. Any later spaces are
                        ' dropped.
                        If Substring(wkText, 0, 1) = "＜" Then

                            wkText = wkText.Replace("＜", String.Empty)
                            wkText = wkText.Replace("＞", String.Empty)
                            wkText = wkText.Replace("当り", String.Empty)
                            wkText = Trim(wkText)

                            Dim iNextPtr As Integer = 0

                            For iLoop As Integer = 0 To wkText.Length - 1 Step 1

                                Dim wkstr As String = Substring(wkText, iLoop, 1)
                                If wkstr = " " And iNextPtr = 0 Then
                                    iNextPtr += 1
                                ElseIf wkstr <> " " Then
                                    sekoSet(iNextPtr) += wkstr
                                End If
                            Next

                            _SekoSuryo = sekoSet(0)
                            _SekoTani = sekoSet(1)


                        ElseIf Substring(wkText, 0, 1) <> " " AndAlso Substring(wkText, 0, 1) <> "　" Then
                            wkSubCheck = True
                            If wksuryoValue.Equals(String.Empty) Then

                                tmpWorkName = _npo.GetCellString(sheet, row, columnIndex.Name, True, False)
                                deline = False
                            Else
                                tmpWorkName &= _npo.GetCellString(sheet, row, columnIndex.Name, True, False)
                                deline = True
                            End If


                        Else
                            If wksuryoValue.Equals(String.Empty) Then
                                wkSubCheck = False
                                wkkikaku = _npo.GetCellString(sheet, row, columnIndex.Name, True, False)
                            Else
                                wkSubCheck = True
                                tmpWorkName &= _npo.GetCellString(sheet, row, columnIndex.Name, True, False)
                            End If
                        End If

                        ' A numeric quantity completes a detail. The previous detail is added to
                        ' dt, and a new row starts with the collected name and specification, its
                        ' unit from Unit2 and its quantity from Quantity2. Setting _meisyo tells
                        ' the block logic that the line has priced rows.
                        If IsNumeric(wksuryoValue) Then

                            If wkFirstCheck Then
                                dt.Rows.Add(row1)
                            End If
                            _meisyo = tmpWorkName
                            wkFirstCheck = True
                            row1 = dt.NewRow()
                            row1("KOSHU") = tmpWorkName
                            row1("KIKAKU") = wkkikaku

                            row1("TANI2") = _npo.GetCellString(sheet, row, columnIndex.Unit2, True, False)
                            row1("SURYO2") = _npo.GetCellString(sheet, row, columnIndex.Quantity2, True, False)
                            row1("TEKIYO") = String.Empty
                            tmpWorkName = String.Empty
                            wkkikaku = String.Empty
                        ElseIf wkFirstCheck And deline Then
                            If wkSubCheck Then
                                row1("KOSHU") += tmpWorkName
                            Else
                                row1("KIKAKU") += wkkikaku
                                row1("TEKIYO") = _kikaku
                            End If
                        End If
                    End If


                    ' The line ends at the first row with a unit in Unit1. The pending detail is
                    ' added, and row stays on that row for the caller to step past.
                    If Not String.IsNullOrEmpty(_tani1) Then
                        If wkFirstCheck Then
                            dt.Rows.Add(row1)
                        End If

                        iRet = True
                        Exit Do
                    Else

                        row = row + 1
                        ' Moving past the last row continues on the next sheet, whose header row
                        ' position is recomputed for its size and read again.
                        If row > max Then
                            sheet = sheet + 1

                            _npo.SetWorksheet(sheet)

                            '最大行数で縦位置を判定する
                            max = _npo.LastRowNum

                            If (max < 42) Then
                                intKubunRow = 4
                            Else
                                intKubunRow = 8
                            End If
                            row = intKubunRow
                        End If
                    End If
                Loop

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return iRet
        End Function
        ''' <summary>
        ''' Looks for an earlier breakdown identical to the current line and returns its number, or
        ''' an empty string if none matches. A header must match on five points: construction
        ''' number, name, standard, quantity and unit, where quantity and unit come from the ＜…当り＞
        ''' basis when one was read. Every dt row must then find a detail of that breakdown scoring
        ''' 5.
        ''' </summary>
        Private Function CheckConstructinData(ByVal dt As DataTable) As String

            Dim wkdeline As String = String.Empty
            Dim Ichi As Integer
            Dim deline As Boolean = True

            Try

                For Each wklist As Entities.KoujiSekoUchiwakeEntity In ConstructinBreakdownHeadData
                    Ichi = 0
                    If wklist.KoujiNumber = Hent.KoujiNumber Then
                        Ichi += 1
                    End If
                    If wklist.Meisyo = _koshu Then
                        Ichi += 1
                    End If
                    If wklist.Kikaku = _kikaku Then
                        Ichi += 1
                    End If
                    If _SekoSuryo.Equals(String.Empty) Then
                        ' CDbl throws when the quantity text is not numeric. The empty Catch below
                        ' then returns whatever wkdeline holds at that moment.
                        If wklist.Suryo = CDbl(_suryo1) Then
                            Ichi += 1
                        End If
                        If wklist.TaniName = _tani1 Then
                            Ichi += 1
                        End If
                    Else
                        If wklist.Suryo = CDbl(_SekoSuryo) Then
                            Ichi += 1
                        End If
                        If wklist.TaniName = _SekoTani Then
                            Ichi += 1
                        End If
                    End If

                    If Ichi = 5 Then
                        wkdeline = wklist.UchiwakeNumber
                        Exit For
                    End If

                Next

                If wkdeline.Equals(String.Empty) Then
                    GoTo EXIT_HANDLER
                End If

                For Each Litem As DataRow In dt.Rows
                    For Each sitem As Entities.KoujiSekouUchiwakeDEntity In ConstructionBreakdownDetailData
                        Ichi = 0
                        If wkdeline = sitem.UchiwakeNumber Then
                            If sitem.Meisyo = Litem("KOSHU") Then
                                Ichi += 1
                            End If
                            ' The name scores 1, quantity 1 and unit 1. A standard under 100
                            ' characters scores 2 when it matches whole. A longer one scores 1 for
                            ' its first 100 characters against Kikaku and 1 for the rest, up to
                            ' 100 more, against Tekiyo. A 150-character text is therefore compared
                            ' as 100 plus 50.
                            If Litem("KIKAKU").ToString.Length < 100 Then
                                If sitem.Kikaku = Litem("KIKAKU") Then
                                    Ichi += 2
                                End If
                            ElseIf Litem("KIKAKU").ToString.Length < 200 Then
                                If sitem.Kikaku = Substring(Litem("KIKAKU").ToString, 0, 100) Then
                                    Ichi += 1
                                End If
                                If sitem.Tekiyo = Substring(Litem("KIKAKU").ToString, 100) Then
                                    Ichi += 1
                                End If
                            Else
                                If sitem.Kikaku = Substring(Litem("KIKAKU").ToString, 0, 100) Then
                                    Ichi += 1
                                End If
                                If sitem.Tekiyo = Substring(Litem("KIKAKU").ToString, 100, 100) Then
                                    Ichi += 1
                                End If
                            End If

                            If sitem.Suryo = Litem("SURYO2") Then
                                Ichi += 1
                            End If

                            If sitem.TaniName = Litem("TANI2") Then
                                Ichi += 1
                            End If
                        End If

                        ' One matching detail is enough for a dt row. A dt row with no matching
                        ' detail ends the search and clears the result.
                        If Ichi = 5 Then
                            deline = True
                            Exit For

                        Else
                            deline = False

                        End If

                    Next
                    If deline = False Then
                        Exit For
                    End If
                Next
                If deline = False Then
                    wkdeline = String.Empty
                End If
            Catch ex As Exception

            End Try
EXIT_HANDLER:
            Return wkdeline
        End Function

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      : 工事施工明細内訳ヘッダー部データ取得                  */
        ''/*  関数名    : GetConstructionHeader                                 */
        ''/*  備考      :                                                       */
        ''/*--------------------------------------------------------------------*/
        Private Function GetConstructionHeader() As Boolean
            ' Adds a breakdown header for the current line and takes its number from _sekoNumber:
            ' after three earlier numbers in this construction it becomes 施工00004号. It returns
            ' True on every path.
            Dim rtn As Boolean = True
            Try

                Dim wkData As Entities.KoujiSekoUchiwakeEntity = New Entities.KoujiSekoUchiwakeEntity()

                wkData.KoujiNumber = Hent.KoujiNumber      '工事№
                wkData.WorkKubun = Hent.WorkKubun      '工事区分（固定値?）
                wkData.TypeNumber = Hent.TypeNumber     '工事番号
                wkData.KoujiNumber = Hent.KoujiNumber    '工種・種別・細別・細目番号


                _sekoNumber += 1
                _uchiwakeNumber = "施工" & Format(_sekoNumber, "00000") & "号"
                wkData.UchiwakeNumber = _uchiwakeNumber  '施工内訳№
                _constHeader.Add(wkData)
                wkData.Meisyo = _koshu
                wkData.Kikaku = _kikaku
                ' Without a ＜…当り＞ basis, the line's own quantity and unit are used. Marume_Code is
                ' 1 when Parse.ToInteger gives 1 and the unit is not 式, and 3 otherwise. A line
                ' with a basis always gets 1.
                If _SekoSuryo.Equals(String.Empty) Then
                    wkData.Suryo = _suryo1  '数量
                    wkData.TaniName = _tani1    '単位
                    If Parse.ToInteger(wkData.Suryo, False) = 1 AndAlso Not wkData.TaniName.Equals("式") Then
                        wkData.Marume_Code = "1"
                    Else
                        wkData.Marume_Code = "3"
                    End If
                Else
                    wkData.Suryo = _SekoSuryo  '数量
                    wkData.TaniName = _SekoTani    '単位
                    wkData.Marume_Code = "1"

                End If

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return rtn
        End Function

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      :工事施工明細内訳明細取得                               */
        ''/*  関数名    : GetConstructionDetail                                 */
        ''/*  備考      :                                                       */
        ''/*--------------------------------------------------------------------*/
        Private Function GetConstructionDetail(ByRef dt As DataTable) As Boolean
            ' Creates one detail per dt row, with MeisaiGyoNumber counted from 1 within the line.
            ' Each row reuses the Bikou2 of an earlier detail with the same non-empty KIKAKU,
            ' KOSHU and TEKIYO; otherwise it takes the next 施工 number.
            Dim rtn As Boolean = True

            Dim wkData As Entities.KoujiSekouUchiwakeDEntity
            Dim gyoNumber As Integer = 0
            Dim Bikou As String
            Try
                '施工番号をセットする
                For Each row As DataRow In dt.Rows
                    wkData = New Entities.KoujiSekouUchiwakeDEntity()
                    wkData.WorkKubun = Hent.WorkKubun      '工事区分（固定値?）
                    wkData.TypeNumber = Hent.TypeNumber     '工事番号
                    wkData.KoujiNumber = Hent.KoujiNumber    '工種・種別・細別・細目番号
                    gyoNumber += 1
                    wkData.MeisaiGyoNumber = gyoNumber    '明細行番号
                    wkData.UchiwakeNumber = _uchiwakeNumber    '施工内訳№
                    Bikou = String.Empty

                    ' From the second construction on, only the details added since _Dtailcnt are
                    ' searched, so 施工 numbers are not shared between constructions. A standard
                    ' containing 各種 ends the search, which always produces a new number.
                    If _Constcnt2 < 2 Then

                        For iCount As Integer = 0 To _constDetail.Count - 1 Step 1
                            If row("KIKAKU").IndexOf("各種") >= 0 Then


                                Exit For

                            End If

                            ' The Bikou2 of the first detail matching on non-empty standard, name
                            ' and TEKIYO is reused.
                            If (Not row("KIKAKU").Equals(String.Empty)) AndAlso
                                row("KIKAKU").Equals(_constDetail(iCount).Kikaku) AndAlso
                                row("KOSHU").Equals(_constDetail(iCount).Meisyo) AndAlso
                                row("TEKIYO").Equals(_constDetail(iCount).Tekiyo) Then
                                Bikou = _constDetail(iCount).Bikou2
                                Exit For
                            End If
                        Next
                    Else
                        For iCount As Integer = _Dtailcnt To _constDetail.Count - 1 Step 1
                            If row("KIKAKU").IndexOf("各種") >= 0 Then
                                Exit For
                            End If

                            If (Not row("KIKAKU").Equals(String.Empty)) AndAlso
                                row("KIKAKU").Equals(_constDetail(iCount).Kikaku) AndAlso
                                row("KOSHU").Equals(_constDetail(iCount).Meisyo) AndAlso
                                row("TEKIYO").Equals(_constDetail(iCount).Tekiyo) Then
                                Bikou = _constDetail(iCount).Bikou2
                                Exit For

                            End If
                        Next
                    End If

                    _constDetail.Add(wkData)
                    wkData.Meisyo = row("KOSHU")
                    ' A standard of 100 characters or more is split: the first 100 go to Kikaku
                    ' and the rest, up to 100 more, to Tekiyo.
                    If row("KIKAKU").ToString.Length < 100 Then
                        wkData.Kikaku = row("KIKAKU")
                        wkData.Tekiyo = ""
                    ElseIf row("KIKAKU").ToString.Length < 200 Then
                        wkData.Kikaku = Substring(row("KIKAKU").ToString, 0, 100)
                        wkData.Tekiyo = Substring(row("KIKAKU").ToString, 100)
                    Else
                        wkData.Kikaku = Substring(row("KIKAKU").ToString, 0, 100)
                        wkData.Tekiyo = Substring(row("KIKAKU").ToString, 100, 100)
                    End If
                    wkData.Suryo = row("SURYO2")
                    wkData.TaniName = row("TANI2")

                    ' Tekiyo is then replaced by the row's TEKIYO column. That column holds the
                    ' line's standard for rows extended by continuation rows, and is empty
                    ' otherwise.
                    wkData.Tekiyo = row("TEKIYO")

                    If Not Bikou.Equals(String.Empty) Then
                        wkData.Bikou2 = Bikou

                    Else
                        ' A new number continues _sekoNumber after the header's number. A header
                        ' numbered 施工00001号 with two new details gives them 施工00002号 and 施工00003号.
                        _sekoNumber += 1
                        wkData.Bikou2 = "施工" & Format(_sekoNumber, "00000") & "号"
                    End If


                Next
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return rtn
        End Function

        ''/*--------------------------------------------------------------------*/
        ''/*  機能      : 工事単価内訳データ取得                                */
        ''/*  関数名    : GetConstructionBreakdown                              */
        ''/*  備考      :                                                       */
        ''/*--------------------------------------------------------------------*/
        Private Sub GetConstructionBreakdown(ByVal dt As DataTable)
            ' Turns each name=value pair in a detail's standard text into a unit-price
            ' specification under the current breakdown number. Pairs are separated by semicolons,
            ' and Sequence restarts at 1 for each dt row. A part without = or with an empty name
            ' is skipped, and text after a second = is ignored, so A=1;B=2;C gives entries A and B
            ' with sequences 1 and 2.
            Dim wkData As Entities.KoujiTankaTokuteiEntity

            For Each row As DataRow In dt.Rows
                Dim itemKikaku As String = row.Item("KIKAKU")
                Dim wkItems = Split(itemKikaku, ";")
                Dim Seq As Integer = 1
                For Each tItem As String In wkItems

                    If (InStr(tItem, "=") > 0) Then
                        Dim tArray = Split(tItem, "=")
                        If Not String.IsNullOrEmpty(tArray(0)) Then
                            wkData = New Entities.KoujiTankaTokuteiEntity()
                            wkData.WorkKubun = Hent.WorkKubun      '工事区分（固定値?）
                            wkData.TypeNumber = Hent.TypeNumber     '工事番号
                            wkData.KoujiNumber = Hent.KoujiNumber    '工種・種別・細別・細目番号
                            _unitPrice.Add(wkData)
                            wkData.UchiwakeNumber = _uchiwakeNumber
                            wkData.Sequence = Seq
                            wkData.TypeName = Trim(tArray(0))
                            wkData.SettingName = Trim(tArray(1))
                            Seq += 1
                        End If

                    End If
                Next
            Next
        End Sub


        Private Sub GetUnitPriceList(unitSheetStart As Integer, EndSheet As Integer)
            ' Reads registered unit prices from unitSheetStart onward, locating each sheet's
            ' header on reaching row 2. GetPriceListData always returns False, so wkPtr stays 0
            ' and each pass advances one row. A sheet without a recognised header raises an
            ' exception, and that ends the read.
            Dim cells() As Integer = {2, 0}
            Dim wkStartSheet As Integer
            Dim wkSheet As Integer = 0
            Dim wkRow As Integer = 0
            Dim wkPtr As Integer = 0
            Dim colIdx As PriceListColumnIndex

            ' Any exception, including the missing-header one, ends the list read without being
            ' logged. The entries added so far stay in _unitList.
            Try
                wkSheet = unitSheetStart
                wkRow = cells(IdxMin)
                wkPtr = 0

                _npo.SetWorksheet(wkSheet)

                Do

                    If wkRow = 2 Then

                        cells(IdxMax) = _npo.LastRowNum

                        colIdx = New PriceListColumnIndex(wkSheet)

                        If Not GetProceListColumnIndex(wkRow, colIdx) Then
                            If (wkPtr > 0) Then

                                Exit Do
                            Else
                                Throw New Exception("登録単価一覧表データではありません！")
                            End If
                        End If

                        wkRow = wkRow + 1
                    End If

                    If GetPriceListData(wkPtr, wkSheet, wkRow, colIdx) Then
                        wkPtr = wkPtr + 1

                        wkRow = wkRow + 1
                    End If


                    wkRow = wkRow + 1

                    ' cells(IdxMax) is the last row of the current sheet. It is refreshed whenever
                    ' a sheet's headings are read at row 2.
                    If wkRow > cells(IdxMax) Then
                        wkSheet = wkSheet + 1
                        If wkSheet > _npo.NumberOfSheets Then
                            Exit Do
                        End If

                        _npo.SetWorksheet(wkSheet)
                        ' The read stops at a design sheet form or once wkSheet passes EndSheet.
                        If _npo.GetCellString(3, 2, False, True).MatchingValues({"工事設計書", "工事等設計書", "設計基本情報"}) OrElse
                            _npo.GetCellString(2, 1, False, True).Equals("設計基本情報") OrElse      '複数の登録単価一覧表無し処理を汎用化
                            wkSheet > EndSheet Then
                            '設計書フォーム（コメントは最後に判定する）
                            Exit Do
                        End If
                        wkStartSheet = wkSheet
                        ' The next sheet restarts at row 2, so its headings are located again on
                        ' the next pass.
                        wkRow = cells(IdxMin)

                    End If

                Loop

            Catch ex As Exception
                '必要な情報は全て取得、エラーは抑止する
            End Try

        End Sub
        ''' <summary>
        ''' Reads one registered unit-price row into _unitList. Rows with an empty code, or with
        ''' both the unit and the price empty, are skipped. A row that repeats the previous code
        ''' counts as a continuation and adds nothing.
        ''' </summary>
        Private Function GetPriceListData(ByRef number As Integer,
                                          sheet As Integer,
                                          ByRef row As Integer,
                                          ByVal columnindex As PriceListColumnIndex) As Boolean

            Dim iRet As Boolean = False
            Dim wkData As Entities.KoujiTankaIchiranEntity
            Dim value As String = String.Empty
            Dim wkPtr As Integer = 0
            ' listUnitCode keeps the last code read across calls, sheets and constructions, so the
            ' first row of a new list is compared with the last row of the previous list.
            Static listUnitCode As String = String.Empty

            Try
                If (_npo.GetCellString(row, columnindex.Code, True, False) = String.Empty) Or (_npo.GetCellString(row, columnindex.Unit, True, False) = String.Empty And _npo.GetCellString(row, columnindex.UnitPrice1, True, False) = String.Empty) Then

                Else

                    '登録単価データの取得
                    value = _npo.GetCellString(row, columnindex.Code, True, False)
                    If value = listUnitCode Then
                        '連続行の場合
                        '資材名、規格、単位等は取得せずに、数量、単価のみ取得する
                    Else

                        wkData = New Entities.KoujiTankaIchiranEntity()
                        wkData.WorkKubun = Hent.WorkKubun      '工事区分（固定値?）
                        wkData.TypeNumber = Hent.TypeNumber     '工事番号
                        wkData.KoujiNumber = Hent.KoujiNumber    '工種・種別・細別・細目番号
                        _unitList.Add(wkData)


                        '項目の取得
                        If Len(value) > 5 Then
                            If Left(listUnitCode, 6) = Left(value, 6) Then
                                _UnitCodeSeq = _UnitCodeSeq + 1
                            Else
                                _UnitCodeSeq = 0
                            End If
                        Else
                            _UnitCodeSeq = -1
                        End If
                        If _UnitCodeSeq < 0 Then
                            wkData.common_code = "UF" & wkData.KoujiNumber & "|" & Left(value, 6)
                        Else
                            ' PadLeft with a width of 1 never adds a character, so the suffix is
                            ' the plain number, and a suffix of 10 adds two digits.
                            wkData.common_code = "UF" & wkData.KoujiNumber & "|" & Left(value, 6) & _UnitCodeSeq.ToString.PadLeft(1, "0"c)
                        End If
                        wkData.TankaCode = value               'データ行の最左列を取得
                        listUnitCode = wkData.TankaCode

                        value = _npo.GetCellString(row, columnindex.Name, True, False)
                        wkData.Meisyo = value                  '名称

                        value = _npo.GetCellString(row, columnindex.Standard1, True, False)
                        wkData.Kikaku1 = value                 '規格

                        value = _npo.GetCellString(row, columnindex.Standard2, True, False)
                        wkData.Kikaku2 = value                 '規格

                        value = _npo.GetCellString(row, columnindex.Unit, True, False)
                        wkData.TaniName = value                 '単位
                        ' The price is read as text first and, when that is empty, through
                        ' GetCellNumString. CDbl throws on non-numeric text; the exception is
                        ' logged, and the entry stays in the list with only the fields set so far.
                        value = _npo.GetCellString(row, columnindex.UnitPrice1, True, True)

                        If value.Equals(String.Empty) Then
                            value = _npo.GetCellNumString(row, columnindex.UnitPrice1, True, True)
                            If Not value.Equals(String.Empty) Then


                                wkData.Tanka = CDbl(value)                   '単価
                            Else
                                wkData.Tanka = 0
                            End If
                        Else
                            wkData.Tanka = CDbl(value)                   '単価
                        End If

                        If columnindex.Remarks > 0 Then
                            value = _npo.GetCellString(row, columnindex.Remarks, True, False)
                            wkData.Bikou = value

                        End If

                        row = row + wkPtr

                    End If

                End If

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return iRet

        End Function

        ''' <summary>
        ''' Finds the unit-price list columns by heading, scanning columns 1–12 from the given row
        ''' down to row 6. 図面番号 ends the search and moves row one below its heading row; without it
        ''' the result is False. Called with row 2 and 図面番号 on row 3, row comes back as 4, and
        ''' GetUnitPriceList reads data from row 5.
        ''' </summary>
        Private Function GetProceListColumnIndex(ByRef row As Integer,
                                                 ByRef columnIndex As PriceListColumnIndex) As Boolean
            Dim iRet As Boolean = True
            Dim iRow() As Integer = {row, 6}
            Dim iCol() As Integer = {1, 12}
            Try
                Dim iLoop As Integer = iCol(IdxMin)

                Do
                    Dim wkString As String = _npo.GetCellString(row, iLoop, False, True)

                    Select Case wkString
                        Case "コード"
                            columnIndex.Code = iLoop
                            columnIndex.ListStartRow = row + 1
                        Case "資材名"
                            columnIndex.Name = iLoop
                        Case "規格（形状・品質規格）"
                            columnIndex.Standard1 = iLoop
                        Case "単位"
                            columnIndex.Unit = iLoop
                        Case "数量"
                            columnIndex.Quantity = iLoop
                        Case "単価"
                            columnIndex.UnitPrice1 = iLoop
                        Case "市況ゾーン"
                            columnIndex.CityZone = iLoop
                        Case "特記事項"
                            columnIndex.Remarks = iLoop
                        Case "図面番号"
                            columnIndex.ZumenNo = iLoop
                            row = row + 1
                            Exit Do
                    End Select

                    iLoop = iLoop + 1
                    If iLoop > iCol(IdxMax) Then
                        row = row + 1
                        iLoop = 1
                        If row > iRow(IdxMax) Then
                            iRet = False
                            Exit Do
                        End If
                    End If
                Loop
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return iRet
        End Function

        ''' <summary>
        ''' Copies values from the unit-cost effective-date master, row by row, while each date is
        ''' not later than condition; the first later date ends the loop, so the last row copied
        ''' wins. Afterwards all three year outputs are set to the year of three months before now,
        ''' replacing any value taken from the years column. Without master rows, nothing changes.
        ''' </summary>
        Private Sub GetEffectiveDate(condition As String,
                                     ByRef effectiveDate As String, ByRef publicationsDate As String,
                                     ByRef productivityYears As Integer,
                                     ByRef costsYears As Integer,
                                     ByRef machineYears As Integer)
            Dim wkData As System.Data.DataTable = Nothing
            Using ope As New Common.DataOperators.UnitCostEffectiveDateMasterDataOperator("local")
                Try

                    ' A failed query is logged and leaves wkData Nothing, which skips everything
                    ' below.
                    wkData = ope.GetUnitCostEffectiveDateMasterData(0, "", "", "")
                Catch ex As Exception
                    Logger.WriteError(ex)
                End Try
            End Using

            If (wkData IsNot Nothing) AndAlso (wkData.Rows.Count > 0) Then

                '工事情報に施工年月を設定する
                For iRow As Integer = 0 To wkData.Rows.Count - 1 Step 1

                    Dim culture As New System.Globalization.CultureInfo("ja-JP", True)
                    culture.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar
                    Dim wkString As String

                    Dim wkdate As Date = wkData.Rows(iRow).Item("anno_domini_date")

                    wkString = wkdate.ToString("ggyy年MM月", culture)

                    ' condition is the current date in era notation built by GetBasicInformation.
                    ' 元年 is replaced by 01年 so the year is numeric when CDate parses it.
                    If wkdate > CDate(Replace(condition, "元年", "01年")) Then
                        Exit For
                    Else
                        effectiveDate = wkData.Rows(iRow).Item("anno_domini_date").ToString
                        publicationsDate = wkData.Rows(iRow).Item("ad_publications_date").ToString
                        Dim wkInteger As Integer = 0
                        If Integer.TryParse(wkData.Rows(iRow).Item("years"), wkInteger) Then
                            productivityYears = wkInteger
                            costsYears = wkInteger
                            machineYears = wkInteger
                        End If

                    End If


                Next

                Dim tmpSet As Integer

                ' DateAdd with m subtracts three months. Any day from January to March therefore
                ' gives the previous calendar year, and April onward gives the current one.
                tmpSet = Year(DateAdd("m", -3, Now))

                productivityYears = tmpSet
                costsYears = tmpSet
                machineYears = tmpSet


            End If
            wkData?.Dispose()
            wkData = Nothing

        End Sub


        ''' <summary>
        ''' Without a priced-line count, the result is one more than the deepest non-zero block
        ''' counter: counters 2,1,0,0,0 give 2, and all zeros give 0. Any non-zero lastDetailNumber
        ''' gives 6.
        ''' </summary>
        Private Function GetKindOfConstructionNumber(ByVal blockInfo As Integer(),
                                                     ByVal lastDetailNumber As Integer) As Integer
            Dim rtn As Integer = 0
            Try

                If lastDetailNumber = 0 Then
                    For iLoop As Integer = blockInfo.GetUpperBound(0) To blockInfo.GetLowerBound(0) Step -1
                        If blockInfo(iLoop) > 0 Then
                            rtn = iLoop + 1
                            Exit For
                        End If
                    Next

                Else
                    rtn = 6
                End If
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return rtn
        End Function
        ''' <summary>
        ''' Maps a kind-of-construction name to the division_number of the first master row found
        ''' for this estimate division and type number, or to an empty string. Middle dots are
        ''' removed first, and names beginning with 開削工事 are looked up as 開削. A failed query is
        ''' rethrown to the caller.
        ''' </summary>
        Private Function GetKindOfConstructionCode(value As String) As String
            Dim rtn As String = String.Empty
            Dim searchObj As New Entities.PdfImportEntity

            Dim sCount As Integer = 2

            searchObj.EstimateDivision = _estimateDivision

            value = value.Replace("・", "")
            If Substring(value, 0, 4).Equals("開削工事") Then
                value = "開削"
            End If
            searchObj.TypeNumber = Hent.TypeNumber
            searchObj.KindOfConstructionName = value

            Dim dt As DataTable = Nothing

            Using ope As New DataOperators.PdfImportDataOperator("local")
                Try

                    dt = ope.GetKindOfConstructionMasterData(searchObj, sCount)

                Catch ex As Exception
                    Throw ex
                End Try
            End Using

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                rtn = dt.Rows(0)("division_number").ToString
            End If
            dt.Dispose()
            dt = Nothing

            Return rtn
        End Function

#Region "デストラクタ"
        ''' <summary>
        ''' Makes every Dispose call after the first do nothing.
        ''' </summary>
        Private disposedValue As Boolean ' 重複する呼び出しを検出するには

        ''' <summary>
        ''' Closes and disposes the operator whether disposing is True or False, then clears the
        ''' field.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If (_npo IsNot Nothing) Then
                    _npo.Close()
                    _npo.Dispose()
                    _npo = Nothing
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' Visual Basic のこのコードは、破棄可能パターンを正しく実装するために追加されました。
        Public Sub Dispose() Implements IDisposable.Dispose
            ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(disposing As Boolean) に記述します。
            Dispose(True)
        End Sub
#End Region

    End Class

End Namespace
