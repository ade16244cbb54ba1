' Reads an estimate workbook through the NpoiOperator held in _npo and turns its cells into a
' construction header entity and lists of detail, breakdown and unit price entities. Read opens
' the workbook, finds the cover heading, then finds the first sheets whose detail, construction
' unit price and estimate unit price headings sit in that same row, and calls the extraction
' methods in a fixed order before closing the workbook. Every extraction method reads from the
' sheet last chosen with SetWorksheet and copies its key fields from the shared Hent entity, so
' GetBasicInformation must fill Hent before any row entity is built. Most errors are logged and
' swallowed inside the method where they arise, which leaves whatever the lists held at that
' point.
Option Explicit On

Imports Tortalix.Standard.Data
Imports Tortalix.Standard
Imports Tortalix.Standard.Logging
Imports System.Globalization
Imports Tortalix.Standard.Controls

Imports Robin.PDFImporter.DataOperators
Imports Robin.Common.DataOperators
Imports Robin.Common.Entities
Imports Robin.Common
Imports Robin.PDFImporter.Entities

Namespace Utility
''' <summary>
''' An instance built from a path creates its own operator, and an instance built from an operator
''' takes that one over; Dispose closes and disposes _npo in both cases.
''' </summary>
Public Class PrefectureLandImprovementReader
    Implements IDisposable

#Region "定数宣言"
    '''' <summary>リスト最小インデックス</summary>
    Private Const IdxMin As Integer = 0
    '''' <summary>リスト最大インデックス</summary>
    Private Const IdxMax As Integer = 1
    '''' <summary>廃棄物処理手数料</summary>
    Private Const DisposalFee As String = "20000000"
#End Region

#Region "変数宣言"
    '''' <summary>積算情報区分</summary>
    Private _estimateDivision As String = String.Empty
    '''' <summary>Excel ファイルアドレス</summary>
    Private _excelFileAddress As String = String.Empty
    '''' <summary>Excel ファイルオープン用オブジェクト</summary>
    Private _npo As NpoiOperator = Nothing
    '''' <summary>内訳番号</summary>
    Private _uchiwakeNumber As String = String.Empty
    '''' <summary>仮設集計データ用フラグ</summary>
    Private _temporaryFlg As Boolean
    '''' <summary>内訳数量(現場第二)</summary>
    Private _AiraFlg As Integer = 0
    '''' <summary>内訳数量(現場第二以外)</summary>
    Private _DirectFlg As Integer = 0
    '''' <summary>内訳数量(現場第二読込済)</summary>
    Private _SkipFlg As Boolean = False
    '''' <summary>内訳数量(現場第二)</summary>
    Private _NourinFlg As Integer = 0

    '''' <summary>工事ヘッダエンティティ</summary>
    Private Hent As KoujiHEntity = Nothing
    ''' <summary>
    ''' Row in which FindConstSheetStartIndex matched its heading. It is the same RowStart that Read
    ''' passes to the unit price search, so GetConstructionBreakdown and GetUnitPriceList both join
    ''' columns 1 to 8 of this row on each sheet to decide that sheet's layout.
    ''' </summary>
    Private _ConstRow As Integer = 0
    ''' <summary>
    ''' Column, from 1 to 9, in which FindConstSheetStartIndex matched the heading.
    ''' </summary>
    Private _ConstCol As Integer = 0
    '''' <summary>自動割振番号</summary>
    Private _autoNumber As Integer = 0
    '''' <summary>鏡議無し</summary>
    Private _nonKagami As Boolean = False

    '''' <summary>工事見出しデータ</summary>
    Private _header As List(Of KoujiHEntity) = Nothing
    '''' <summary>直接工事費データ</summary>
    Private _directDetail As List(Of KoujiUchiwakeDEntity) = Nothing
    '''' <summary>共通仮設費データ</summary>
    Private _commonTemporary As List(Of KoujiUchiwakeKEntity) = Nothing
    '''' <summary>工事内訳見出しデータ</summary>
    Private _constHeader As List(Of KoujiSekoUchiwakeEntity) = Nothing
    '''' <summary>工事内訳明細データ</summary>
    Private _constDetail As List(Of KoujiSekouUchiwakeDEntity) = Nothing
    '''' <summary>単価特定データ</summary>
    Private _unitPrice As List(Of KoujiTankaTokuteiEntity) = Nothing
    '''' <summary>単価一覧データ</summary>
    Private _unitList As List(Of KoujiTankaIchiranEntity) = Nothing

#End Region

#Region "プロパティ"
    '''' <summary>工事見出しデータエンティティリストを取得します。</summary>
    Friend ReadOnly Property ConstructionHeaderData() As List(Of KoujiHEntity)
        Get
            ' Each of these properties stays Nothing until Read runs. Every Read that gets past
            ' opening the workbook assigns new lists, so a list taken from an earlier call does
            ' not receive the new rows.
            Return _header
        End Get
    End Property

    '''' <summary>直接工事費データエンティティリストを取得します。</summary>
    Friend ReadOnly Property ConstrunctionDetailDirectData() As List(Of KoujiUchiwakeDEntity)
        Get
            Return _directDetail
        End Get
    End Property

    '''' <summary>共通仮設費データエンティティリストを取得します。</summary>
    Friend ReadOnly Property CommonTemporaryInstallation() As List(Of KoujiUchiwakeKEntity)
        Get
            Return _commonTemporary
        End Get
    End Property

    '''' <summary>工事内訳見出しデータエンティティリストを取得します。</summary>
    Friend ReadOnly Property ConstructinBreakdownHeadData() As List(Of KoujiSekoUchiwakeEntity)
        Get
            Return _constHeader
        End Get
    End Property

    '''' <summary>工事内訳明細データエンティティリストを取得します。</summary>
    Friend ReadOnly Property ConstructionBreakdownDetailData() As List(Of KoujiSekouUchiwakeDEntity)
        Get
            Return _constDetail
        End Get
    End Property

    '''' <summary>単価特定データエンティティリストを取得します。</summary>
    Friend ReadOnly Property UnitPriceIdentificationData() As List(Of KoujiTankaTokuteiEntity)
        Get
            Return _unitPrice
        End Get
    End Property

    '''' <summary>単価一覧データエンティティリストを取得します。</summary>
    Friend ReadOnly Property UnitPriceListData() As List(Of KoujiTankaIchiranEntity)
        Get
            Return _unitList
        End Get
    End Property
#End Region

#Region "内部使用構造体"
    ''' <summary>工事費内訳書データ列フィールド</summary>
    Private Structure DetailColumnIndex

        ''' <summary>名称（規格）列</summary>
        Public Name As Integer

        ''' <summary>数量列</summary>
        Public Quantity As Integer

        ''' <summary>単位列</summary>
        Public Unit As Integer

        ''' <summary>単価列</summary>
        Public UnitPrice As Integer

        ''' <summary>金額列</summary>
        Public Amount As Integer

        ''' <summary>備考列</summary>
        Public Note As Integer

        ''' <summary>シートインデックス</summary>
        Public SheetIndex As Integer

        ''' <summary>
        ''' All columns start at 0, meaning not found. GetSheetColumnIndex fills them with column
        ''' numbers counted from 1, and any column whose heading is missing stays 0.
        ''' </summary>
        Public Sub New(sheetIndex As Integer)
            Me.SheetIndex = sheetIndex

            Name = 0
            Quantity = 0
            Unit = 0
            UnitPrice = 0
            Amount = 0
            Note = 0
        End Sub
    End Structure

    ''' <summary>工事費内訳書データ列フィールド</summary>
    Private Structure ConstructinColumnIndex
        ''' <summary>コード列</summary>
        Public Code As Integer

        ''' <summary>名称（規格）列</summary>
        Public Standard As Integer

        ''' <summary>数量列</summary>
        Public Quantity As Integer

        ''' <summary>単位列</summary>
        Public Unit As Integer

        ''' <summary>単価列</summary>
        Public UnitPrice As Integer

        ''' <summary>金額列</summary>
        Public Amount As Integer

        ''' <summary>備考列</summary>
        Public Note As Integer

        ''' <summary>シートインデックス</summary>
        Public SheetIndex As Integer

        '''' <summary>工事費内訳開始行</summary>
        Public ConstStartRow As Integer

        ''' <summary>
        ''' Columns start at 0 and are filled by GetConstructColumnIndex, which also accepts 名称 on
        ''' its own for the Standard column.
        ''' </summary>
        Public Sub New(sheetIndex As Integer)
            Me.SheetIndex = sheetIndex

            Code = 0
            Standard = 0
            Quantity = 0
            Unit = 0
            UnitPrice = 0
            Amount = 0
            Note = 0
            ConstStartRow = 0
        End Sub
    End Structure

    ''' <summary>単価一覧表データ列フィールド</summary>
    Private Structure PriceListColumnIndex
        ''' <summary>コード列</summary>
        Public Code As Integer

        ''' <summary>名称（規格）列</summary>
        Public Standard As Integer

        ''' <summary>数量列</summary>
        Public Quantity As Integer

        ''' <summary>単位列</summary>
        Public Unit As Integer

        ''' <summary>単価列</summary>
        Public UnitPrice As Integer

        ''' <summary>金額列</summary>
        Public Amount As Integer

        ''' <summary>備考列</summary>
        Public Note As Integer

        ''' <summary>
        ''' Columns start at 0 and are filled by GetProceListColumnIndex.
        ''' </summary>
        Public Sub New(sheetIndex As Integer)
            Code = 0
            Standard = 0
            Quantity = 0
            Unit = 0
            UnitPrice = 0
            Amount = 0
            Note = 0
        End Sub
    End Structure
#End Region

#Region "インスタンス生成"
    ''' <summary>デフォルトコンストラクタ</summary>
    Private Sub New()

    End Sub

    ''' <summary>コンストラクタ</summary>
    ''' <param name="estimateDivision">見積区分</param>
    ''' <param name="excelFileAddress">Excel ワークブックファイル</param>
    Friend Sub New(estimateDivision As String, excelFileAddress As String)
        ' Chains to the private parameterless constructor before storing the division and path;
        ' Read later uses the division as both WorkKubun and TypeNumber of the header.
        Me.New()
        Me._estimateDivision = estimateDivision
        Me._excelFileAddress = excelFileAddress

        ' A failure to build the operator is logged, not thrown, so the object can exist with _npo
        ' still Nothing, while Read needs _npo to open the workbook.
        Try
            Me._npo = New NpoiOperator(Me._excelFileAddress)

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

    End Sub

    ''' <summary>コンストラクタ</summary>
    ''' <param name="estimateDivision">見積区分</param>
    ''' <param name="npo">Excel ワークブック</param>
    ''' <remarks>
    '''     <para>インスタンス生成後、必ず<see cref="Dispose"/>を呼ぶようにしてください。</para>
    ''' </remarks>
    Friend Sub New(estimateDivision As String, npo As NpoiOperator)
        ' The operator handed in is kept as this instance's own: Dispose will close and dispose
        ' it, so the caller gives up ownership.
        Me.New()
        Me._estimateDivision = estimateDivision
        Me._npo = npo

        If Me._npo Is Nothing Then Throw New NullReferenceException("Npoi Operater のインスタンスが有効ではありません。")

        ' The path is taken from the operator, so both constructors leave _excelFileAddress naming
        ' the workbook being read.
        Me._excelFileAddress = Me._npo.FileAddress
    End Sub
#End Region

