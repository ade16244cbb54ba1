' Reads an estimate workbook through an NpoiOperator and turns it into lists of construction
' headers, direct costs, common temporary costs, breakdowns and unit prices, which the read-only
' properties expose. Read drives the whole process. GetConstruction first counts the jobs and
' fills the per-job sheet ranges in _StartSheet and _EndSheet. For each job, Read then builds a
' KoujiHEntity, looks up its name and place, sets its change flag and finds its detail sheet
' before calling the section readers. The helpers share Hent, the selected worksheet and flags
' such as _NewFlg and _KagoFlg, so they only work in the order Read calls them.
Imports System.Linq
Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports Robin.PDFImporter.Entities

Namespace Utility
    Partial Public Class PrefectureEngniaringWorksReader
        Implements IDisposable

        ''' <summary>
        ''' 配列 開始、終了インデックスのインデックス
        ''' </summary>
        ''' <remarks></remarks>
        Private Const IdxMin As Integer = 0, IdxMax As Integer = 1
        ' External
        Private _estimateDivision As String = String.Empty      ' 見積区分
        Private _typeNumber As String = String.Empty            ' 書式番号
        Private _excelFileAddress As String = String.Empty      ' Excel ファイル名
        ''' <summary>
        ''' Excel文書ハンドラー
        ''' </summary>
        ''' <remarks></remarks>
        Private _npo As NpoiOperator = Nothing                  ' Npoi Operator.
        Private _uchiwakeNumber As String = String.Empty

        Private _temporaryFlg As Boolean

        ''' <summary>
        ''' One-based per job: index n holds job n's first sheet. Index 0 keeps the initial 1 and is
        ''' never a job. GetConstruction grows this array with ReDim Preserve as it finds jobs.
        ''' </summary>
        Private _StartSheet() As Integer = {1}
        ''' <summary>
        ''' Paired with _StartSheet by index: index n holds job n's last sheet. Each entry is first
        ''' set to the workbook's last sheet and is cut back to the sheet before the next job's
        ''' start when another job is found.
        ''' </summary>
        Private _EndSheet(0) As Integer
        Private _WorkClassStart As Integer = 0
        Private _WorkClassEnd As Integer = 0
        Private _ConstSheetStart As Integer = 0
        Private _ConstSheetEnd As Integer = 0
        ''' <summary>
        ''' Read only calls GetUnitPriceList when this is above zero.
        ''' </summary>
        Private _UnitListSheetStart As Integer = 0
        Private _UnitListSheetEnd As Integer = 0
        Private _IncidentalSheetStart As Integer = 0
        Private _CompensationSheetStart As Integer = 0
        ''' <summary>
        ''' Header entity of the job being read. Read replaces it on each pass, and the helper
        ''' methods write name, place and other values straight into it.
        ''' </summary>
        Private Hent As KoujiHEntity = Nothing
        Private _KoujiName As String = String.Empty
        Private _KoujiPlace As String = String.Empty
        ''' <summary>
        ''' Reset to zero by Read at the start of every job, together with _CommonNumber.
        ''' </summary>
        Private _DetailNumber As Integer = 0
        Private _CommonNumber As Integer = 0
        ''' <summary>
        ''' Holds the 0 or 1 from ChangeDetermination; Read maps 0 to KoujiKubun "1" and anything
        ''' else to "2".
        ''' </summary>
        Private _ChangeFlg As Integer = 0
        Private _BreakDownNumber As Integer = 1
        ''' <summary>
        ''' Set by GetConstruction when one design sheet is split into several jobs.
        ''' ChangeDetermination and GetConstrunctionNameAndPlace then start from the first job's
        ''' sheet, and names get a full-width job number appended.
        ''' </summary>
        Private _NewFlg As Boolean = False
        Private _UnitCodeSeq As Integer = 0
        'V1.9
        Private _HimokuTekiFlg As Boolean = False
        'V2.0
        Private _KagoFlg As Integer = 0

        '2021/05 複数工事囲い込み項目-----S
        Private _PluralFlg As Boolean = False
        ''' <summary>
        ''' Name and place from the first job processed by GetConstrunctionNameAndPlace, used as a
        ''' fallback for later jobs whose name comes out empty.
        ''' </summary>
        Private _PluralKoujiName As String = String.Empty
        Private _PluralKoujiBasyo As String = String.Empty
        Private _PluralKoujiNumber As String = String.Empty
        '2021/05 複数工事囲い込み項目-----E

        Private _header As List(Of KoujiHEntity) = Nothing
        ''' <summary>
        ''' 工事内訳書 Direct 明細
        ''' </summary>
        ''' <remarks></remarks>
        Private _directDetail As List(Of KoujiUchiwakeDEntity) = Nothing
        ''' <summary>
        ''' 工事内訳 共通仮設明細
        ''' </summary>
        ''' <remarks></remarks>
        Private _commonTemporary As List(Of KoujiUchiwakeKEntity) = Nothing
        ''' <summary>
        ''' Like the other result lists, this is Nothing until Read creates it.
        ''' </summary>
        Private _constHeader As List(Of KoujiSekoUchiwakeEntity) = Nothing
        Private _constDetail As List(Of KoujiSekouUchiwakeDEntity) = Nothing
        Private _unitPrice As List(Of KoujiTankaTokuteiEntity) = Nothing
        Private _unitList As List(Of KoujiTankaIchiranEntity) = Nothing

        Private disposedValue As Boolean

        ''' <summary>
        ''' 工事 Header Data
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property ConstructionHeaderData As List(Of KoujiHEntity)
            Get
                ' Returns the list held in the field, so callers see the same instance Read
                ' filled, not a copy.
                Return _header
            End Get
        End Property

        ''' <summary>
        ''' 工事内訳 Direct Data
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property ConstrunctionDetailDirectData As List(Of KoujiUchiwakeDEntity)
            Get
                Return _directDetail
            End Get
        End Property
        ''' <summary>
        ''' 工事共通仮設
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property CommonTemporaryInstallation As List(Of KoujiUchiwakeKEntity)
            Get
                Return _commonTemporary
            End Get
        End Property

        ''' <summary>
        ''' 工事小分型Header data
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property ConstructinBreakdownHeadData As List(Of KoujiSekoUchiwakeEntity)
            Get
                Return _constHeader
            End Get
        End Property

        ''' <summary>
        ''' 工事小分型 Detail data
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property ConstructionBreakdownDetailData As List(Of KoujiSekouUchiwakeDEntity)
            Get
                Return _constDetail
            End Get
        End Property

        ''' <summary>
        ''' 単価特定数量
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property UnitPriceIdentificationData As List(Of KoujiTankaTokuteiEntity)
            Get
                Return _unitPrice
            End Get
        End Property

        ''' <summary>
        ''' 単価一覧
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property UnitPriceListData As List(Of KoujiTankaIchiranEntity)
            Get
                Return _unitList
            End Get
        End Property

        ''' <summary>
        ''' デフォルトコンストラクタ
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' 明示コンストラクタ
        ''' </summary>
        ''' <param name="estimateDivision">見積区分(デジタル出来形5, デジタル発注図6, 一般単価 7)</param>
        ''' <param name="excelFileAddress">読み込み対象のExcelファイル</param>
        ''' <remarks></remarks>
        Friend Sub New(ByVal estimateDivision As String, ByVal excelFileAddress As String, ByVal koujiName As String, ByVal koujiPlace As String)

            Me.New

            Me._estimateDivision = estimateDivision
            Me._excelFileAddress = excelFileAddress
            Me._KoujiName = koujiName
            Me._KoujiPlace = koujiPlace

            ' If the operator cannot be created, the error is only logged and _npo stays Nothing.
            ' Read then fails inside its own Try, logs the error, and skips Close because of its
            ' null check.
            Try
                ' Excel オブジェクトを作成する
                Me._npo = New NpoiOperator(Me._excelFileAddress)

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

        End Sub
        ''' <summary>
        ''' Uses an operator created by the caller; Read still opens and closes it.
        ''' </summary>
        Friend Sub New(ByVal estimateDivision As String, ByVal npo As NpoiOperator)

            Me.New
            Me._estimateDivision = estimateDivision
            Me._npo = npo

            If Me._npo Is Nothing Then

                Throw New NullReferenceException("Npoi Operater のインスタンスが有効ではありません。")

            End If

            ' The file name comes from the operator, so it matches the workbook that will be read.
            Me._excelFileAddress = Me._npo.FileAddress

        End Sub

        ''' <summary>
        ''' エクセルファイルを読み込み日標問い情報を取得する。
        ''' 【構造】
        ''' 工事
        '''  内訳書
        '''    直接工事費
        '''    共通仮設費
        '''  工事小分け
        '''    工事小分け詳細
        '''  単価一覧
        '''    単価適用期間内訳
        '''    単価一覧
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Read()

            Try

                Dim pcc As New PdfImportCommon
                ' Jobs are numbered from 1. The loop runs until this counter equals the job count,
                ' so a count of 0 reads nothing.
                Dim lastBukkenCode As Integer = 0

                'EXCELを開く
                Me._npo.Open()
                '工事の数を取得
                Dim ListNumber As Integer = Me.GetConstruction()

                ' All seven result lists are recreated here, so calling Read again discards the
                ' earlier results.
                Me._header = New List(Of KoujiHEntity)()
                Me._directDetail = New List(Of KoujiUchiwakeDEntity)()
                Me._commonTemporary = New List(Of KoujiUchiwakeKEntity)()
                Me._constHeader = New List(Of KoujiSekoUchiwakeEntity)()
                Me._constDetail = New List(Of KoujiSekouUchiwakeDEntity)()
                Me._unitPrice = New List(Of KoujiTankaTokuteiEntity)()
                Me._unitList = New List(Of KoujiTankaIchiranEntity)

                '工事の枚数を設定
                While ListNumber <> lastBukkenCode
                    lastBukkenCode += 1
                    Me._DetailNumber = 0
                    Me._CommonNumber = 0
                    Me.Hent = New KoujiHEntity()
                    Me._header.Add(Me.Hent)
                    ' Job number as five digits; for example, job 3 becomes "00003".
                    Me.Hent.KoujiNumber = lastBukkenCode.ToString("00000")
                    Me.Hent.Sakusei = DateTime.Now.ToString("yyyy/MM/dd")
                    Me.Hent.WorkKubun = _estimateDivision

                    Me.Hent.ShohiZei = pcc.GetTaxRate()
                    ' The returned sheet index is passed to GetBasicInformation below as the place
                    ' where the name block was found.
                    Dim ConstNameIndex As Integer = Me.GetConstrunctionNameAndPlace(lastBukkenCode)

                    Me._ChangeFlg = Me.ChangeDetermination(lastBukkenCode)

                    If Me._ChangeFlg = 0 Then
                        Me.Hent.KoujiKubun = "1"
                    Else
                        Me.Hent.KoujiKubun = "2"
                    End If
                    '詳細の一番先頭のシートから書式の読み込みを開始する
                    Dim DetailHeaderIndex As Integer = Me.FindDetailSheetStartIndex(lastBukkenCode)

                    ' A result of 0 means no detail sheet was found. Exit Try leaves the whole
                    ' loop, so this job and all later ones are skipped, while jobs already read
                    ' stay in the lists.
                    If DetailHeaderIndex = 0 Then
                        Exit Try
                    End If

                    '総括情報表だったら行を加算
                    If Me._npo.GetCellString(DetailHeaderIndex, 2, 3, False, True).Equals("総括情報表") Then
                        DetailHeaderIndex += 1
                    End If

                    Me.FindConstSheetStartIndex(lastBukkenCode)
                    Me.FindWorkClassItemSheetStartIndex(lastBukkenCode)
                    Me.FindUnitSheetStartIndex(lastBukkenCode)

                    ' 内訳書 ヘッダー
                    Me.GetBasicInformation(ConstNameIndex, DetailHeaderIndex)
                    ' 直接工事費
                    Me.GetDetailDirect(DetailHeaderIndex, Me._EndSheet(lastBukkenCode))

                    ' Each section is only read when a start value greater than zero has been
                    ' recorded for it.
                    If _ConstSheetStart > 0 Then
                        Me.GetConstructionBreakdown(_ConstSheetStart, _ConstSheetEnd)
                    End If
                    If _UnitListSheetStart > 0 Then
                        Me.GetUnitPriceList(_UnitListSheetStart, _UnitListSheetEnd)
                    End If

                End While
            Catch ex As Exception

                Logger.WriteError(ex)

            End Try

            ' Runs after normal completion and after a logged exception alike, so the workbook is
            ' closed in both cases.
            If Not Me._npo Is Nothing Then Me._npo.Close()

        End Sub

        ''' <summary>
        ''' Returns 1 when the unit-price application date is longer than 14 characters, otherwise
        ''' 0. The search starts at the job's own start sheet, or at the first job's when the jobs
        ''' were split from one design sheet. Having no design sheet, or any exception, yields 0.
        ''' </summary>
        Private Function ChangeDetermination(ByVal number As Integer) As Integer

            Dim ChangeFlag As Integer = 0
            ' Starts one before the job's first sheet because the loop increments first. For
            ' example, with _StartSheet(2) = 5, the first sheet checked is 5.
            Dim EditFlag As Integer = Me._StartSheet(If(Me._NewFlg, 1, number)) - 1

            Try

                Do
                    EditFlag += 1
                    ' Running past the last sheet without finding a design sheet leaves the flag
                    ' at 0.
                    If EditFlag > Me._npo.NumberOfSheets Then
                        Exit Try
                    End If
                    Me._npo.SetWorksheet(EditFlag)
                    If CommonFunctions.MatchingValues(Me._npo.GetCellString(3, 2, False, True), {"工事設計書", "工事等設計書", "設計基本情報"}) Then
                        Exit Do
                    ElseIf Me._npo.GetCellString(2, 1, False, True).Equals("設計基本情報") Then
                        Exit Do
                    End If
                Loop
                ' Only rows 4 to 13 are searched. The label may be in column 2 with its value in
                ' column 3, or in column 1 with its value in column 2.
                For i As Integer = 4 To 13
                    Dim Dates As String = String.Empty
                    If Me._npo.GetCellString(i, 2, False, True) = "単価適用日" Then
                        Dates = Me._npo.GetCellString(i, 3, False, True)
                    ElseIf Me._npo.GetCellString(i, 1, False, True) = "単価適用日" Then
                        Dates = Me._npo.GetCellString(i, 2, False, True)
                    End If
                    ' For example, a 15-character value sets 1 and ends the search; a 10-character
                    ' value leaves 0 and the search continues.
                    If Dates.Length > 14 Then
                        ChangeFlag = 1
                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try
            ' The catch block above swallows exceptions without logging, so a failure at any step
            ' returns 0.
            Return ChangeFlag
        End Function


        ''' <summary>
        ''' 工事の数を取得する
        ''' </summary>
        ''' <remarks></remarks>
        Private Function GetConstruction() As Integer

            ' Worksheet counts the jobs found and becomes the return value.
            Dim Worksheet As Integer = 0
            Dim EditSheet As Integer = 0
            Dim Column As Integer = 0
            Dim Line As Integer = 0

            Try
                Do
                    EditSheet += 1
                    If EditSheet > Me._npo.NumberOfSheets Then
                        Exit Do
                    End If
                    Me._npo.SetWorksheet(EditSheet)

                    ' A sheet starts a new job when any of the three title checks matches. The two
                    ' empty branches fall through to the counting code; only failing the last
                    ' check skips the sheet.
                    If CommonFunctions.MatchingValues(Me._npo.GetCellString(3, 2, True, True), {"工事設計書", "工事等設計書", "設計基本情報"}) Then

                    ElseIf Me._npo.GetCellString(2, 1, True, True).Equals("設計基本情報") Then

                    ElseIf Not Me._npo.GetCellString(2, 2, True, True).Equals("工事等設計書") Then

                        Continue Do
                    End If

                    '工事開始数を数える
                    Worksheet += 1
                    ' Grows both arrays to Worksheet + 1 elements and keeps the earlier entries.
                    ReDim Preserve Me._StartSheet(Worksheet)
                    ReDim Preserve Me._EndSheet(Worksheet)

                    Me._StartSheet(Worksheet) = EditSheet

                    ' Ends the previous job at the sheet before this one; for the first job this
                    ' only writes the unused slot 0. For example, design sheets at 1 and 5 in an
                    ' 8-sheet book give _StartSheet {1,1,5} and _EndSheet {0,4,8}.
                    Me._EndSheet(Worksheet - 1) = EditSheet - 1

                    Me._EndSheet(Worksheet) = Me._npo.NumberOfSheets

                Loop

                ' Only a workbook with exactly one design sheet is checked for several jobs listed
                ' inside it.
                If Worksheet = 1 Then

                    EditSheet = Me._StartSheet(1) + 1
                    Dim LineStart() As Integer = {2, 3}
                    Dim ColumnStart() As Integer = {1, 2}
                    Dim BreakLoop As Integer = 0
                    '工事が一件の場合のみ工事小分け表が何行目、何列目にあるか調べる
                    '何シート目から工事小分け表があるのか調べる
                    Do While EditSheet <= Me._npo.NumberOfSheets

                        Me._npo.SetWorksheet(EditSheet)

                        ' Looks for one of the three cost-table titles in rows 2 to 3, columns 1
                        ' to 2, of each later sheet; BreakLoop becomes the row below the title. If
                        ' no title is found, BreakLoop stays 0 and EditSheet ends one past the
                        ' last sheet.
                        For Line = LineStart(0) To LineStart(1)

                            For HeadColumn As Integer = ColumnStart(0) To ColumnStart(1)
                                Dim CellPickup As String = Me._npo.GetCellString(Line, HeadColumn, True, True)

                                If CellPickup.Equals("本工事費内訳表") OrElse CellPickup.Equals("附帯工事費内訳表") OrElse CellPickup.Equals("補償工事費内訳表") Then
                                    BreakLoop = Line + 1
                                    GoTo OUT
                                End If

                            Next

                        Next

                        EditSheet += 1
                    Loop

OUT:
                    Dim KoujiSekouLine As Integer = BreakLoop
                    Dim KoujiSekouColon As Integer = 0
                    Dim StartArray() As Integer
                    ' On the sheet where the title was found, searches rows BreakLoop to 8 and
                    ' columns 1 to 26 for the 備考 header. Its column is where job markers are read,
                    ' starting from the row below.
                    For KoujiSekouLine = BreakLoop To 8
                        For KoujiSekouColon = 1 To 26
                            If Me._npo.GetCellString(KoujiSekouLine, KoujiSekouColon, True, True).Equals("備考") Then
                                BreakLoop = KoujiSekouLine + 1
                                Column = KoujiSekouColon
                                Exit For
                            End If
                        Next
                        If Column > 0 Then Exit For
                    Next
                    ' Without that header, the single job is returned at once.
                    If Column = 0 Then
                        GetConstruction = Worksheet
                        GoTo match

                    End If
                    StartArray = {Me._StartSheet(1) + 1, Me._npo.NumberOfSheets}
                    '見つけた先からデータシートの数だけ一行ごと名前ありMatchで探索
                    EditSheet += 1
                    Do While EditSheet <= Me._npo.NumberOfSheets

                        Me._npo.SetWorksheet(EditSheet)

                        For Line = BreakLoop To Me._npo.LastRowNum

                            Dim CellPickup As String = Me._npo.GetCellString(Line, Column, True, True)

                            If Not CellPickup.Equals(String.Empty) Then
                                ' A non-empty cell starting with X opens a new job only if this
                                ' sheet is at least two past the latest job start. Because this
                                ' sheet then becomes the latest start, each sheet adds at most one
                                ' job. For example, with the latest job starting at sheet 4, an X
                                ' on sheet 5 is ignored and one on sheet 6 opens a job.
                                If CellPickup.Substring(0, 1).Equals("X") And EditSheet > (Me._StartSheet(Worksheet) + 1) Then
                                    Worksheet += 1
                                    ReDim Preserve Me._StartSheet(Worksheet)
                                    ReDim Preserve Me._EndSheet(Worksheet)

                                    Me._StartSheet(Worksheet) = EditSheet

                                    Me._EndSheet(Worksheet - 1) = EditSheet - 1

                                    Me._EndSheet(Worksheet) = Me._npo.NumberOfSheets
                                    'V1.9
                                    Me._NewFlg = True
                                End If
                            End If
                        Next

                        EditSheet += 1
                    Loop
                End If

            Catch ex As Exception
                ' After an exception, the jobs counted so far are still returned.
                Logger.WriteError(ex)
            End Try

            GetConstruction = Worksheet
match:
        End Function

        ''' <summary>
        ''' 工事名と工事場所を取得する
        ''' </summary>
        ''' <param name="number"></param>
        ''' <remarks></remarks>
        Private Function GetConstrunctionNameAndPlace(ByVal number As Integer) As Integer

            ' Value returned when no title or name is found.
            Dim EncountFlag As Integer = 1
            Dim EditSheet As Integer = Me._StartSheet(number)
            Dim ListNumber As String = String.Empty

            Try
                '一覧シートの範囲取得
                Dim LineArry() As Integer = {2, 11}
                Dim ColumnArry() As Integer = {1, 5}


                '工事件数のシートを更新したときに一枚目の工事名と工事場所を取得できるように調節
                If Me._NewFlg = True Then
                    EditSheet = Me._StartSheet(1)
                    ' Full-width digits are appended to names to tell split jobs apart; for
                    ' example, job 2 gets "２". The suffix stays empty when _NewFlg is False.
                    ListNumber = StrConv(number.ToString(), VbStrConv.Wide)
                End If
                ' The loop leaves through a title match or after the last sheet.
                Do

                    ' Searches rows 2 to 11, columns 1 to 5, of each sheet from the start sheet
                    ' onward for a cost-table title. The worksheet is re-selected for every cell.
                    For Line = LineArry(0) To LineArry(1)
                        For Column = ColumnArry(0) To ColumnArry(1)

                            Me._npo.SetWorksheet(EditSheet)
                            Dim CellPickup As String = Me._npo.GetCellString(Line, Column, False, True)
                            'V2.0
                            If CellPickup.Equals("見積用閲覧書") Or CellPickup.Contains("鹿児島市水道局") Then
                                Me._KagoFlg = 1
                            End If
                            If CommonFunctions.Substring(CellPickup, 0, 6).Equals("本工事費内訳") OrElse CommonFunctions.Substring(CellPickup, 0, 6).Equals("本工事内訳書") OrElse CellPickup.Equals("附帯工事費内訳表") OrElse CellPickup.Equals("補償工事費内訳表") Then
                                ' The result is two sheets before the title sheet, but at least 1.
                                ' For example, a title on sheet 5 gives 3, and one on sheet 2
                                ' gives 1.
                                EncountFlag = EditSheet - 2
                                If EncountFlag < 1 Then
                                    EncountFlag = 1
                                End If
                                GoTo match
                            ElseIf CellPickup.Equals("施工内訳表") Then
                                EncountFlag = Me._StartSheet(number)
                                GoTo match
                            End If
                        Next
                    Next
                    EditSheet += 1
                Loop While EditSheet <= Me._npo.NumberOfSheets