#Region "取込処理"
    ''' <summary>
    ''' データを読み込みます。
    ''' <para>取込結果について、
    ''' <see cref="ConstructionHeaderData"/>、<see cref="ConstrunctionDetailDirectData"/>、<see cref="CommonTemporaryInstallation"/>、
    ''' 
    ''' <see cref="ConstructinBreakdownHeadData"/>、<see cref="ConstructionBreakdownDetailData"/>、
    ''' 
    ''' <see cref="UnitPriceIdentificationData"/>、
    ''' 
    ''' <see cref="UnitPriceListData"/> プロパティに設定されます。</para>
    ''' </summary>
    ''' <remarks>
    '''     <para>取込を行うため、生成済みの Npoi Operator が必要です。</para>
    ''' </remarks>
    Friend Sub Read()
        ' Every step from opening the workbook to the last extraction shares one handler. An
        ' exception is logged and skips the remaining steps, while the Close call still runs
        ' because it sits after the Try block.
        Try

            ' Used here only to obtain the tax rate stored on the header.
            Dim common As New PdfImportCommon

            '施工単価表のExcelファイルを開く
            Me._npo.Open()


            '工事情報の初期化
            _header = New List(Of KoujiHEntity)
            ' The lists are recreated on each call, but the static block counters inside
            ' GetDetailDirectData and GetDetailTemporaryData and the _autoNumber field belong to
            ' the instance and are not reset here.
            _directDetail = New List(Of KoujiUchiwakeDEntity)
            _commonTemporary = New List(Of KoujiUchiwakeKEntity)
            _constHeader = New List(Of KoujiSekoUchiwakeEntity)
            _constDetail = New List(Of KoujiSekouUchiwakeDEntity)
            _unitPrice = New List(Of KoujiTankaTokuteiEntity)
            _unitList = New List(Of KoujiTankaIchiranEntity)

            '工事ヘッダ情報の初期化
            Hent = New KoujiHEntity
            ' Hent is added to _header first and filled afterwards. Every entity built later
            ' copies KoujiNumber, WorkKubun, TypeNumber and, for the detail rows, TanTekYmd from
            ' this same object.
            _header.Add(Hent)
            Hent.KoujiNumber = Definition.PDFImportDefinition.ConstrunctionNumber
            ' The creation date is the current local date as text in yyyy/MM/dd form.
            Hent.Sakusei = System.DateTime.Now.ToString("yyyy/MM/dd")
            Hent.WorkKubun = Me._estimateDivision
            Hent.TypeNumber = Me._estimateDivision
            Hent.KoujiKubun = "1"
            Hent.ShohiZei = common.GetTaxRate()

            '工事名と施工場所のセル行、工事費内訳書開始シート、施工単価表開始シートを取得する
            Dim startSheet As Integer = 0
            Dim RowStart As Integer = 0
            Dim startCol As Integer = 0

            ' Fills startSheet, RowStart and startCol by reference. When no cover heading is found
            ' they become sheet 1, row 2 and column 0, and _nonKagami is set. The function's
            ' return value is not used.
            GetConstrunctionNameAndPlace(startSheet, RowStart, startCol)

            ' All three searches look only in row RowStart, so the detail, construction unit price
            ' and estimate unit price headings must sit in the same row as the cover heading. Each
            ' search returns 0 when its heading is absent.
            Dim detailSheetStartIndex As Integer = FindDetailSheetStartIndex(RowStart)
            Dim UnitPriceSheetStartIndex As Integer = FindUnitPricetSheetStartIndex(RowStart)
            ' Besides the sheet index, this sets _ConstRow, which both the breakdown reader and
            ' the unit price reader use as their title row, so it must run before them.
            Dim constSheetStartIndex As Integer = FindConstSheetStartIndex(RowStart)


            '工事情報の取得
            GetBasicInformation(startSheet, RowStart, startCol)

            '工事費内訳（本工事及び共通仮設）データの取得
            GetDetailDirect(detailSheetStartIndex, constSheetStartIndex, UnitPriceSheetStartIndex, startCol)

            '工事内訳データの取得(ブロック表)
            If constSheetStartIndex > 0 Then
                GetConstructionBreakdown(constSheetStartIndex)
            End If

            '単価一覧表データの取得
            If UnitPriceSheetStartIndex > 0 Then
                GetUnitPriceList(UnitPriceSheetStartIndex)
            End If

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

        '施工単価表のExcelファイルを閉じる
        Me._npo.Close()

    End Sub

    ''' <summary>
    ''' 工事名称と施工場所を取得します。
    ''' </summary>
    ''' <param name="startSheet">開始シート</param>
    ''' <param name="stratRow">開始行</param>
    ''' <param name="startCol">開始列</param>
    Private Function GetConstrunctionNameAndPlace(ByRef startSheet As Integer, ByRef stratRow As Integer, ByRef startCol As Integer) As Integer
        ' startSheetIndex keeps the value 1 and is what the function returns; the actual results
        ' travel back through the ByRef parameters.
        Dim startSheetIndex As Integer = 1
        Dim sheetIndex As Integer = 1
        ' Rows 2 to 6 and columns 1 to 4 (A to D) of each sheet are searched, reached through
        ' IdxMin and IdxMax.
        Dim limits = New Integer() {2, 6}
        Dim colLimits = New Integer() {1, 4}

        Try
            ' sheetIndex has no upper bound. The loop ends on a match through Exit Try, or when a
            ' call on the operator throws; that exception is logged before Finally applies the
            ' defaults.
            Do While True
                For rIdx As Integer = limits(IdxMin) To limits(IdxMax)
                    For cIdx As Integer = colLimits(IdxMin) To colLimits(IdxMax) Step +1
                        Me._npo.SetWorksheet(sheetIndex)
                        Dim cellValue As String = Me._npo.GetCellString(rIdx, cIdx, False, True)
                        ' A cell matches when it begins with 積算書鏡 or 項目名. Sheets are tried from 1
                        ' upward and, within a sheet, row by row and then column by column, so the
                        ' first match in that order wins.
                        If CommonFunctions.Substring(cellValue, 0, 4).Equals("積算書鏡") OrElse CommonFunctions.Substring(cellValue, 0, 3).Equals("項目名") Then
                            startSheet = sheetIndex
                            ' The key column is taken two to the left of the heading, because
                            ' GetBasicInformation reads the heading and the values at startCol + 2
                            ' and the keys at startCol. A heading in column 4 gives startCol 2 and
                            ' one in column 3 gives 1; in column 1 or 2 the heading's own column
                            ' is used.
                            If (cIdx > 2) Then
                                startCol = (cIdx - 2)
                            Else
                                startCol = cIdx
                            End If
                            stratRow = rIdx
                            ' Exit Try leaves both loops at once. Finally still runs, but it sees
                            ' a nonzero row and keeps the match.
                            Exit Try
                        End If
                    Next
                Next
                sheetIndex += 1
            Loop
        Catch ex As Exception
            Logger.WriteError(ex)
        Finally
            ' Without a match, stratRow is still the 0 the caller passed in. The defaults then
            ' point at row 2 of sheet 1, and _nonKagami makes GetBasicInformation take the
            ' system-date path instead of reading a cover. startCol is left as the caller passed
            ' it.
            If stratRow = 0 Then
                startSheet = 1
                stratRow = 2
                _nonKagami = True
            End If
        End Try

        Return startSheetIndex
    End Function

    ''' <summary>
    ''' 工事費内訳書データが保管されている開始シートを調べます。
    ''' </summary>
    ''' <param name="stratRow">開始行</param>
    ''' <returns>シートインデックス時正の数、工事費内訳書データが見つからない場合ゼロ。</returns>
    Private Function FindDetailSheetStartIndex(stratRow As Integer) As Integer
        ' Looks in row stratRow, columns 1 to 9 (A to I), of every sheet from 1 upward, and
        ' returns the first sheet that has a cell beginning with 工事費明細書.
        Dim startSheetIndex As Integer = 0

        Try
            ' 固定仕様サーチ範囲(特別対応：工事費内訳書の見出しの探す範囲→A80:I81:A100:I101:A120:I121)
            Dim limits = New Integer() {1, Me._npo.NumberOfSheets}
            Dim colLimits = New Integer() {1, 9}

            For sIdx As Integer = limits(IdxMin) To Me._npo.NumberOfSheets Step +1
                Me._npo.SetWorksheet(sIdx)
                For cIdx As Integer = colLimits(IdxMin) To colLimits(IdxMax) Step +1
                    Dim Value As String = Me._npo.GetCellString(stratRow, cIdx, True, True)
                    ' Example: with stratRow 2, a cell C2 beginning with 工事費明細書 on sheet 3 makes
                    ' the method return 3, even when later sheets carry the same heading.
                    If CommonFunctions.Substring(Value, 0, 6).Equals("工事費明細書") Then
                        startSheetIndex = sIdx
                        Exit For
                    End If
                Next
                If startSheetIndex <> 0 Then Exit For
            Next

            ' This exception is caught by the handler just below, so the caller still receives 0
            ' and only a log entry records the miss.
            If startSheetIndex = 0 Then Throw New Exception("工事費明細書シートが見つかりません！")

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

        Return startSheetIndex
    End Function

    ''' <summary>
    ''' 工事費内訳書データが保管されている開始シートを調べます。
    ''' </summary>
    ''' <param name="stratRow">開始行</param>
    ''' <returns>シートインデックス時正の数、工事費内訳書データが見つからない場合ゼロ。</returns>
    Private Function FindUnitPricetSheetStartIndex(stratRow As Integer) As Integer
        ' Same scan as FindDetailSheetStartIndex, but for cells beginning with 見積単価等. A miss
        ' returns 0 without any log entry, and Read then skips GetUnitPriceList.
        Dim startSheetIndex As Integer = 0

        Try
            ' 固定仕様サーチ範囲(特別対応：単価一覧表の見出しの探す範囲→A80:I81:A100:I101:A120:I121)
            Dim limits = New Integer() {1, Me._npo.NumberOfSheets}
            Dim colLimits = New Integer() {1, 9}

            For sIdx As Integer = limits(IdxMin) To Me._npo.NumberOfSheets Step +1
                Me._npo.SetWorksheet(sIdx)
                For cIdx As Integer = colLimits(IdxMin) To colLimits(IdxMax) Step +1
                    Dim Value As String = Me._npo.GetCellString(stratRow, cIdx, True, True)
                    If CommonFunctions.Substring(Value, 0, 5).Equals("見積単価等") Then
                        startSheetIndex = sIdx
                        Exit For
                    End If
                Next
                If startSheetIndex <> 0 Then Exit For
            Next

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

        Return startSheetIndex
    End Function


    ''' <summary>
    ''' 施工単価表データ
    ''' が保管されている開始シートを調べます。
    ''' </summary>
    ''' <param name="stratRow">開始行</param>
    ''' <returns>シートインデックス時正の数、工事費内訳書データが見つからない場合ゼロ。</returns>
    Private Function FindConstSheetStartIndex(stratRow As Integer) As Integer
        ' Same row and column scan, matching any of six five-character prefixes. The first
        ' matching sheet also sets _ConstRow and _ConstCol; on a miss those two fields keep their
        ' earlier values.
        Dim startSheetIndex As Integer = 0

        Try
            ' 固定仕様サーチ範囲(特別対応：施工単価表見出しの探す範囲→A6:D7:A26:D27:A46:D47)
            Dim limits = New Integer() {1, Me._npo.NumberOfSheets}
            Dim colLimits = New Integer() {1, 9}

            For sIdx As Integer = limits(IdxMin) To Me._npo.NumberOfSheets Step +1
                Me._npo.SetWorksheet(sIdx)
                For cIdx As Integer = colLimits(IdxMin) To colLimits(IdxMax) Step +1
                    Dim Value As String = Me._npo.GetCellString(stratRow, cIdx, True, True)
                    Dim StyleValue As String = CommonFunctions.Substring(Value, 0, 5)

                    ' Only the first five characters are compared, so a heading such as 単価型明細ブロック表
                    ' matches through 単価型明細, and any heading that starts with 施工パッケ matches as
                    ' well.
                    If StyleValue.Equals("単価型明細") OrElse StyleValue.Equals("施工単価表") OrElse StyleValue.Equals("施工パッケ") OrElse StyleValue.Equals("単価一覧表") OrElse StyleValue.Equals("特別単価表") OrElse StyleValue.Equals("コード名称") Then
                        '施工単価表の開始行取得
                        _ConstRow = stratRow

                        '施工単価表の開始列取得
                        _ConstCol = cIdx

                        startSheetIndex = sIdx
                        Exit For
                    End If
                Next
                If startSheetIndex <> 0 Then Exit For
            Next

            ' As in FindDetailSheetStartIndex, this exception is logged here and 0 is returned.
            If startSheetIndex = 0 Then Throw New Exception("施工単価表シートが見つかりません！")

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

        Return startSheetIndex
    End Function

    ''' <summary>
    ''' 工事情報を取得します。
    ''' </summary>
    Private Sub GetBasicInformation(sheetStart As Integer, strarRow As Integer, startCol As Integer)
        ' Fills Hent from the cover sheet, then from the per-construction cover. On both, keys are
        ' read from column startCol and values from startCol + 2 in rows 6 to 30, and each key
        ' must equal the whole cell text.
        Dim common As New PdfImportCommon
        Dim effectiveDate As String = String.Empty
        ' Records whether the cover supplied the work name. It decides which sheet the second
        ' section reads and whether that section's 工事名 is ignored.
        Dim koujiNameRead As Boolean = False

        Try

            ''積算鏡情報の抽出

            '構築シートを開く
            Me._npo.SetWorksheet(sheetStart)
            ' The cell that holds the heading found by GetConstrunctionNameAndPlace; its text
            ' decides whether the cover keys are read at all.
            Dim Value As String = Me._npo.GetCellString(strarRow, startCol + 2, False, True)

            '工事ヘッダの情報の作成

            '発注者区分
            Hent.Hatyu = "13"

            '区分
            Hent.Kurai = "2"

            '出精値適用
            Hent.ShukyuFlag = "0"

            '人件費週休補正
            Hent.ShukyuFlag2 = "0"

            '前回「鏡」がなく処理した場合は、対象外とする。
            If _nonKagami Then
                ' Without a cover, the header takes its name from row 4, column 3 of the current
                ' sheet and takes all of its dates from the system clock; nothing else is read.
                Dim _yyyy As Integer = 0
                Dim _mm As Integer = 0

                '工事名称　"10行/D列"
                Hent.KoujiName = _npo.GetCellString(4, 3, False, True)

                '単価適用年月　"システム日付"
                Hent.TanTekYmd = Date.Now.ToString("yyyy/MM/01")
                ' TanTekYmd is the first day of the current month, and TanTekYmd2 holds only the
                ' year and month.
                Hent.TanTekYmd2 = Date.Now.ToString("yyyy/MM")

                '年度　"システム日付の１月～３月は、前年データ"
                _yyyy = Date.Now.ToString("yyyy")
                ' The month of the current date, parsed back from TanTekYmd. Months 1 to 3 count
                ' as the previous year: in month 2 of year Y the three year fields get Y − 1, and
                ' in month 4 they get Y.
                _mm = DateAndTime.Month(Hent.TanTekYmd)

                If (_mm >= 1) And (_mm < 4) Then
                    _yyyy = _yyyy - 1
                End If
                Hent.ProductivityYears = _yyyy
                Hent.CostsYears = _yyyy
                Hent.MachineYears = _yyyy

                koujiNameRead = True
                ' Returns before both cover sections, so the remaining header fields keep the
                ' defaults set above.
                Exit Sub
            End If

            ' The range-tolerant Substring, as in GetConstrunctionNameAndPlace, so that a heading of
            ' three characters (項目名) or an empty cell does not raise; the same for the second heading.
            If (CommonFunctions.Substring(Value, 0, 4).Equals("積算書鏡") OrElse CommonFunctions.Substring(Value, 0, 3).Equals("項目名")) Then

                ' Only rows 6 to 30 are examined; a key placed outside that range is not read.
                For rIdx As Integer = 6 To 30 Step +1
                    Dim key As String = Me._npo.GetCellString(rIdx, startCol, False, True)
                    Select Case key
                        '工事名称
                        Case "工事名"
                            Hent.KoujiName = Me._npo.GetCellString(rIdx, (startCol + 2), True, False)
                            koujiNameRead = True

                        '施工場所
                        Case "施工場所"
                            Hent.KoujiBasyo = Me._npo.GetCellString(rIdx, (startCol + 2), True, False)

                        '地域区分(コードと名称分割)
                        Case "地域区分"
                            ' The region text is cleaned and then cut before the first 【. For
                            ' example, ABC【…】 becomes ABC, since InStr gives 4. A 【 in the first
                            ' position (InStr 1), or no 【 at all (InStr 0), leaves the text whole.
                            ' The code field is cleared and only the name is kept.
                            Dim dantaitiku As String = Me._npo.GetCellString(rIdx, startCol + 2, True, False)
                            dantaitiku = common.DeleteUnnecessaryCharacter(dantaitiku, PdfImportCommon.DeleteCharacterPattern.Two)
                            Dim bracketPosition As Integer = InStr(dantaitiku, "【")
                            If bracketPosition > 1 Then
                                dantaitiku = dantaitiku.Substring(0, (bracketPosition - 1))
                            End If
                            Hent.TikuCode = String.Empty
                            Hent.TikuName = dantaitiku

                        '単価適用年月
                        Case "単価期適用年月"
                            effectiveDate = Me._npo.GetCellString(rIdx, startCol + 2, True, False)
                            ' Full-width digits become half-width, so the fixed positions tested
                            ' below count one character per digit.
                            effectiveDate = StrConv(effectiveDate, VbStrConv.Narrow).Substring(0)
                            ' Pads the era year to two digits and turns 元 into 01. With a
                            ' two-character era written as XX, XX5年4月 becomes XX05年4月, and XX元年4月
                            ' becomes XX01年4月.
                            If effectiveDate.Substring(3, 1).Equals("年") And Not effectiveDate.Substring(2, 1).Equals("元") Then
                                effectiveDate = effectiveDate.Substring(0, 2) & "0" & effectiveDate.Substring(2)
                            ElseIf effectiveDate.Substring(2, 1).Equals("元") Then
                                effectiveDate = effectiveDate.Replace("元", "01")
                            End If
                            ' Pads the month in the same way: XX05年4月 becomes XX05年04月.
                            If effectiveDate.Substring(6, 1).Equals("月") Then
                                effectiveDate = effectiveDate.Substring(0, 5) & "0" & effectiveDate.Substring(5)
                            End If
                            ' Keeps eight characters, giving the XX05年04月 shape. Text shorter than
                            ' any position tested above throws; the method's handler logs it, and
                            ' the rest of the header is not read.
                            effectiveDate = effectiveDate.Substring(0, 8)

                            '単価適用年月
                            GetEffectiveDate(effectiveDate, Hent.TanTekYmd, Hent.TanTekYmd2, Hent.ProductivityYears, Hent.CostsYears, Hent.MachineYears)
                            ' VB copies the ByRef property arguments back into Hent after
                            ' GetEffectiveDate returns. The cover scan then ends, so any keys
                            ' placed below the date row are not read.
                            Exit For

                        Case Else

                    End Select

                Next
            End If

            ''鏡以降の情報の抽出

            '鏡処理がある場合は、次のページ(内訳書)へ
            If koujiNameRead Then
                ' When the cover named the work, the per-construction cover is taken to be two
                ' sheets later. Otherwise the same sheet is tested again for the second heading.
                Me._npo.SetWorksheet(sheetStart + 2)
            End If

            ' The same cell as the cover heading, now read on the chosen sheet. Only 工事別鏡 or 項目名
            ' there lets the second key scan run.
            Value = Me._npo.GetCellString(strarRow, startCol + 2, False, True)
            If (CommonFunctions.Substring(Value, 0, 4).Equals("工事別鏡") OrElse CommonFunctions.Substring(Value, 0, 3).Equals("項目名")) Then
                ' Same rows 6 to 30 as the first scan. This scan ends early only at 現場環境改善費の計上.
                For rIdx As Integer = 6 To 30 Step +1
                    Dim key As String = Me._npo.GetCellString(rIdx, startCol, False, True)
                    Select Case key
                        '工事名称
                        Case "工事名"
                            ' A name already read from the cover is kept; Exit Select moves on to
                            ' the next row.
                            If koujiNameRead Then
                                Exit Select
                            End If

                            Hent.KoujiName = Me._npo.GetCellString(rIdx, (startCol + 2), True, False)

                        '施工場所
                        Case "施工場所"
                            Hent.KoujiBasyo = Me._npo.GetCellString(rIdx, (startCol + 2), True, False)

                        '工種区分
                        Case "工種区分"
                            Dim kousyuName As String
                            ' The cleaned name is looked up in the construction type master. A
                            ' lookup error propagates to this method's handler and ends the scan.
                            kousyuName = common.DeleteUnnecessaryCharacter(Me._npo.GetCellString(rIdx, startCol + 2, False, True), PdfImportCommon.DeleteCharacterPattern.One)
                            Hent.Kousyu = GetKindOfConstructionCode(kousyuName)

                        '契約保証費
                        Case "契約保証費"
                            '計上しない場合9をセットする
                            If CommonFunctions.Substring(Me._npo.GetCellString(rIdx, startCol + 2, True, False), 0, 5) = "計上しない" Then
                                Hent.Hosyou = "9"
                            Else
                                Hent.Hosyou = "1"
                            End If

                        '地域特性区分
                        Case "地域特性区分"
                            Dim tikutokusei As String
                            tikutokusei = CommonFunctions.Substring(Me._npo.GetCellString(rIdx, startCol + 2, True, False), 0, 3)
                            ' Keyed on the first three characters of the value. An unmatched value
                            ' gets 0 when the last two of those three characters are １), and 2
                            ' otherwise. 施工地域区分 also writes TikuHosei, so whichever of the two
                            ' rows comes later wins.
                            Select Case tikutokusei
                                Case "市街地"
                                    Hent.TikuHosei = 1
                                Case "山間僻"
                                    Hent.TikuHosei = 2
                                Case "補正な"
                                    Hent.TikuHosei = 4
                                Case Else
                                    If (CommonFunctions.Substring(tikutokusei, (tikutokusei.Length) - 2, 2) = "１)") Then
                                        Hent.TikuHosei = 0
                                    Else
                                        Hent.TikuHosei = 2
                                    End If

                            End Select

                        '前払金支出割合
                        Case "前払金支出割合"
                            Dim Maebaraikeisu As String
                            Dim Keta As Integer
                            Maebaraikeisu = Me._npo.GetCellString(rIdx, startCol + 2, True, False)
                            Keta = Maebaraikeisu.Length
                            ' Keeps the last five characters, so a value ending in 25%以下 selects
                            ' the case that stores 20; any other ending gives 00.
                            Maebaraikeisu = CommonFunctions.Substring(Maebaraikeisu, Keta - 5, 5)

                            Select Case Maebaraikeisu
                                Case "40%以下"
                                    Hent.Maebarai = "40"
                                Case "35%以下"
                                    Hent.Maebarai = "30"
                                Case "25%以下"
                                    Hent.Maebarai = "20"
                                Case "15%以下"
                                    Hent.Maebarai = "10"
                                Case Else
                                    Hent.Maebarai = "00"
                            End Select

                        '施工地域区分
                        Case "施工地域区分"
                            Dim tikukubun As String
                            Dim tikushurui As String
                            tikukubun = Me._npo.GetCellString(rIdx, startCol + 2, True, True)
                            tikushurui = CommonFunctions.Substring(tikukubun, 0, 3)

                            ' The first three characters choose the code. For 市街地, a final
                            ' character of 1 gives 006 and anything else gives 009. Values with
                            ' none of these prefixes are compared whole against the three 一般交通影響有り
                            ' texts, with 008 as the default.
                            Select Case tikushurui
                                Case "市街地"
                                    If Right(tikukubun, 1) = "1" Then
                                        Hent.TikuHosei = "006"
                                    Else
                                        Hent.TikuHosei = "009"
                                    End If
                                Case "山間僻"
                                    Hent.TikuHosei = "010"
                                Case "中山間"
                                    Hent.TikuHosei = "011"
                                Case "補正な"
                                    Hent.TikuHosei = "012"
                                Case Else
                                    Select Case tikukubun
                                        Case "一般交通影響有り(1)-1"
                                            Hent.TikuHosei = "004"
                                        Case "一般交通影響有り(1)-2"
                                            Hent.TikuHosei = "007"
                                        Case "一般交通影響有り(2)-1"
                                            Hent.TikuHosei = "005"
                                        Case Else
                                            Hent.TikuHosei = "008"
                                    End Select

                            End Select


                        '現場環境改善費の計上
                        Case "現場環境改善費の計上"
                            Dim imageUpValue As String
                            imageUpValue = Me._npo.GetCellString(rIdx, startCol + 2, True, True)
                            If imageUpValue = "する" Then
                                Hent.ImageUp = "1"
                            Else
                                Hent.ImageUp = "0"
                            End If
                            ' Ends the scan, so a key such as 週休２日補正 is read only when it sits
                            ' above this row.
                            Exit For

                        '週休２日補正
                        Case "週休２日補正"
                            Dim shukyuDayohsei As String
                            shukyuDayohsei = Me._npo.GetCellString(rIdx, startCol + 2, True, False)
                            ' Exact texts give 0 to 3. Otherwise, text containing 4週6休, 4週7休 or
                            ' 4週8休 gives 4, 5 or 6, tested in that order. InStr returns a
                            ' position, and any nonzero position counts as true. Text matching
                            ' none of these leaves the flag as it was, which is 0 by default.
                            Select Case shukyuDayohsei

                                Case "補正なし"
                                    Hent.ShukyuFlag = "0"

                                Case "4週6休以上"
                                    Hent.ShukyuFlag = "1"

                                Case "4週7休以上"
                                    Hent.ShukyuFlag = "2"

                                Case "4週8休以上"
                                    Hent.ShukyuFlag = "3"

                                Case Else
                                    If (InStr(shukyuDayohsei, "4週6休")) Then
                                        Hent.ShukyuFlag = "4"

                                    ElseIf (InStr(shukyuDayohsei, "4週7休")) Then
                                        Hent.ShukyuFlag = "5"

                                    ElseIf (InStr(shukyuDayohsei, "4週8休")) Then
                                        Hent.ShukyuFlag = "6"

                                    End If
                            End Select
                            ' After this key both flags hold the same value.
                            Hent.ShukyuFlag2 = Hent.ShukyuFlag

                        Case Else

                    End Select
                Next
            End If
        Catch ex As Exception
            Logger.WriteError(ex)
        End Try
    End Sub

    ''' <summary> 
    ''' 工事費内訳書データ（工事費内訳書シートのみ）の取得します。
    ''' </summary>
    ''' <param name="detailSheetStart">工事費内訳書のシートの開始インデックス</param>
    ''' <param name="startCol">見出しの開始列</param>
    Private Sub GetDetailDirect(detailSheetStart As Integer, constSheetStart As Integer, UnitPriceSheetStart As Integer, startCol As Integer)
        ' limits(IdxMin) is the first row of each sheet, 2. limits(IdxMax) starts as 0 and is set
        ' to the sheet's last row each time a sheet is started.
        Dim limits = New Integer() {2, Nothing}
        Dim idx As Integer
        Dim num As Integer
        Dim number As Integer
        Dim columnindex As DetailColumnIndex

        Try

            '工事費内訳書印刷行と工事費内訳書印刷設定されている場合は印刷開始行分減ずる
            idx = detailSheetStart
            ' num is the current row, and number is the running count of rows stored in the
            ' current phase. Both are passed by reference, so the row readers can advance them.
            num = limits(IdxMin)
            number = 0

            ''工事費内訳書シートを開く
            Me._npo.SetWorksheet(idx)

            ' Rows are read as direct-cost rows until GetDetailDirectData reports one of the
            ' listed item names; from then on, rows go to the temporary list.
            _temporaryFlg = False

            '工事費内訳書印刷行数繰返し
            Do While True
                ' Row 2 marks a fresh sheet: its last row and its column layout are read, and
                ' GetSheetColumnIndex moves num to the row that holds 備考.
                If (num = 2) Then
                    limits(IdxMax) = Me._npo.LastRowNum
                    columnindex = New DetailColumnIndex(idx)
                    If Not GetSheetColumnIndex(num, columnindex) Then
                        ' A later sheet without the headings ends the read. On the first sheet, or
                        ' before any row of the current phase has been stored, the missing
                        ' headings raise an exception that the handler below logs.
                        If (number > 0) Then
                            Exit Do
                        End If
                        Throw New Exception("工事内訳書データではありません！")
                    End If
                    ' Data start on the row after the headings.
                    num += 1
                End If

                If Not (_temporaryFlg) Then

                    If GetDetailDirectData(number, idx, num, columnindex) Then
                        ' The row that ended the direct phase is not stored in the direct list.
                        ' Because the test below runs in the same pass, that row becomes the first
                        ' temporary row, numbered 1 after number is reset; for example, a 運搬費 row
                        ' at row 40 becomes temporary row 1.
                        _temporaryFlg = True
                        number = 0
                    End If
                End If

                If (_temporaryFlg) Then

                    ' GetDetailTemporaryData returns False on every path, so the temporary phase
                    ' runs until the sheet checks below stop the loop.
                    If GetDetailTemporaryData(number, idx, num, columnindex) Then Exit Do
                End If

                '工事費内訳書印刷行数が工事費内訳書印刷行数より大きいの場合は、
                '次のシート検索
                num += 1
                ' Each pass moves one row; a reader that consumed a two-row item has already added
                ' one more.
                If (num > limits(IdxMax)) Then
                    idx += 1
                    ' Stops after the last sheet, or on reaching the sheet found to start the
                    ' construction or estimate unit price tables. A start index of 0 never
                    ' matches.
                    If ((idx > Me._npo.NumberOfSheets) Or (idx = constSheetStart) Or (idx = UnitPriceSheetStart)) Then Exit Do
                    Me._npo.SetWorksheet(idx)
                    num = limits(IdxMin)
                End If
            Loop

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 直接工事費明細データの取得を行います。
    ''' </summary>
    ''' <param name="number">見積書行数</param>
    ''' <param name="sheet">工事費内訳書印刷シート</param>
    ''' <param name="row">工事費内訳書印刷行数</param>
    ''' <param name="columnIndex">列位置情報</param>
    ''' <returns>直接工事費処理終了時は、<c>True</c>、継続時は<c>False</c>を返します。</returns>
    Private Function GetDetailDirectData(ByRef number As Integer, ByRef sheet As Integer, ByRef row As Integer, columnIndex As DetailColumnIndex) As Boolean
        Dim setComplete As Boolean = False
        Try
            ' Static locals belong to this instance and keep their values between calls and
            ' between Read calls, so the block counters carry on from the previous row and from
            ' any earlier import done with the same object.
            Static _entity As KoujiUchiwakeDEntity = Nothing
            ' Counters for the five block levels: a row of level n increments counter n and clears
            ' the deeper counters.
            Static _blockInfo() As Integer = New Integer(4) {}
            Static _lastDetailNumber As Integer = Nothing


            '変数の初期化
            Dim meisaiNum As Integer = 0
            Dim name As String = String.Empty
            Dim key As String = String.Empty
            Dim sekouryo1 As String = String.Empty
            Dim tani As String = String.Empty
            Dim kikaku As String = String.Empty
            Dim bikou1 As String = String.Empty
            Dim bikou2 As String = String.Empty
            Dim space As Integer = 0
            Dim nameChar As String = String.Empty

            ' The name cell on the first line of an item; the quantity, unit, spec and note are
            ' read from the row below it.
            name = Me._npo.GetCellString(sheet, row, columnIndex.Name, False, False)

            If IsNumeric(Mid(name, 1, 6)) Then
                name = "　　　" & Mid(name, 7, Len(name) - 6)
            ElseIf IsNumeric(Mid(name, 2, 5)) Then
                name = "　　　" & Mid(name, 7, Len(name) - 6)
            End If

            ' Names that do not start with ・, 直接工事費 or 共通仮設費, and do not open with one of the
            ' listed words, have their first token overwritten with half-width spaces up to the
            ' first space. AB12 舗装工 gets five leading spaces and becomes level 5; A1 舗装工 gets
            ' three and becomes level 0. A name with no space at all is blanked entirely and
            ' dropped.
            If Not name.StartsWith("・") AndAlso Not name.StartsWith("直接工事費") AndAlso Not name.StartsWith("共通仮設費") AndAlso
                   Not CommonFunctions.MatchingValues(CommonFunctions.Substring(Trim(name), 0, 2), "運搬", "準備", "安全", "役務", "営繕", "技術", "事業", "一括") Then
                Dim length As Integer = name.Length

                For idx2 As Integer = 1 To length Step +1
                    If Mid(name, idx2, 1) = " " OrElse Mid(name, idx2, 1) = "　" Then
                        Exit For
                    End If
                    Mid(name, idx2, 1) = " "
                Next
            End If

            ' A ■ becomes a full-width space, which counts two bytes when it leads the name.
            name = name.Replace("■", "　")

            '名称の取得
            key = Trim(name)

            '開口の内容を行加工する
            If columnIndex.Quantity > columnIndex.Name + 1 Then
                ' When the quantity column lies more than one column to the right of the name
                ' column, the next column's text is appended to the key, so that names spanning
                ' two cells stay whole.
                key &= Me._npo.GetCellString(sheet, row, columnIndex.Name + 1, True, True)
            End If

            '数量の取得
            sekouryo1 = Me._npo.GetCellString(sheet, row + 1, columnIndex.Quantity, True, False)

            ' A quantity whose second or third character is / is treated as absent, for example
            ' 1/2 or 10/3.
            If CommonFunctions.MatchingValues(CommonFunctions.Substring(sekouryo1, 1, 1), "/") Or CommonFunctions.MatchingValues(CommonFunctions.Substring(sekouryo1, 2, 1), "/") Then
                sekouryo1 = String.Empty
            End If

            '単位の取得
            tani = Me._npo.GetCellString(sheet, row + 1, columnIndex.Unit, True, False)

            ' The spec under the name is kept only for rows that have a unit. The unit also
            ' decides, further down, whether the item uses two rows.
            If tani.Equals(String.Empty) Then
                kikaku = String.Empty
            Else
                '規格の取得(行方向設定値のEnum(名称)と同じ)
                kikaku = Me._npo.GetCellString(sheet, row + 1, columnIndex.Name, True, False)
            End If

            bikou2 = String.Empty

            '備考１の取得
            bikou1 = Me._npo.GetCellString(sheet, row + 1, columnIndex.Note, True, True)

            'SPの場合は、備考１に備考２をセットする
            If bikou1.StartsWith("Ｓ単") Then
                ' For notes that start with Ｓ単, the first word of column 2 in the name row becomes
                ' the code, cut at a full-width or half-width space; S02123 xyz gives S02123.
                ' Column 2 is fixed and is not taken from the headings.
                bikou2 = Split(Me._npo.GetCellString(sheet, row, 2, True, False), "　")(0)

                bikou2 = Split(bikou2, " ")(0)
            End If

            ' Total and unit heading rows never become items.
            If key.Equals("合計") Or key.Equals("単位") Then
                key = ""
            End If

            ' A row whose key does not start with 直, ・ or << (half-width or full-width), and that
            ' has no quantity, unit or code, is a heading. It is dropped unless its first two
            ' characters are one of the listed words.
            If (CommonFunctions.Substring(key, 0, 1) <> "直") And (CommonFunctions.Substring(key, 0, 1) <> "・") And (StrConv(CommonFunctions.Substring(Trim(key), 0, 2), VbStrConv.Wide) <> "＜＜") Then
                If (sekouryo1 = "") And (tani = "") And (bikou2 = "") Then
                    Dim keyPrefix As String = CommonFunctions.Substring(Trim(key), 0, 2)
                    Select Case keyPrefix
                        Case "運搬", "準備", "安全", "役務", "営繕", "技術", "事業", "一括"
                            key = key
                        Case Else
                            key = ""
                    End Select
                End If
            End If

            '工事費内訳書データの設定
            If key <> "" Or (sekouryo1 <> "" And key <> "") Then
                ' A match on one of the ten listed item names ends the direct phase: the function
                ' returns True without storing the row. Names are compared from offset 2 when the
                ' key begins with a half-width space, and from offset 0 otherwise.
                If (CommonFunctions.Substring(key, 0, 1) = " ") Then
                    If (CommonFunctions.Substring(key, 2, 3).Equals("運搬費") _
                        Or CommonFunctions.Substring(key, 2, 3).Equals("準備費") _
                        Or CommonFunctions.Substring(key, 2, 3).Equals("安全費") _
                        Or CommonFunctions.Substring(key, 2, 3).Equals("仮設費") _
                        Or CommonFunctions.Substring(key, 2, 3).Equals("役務費") _
                        Or CommonFunctions.Substring(key, 2, 3).Equals("営繕費") _
                        Or CommonFunctions.Substring(key, 2, 5).Equals("技術管理費") _
                        Or CommonFunctions.Substring(key, 2, 6).Equals("一括計上価格") _
                        Or CommonFunctions.Substring(key, 2, 9).Equals("事業損失防止施設費") _
                        Or CommonFunctions.Substring(key, 2, 11).Equals("無償貸与機械･支給品費")) Then
                        setComplete = True
                    End If
                Else
                    If (CommonFunctions.Substring(key, 0, 3).Equals("運搬費") _
                          Or CommonFunctions.Substring(key, 0, 3).Equals("準備費") _
                          Or CommonFunctions.Substring(key, 0, 3).Equals("安全費") _
                          Or CommonFunctions.Substring(key, 0, 3).Equals("仮設費") _
                          Or CommonFunctions.Substring(key, 0, 3).Equals("役務費") _
                          Or CommonFunctions.Substring(key, 0, 3).Equals("営繕費") _
                          Or CommonFunctions.Substring(key, 0, 5).Equals("技術管理費") _
                          Or CommonFunctions.Substring(key, 0, 6).Equals("一括計上価格") _
                          Or CommonFunctions.Substring(key, 0, 9).Equals("事業損失防止施設費") _
                          Or CommonFunctions.Substring(key, 0, 11).Equals("無償貸与機械･支給品費")) Then
                        setComplete = True
                    End If
                End If

                ' space counts the Shift_JIS bytes of the leading spaces, 1 for each half-width
                ' and 2 for each full-width space. meisaiNum counts the leading ・ or - characters,
                ' which gives the level: ・・舗装 is level 2.
                If (setComplete = False) Then

                    'カナ入り項目名の設定
                    For i As Integer = 1 To name.Length
                        nameChar = Mid(name, i, 1)
                        If nameChar <> " " AndAlso nameChar <> "　" Then
                            Exit For
                        End If
                        space = space + System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(nameChar)
                    Next

                    '項目名の接続子を取得
                    For i As Integer = 1 To name.Length
                        nameChar = Mid(name, i, 1)
                        If nameChar <> "・" AndAlso nameChar <> "-" Then
                            Exit For
                        End If
                        meisaiNum = meisaiNum + nameChar.Length
                    Next


                    'レベル３削除
                    If StrConv(CommonFunctions.Substring(name, 0, 2), VbStrConv.Wide) = "＜＜" Then
                        ' A name starting with << (half-width or full-width) is level 4, whatever
                        ' dots it has.
                        meisaiNum = 4
                    End If

                    ' A name with no leading dots but at least four bytes of indentation, that is
                    ' two full-width or four half-width spaces, is level 5.
                    If meisaiNum = 0 And space >= 4 Then
                        '直接仮設工事用
                        meisaiNum = 5
                    End If



                    ' Example: levels 0, 1, 1, 2, 0 give the counters (1,0,0,0,0), (1,1,0,0,0),
                    ' (1,2,0,0,0), (1,2,1,0,0), (2,0,0,0,0). Level 4, level 5 and any higher level
                    ' all increment the fifth counter without clearing anything.
                    Select Case meisaiNum
                        Case 0
                            _blockInfo(0) += 1
                            _blockInfo(1) = 0
                            _blockInfo(2) = 0
                            _blockInfo(3) = 0
                            _blockInfo(4) = 0
                        Case 1
                            _blockInfo(1) += 1
                            _blockInfo(2) = 0
                            _blockInfo(3) = 0
                            _blockInfo(4) = 0
                        Case 2
                            _blockInfo(2) += 1
                            _blockInfo(3) = 0
                            _blockInfo(4) = 0
                        Case 3
                            _blockInfo(3) += 1
                            _blockInfo(4) = 0
                        Case 4
                            _blockInfo(4) += 1
                        Case Else
                            _blockInfo(4) += 1
                    End Select


                    _entity = New KoujiUchiwakeDEntity()


                    _entity.WorkKubun = Hent.WorkKubun
                    _entity.TypeNumber = Hent.TypeNumber
                    _entity.KoujiNumber = Hent.KoujiNumber
                    _entity.TankaTekiyoubi = Hent.TanTekYmd
                    ' Default cost division for direct rows; the S02123 code below replaces it.
                    _entity.KeihiKubun = "10000000"

                    '見積書行数の設定
                    number += 1
                    ' Rows dropped by the key tests above do not advance number.
                    _entity.Number = number


                    ''項目名称の設定

                    _entity.Meisyo = key

                    '規格の取得
                    _entity.Kikaku = kikaku


                    ' Levels 0 and 4 are lump-sum items: unit 式 and quantity 1, whatever the sheet
                    ' shows. Other levels take the sheet's unit and convert its quantity with
                    ' CDbl. An empty or non-numeric quantity throws; the handler logs it, the row
                    ' is not added and row is not advanced.
                    If meisaiNum = 0 Then
                        '単位の取得
                        _entity.TaniName = "式"

                        '数量の取得
                        _entity.Suryo1 = 1
                        _entity.Suryo2 = 0
                    ElseIf meisaiNum = 4 Then
                        '単位の取得
                        _entity.TaniName = "式"

                        '数量の取得
                        _entity.Suryo1 = 1
                        _entity.Suryo2 = 0
                    Else
                        '単位の取得
                        _entity.TaniName = tani

                        '数量の取得
                        _entity.Suryo1 = CDbl(sekouryo1)
                        _entity.Suryo2 = 0

                        ' Level 5 rows also get KeijyoRitsu and Roumu of 1; their cost division
                        ' stays the direct default.
                        If (meisaiNum = 5) Then
                            _entity.KeihiKubun = "10000000"
                            _entity.KeijyoRitsu = 1
                            _entity.Roumu = 1
                        End If
                    End If

                    '備考データの設定
                    If bikou2.Equals("S02123") Then
                        ' Rows coded S02123 take the DisposalFee division instead of the default.
                        _entity.KeihiKubun = DisposalFee
                    End If
                    ' The code from column 2 goes into Bikou1 and the note text into Bikou2.
                    _entity.Bikou1 = bikou2
                    _entity.Bikou2 = bikou1


                    '工事費内訳書データの追加
                    _directDetail.Add(_entity)


                    ' Block numbers hold the counters as they stand after this row was counted, so
                    ' each row carries its own position: (1,2,1,0,0) for the level 2 row in the
                    ' earlier example.
                    _entity.BlockNumber1 = _blockInfo(0)
                    _entity.BlockNumber2 = _blockInfo(1)
                    _entity.BlockNumber3 = _blockInfo(2)
                    _entity.BlockNumber4 = _blockInfo(3)
                    _entity.BlockNumber5 = _blockInfo(4)
                    '#6479 2019/11/12 修正依頼の不具合対応(_entity.Bikou1の内容で判別しないように修正) Start
                    If (meisaiNum = 5) Then
                        _entity.KousyuNumber = 6
                    Else
                        ' Rows other than level 5 get one more than the index of the deepest
                        ' nonzero counter, so (1,2,1,0,0) gives 3.
                        _entity.KousyuNumber = GetKindOfConstructionNumber(_blockInfo, _lastDetailNumber)
                    End If
                    '#6479 2019/11/12 修正依頼の不具合対応(_entity.Bikou1の内容で判別しないように修正) End

                    '工事費内訳書印刷行のインクリメント
                    If (Not tani.Equals(String.Empty)) Then row += 1
                End If
            End If
        Catch ex As Exception
            ' An exception ends only this row; the caller's loop goes on with the next row.
            Logger.WriteError(ex)
        End Try

        '工事費処理継続時は、Falseを返す
        Return setComplete
    End Function

    ''' <summary>
    ''' 共通仮設費明細データの取得を行います。
    ''' </summary>
    ''' <param name="number">見積書行数</param>
    ''' <param name="sheet">工事費内訳書印刷シート</param>
    ''' <param name="row">工事費内訳書印刷行数</param>
    ''' <param name="columnIndex">列位置情報</param>
    ''' <returns>仮設集計処理終了時は、<c>True</c>、継続時は<c>False</c>を返します。</returns>
    Private Function GetDetailTemporaryData(ByRef number As Integer, ByRef sheet As Integer, ByRef row As Integer, columnIndex As DetailColumnIndex) As Boolean
        ' Works like GetDetailDirectData on the rows after the direct phase, with its own static
        ' counters. It does not blank a leading code token, does not apply the / quantity test and
        ' does not read the Ｓ単 code.
        Dim setComplete As Boolean = False

        Try
            Static _entity As KoujiUchiwakeKEntity = Nothing
            ' These counters are separate from the direct phase, so temporary block numbers start
            ' from the first temporary heading. Like the direct counters, they persist on this
            ' instance between Read calls.
            Static _blockInfo() As Integer = New Integer(4) {}
            Static _lastDetailNumber As Integer = Nothing

            '変数の初期化
            Dim meisaiNum As Integer = 0
            Dim name As String = String.Empty
            Dim key As String = String.Empty
            Dim sekouryo1 As String = String.Empty
            Dim tani As String = String.Empty
            Dim kikaku As String = String.Empty
            Dim bikou1 As String = String.Empty
            Dim bikou2 As String = String.Empty
            Dim space As Integer = 0
            Dim nameChar As String = String.Empty

            name = Me._npo.GetCellString(sheet, row, columnIndex.Name, False, False)

            ' Only a numeric run in the first six characters is replaced here; characters two to
            ' six are not tested on their own.
            If IsNumeric(Mid(name, 1, 6)) Then
                name = "　　　" & Mid(name, 7, Len(name) - 6)
            End If


            name = name.Replace("■", "　")

            key = Trim(name)

            'キーが複数カラムにまたがる場合の処理追加
            If columnIndex.Quantity > columnIndex.Name + 1 Then
                key &= Me._npo.GetCellString(sheet, row, columnIndex.Name + 1, True, True)
            End If

            sekouryo1 = Me._npo.GetCellString(sheet, row + 1, columnIndex.Quantity, True, False)

            tani = Me._npo.GetCellString(sheet, row + 1, columnIndex.Unit, True, False)

            If tani.Equals(String.Empty) Then
                kikaku = String.Empty
            Else
                kikaku = Me._npo.GetCellString(sheet, row + 1, columnIndex.Name, True, False)
            End If

            ' No code is read in this phase, so bikou2 stays empty, and only the quantity and unit
            ' decide whether a row without 直, ・ or << is a heading.
            bikou2 = String.Empty

            bikou1 = Me._npo.GetCellString(sheet, row + 1, columnIndex.Note, True, True)

            If key.Equals("合計") Or key.Equals("単位") Then
                key = ""
            End If

            If (CommonFunctions.Substring(key, 0, 1) <> "直") And (CommonFunctions.Substring(key, 0, 1) <> "・") And (StrConv(CommonFunctions.Substring(Trim(key), 0, 2), VbStrConv.Wide) <> "＜＜") Then
                If (sekouryo1 = "") And (tani = "") And (bikou2 = "") Then
                    Dim keyPrefix As String = CommonFunctions.Substring(Trim(key), 0, 2)
                    Select Case keyPrefix
                        Case "運搬", "準備", "安全", "役務", "営繕", "技術", "事業", "一括"
                            key = key
                        Case Else
                            key = ""
                    End Select
                End If
            End If

            If key <> "" Or (sekouryo1 <> "" And key <> "") Then

                For i As Integer = 1 To name.Length
                    nameChar = Mid(name, i, 1)
                    If nameChar <> " " AndAlso nameChar <> "　" Then
                        Exit For
                    End If
                    space = space + System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(nameChar)
                Next

                '項目名の接続子を取得
                For i As Integer = 1 To name.Length
                    nameChar = Mid(name, i, 1)
                    If nameChar <> "・" AndAlso nameChar <> "-" Then
                        Exit For
                    End If
                    meisaiNum = meisaiNum + nameChar.Length
                Next


                'レベル３削除
                If StrConv(CommonFunctions.Substring(name, 0, 2), VbStrConv.Wide) = "＜＜" Then
                    meisaiNum = 4
                End If

                ' Same level rules as the direct rows: each leading ・ or - counts one level, <<
                ' gives 4, and four or more bytes of indentation with no dots gives 5.
                If meisaiNum = 0 And space >= 4 Then
                    '直接仮設工事用
                    meisaiNum = 5
                End If



                Select Case meisaiNum
                    Case 0
                        _blockInfo(0) += 1
                        _blockInfo(1) = 0
                        _blockInfo(2) = 0
                        _blockInfo(3) = 0
                        _blockInfo(4) = 0
                    Case 1
                        _blockInfo(1) += 1
                        _blockInfo(2) = 0
                        _blockInfo(3) = 0
                        _blockInfo(4) = 0
                    Case 2
                        _blockInfo(2) += 1
                        _blockInfo(3) = 0
                        _blockInfo(4) = 0
                    Case 3
                        _blockInfo(3) += 1
                        _blockInfo(4) = 0
                    Case 4
                        _blockInfo(4) += 1
                    Case Else
                        _blockInfo(4) += 1
                End Select


                ' A new entity is made for each stored row. For levels other than 0 and 4, the
                ' quantity conversion below throws on empty or non-numeric text, and the row is
                ' then left out.
                _entity = New KoujiUchiwakeKEntity()

                _entity.WorkKubun = Hent.WorkKubun
                _entity.TypeNumber = Hent.TypeNumber
                _entity.KoujiNumber = Hent.KoujiNumber
                _entity.TankaTekiyoubi = Hent.TanTekYmd
                _entity.KeihiKubun = "10110000"

                '見積書行数の設定
                number = number + 1
                _entity.Number = number

                '項目名称の設定
                _entity.Meisyo = key

                '規格の取得
                _entity.Kikaku = kikaku


                If meisaiNum = 0 Then
                    '単位の取得
                    _entity.TaniName = "式"

                    '数量の取得
                    _entity.Suryo1 = 1
                    _entity.Suryo2 = 0
                ElseIf meisaiNum = 4 Then
                    '単位の取得
                    _entity.TaniName = "式"

                    '数量の取得
                    _entity.Suryo1 = 1
                    _entity.Suryo2 = 0
                Else
                    '単位の取得
                    _entity.TaniName = tani

                    '数量の取得
                    _entity.Suryo1 = CDbl(sekouryo1)
                    _entity.Suryo2 = 0

                    If (meisaiNum = 5) Then
                        _entity.KeihiKubun = "10000000"
                        _entity.KeijyoRitsu = 1
                        _entity.Roumu = 1
                    End If
                End If

                '備考データの設定
                _entity.Bikou1 = bikou2
                _entity.Bikou2 = bikou1


                '工事費内訳書データの追加
                _commonTemporary.Add(_entity)


                _entity.BlockNumber1 = _blockInfo(0)
                _entity.BlockNumber2 = _blockInfo(1)
                _entity.BlockNumber3 = _blockInfo(2)
                _entity.BlockNumber4 = _blockInfo(3)
                _entity.BlockNumber5 = _blockInfo(4)
                If (meisaiNum = 5) Then
                    _entity.KousyuNumber = 6
                Else
                    ' Same numbering rule as the direct rows: level 5 gives 6, and any other level
                    ' gives the deepest nonzero counter's index plus one.
                    _entity.KousyuNumber = GetKindOfConstructionNumber(_blockInfo, _lastDetailNumber)
                End If

                '工事費内訳書印刷行のインクリメント
                If (Not tani.Equals(String.Empty)) Then row += 1
            End If

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

        '仮設集計処理継続時は、Falseを返す
        Return setComplete
    End Function

    ''' <summary>
    ''' シート列インデックスを取得します。
    ''' </summary>
    ''' <param name="row">工事費内訳書データ行数</param>
    ''' <param name="columnIndex">列位置情報</param>
    ''' <returns>見出しが見つかった場合は<c>True</c>、見つからない場合は<c>False</c>を返します。</returns>
    Private Function GetSheetColumnIndex(ByRef row As Integer, ByRef columnIndex As DetailColumnIndex) As Boolean
        ' Searches from row to row 7, columns 1 to 26 (A to Z), row by row, for exact heading
        ' texts. Finding 備考 ends the search with True and leaves row on that heading row; headings
        ' met after 備考 are not recorded.
        Dim findComplete As Boolean = True

        Try
            ' When no 備考 is found, row ends one past the last row scanned, which is 8 when the
            ' scan starts at row 2, and the function returns False.
            Dim limits = New Integer() {row, 7}
            Dim colLimits = New Integer() {1, 26}


            Dim idx As Integer
            idx = colLimits(IdxMin)

            '工事費内訳書データの見出し行の項目を取得する
            Do While True
                ' The text must equal the heading exactly, for example 名称（規格） with full-width
                ' parentheses.
                Dim name As String = Me._npo.GetCellString(row, idx, False, True)
                Select Case name
                    Case "名称（規格）" '名称(規格) 列
                        columnIndex.Name = idx
                    Case "数量" '数量 列
                        columnIndex.Quantity = idx
                    Case "単位" '単位 列
                        columnIndex.Unit = idx
                    Case "単価" '単価列
                        columnIndex.UnitPrice = idx
                    Case "金額" '金額 列
                        columnIndex.Amount = idx
                    Case "備考" '備考 列
                        columnIndex.Note = idx
                        ' 備考列が現れたときは、ヘッダ見出しは終了
                        Exit Try
                End Select

                idx += 1

                If (idx > colLimits(IdxMax)) Then
                    row += 1
                    idx = 1
                    If (row > limits(IdxMax)) Then Exit Do
                End If

            Loop

            ' すべての見出し情報が取得できなかった場合
            findComplete = False

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

        Return findComplete
    End Function

    ''' <summary> 
    ''' 工事内訳データの取得します。
    ''' </summary>
    ''' <param name="constSheetStart">施工単価表のシートの開始インデックス</param>
    Private Sub GetConstructionBreakdown(constSheetStart As Integer)
        ' Rows start at 6 on every sheet. limits(IdxMax) is set from each sheet's last row when
        ' that sheet's headings are read.
        Dim limits = New Integer() {6, Nothing}
        Dim typeFlag As Boolean = False
        Dim idx As Integer
        Dim num As Integer
        Dim columnindex As ConstructinColumnIndex

        Try

            '工事費内訳書印刷行と工事費内訳書印刷設定されている場合は印刷開始行分減ずる
            idx = constSheetStart
            num = limits(IdxMin)

            ' uchiwaketiti, the block number taken from the last ＊＊＊ title, and blockNo, the item
            ' counter within that block, both live across sheets, so a block can continue on the
            ' next page.
            Dim uchiwaketiti As String = String.Empty
            Dim blockNo As Integer = 0

            ''工事内訳書シートを内訳開始位置に移動する
            Me._npo.SetWorksheet(idx)

            '構築書の表示内容種類
            '工事費内訳明細書ブロック表、施工単価表パーケージ、単価一覧表

            ''工事内訳書の種類判断
            '工事内訳書のタイトル種類の切り替え
            Do While True
                'A列に書かれている情報取得(ブロック型説明取得)
                Dim title As String = String.Empty
                ' The title is the text of columns 1 to 8 of row _ConstRow joined together. It is
                ' rebuilt on every pass and selects the layout of the current sheet: block table,
                ' 施工単価表, or anything else, which is skipped.
                For colIdx As Integer = 1 To 8 Step +1
                    title &= Me._npo.GetCellString(_ConstRow, colIdx, True, True)
                Next

                If (CommonFunctions.Substring(title, 0, 10).Equals("単価型明細ブロック表")) OrElse (CommonFunctions.Substring(title, 0, 5).Equals("特別単価表")) OrElse (CommonFunctions.Substring(title, 0, 5).Equals("コード名称")) Then

                    'ブロック表パターン
                    typeFlag = False

                    ' On row 6 of a new sheet the headings are read from row 6 alone. num ends at
                    ' 7 whether or not that succeeds: success leaves row at 6 and the increment
                    ' follows, while failure steps past row 6 through the ByRef. On failure the
                    ' columns stay 0.
                    If (num = 6) Then

                        'ブロック数表
                        limits(IdxMax) = Me._npo.LastRowNum
                        columnindex = New ConstructinColumnIndex(idx)
                        If GetConstructColumnIndex(num, columnindex) Then
                            num += 1
                        End If
                    End If

                    ' Each item takes two rows; the unit and quantity cells in the row below num
                    ' decide what kind of row num is.
                    Dim codeStr As String = Me._npo.GetCellString(num, columnindex.Standard, True, True)

                    ' No unit and no quantity below means a title row; a ＊＊＊ title starts a new
                    ' block.
                    If Me._npo.GetCellString(num + 1, columnindex.Unit, False, True).Equals(String.Empty) And
                       Me._npo.GetCellString(num + 1, columnindex.Quantity, False, True).Equals(String.Empty) Then
                        '単位および数量無しの場合(工事単価表の見出し対応)
                        If Not CommonFunctions.MatchingValues(codeStr, "合計", "単価", String.Empty, "単位") Then
                            If InStr(codeStr, "＊＊＊") > 0 Then
                                uchiwaketiti = Replace(codeStr, "＊", "")
                                uchiwaketiti = Replace(uchiwaketiti, "－", "")
                                ' Example: ＊＊＊Ｂ単－12号＊＊＊ becomes Ｂ単12号 once the ＊ and － are removed
                                ' and the text is cut after the first 号. With no 号, InStr gives 0
                                ' and the block number becomes empty. blockNo restarts at 1.
                                uchiwaketiti = Mid(uchiwaketiti, 1, InStr(uchiwaketiti, "号"))
                                blockNo = 1
                            End If
                            num = num + 1
                        Else
                            num = num + 1
                        End If

                    ElseIf Not Me._npo.GetCellString(num + 1, columnindex.Unit, False, True).Equals(String.Empty) And
                       Me._npo.GetCellString(num + 1, columnindex.Quantity, False, True).Equals(String.Empty) Then

                        ' A unit without a quantity marks a block header, which
                        ' GetConstructionHeader reads unless the row is a total or a heading.
                        If Not CommonFunctions.MatchingValues(codeStr, "合計", "単価", "単位") Then
                            ' GetConstructionHeader moves num past the header rows itself: 2 rows
                            ' for Ｂ単, 3 rows for Ｔ単 or Ｃ単, 1 row otherwise.
                            If GetConstructionHeader(idx, num, columnindex, uchiwaketiti) Then
                                'なし
                            End If
                        Else
                            num = num + 1
                        End If


                    ElseIf Me._npo.GetCellString(num + 1, columnindex.Unit, False, True).Equals(String.Empty) And
                       Not Me._npo.GetCellString(num + 1, columnindex.Quantity, False, True).Equals(String.Empty) Then
                        ' When the row below reads (〃) with no unit, only num's row is passed
                        ' over. Otherwise the two rows form a detail item: blockNo advances only
                        ' when the item was stored, while num moves two rows either way. The
                        ' branch for unit and quantity both present works the same way.
                        If Me._npo.GetCellString(num + 1, columnindex.Unit, True, False).Equals(String.Empty) And
                           Me._npo.GetCellString(num + 1, columnindex.Quantity, True, False).Equals("(〃)") Then
                            num = num + 1
                        Else
                            '内訳書は内訳書(次の行が(〃)で終了の行数)取得
                            If GetConstructionDetail(blockNo, num, columnindex, uchiwaketiti) Then
                                blockNo = blockNo + 1
                            End If
                            num = num + 2
                        End If

                    ElseIf (Not Me._npo.GetCellString(num + 1, columnindex.Unit, False, True).Equals(String.Empty) And
                            Not Me._npo.GetCellString(num + 1, columnindex.Quantity, False, True).Equals(String.Empty)) Then
                        If Me._npo.GetCellString(num + 1, columnindex.Unit, True, False).Equals(String.Empty) And
                           Me._npo.GetCellString(num + 1, columnindex.Quantity, True, False).Equals("(〃)") Then
                            num = num + 1
                        Else
                            '内訳書は内訳書(次の行が(〃)で終了の行数)取得
                            If GetConstructionDetail(blockNo, num, columnindex, uchiwaketiti) Then
                                blockNo = blockNo + 1
                            End If
                            num = num + 2
                        End If
                    Else
                        num = num + 1
                    End If

                    ' Past the last row, the next sheet is selected and reading restarts at row 6,
                    ' where the next pass reads that sheet's title and headings.
                    If num > limits(IdxMax) Then
                        idx = idx + 1
                        If idx > Me._npo.NumberOfSheets Then Exit Do
                        Me._npo.SetWorksheet(idx)
                        num = limits(IdxMin)

                    End If

                ElseIf (CommonFunctions.Substring(title, 0, 5).Equals("施工単価表")) Then

                    If (num = 6) Then

                        'ブロック数表
                        limits(IdxMax) = Me._npo.LastRowNum
                        columnindex = New ConstructinColumnIndex(idx)
                        If GetConstructColumnIndex(num, columnindex) Then
                            num += 1
                        End If
                    End If

                    ' In the 施工単価表 layout, the row num itself is tested first, and the row below
                    ' only after that.
                    Dim codeStr As String = Me._npo.GetCellString(num, columnindex.Standard, True, True)
                    Dim codeketa As Integer

                    ' codeketa sets how many leading characters are searched for a ): three when
                    ' the trimmed code is longer than two characters. In the skip test,
                    ' IsNumeric's Boolean (True is -1) is bitwise And-ed with InStr's position, so
                    ' the result is positive only when the first character is a digit and a )
                    ' occurs; 1) 注記 and 12) 注記 are both skipped.
                    If Len(codeStr.Trim) > 2 Then
                        codeketa = 3

                    Else
                        codeketa = 2

                    End If

                    '空行またはSタイプ行または備考行の場合は飛ばす
                    If codeStr.Equals(String.Empty) OrElse (IsNumeric(codeStr.Substring(0, 1)) And InStr(CommonFunctions.Substring(codeStr, 0, codeketa), ")")) > 0 Then
                        num = num + 1
                    ElseIf Me._npo.GetCellString(num, columnindex.Unit, False, True).Equals(String.Empty) And
                        Me._npo.GetCellString(num, columnindex.Quantity, False, True).Equals(String.Empty) Then

                        If CommonFunctions.MatchingValues(codeStr, "合計", "単価", String.Empty, "単位") Then
                            num = num + 1
                        Else
                            ' A ＊＊＊ title sets the block as in the block-table layout and skips
                            ' two rows. Any other row without a unit or quantity is read as a
                            ' detail unless an SP header is active; a stored detail moves two
                            ' rows, and anything else moves one.
                            If InStr(codeStr, "＊＊＊") > 0 Then
                                uchiwaketiti = Replace(codeStr, "＊", "")
                                uchiwaketiti = Replace(uchiwaketiti, "－", "")
                                uchiwaketiti = Mid(uchiwaketiti, 1, InStr(uchiwaketiti, "号"))
                                blockNo = 1
                                num = num + 2
                            Else
                                If typeFlag = False AndAlso GetConstructionDetail1(blockNo, num, columnindex, uchiwaketiti) Then
                                    blockNo = blockNo + 1
                                    num = num + 2
                                Else
                                    num = num + 1
                                End If
                            End If
                        End If


                    ElseIf Not Me._npo.GetCellString(num, columnindex.Unit, False, True).Equals(String.Empty) And
                        Me._npo.GetCellString(num, columnindex.Quantity, False, True).Equals(String.Empty) Then
                        ' A header whose code contains SP turns typeFlag on, skips six rows, and
                        ' makes detail rows be ignored until the next ordinary header clears the
                        ' flag.
                        If InStr(codeStr, "SP") > 0 Then
                            typeFlag = True
                            num = num + 6
                        Else
                            If Not CommonFunctions.MatchingValues(codeStr, "合計", "単価", "単位") Then
                                typeFlag = False
                                ' GetConstructionHeader1 takes idx and num by reference and may
                                ' move on to the next sheet, so both can change here.
                                If GetConstructionHeader1(idx, num, columnindex, uchiwaketiti) Then
                                    'なし
                                End If
                            Else
                                num = num + 1
                            End If
                        End If
                    ElseIf (Me._npo.GetCellString(num + 1, columnindex.Unit, False, True).Equals(String.Empty) And
                            Not Me._npo.GetCellString(num + 1, columnindex.Quantity, False, True).Equals(String.Empty)) Then
                        If typeFlag = False AndAlso GetConstructionDetail1(blockNo, num, columnindex, uchiwaketiti) Then
                            blockNo = blockNo + 1
                            num = num + 2
                        Else
                            num = num + 1
                        End If
                    ElseIf (Not Me._npo.GetCellString(num + 1, columnindex.Unit, False, True).Equals(String.Empty) And
                        Not Me._npo.GetCellString(num + 1, columnindex.Quantity, False, True).Equals(String.Empty)) Then

                        If typeFlag = False AndAlso GetConstructionDetail1(blockNo, num, columnindex, uchiwaketiti) Then
                            blockNo = blockNo + 1
                            num = num + 2
                        Else
                            num = num + 1
                        End If
                    Else
                        num = num + 1
                    End If

                    ' When num stops exactly on the last row, a ＊＊＊ title in the row after it is
                    ' taken as the current block and num steps past it, which sends the loop to
                    ' the next sheet carrying that block number.
                    If num = limits(IdxMax) Then
                        If InStr(Me._npo.GetCellString(num + 1, columnindex.Standard, True, True), "＊＊＊") > 0 Then
                            uchiwaketiti = Replace(Me._npo.GetCellString(num + 1, columnindex.Standard, True, True), "＊", "")
                            uchiwaketiti = Replace(uchiwaketiti, "－", "")
                            uchiwaketiti = Mid(uchiwaketiti, 1, InStr(uchiwaketiti, "号"))
                            num = num + 1
                        End If
                    End If


                    If num > limits(IdxMax) Then
                        idx = idx + 1
                        If idx > Me._npo.NumberOfSheets Then Exit Do
                        Me._npo.SetWorksheet(idx)
                        num = limits(IdxMin)
                    End If

                Else
                    ' A sheet whose title matches neither layout is passed over, so reading goes
                    ' on through later sheets up to the last one.
                    idx = idx + 1
                    If idx > Me._npo.NumberOfSheets Then Exit Do
                    Me._npo.SetWorksheet(idx)
                    num = limits(IdxMin)
                End If
            Loop

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 工事費内訳列のインデックスを取得します。
    ''' </summary>
    ''' <param name="row">工事費内訳データ行数</param>
    ''' <param name="columnindex">列位置情報</param>
    ''' <returns>見出しが見つかった場合は<c>True</c>、見つからない場合は<c>False</c>を返します。</returns>
    Private Function GetConstructColumnIndex(ByRef row As Integer, ByRef columnindex As ConstructinColumnIndex) As Boolean
        ' Same search as GetSheetColumnIndex, but over rows row to 6; it adds the コード column and
        ' accepts 名称 on its own for the name column. Starting from row 6, only that row is
        ' searched.
        Dim findComplete As Boolean = True

        Try
            Dim limits = New Integer() {row, 6}
            Dim colLimits = New Integer() {1, 26}


            Dim idx As Integer
            idx = colLimits(IdxMin)

            '工事費内訳書データの見出し行の項目を取得する
            Do While True
                Dim name As String = Me._npo.GetCellString(row, idx, False, True)
                Select Case name
                    Case "コード" 'コード列
                        columnindex.Code = idx
                    Case "名称（規格）", "名称" '名称(規格) 列
                        columnindex.Standard = idx
                    Case "数量" '数量 列
                        columnindex.Quantity = idx
                    Case "単位" '単位 列
                        columnindex.Unit = idx
                    Case "単価" '単価列
                        columnindex.UnitPrice = idx
                    Case "金額" '金額 列
                        columnindex.Amount = idx
                    Case "備考" '備考 列
                        columnindex.Note = idx
                        ' 備考列が現れたときは、ヘッダ見出しは終了
                        Exit Try
                End Select

                idx += 1

                If (idx > colLimits(IdxMax)) Then
                    row += 1
                    idx = 1
                    If (row > limits(IdxMax)) Then Exit Do
                End If

            Loop

            ' すべての見出し情報が取得できなかった場合
            findComplete = False

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

        Return findComplete
    End Function

    ''' <summary> 
    ''' 工事内訳ヘッダの取得します。
    ''' </summary>
    ''' <param name="sheet">工事費内訳書のシートの開始インデックス</param>
    ''' <param name="row">工事費内訳書データ行数</param>
    ''' <param name="columnindex">列位置情報</param>
    ''' <param name="UchiwakeNumber">内訳番号</param>
    Private Function GetConstructionHeader(sheet As Integer, ByRef row As Integer, columnindex As ConstructinColumnIndex, UchiwakeNumber As String) As Boolean
        ' Returns True on every path. Which rows are read depends on the first two characters of
        ' UchiwakeNumber.
        Dim setComplete As Boolean = True
        Try
            Dim Entity As KoujiSekoUchiwakeEntity
            Dim Value As String = String.Empty

            'データ取り出し
            Entity = New KoujiSekoUchiwakeEntity()
            Entity.KoujiNumber = Hent.KoujiNumber
            Entity.WorkKubun = Hent.WorkKubun
            Entity.TypeNumber = Hent.TypeNumber
            Entity.KoujiNumber = Hent.KoujiNumber
            ' The entity is added before the prefix is tested, so even a header passed over by
            ' Case Else leaves an entry carrying only the Hent fields and UchiwakeNumber.
            _constHeader.Add(Entity)

            'Uchiwake No
            Entity.UchiwakeNumber = UchiwakeNumber

            ' The first two characters of the last ＊＊＊ heading choose the layout. A header before
            ' any heading, or of another block, is passed over by one row.
            Dim strName1 As String = CommonFunctions.Substring(UchiwakeNumber, 0, 2)
            Select Case strName1
                Case "Ｂ単"
                    '名称取得
                    Value = Me._npo.GetCellString(row, columnindex.Standard, True, False)
                    Entity.Meisyo = Value
                    '規格取得
                    Value = Me._npo.GetCellString(row + 1, columnindex.Standard, True, False)
                    Entity.Kikaku = Value
                    '単位取得
                    Value = Me._npo.GetCellString(row + 1, columnindex.Unit, True, False)
                    Entity.TaniName = Value
                    '数量取得
                    Dim SuuryouValue As String
                    ' The quantity comes from the Amount column of the second row with the unit
                    ' text removed: 10m with unit m gives 10. Anything non-numeric after the
                    ' removal, including an empty cell, counts as 1.
                    SuuryouValue = Me._npo.GetCellString(row + 1, columnindex.Amount, True, False)
                    SuuryouValue = Replace(SuuryouValue, Entity.TaniName, "")
                    If IsNumeric(SuuryouValue) Then
                        Entity.Suryo = CDbl(SuuryouValue)
                    Else
                        Entity.Suryo = 1
                    End If
                    '備考取得
                    Value = Me._npo.GetCellString(row, columnindex.Note, True, False)
                    Entity.Bikou = Value
                    ' A Ｂ単 header occupies the name row and the spec row, so two rows are
                    ' consumed.
                    row = row + 2
                ' Here the name is one row lower than for Ｂ単 and the spec two rows lower, while
                ' the unit and quantity sit beside the name; three rows are consumed.
                Case "Ｔ単", "Ｃ単"
                    '名称取得
                    Value = Me._npo.GetCellString(row + 1, columnindex.Standard, True, False)
                    Entity.Meisyo = Value
                    '規格取得
                    Value = Me._npo.GetCellString(row + 2, columnindex.Standard, True, False)
                    Entity.Kikaku = Value
                    '単位取得
                    Value = Me._npo.GetCellString(row + 1, columnindex.Unit, True, False)
                    Entity.TaniName = Value
                    '数量取得
                    Dim SuuryouValue As String
                    SuuryouValue = Me._npo.GetCellString(row + 1, columnindex.Amount, True, False)
                    SuuryouValue = Replace(SuuryouValue, Entity.TaniName, "")
                    '拾う対象は「特」小計が値に入っているため対応しない
                    If IsNumeric(SuuryouValue) Then
                        Entity.Suryo = CDbl(SuuryouValue)
                    Else
                        Entity.Suryo = 1
                    End If
                    '備考取得()
                    Value = Me._npo.GetCellString(row, columnindex.Note, True, False)
                    Entity.Bikou = Value
                    row = row + 3
                Case Else
                    row = row + 1
            End Select

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

        Return setComplete
    End Function

    ''' <summary>
    ''' Reads a header in the 施工単価表 layout: unit, quantity and note on the header row, then name,
    ''' spec and summary on the rows below. When these run past the sheet's last row, or the name is
    ''' empty, the rest is read from the top of the next sheet.
    ''' </summary>
    Private Function GetConstructionHeader1(ByRef sheet As Integer, ByRef row As Integer, columnindex As ConstructinColumnIndex, UchiwakeNumber As String) As Boolean
        Dim setComplete As Boolean = True
        Dim Entity As KoujiSekoUchiwakeEntity
        Dim Value As String = String.Empty
        Dim limits = New Integer() {row, 6}
        Dim sheetChange As Boolean = False
        Dim gyoCount As Integer = 0

        ' Last row of the sheet that is current on entry; only limits(IdxMax) is used.
        limits(IdxMax) = Me._npo.LastRowNum

        Try
            'データ取り出し
            Entity = New KoujiSekoUchiwakeEntity()
            Entity.KoujiNumber = Hent.KoujiNumber
            Entity.WorkKubun = Hent.WorkKubun
            Entity.TypeNumber = Hent.TypeNumber
            Entity.KoujiNumber = Hent.KoujiNumber
            _constHeader.Add(Entity)

            'Uchiwake No
            Entity.UchiwakeNumber = UchiwakeNumber

            Dim strName1 As String = CommonFunctions.Substring(UchiwakeNumber, 0, 2)
            Select Case strName1
                Case "Ｓ単"
                    '単位取得
                    Value = Me._npo.GetCellString(row, columnindex.Unit, True, False)
                    Entity.TaniName = Value
                    '数量取得
                    Dim SuuryouValue As String
                    ' The quantity is in the column to the right of the unit price column, with
                    ' the unit text removed; non-numeric text counts as 1.
                    SuuryouValue = Me._npo.GetCellString(row, columnindex.UnitPrice + 1, True, False)
                    SuuryouValue = Replace(SuuryouValue, Entity.TaniName, "")
                    If IsNumeric(SuuryouValue) Then
                        Entity.Suryo = CDbl(SuuryouValue)
                    Else
                        Entity.Suryo = 1
                    End If
                    '備考取得
                    Value = Me._npo.GetCellString(row, columnindex.Note, True, False)
                    Entity.Bikou = Value

                    ' gyoCount records how far the header got before the sheet ran out: 1 when the
                    ' name row is past the end or empty, 2 when only the name fit, and 3 when the
                    ' name and spec fit.
                    If (row + 1) > limits(IdxMax) Then
                        sheetChange = True
                        gyoCount = 1
                    Else

                        '名称取得
                        Value = Me._npo.GetCellString(row + 1, columnindex.Standard, True, False)
                        Entity.Meisyo = Value

                        If (Value.Equals(String.Empty)) Then
                            sheetChange = True
                            gyoCount = 1
                        ElseIf (row + 2) > limits(IdxMax) Then
                            sheetChange = True
                            gyoCount = 2
                        Else

                            '規格取得
                            Value = Me._npo.GetCellString(row + 2, columnindex.Standard, True, False)
                            Entity.Kikaku = Value

                            gyoCount = 2

                            If (row + 3) > limits(IdxMax) Then
                                sheetChange = True
                                gyoCount = 3
                            Else

                                Value = Me._npo.GetCellString(row + 3, columnindex.Standard, True, False)
                                ' A summary of at least two characters that does not start with 1)
                                ' is kept as Tekiyo; anything else is not stored.
                                If Len(Value) > 1 Then

                                    If Not (Value.Substring(0, 2).Equals("1)")) Then
                                        Entity.Tekiyo = Value
                                        gyoCount = 2
                                    Else
                                        gyoCount = 3
                                    End If
                                Else
                                    gyoCount = 3
                                End If
                            End If
                        End If
                    End If

                    ' On a page break, the next sheet's headings are read from row 6, which moves
                    ' row to 7; a nonempty name cell there raises gyoCount by one and moves row to
                    ' 8. Example: a sheet that ends after the name (2) with text in row 7 gives 3,
                    ' and only the summary is read, from row 8.
                    If sheetChange Then
                        sheet = sheet + 1
                        If sheet > Me._npo.NumberOfSheets Then
                            ' Past the last sheet, sheet is left one beyond the sheet count, row
                            ' is unchanged, and the header keeps what was already read.
                            Exit Try
                        Else
                            Me._npo.SetWorksheet(sheet)
                            limits(IdxMax) = Me._npo.LastRowNum
                            row = 6
                            columnindex = New ConstructinColumnIndex(sheet)

                            If GetConstructColumnIndex(row, columnindex) Then
                                row += 1
                                If (Not Me._npo.GetCellString(row, columnindex.Standard, True, False).Equals(String.Empty)) Then
                                    gyoCount += 1
                                    row += 1
                                End If
                            End If

                            Select Case gyoCount
                                Case 1
                                    '名称取得
                                    Value = Me._npo.GetCellString(row, columnindex.Standard, True, False)
                                    Entity.Meisyo = Value
                                    '規格取得
                                    Value = Me._npo.GetCellString(row + 1, columnindex.Standard, True, False)
                                    Entity.Kikaku = Value
                                    '摘要取得
                                    Value = Me._npo.GetCellString(row + 2, columnindex.Standard, True, False)
                                    If Len(Value) > 1 Then
                                        If Not (Value.Substring(0, 2).Equals("1)")) Then
                                            Entity.Tekiyo = Value
                                        End If
                                    End If
                                Case 2
                                    '名称取得
                                    Value = Me._npo.GetCellString(row, columnindex.Standard, True, False)
                                    Entity.Meisyo = Value
                                    '規格取得
                                    Value = Me._npo.GetCellString(row + 1, columnindex.Standard, True, False)
                                    Entity.Kikaku = Value
                                    '摘要取得
                                    Value = Me._npo.GetCellString(row + 2, columnindex.Standard, True, False)
                                    If Len(Value) > 1 Then
                                        If Not (Value.Substring(0, 2).Equals("1)")) Then
                                            Entity.Tekiyo = Value
                                        End If
                                    End If

                                Case 3
                                    '摘要取得
                                    Value = Me._npo.GetCellString(row, columnindex.Standard, True, False)
                                    If Len(Value) > 1 Then
                                        If Not (Value.Substring(0, 2).Equals("1)")) Then
                                            Entity.Tekiyo = Value

                                        End If
                                    End If
                                ' Reached only from gyoCount 3 plus one: the line above row is
                                ' appended to any summary already held.
                                Case 4
                                    '摘要取得
                                    Value = Me._npo.GetCellString(row - 1, columnindex.Standard, True, False)
                                    Entity.Tekiyo = Entity.Tekiyo & Value

                            End Select
                            gyoCount = 0
                        End If
                    Else
                        ' Without a page break gyoCount is cleared, so the step below is five
                        ' rows: a header at row 20 hands back row 25.
                        gyoCount = 0
                    End If
                    ' After a page break gyoCount is already 0; a row of 7 is left as it is, and a
                    ' row of 8 becomes 13.
                    If row <> 7 OrElse Not sheetChange Then
                        row = row + (6 + gyoCount - 1)
                    End If

                Case Else
                    ' A header before any heading, or of another block, is passed over with the
                    ' rows a Ｓ単 header takes.
                    row = row + 5
            End Select


        Catch ex As Exception
            Logger.WriteError(ex)
        End Try

        Return setComplete
    End Function


    ''' <summary> 
    ''' 工事内訳データの取得します。
    ''' </summary>
    ''' <param name="number">見出し番号</param>
    ''' <param name="row">工事費内訳書データ行数</param>
    ''' <param name="columnindex">列位置情報</param>
    ''' <param name="UchiwakeNumber">内訳番号</param>
    Private Function GetConstructionDetail(number As Integer, row As Integer, columnindex As ConstructinColumnIndex, UchiwakeNumber As String) As Boolean
        ' Builds one detail item from two rows: the name on row, and the spec, unit and quantity
        ' on row + 1. row is passed by value, so the caller moves on itself; a failure returns
        ' False and the item is not stored.
        Dim setComplete As Boolean = True
        Try
            Dim Entity As KoujiSekouUchiwakeDEntity
            Dim Value As String = String.Empty
            Dim tekiyo As String = String.Empty
            Dim key As String = String.Empty


            'データ取り出し
            Entity = New KoujiSekouUchiwakeDEntity()
            Entity.WorkKubun = Hent.WorkKubun
            Entity.TypeNumber = Hent.TypeNumber
            Entity.KoujiNumber = Hent.KoujiNumber
            Entity.UchiwakeNumber = UchiwakeNumber
            '工事内訳行数取得
            Entity.MeisaiGyoNumber = number


            ' The text one column to the left of the name is kept as the Bikou1 used for
            ' automatically numbered items.
            tekiyo = Me._npo.GetCellString(row, (columnindex.Standard - 1), True, False)

            '名称取得
            Value = Me._npo.GetCellString(row, columnindex.Standard, True, False)
            Entity.Meisyo = Value

            '規格取得
            Value = Me._npo.GetCellString(row + 1, columnindex.Standard, True, False)
            Entity.Kikaku = Value

            '単位取得
            Value = Me._npo.GetCellString(row + 1, columnindex.Unit, True, False)
            ' No unit means a rate: the unit becomes ％ and the quantity is multiplied by 100, so
            ' 0.05 is stored as 5. CDbl throws on an empty or non-numeric quantity, which ends the
            ' method before the item is added.
            If Value.Equals(String.Empty) Then
                Entity.TaniName = "％"
                Value = Me._npo.GetCellString(row + 1, columnindex.Quantity, True, False)
                Entity.Suryo = CDbl(Value) * 100
            Else
                Entity.TaniName = Value
                Value = Me._npo.GetCellString(row + 1, columnindex.Quantity, True, False)
                Entity.Suryo = CDbl(Value)
            End If
            ' The item is added before its notes are filled, so the search below also finds this
            ' item at the end of the list.
            _constDetail.Add(Entity)

            ' 数量の取得
            '#6520 2019/12/9 ％が付いている場合は除去する処理を外す

            '備考1　備考付き行で、Ｓタイプデータの場合、前行数量計算の係数を設定する
            Entity.Bikou1 = Me._npo.GetCellString(row, columnindex.Note, True, False)

            ' A note containing both [ and ] is dropped. Otherwise, when the second row's note
            ' starts with Ｓ単, the first row's code column becomes Bikou1.
            If InStr(Entity.Bikou1, "[") > 0 And InStr(Entity.Bikou1, "]") > 0 Then
                Entity.Bikou1 = String.Empty

            ElseIf Me._npo.GetCellString(row + 1, columnindex.Note, True, True).StartsWith("Ｓ単") Then
                '２行目の単価識別子(Ｓ単)の場合のみ
                Entity.Bikou1 = Me._npo.GetCellString(row, columnindex.Code, True, False)
            End If

            '備考2　備考付き行で、Ｓタイプデータの場合、行幅数量計算の係数を設定する
            Entity.Bikou2 = Me._npo.GetCellString(row + 1, columnindex.Note, True, True)
            ' With no second-row note, the first stored item in list order with the same name,
            ' spec and summary is used as a reference. When no earlier item matches, the loop
            ' reaches this item itself, whose Bikou2 is still empty, and an automatic number
            ' follows.
            If Entity.Bikou2.Equals(String.Empty) Then
                Dim tmpuchiwakeNumber As String = String.Empty
                Dim tmpBikou1 As String = String.Empty
                Dim tmpBikou2 As String = String.Empty
                Dim tmpBikou3 As String = String.Empty
                Dim tmpKey1 As String = String.Empty


                For i As Integer = 0 To _constDetail.Count - 1 Step +1
                    tmpKey1 = _constDetail(i).Meisyo & _constDetail(i).Kikaku & _constDetail(i).Tekiyo
                    If (Entity.Meisyo & Entity.Kikaku & Entity.Tekiyo).Equals(tmpKey1) Then
                        ' A match whose Bikou2 equals this item's block number stops the search
                        ' without copying anything, which also leads to a new automatic number.
                        If _constDetail(i).Bikou2.Equals(Entity.UchiwakeNumber) Then
                            '現行値の参照データが現行情報の場合は抜け対象データ
                            Exit For
                        End If
                        ' Bikou1 to Bikou3 of the match are copied together, so identical items in
                        ' different blocks share one reference: the first gets Ｓ単(1)号, and later
                        ' identical items receive the same three notes.
                        tmpuchiwakeNumber = _constDetail(i).Bikou1
                        tmpBikou1 = _constDetail(i).Bikou2
                        tmpBikou2 = _constDetail(i).Bikou3

                        Exit For
                    End If
                Next
                If tmpBikou1.Equals(String.Empty) Then
                    ' _autoNumber is never reset in this class. Automatic numbers therefore run on
                    ' across blocks and across Read calls on the instance: "Ｓ単(1)号", "Ｓ単(2)号", and
                    ' so on.
                    _autoNumber += 1
                    Entity.Bikou1 = tekiyo
                    Entity.Bikou2 = "Ｓ単(" & _autoNumber.ToString & ")号"
                    Entity.Bikou3 = "※自動割振"
                Else
                    Entity.Bikou1 = tmpuchiwakeNumber
                    Entity.Bikou2 = tmpBikou1
                    Entity.Bikou3 = tmpBikou2

                End If
            End If


        Catch ex As Exception
            Logger.WriteError(ex)
            ' A failure returns False, so GetConstructionBreakdown does not advance blockNo; the
            ' two rows are still passed over.
            setComplete = False

        End Try

        Return setComplete
    End Function
    ''' <summary>
    ''' Detail reader for the 施工単価表 layout. It has the same two-row shape and ％ rule as
    ''' GetConstructionDetail, but an empty quantity stores 0 instead of failing, and no notes or
    ''' reference numbers are set.
    ''' </summary>
    Private Function GetConstructionDetail1(number As Integer, row As Integer, columnindex As ConstructinColumnIndex, UchiwakeNumber As String) As Boolean
        Dim setComplete As Boolean = True
        Try
            Dim Entity As KoujiSekouUchiwakeDEntity
            Dim Value As String = String.Empty

            'データ取り出し
            Entity = New KoujiSekouUchiwakeDEntity()
            Entity.WorkKubun = Hent.WorkKubun
            Entity.TypeNumber = Hent.TypeNumber
            Entity.KoujiNumber = Hent.KoujiNumber
            Entity.UchiwakeNumber = UchiwakeNumber
            '工事内訳行数取得
            Entity.MeisaiGyoNumber = number


            '名称取得
            Value = Me._npo.GetCellString(row, columnindex.Standard, True, False)
            Entity.Meisyo = Value

            '規格取得
            Value = Me._npo.GetCellString(row + 1, columnindex.Standard, True, False)
            Entity.Kikaku = Value

            '単位取得
            Value = Me._npo.GetCellString(row + 1, columnindex.Unit, True, False)
            If Value.Equals(String.Empty) Then
                Entity.TaniName = "％"
                If Me._npo.GetCellString(row + 1, columnindex.Quantity, True, False).Equals(String.Empty) Then
                    Entity.Suryo = 0
                Else
                    Value = Me._npo.GetCellString(row + 1, columnindex.Quantity, True, False)
                    Entity.Suryo = CDbl(Value) * 100
                End If
            Else
                Entity.TaniName = Value
                If Me._npo.GetCellString(row + 1, columnindex.Quantity, True, False).Equals(String.Empty) Then
                    Entity.Suryo = 0
                Else
                    Value = Me._npo.GetCellString(row + 1, columnindex.Quantity, True, False)
                    Entity.Suryo = CDbl(Value)
                End If
            End If
            _constDetail.Add(Entity)

        Catch ex As Exception
            Logger.WriteError(ex)
            setComplete = False
        End Try

        Return setComplete
    End Function