' Reached either by a title match or after the last sheet; in the second case EditSheet is one
' past the last sheet.
match:
                'シートの工事名・工事場所が0ならば一覧表から取得する参照シートを変更する
                If Not Me._KoujiName.Equals(String.Empty) Then

                    ' A name passed to the constructor takes priority over the workbook, and no
                    ' cells are searched.
                    Me.Hent.KoujiName = Me._KoujiName + ListNumber
                    Me.Hent.KoujiBasyo = Me._KoujiPlace

                    Exit Try
                Else
                    'エクセルファイルから工事名・工事場所が記述されているセルを探す
                    If number = 1 Then
                        ' Otherwise the name block is expected on sheet 1 for the first job, or
                        ' two sheets before the title sheet for later jobs.
                        Me._npo.SetWorksheet(1)
                    Else
                        Me._npo.SetWorksheet(EditSheet - 2)
                    End If
                End If

                For Line = LineArry(0) To LineArry(1)
                    For Column = ColumnArry(0) To ColumnArry(1)
                        Dim CellPickup As String = Me._npo.GetCellString(Line, Column, True, True)
                        ' A label takes its values from the columns to its right up to column 4,
                        ' and the place from the row below. 工事名 joins all those cells, while the
                        ' other labels keep only the last one; a label in column 4 or 5 reads
                        ' nothing.
                        If CellPickup.Equals("工事名") OrElse CellPickup.Equals("件名") OrElse CellPickup.Equals("委託名") OrElse CellPickup.Equals("事業名") Then
                            Dim i As Integer = 0
                            For i = Column + 1 To 4
                                If CellPickup.Equals("工事名") Then
                                    Me.Hent.KoujiName += Me._npo.GetCellString(Line, i, True, False)
                                    Me.Hent.KoujiBasyo += Me._npo.GetCellString(Line + 1, i, True, False)
                                Else
                                    Me.Hent.KoujiName = Me._npo.GetCellString(Line, i, True, False)
                                    Me.Hent.KoujiBasyo = Me._npo.GetCellString(Line + 1, i, True, False)
                                End If
                            Next

                            Me.Hent.KoujiName += ListNumber
                            ' The result is 1 for the first job and two sheets before the title
                            ' sheet for later jobs.
                            If number = 1 Then
                                EncountFlag = 1
                                Exit For
                            Else
                                EncountFlag = EditSheet - 2
                                Exit For
                            End If
                        End If
                        'V2.0
                        If CellPickup.Equals("見積用閲覧書") Then
                            ' In this layout the name sits six rows below the title cell.
                            Me.Hent.KoujiName = Me._npo.GetCellString(Line + 6, Column, True, False) + ListNumber
                            Me._KagoFlg = 1
                            Exit For
                        End If


                        If CellPickup.Equals("設") Then
                            Dim i As Integer = 3
                            ' In this layout the name and place are at fixed offsets below the 設
                            ' cell, both in column 3.
                            Me.Hent.KoujiName = Me._npo.GetCellString(Line + 12, i, True, False) + ListNumber
                            Me.Hent.KoujiBasyo = Me._npo.GetCellString(Line + 10, i, True, False)
                            EncountFlag = 1
                            Exit For
                        End If

                        ' For inline labels, the label text is stripped and the rest of the cell
                        ' is kept.
                        If InStr(CellPickup, "工事名") > 0 Then
                            Me.Hent.KoujiName = Replace(CellPickup, "工事名", "")
                        End If
                        If InStr(CellPickup, "工事場所") > 0 Then
                            Me.Hent.KoujiBasyo = Replace(CellPickup, "工事場所", "")
                        End If
                        ' Stops scanning the row once both name and place are known.
                        If Not Me.Hent.KoujiName.Equals(String.Empty) And Not Me.Hent.KoujiBasyo.Equals(String.Empty) Then
                            EncountFlag = 1
                            Exit For
                        End If
                    Next
                    ' The search ends after any row that produced a name. When _KagoFlg is 0, the
                    ' result is first raised by one; for example, a labelled name found for job 1
                    ' returns 2.
                    If Not Me.Hent.KoujiName.Equals(String.Empty) Then
                        If Me._KagoFlg <> 0 Then
                            Exit For
                        End If

                        EncountFlag += 1
                        Exit For
                    End If
                Next

            Catch ex As Exception
                Logger.WriteError(ex)

            End Try
            '2021/06 複数工事囲い込み項目-------S
            If Not Me._PluralFlg Then
                Me._PluralKoujiName = Me.Hent.KoujiName
                Me._PluralKoujiBasyo = Me.Hent.KoujiBasyo
                Me._PluralFlg = True
            End If
            If Me._PluralFlg And Me.Hent.KoujiName = String.Empty Then
                Me.Hent.KoujiName = Me._PluralKoujiName
                Me.Hent.KoujiBasyo = Me._PluralKoujiBasyo
            End If
            '2021/06 複数工事囲い込み項目-------E
            Return EncountFlag

        End Function


        ''' <summary>
        ''' 本工事内訳が何シート目に記述されているのかを調べる
        ''' </summary>
        ''' <param name="number"></param>
        ''' <remarks></remarks>
        Private Function FindDetailSheetStartIndex(ByVal number As Integer) As Integer

            Dim EncountFlag As Integer = 0

            Try

                '本工事費内訳のシートがどこから始まっているのか調べる
                Dim sheetArry() As Integer = {Me._StartSheet(number), Me._npo.NumberOfSheets}
                Dim LineStart() As Integer = {2, 3}
                Dim ColumnStart() As Integer = {1, 6}

                ' Scans each sheet from the job's first sheet to the end, rows 2 to 3 and columns
                ' 1 to 6, and stops at the first cost-table or 施工内訳表 title.
                For EditSheetCount = sheetArry(0) To Me._npo.NumberOfSheets

                    Me._npo.SetWorksheet(EditSheetCount)

                    For Line = LineStart(0) To LineStart(1)

                        For Column = ColumnStart(0) To ColumnStart(1)
                            Dim CellPickup As String = Me._npo.GetCellString(Line, Column, True, True)

                            If CellPickup.Equals("本工事費内訳表") OrElse CellPickup.Equals("附帯工事費内訳表") OrElse CellPickup.Equals("補償工事費内訳表") Then
                                '空白行でなければ判定する
                                If Not Me._npo.GetCellString(Line + 3, Column, True, True).Equals(String.Empty) Then
                                    If CommonFunctions.MatchingValues(Mid(Me._npo.GetCellString(Line + 3, Column + 5, True, True), 1, 1), {"X", "Y", "Z"}) Then

                                        Me._KagoFlg = 1
                                    Else
                                        Me._KagoFlg = 0
                                    End If
                                End If
                                EncountFlag = EditSheetCount
                                GoTo OUT
                            ElseIf CellPickup.Equals("施工内訳表") Then
                                ' 施工内訳表 maps to the job's start sheet, not the sheet where it was
                                ' found.
                                EncountFlag = Me._StartSheet(number)
                                GoTo OUT
                            End If

                        Next

                    Next

                Next

OUT:
                ' The exception is caught just below and only logged, so the caller receives 0;
                ' Read stops at that value.
                If EncountFlag = 0 Then
                    Throw New Exception("本工事費内訳書シートが見つかりません。")
                End If

            Catch ex As Exception
                Logger.WriteError(ex)

            End Try

            Return EncountFlag

        End Function

        ''' <summary>
        ''' Finds the first sheet, from the job's start onward, whose rows 2 to 3 and columns 1 to 2
        ''' hold 附帯工事費内訳表. Returns that sheet, or 0 when none is found or an exception is logged.
        ''' </summary>
        Private Function FindIncidentalSheetStartIndex(ByVal number As Integer) As Integer

            Dim EncountFlag As Integer = 0

            Try

                Dim sheetArry() As Integer = {Me._StartSheet(number), Me._npo.NumberOfSheets}
                Dim LineStart() As Integer = {2, 3}
                Dim ColumnStart() As Integer = {1, 2}

                For EditSheetCount = sheetArry(0) To Me._npo.NumberOfSheets

                    Me._npo.SetWorksheet(EditSheetCount)

                    For Line = LineStart(0) To LineStart(1)

                        For Column = ColumnStart(0) To ColumnStart(1)
                            Dim CellPickup As String = Me._npo.GetCellString(Line, Column, False, True)
                            If CellPickup.Equals("附帯工事費内訳表") Then

                                EncountFlag = EditSheetCount
                                GoTo OUT
                            End If
                        Next

                    Next

                Next

OUT:

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return EncountFlag

        End Function


    End Class

End Namespace