#End Region

#Region "単価一覧表データの取得(特殊)(看板,植樹対応)"
    ''' <summary> 
    ''' 単価一覧表ヘッダ情報の取得します。
    ''' </summary>
    ''' <param name="unitPriceSheetStart">単価一覧表のシートの開始インデックス</param>
    Private Sub GetUnitPriceList(unitPriceSheetStart As Integer)
        ' Reads the estimate unit price sheets with the same row loop as the breakdown: headings
        ' on row 6, data from row 7, and the title taken from columns 1 to 8 of _ConstRow.
        ' Exceptions in this loop are caught without a log entry, and rows already stored stay in
        ' _unitList.
        Dim limits = New Integer() {6, Nothing}
        Dim idx As Integer
        Dim num As Integer
        Dim number As Integer
        Dim columnindex As PriceListColumnIndex

        Try

            '単価一覧表の開始行と終了行を取得する
            idx = unitPriceSheetStart
            ' Every sheet starts at row 6.
            num = limits(IdxMin)

            '工事費内訳書印刷行と工事費内訳書印刷設定されている場合は印刷開始行分減ずる
            number = 1

            ''工事内訳書シートを開く
            Me._npo.SetWorksheet(idx)

            '単価一覧表タイプ判断
            Do While True

                'A列に書かれている情報取得(ブロック型説明取得)
                Dim title As String = String.Empty
                For colIdx As Integer = 1 To 8 Step +1
                    title &= Me._npo.GetCellString(_ConstRow, colIdx, True, True)
                Next

                If (CommonFunctions.Substring(title, 0, 5).Equals("見積単価等")) Then
                    ' The headings are read once per sheet, while num is still 6.
                    If (num = 6) Then

                        '単価一覧表行数表
                        limits(IdxMax) = Me._npo.LastRowNum
                        columnindex = New PriceListColumnIndex(idx)
                        If GetProceListColumnIndex(num, columnindex) Then
                            num += 1
                        End If
                    End If

                    ' number counts stored rows across all sheets and becomes the F code; rows
                    ' that are empty or fail do not use a number.
                    If GetPriceListData(number, idx, num, columnindex) Then

                        'データがある場合は、単価一覧行数カウントを増やす
                        number += 1

                    End If
                    'ブロック表パターン
                    If num > limits(IdxMax) Then
                        idx = idx + 1
                        If idx > Me._npo.NumberOfSheets Then Exit Do
                        Me._npo.SetWorksheet(idx)
                        num = limits(IdxMin)
                    End If
                    '単価パッケージパターン
                Else
                    idx = idx + 1
                    If idx > Me._npo.NumberOfSheets Then Exit Do
                    Me._npo.SetWorksheet(idx)
                    num = limits(IdxMin)
                End If
            Loop

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 単価一覧表の列のインデックスを調べます。
    ''' </summary>
    ''' <param name="row">検査対象とする見出し行数</param>
    ''' <param name="columnIndex">列位置情報</param>
    ''' <returns>見出しが見つかった場合は<c>True</c>、見つからない場合は<c>False</c>を返します。</returns>
    Private Function GetProceListColumnIndex(ByRef row As Integer, ByRef columnIndex As PriceListColumnIndex) As Boolean
        ' Like GetConstructColumnIndex over rows row to 6, except that the name column is found
        ' only under the full heading 名称（規格）.
        Dim findComplete As Boolean = True

        Try
            Dim limits = New Integer() {row, 6}
            Dim colLimits = New Integer() {1, 26}


            Dim idx As Integer
            idx = colLimits(IdxMin)

            'すべての行を検索
            Do While True
                Dim name As String = Me._npo.GetCellString(row, idx, False, True)
                Select Case name
                    Case "コード" 'コード列
                        columnIndex.Code = idx
                    Case "名称（規格）" '名称(規格) 列
                        columnIndex.Standard = idx
                    Case "数量" '数量 列
                        columnIndex.Quantity = idx
                    Case "単位" '単位 列
                        columnIndex.Unit = idx
                    Case "単価" '単価列
                        columnIndex.UnitPrice = idx
                    Case "金額" '金額 列
                        columnIndex.Amount = idx
                    Case "備考" '備考 列
                        columnIndex.Note = idx

                        ' 備考列が現れたときは、ヘッダ見出しは終了
                        Exit Try
                End Select

                idx += 1

                If (idx > colLimits(IdxMax)) Then
                    row += 1
                    idx = 1
                    If (row > limits(IdxMax)) Then Exit Do
                End If
            Loop

            ' すべての見出し情報が取得できなかった場合
            findComplete = False
        Catch ex As Exception
            Logger.WriteError(ex)
        End Try


        Return findComplete
    End Function

    ''' <summary>
    ''' 単価一覧表行情報を取得します。
    ''' </summary>
    ''' <param name="number">見積書行数</param>
    ''' <param name="sheet">工事費内訳書印刷シート</param>
    ''' <param name="row">工事費内訳印刷行数</param>
    ''' <param name="columnindex">列位置情報</param>
    ''' <returns>単価一覧表が取得できた場合は<c>True</c>、取得できない場合は<c>False</c>を返します。</returns>
    Private Function GetPriceListData(ByRef number As Integer, sheet As Integer, ByRef row As Integer, columnindex As PriceListColumnIndex) As Boolean
        ' Returns True only when a pair of rows was stored. An empty name cell consumes one row,
        ' and a stored or failed item consumes two.
        Dim setComplete As Boolean = False

        Try
            Dim Entity As KoujiTankaIchiranEntity
            Dim Value As String = String.Empty

            Value = Me._npo.GetCellString(row, columnindex.Standard, True, False)
            If Value = String.Empty Then
                row = row + 1
                Exit Try
            End If

            'データ取り出し
            Entity = New KoujiTankaIchiranEntity()
            Entity.WorkKubun = Hent.WorkKubun
            Entity.TypeNumber = Hent.TypeNumber
            Entity.KoujiNumber = Hent.KoujiNumber


            ''単価コード
            Dim TankanumberData As String = "F" & Format(number, "0000")
            ' The code is F followed by number padded to four digits: 7 gives F0007, and 12345
            ' gives F12345.
            Entity.TankaCode = TankanumberData

            ''名称
            '名称取得
            Value = Me._npo.GetCellString(row, columnindex.Standard, True, False)
            Entity.Meisyo = Value

            '規格1取得
            Value = Me._npo.GetCellString(row + 1, columnindex.Standard, True, False)
            Entity.Kikaku1 = Value

            ''単位
            Value = Me._npo.GetCellString(row + 1, columnindex.Unit, True, False)
            Entity.TaniName = Value

            ''単価
            '#6044  2019/11/12 修正依頼の不具合対応 Start
            Value = Me._npo.GetCellString(row + 1, columnindex.UnitPrice, True, False)
            ' An empty price is stored as 0. Non-numeric text makes CDbl throw, and the handler
            ' then skips the pair without adding it.
            If (Value.Equals(String.Empty)) Then
                Entity.Tanka = 0
            Else
                Entity.Tanka = CDbl(Value)
            End If
            '#6044  2019/11/12 修正依頼の不具合対応 End
            '工事内訳行数取得
            _unitList.Add(Entity)

            row = row + 2

            setComplete = True

        Catch ex As Exception
            Logger.WriteError(ex)
            row = row + 2
        End Try

        Return setComplete
    End Function

#End Region

#Region "共通処理"
    ''' <summary>
    ''' 工事種別の取得
    ''' </summary>
    ''' <param name="value">機種（名称）</param>
    ''' <returns>工事種別番号</returns>
    Private Function GetKindOfConstructionCode(value As String) As String
        ' Looks up the construction type by name in the local master at search level 2. Returns
        ' division_number from the first row, or an empty string when no row comes back.
        Dim number As String = String.Empty
        Dim searchLevel As Integer = 2
        Dim entity As New PdfImportEntity
        Dim result As DataTable = Nothing

        entity.EstimateDivision = Me._estimateDivision
        entity.TypeNumber = Me._estimateDivision
        ' Names beginning with 開削工事 are shortened to 開削 before the lookup.
        If CommonFunctions.Substring(value, 0, 4).Equals("開削工事") Then
            value = "開削"
        End If
        entity.KindOfConstructionName = value

        Using dfo = New PdfImportDataOperator("local")
            Try
                result = dfo.GetKindOfConstructionMasterData(entity, searchLevel)
            Catch ex As Exception
                ' Lookup errors are rethrown to the caller; GetBasicInformation's handler then
                ' logs them and stops reading keys.
                Throw ex
            End Try
        End Using

        '工事費IDの取得
        If (result IsNot Nothing) AndAlso (result.Rows.Count > 0) Then
            number = result.Rows(0)("division_number").ToString
        End If
        result.Dispose()
        result = Nothing

        Return number
    End Function


    ''' <summary>
    ''' 工種番号を返します。
    ''' </summary>
    ''' <param name="blockInfo">ブロックデータ</param>
    ''' <param name="lastDetailNumber">返却工種番号</param>
    ''' <returns>工種番号</returns>
    Private Function GetKindOfConstructionNumber(blockInfo() As Integer, lastDetailNumber As Integer) As Integer
        ' When lastDetailNumber is 0, returns one more than the index of the deepest nonzero
        ' counter: (2,1,0,0,0) gives 2, (1,0,0,0,3) gives 5, and all zeros give 0. Any other
        ' lastDetailNumber gives 6.
        Dim result As Integer = 0

        Try
            If (lastDetailNumber = 0) Then

                Dim max As Integer = blockInfo.GetUpperBound(0)
                Dim min As Integer = blockInfo.GetLowerBound(0)

                For i As Integer = max To min Step -1
                    If (blockInfo(i) > 0) Then
                        result = i + 1
                        Exit For
                    End If
                Next
            Else
                result = 6
            End If

        Catch ex As Exception
            Logger.WriteError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Turns the padded era year and month from the cover, such as XX05年04月, into the effective
    ''' date, the publication date and the three year fields by walking the effective-date master.
    ''' </summary>
    Private Sub GetEffectiveDate(condition As String, ByRef effectiveDate As String, ByRef publicationsDate As String, ByRef productivityYears As Integer,
                                 ByRef costsYears As Integer, ByRef machineYears As Integer)
        Dim entity As New UnitCostEffectiveDateEntity
        Dim masterDataTable As DataTable = Nothing

        entity.JapanesePublicationDate = condition

        Using osdat As New UnitCostEffectiveDateMasterDataOperator("local")
            Try
                ' All master rows are fetched, and filtering happens in the loop. A fetch error is
                ' logged, and the outputs then keep the values they came in with.
                masterDataTable = osdat.GetUnitCostEffectiveDateMasterData(0, "", "", "")
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Using

        If masterDataTable IsNot Nothing AndAlso masterDataTable.Rows.Count > 0 Then

            For i As Integer = 0 To (masterDataTable.Rows.Count - 1) Step +1
                Dim jpCulture As New CultureInfo("ja-JP", True)
                jpCulture.DateTimeFormat.Calendar = New JapaneseCalendar()
                Dim tmpBaseDate As Date = CDate(masterDataTable.Rows(i)("anno_domini_date"))  '西暦日付取得
                Dim JapaneseDate As String = tmpBaseDate.ToString("ggyy年MM月", jpCulture)  '和暦取得
                ' The condition, with 元年 read as 01年 and 01日 appended, is converted with CDate.
                ' Text it cannot convert throws out of this method and ends GetBasicInformation
                ' through that method's handler.
                Dim tmpEffectiveDate As Date = CDate(Replace(condition, "元年", "01年") & "01日")  '西暦日付編集
                Dim tmpMonth As Integer = Month(tmpBaseDate)  '月取得
                ' Rows are taken in the order the table returns them. The first row dated after
                ' the condition ends the walk, so the outputs come from the last row visited
                ' before it.
                If Date.Compare(tmpBaseDate, tmpEffectiveDate) > 0 Then
                    Exit For
                End If
                effectiveDate = masterDataTable.Rows(i)("anno_domini_date").ToString
                publicationsDate = masterDataTable.Rows(i)("ad_publications_date").ToString

                Dim tmpYear As Integer = 0
                If Integer.TryParse(masterDataTable.Rows(i)("years"), tmpYear) Then
                    ' The years value is lowered by one when the row's date falls in months 4 to
                    ' 9: years 5 in month 7 gives 4, while in month 10 it stays 5. A years value
                    ' that does not parse leaves the three year fields unchanged.
                    If tmpMonth > 3 And tmpMonth < 10 Then
                        tmpYear -= 1
                    End If
                    productivityYears = tmpYear
                    costsYears = tmpYear
                    machineYears = tmpYear
                End If
            Next
        End If

        If masterDataTable IsNot Nothing Then
            masterDataTable.Dispose()
        End If
        masterDataTable = Nothing
    End Sub
#End Region

#Region "リソースを解放する"
    ''' <summary>
    ''' Set by the first Dispose call, so later calls do not touch _npo again.
    ''' </summary>
    Private disposedValue As Boolean ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Closes and then disposes the operator, whether it was created here or handed to the
        ' constructor; after a Read, the operator has already been closed once there.
        If Not Me.disposedValue Then
            If Me._npo IsNot Nothing Then
                Me._npo.Close()
                Me._npo.Dispose()
                Me._npo = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose (disposing As Boolean) に記述します。
        Dispose(True)
    End Sub
#End Region

#End Region

End Class
End Namespace
