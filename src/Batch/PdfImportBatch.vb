' Runs one import: it checks the arguments, converts a PDF into an .xls workbook when needed,
' works out which contracting-agency layout the workbook follows, reads it with the reader for
' that layout, and writes the results into work tables before the post-import update runs. The
' layout code comes first from master rows that tie a text to a sheet cell. It is then refined by
' scanning sheet titles before the 本工事費内訳 sheet for unit-price date text and work-type text. Those
' scans write instance fields as they go: the construction name and place, the anchor row and
' column, and the civil/agriculture flag. Start later hands these fields to the readers, so
' detection has to finish before any reader is built. The outcome of a run is reported through
' Environment.ExitCode and the log, not through a return value.
Imports Tortalix.Standard
Imports Tortalix.Standard.Controls
Imports Tortalix.Standard.Logging
Imports Tortalix.Standard.Utilities
Imports Tortalix.Standard.BaseClass
Imports Robin.PDFImporter.Definition
Imports Robin.PDFImporter.Entities
Imports Robin.PDFImporter.Utility

Namespace Batch

    ''' <summary>
    ''' Start is the only public member and calls the private helpers below in one pass. Instance
    ''' fields carry state from detection to reading, and Start does not reset them, so a second
    ''' call on the same instance would append to the name and place already gathered.
    ''' </summary>
    Public Class PdfImportBatch
        Inherits Tortalix.Standard.BaseClass.Batch.ApplicationBatch

        ''' <summary>
        ''' 定義クラス
        ''' </summary>
        Private Def As New PDFImportDefinition

        ''' <summary>単価特定用1（共通仮設費／純工事費）取込用フラグ</summary>
        Private _unitPriceListKind As String = String.Empty
        ''' <summary>工事番号</summary>
        Private _constructionNumber As String = String.Empty
        ''' <summary>土木・農林判定用フラグ</summary>
        Private _dobokuNorinFlg As Integer = 0
        ''' <summary>工事名情報</summary>
        Private _KoujiName As String = String.Empty
        ''' <summary>工事場所</summary>
        Private _KoujiPlace As String = String.Empty
        ''' <summary>工事名が存在する行番号</summary>
        Private _KoujiRow As Integer = 0
        ''' <summary>工事名が存在する列番号</summary>
        Private _KoujiCol As Integer = 0

        ''' <summary>
        ''' Pdfインポート処理を実行します。
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Start()
            ' Every exit from the Try goes through the Finally, so the progress screen is closed
            ' on every path, including the early exits before it was ever displayed. Exit codes
            ' set in this method: -2 for rejected arguments, -1000 when no layout code is found,
            ' -1 for any exception that reaches the outer Catch, and 1 on success. A failed
            ' conversion returns without setting a code here.
            Try

                'ローカルの初期化処理
                If Not InitializeLocal() Then
                    ' The specific cause has already been logged by CheckParameter or
                    ' InitializeLocal.
                    Environment.ExitCode = -2
                    Exit Sub
                End If

                '取り込み対象となるExcelファイル名（パス）
                Dim excelFileAddress As String = String.Empty

                'Pdf→Excel変換
                If Not ConvertPdfToExcel(excelFileAddress) Then
                    ' ConvertPdfToExcel has logged its own error. No exit code is set on this
                    ' path, but the Finally still runs.
                    Exit Sub
                End If

                'Pdfの進捗バーをパーセント表示に変更
                ProgressScreen.ProgressbarStringFormatType = ProgressBarEx.BarDisplayStringFormatType.Percent

                '発注機関区分（0:一般土木県 1:一般土木市 2:一般土木国 3:農林)
                Dim fileAgencyCode As String

                'インポートエンティティ
                Dim construnctionHeaderData As List(Of KoujiHEntity) = Nothing
                Dim construnctionDetailDirectData As List(Of KoujiUchiwakeDEntity) = Nothing
                Dim construnctionDetailCommon As List(Of KoujiUchiwakeKEntity) = Nothing
                Dim construnctionBreakdownHeadData As List(Of KoujiSekoUchiwakeEntity) = Nothing
                Dim construnctionBreakdownDetailData As List(Of KoujiSekouUchiwakeDEntity) = Nothing
                Dim unitPriceIdentificationData As List(Of KoujiTankaTokuteiEntity) = Nothing
                Dim unitPriceListData As List(Of KoujiTankaIchiranEntity) = Nothing

                Dim logMessage As String

                'カウント
                Dim cntInsert(9) As Integer

                'プログレスバーの状態を更新
                Dim ownerForm As System.Windows.Forms.Form = Nothing
                ' The window is shown with no owner form. The bar runs from 0 to 4 in steps of 1,
                ' and PerformStep is called after each stage below.
                ProgressScreen.Display(ownerForm, "PDFimporter", ProgressScreen.VisibleStyle.All)
                ProgressScreen.InitializeProgressbar(0, 4, 1)
                ProgressScreen.SetMessage("PDF/Excelのインポート処理を実行中です。", Tortalix.Standard.Utilities.Definition.ProgressMessageKind.Processing)

                '発注機関の判定
                fileAgencyCode = GetFileContractingAgencyCode(excelFileAddress)

                ' An empty code comes back when the master table is missing or has no rows, or
                ' when detection threw before a code was set. Nothing can be chosen without a
                ' code, so the run stops with -1000, which overrides the -1 that
                ' GetFileContractingAgencyCode may have set.
                If fileAgencyCode.Equals(String.Empty) Then

                    ' ログファイル出力とコンソール表示
                    Logger.WriteError("発注機関が判断できませんでした。")

                    Environment.ExitCode = -1000

                    Exit Sub

                End If

                ' The detected layout must agree with both the work category and the contracting
                ' agency code given as arguments. On a mismatch the user is told which layout the
                ' file actually has.
                If Not MatchContractingAgency(fileAgencyCode) Then

                    Dim logFormat As String = "指定されたファイルは、{0}のデータです。確認をお願いします。"
                    Dim strContracting As String = String.Empty
                    ' These labels are used only for the message. Codes 0 and 6 share one label,
                    ' and so do 5 and 7.
                    Select Case fileAgencyCode
                        Case "0"
                            strContracting = "一般土木：県"
                        Case "1"
                            strContracting = "治山・林道：県"
                        Case "2"
                            strContracting = "一般土木：国土交通省"
                        Case "3"
                            strContracting = "土地改良：県耕地"
                        Case "4"
                            strContracting = "土地改良：農政局"
                        Case "5"
                            strContracting = "上水道"
                        Case "6"
                            strContracting = "一般土木：県"
                        Case "7"
                            strContracting = "上水道"
                    End Select

                    ' The exception thrown after the caution message goes to the outer Catch,
                    ' which logs it and sets exit code -1.
                    ProgressScreen.Close()
                    Tortalix.Standard.Utilities.Messenger.Show(Messenger.MessageTypes.Caution, String.Format(logFormat, strContracting))
                    'ログ出力
                    Throw New Exception(String.Format(logFormat, strContracting))

                End If
                ProgressScreen.PerformStep()

                '判定後対象となるクラスの初期化
                construnctionHeaderData = Nothing
                construnctionDetailDirectData = Nothing
                construnctionDetailCommon = Nothing
                construnctionBreakdownHeadData = Nothing
                construnctionBreakdownDetailData = Nothing
                unitPriceIdentificationData = Nothing
                unitPriceListData = Nothing

                ' MatchContractingAgency accepts only codes 0 to 7, and each has a branch here, so
                ' Case Else is not reached once that check has passed. Readers for codes 0/5 and
                ' 1/6/7 receive the name and place gathered during detection, and the agriculture
                ' reader also receives _dobokuNorinFlg. The other readers receive only the work
                ' category and the workbook path.
                Select Case fileAgencyCode
                    Case "0", "5"

                        '県南部（鹿児島市外、宮崎）
                        Dim reader As New PrefectureEngniaringWorksReader(_args(PDFImportDefinition.ArgIndex.WorkKubun), excelFileAddress, _KoujiName, _KoujiPlace)
                        ' Read fills the seven list properties, and their references are taken
                        ' here before Dispose is called.
                        reader.Read()

                        'Readerクラスで取り込んだデータの格納
                        construnctionHeaderData = reader.ConstructionHeaderData
                        construnctionDetailDirectData = reader.ConstrunctionDetailDirectData
                        construnctionDetailCommon = reader.CommonTemporaryInstallation
                        construnctionBreakdownHeadData = reader.ConstructinBreakdownHeadData
                        construnctionBreakdownDetailData = reader.ConstructionBreakdownDetailData
                        unitPriceIdentificationData = reader.UnitPriceIdentificationData
                        unitPriceListData = reader.UnitPriceListData

                        reader.Dispose()
                    Case "1"

                        '県市部（鹿児島、姶良）
                        Dim reader As New AgricultureAndForestryWorksReader(_args(PDFImportDefinition.ArgIndex.WorkKubun), excelFileAddress, _dobokuNorinFlg, _KoujiName, _KoujiPlace)
                        reader.Read()

                        'Readerクラスで取り込んだデータの格納
                        construnctionHeaderData = reader.ConstructionHeaderData
                        construnctionDetailDirectData = reader.ConstrunctionDetailDirectData
                        construnctionDetailCommon = reader.CommonTemporaryInstallation
                        construnctionBreakdownHeadData = reader.ConstructinBreakdownHeadData
                        construnctionBreakdownDetailData = reader.ConstructionBreakdownDetailData
                        unitPriceIdentificationData = reader.UnitPriceIdentificationData
                        unitPriceListData = reader.UnitPriceListData

                        reader.Dispose()

                    Case "2"

                        '国土交通省
                        Dim reader As New MinistryEngniaringWorksReader(_args(PDFImportDefinition.ArgIndex.WorkKubun), excelFileAddress)
                        reader.Read()

                        'Readerクラスで取り込んだデータの格納
                        construnctionHeaderData = reader.ConstructionHeaderData
                        construnctionDetailDirectData = reader.ConstrunctionDetailDirectData
                        construnctionDetailCommon = reader.CommonTemporaryInstallation
                        construnctionBreakdownHeadData = reader.ConstructinBreakdownHeadData
                        construnctionBreakdownDetailData = reader.ConstructionBreakdownDetailData
                        unitPriceIdentificationData = reader.UnitPriceIdentificationData
                        unitPriceListData = reader.UnitPriceListData

                        reader.Dispose()

                    Case "3"
                        Dim reader As New PrefectureLandImprovementReader(_args(PDFImportDefinition.ArgIndex.WorkKubun), excelFileAddress)
                        reader.Read()

                        'Readerクラスで取り込んだデータの格納
                        construnctionHeaderData = reader.ConstructionHeaderData
                        construnctionDetailDirectData = reader.ConstrunctionDetailDirectData
                        construnctionDetailCommon = reader.CommonTemporaryInstallation
                        construnctionBreakdownHeadData = reader.ConstructinBreakdownHeadData
                        construnctionBreakdownDetailData = reader.ConstructionBreakdownDetailData
                        unitPriceIdentificationData = reader.UnitPriceIdentificationData
                        unitPriceListData = reader.UnitPriceListData

                        reader.Dispose()

                    Case "4"
                        Dim reader As New AgriculturalBureauLandsImprovementReader(_args(PDFImportDefinition.ArgIndex.WorkKubun), excelFileAddress)
                        reader.Read()

                        'Readerクラスで取り込んだデータの格納
                        construnctionHeaderData = reader.ConstructionHeaderData
                        construnctionDetailDirectData = reader.ConstrunctionDetailDirectData
                        construnctionDetailCommon = reader.CommonTemporaryInstallation
                        construnctionBreakdownHeadData = reader.ConstructinBreakdownHeadData
                        construnctionBreakdownDetailData = reader.ConstructionBreakdownDetailData
                        unitPriceIdentificationData = reader.UnitPriceIdentificationData
                        unitPriceListData = reader.UnitPriceListData

                        reader.Dispose()
                    ' Codes 6 and 7 can come from the later title scans
                    ' (JudgementAgricultureForestryCore and JudgementWaterAndSewageCore). They use
                    ' the same reader as code 1, together with the flag those scans left in
                    ' _dobokuNorinFlg.
                    Case "6", "7"

                        '市部（枕崎、南さつま以外）
                        Dim reader As New AgricultureAndForestryWorksReader(_args(PDFImportDefinition.ArgIndex.WorkKubun), excelFileAddress, _dobokuNorinFlg, _KoujiName, _KoujiPlace)
                        reader.Read()

                        'Readerクラスで取り込んだデータの格納
                        construnctionHeaderData = reader.ConstructionHeaderData
                        construnctionDetailDirectData = reader.ConstrunctionDetailDirectData
                        construnctionDetailCommon = reader.CommonTemporaryInstallation
                        construnctionBreakdownHeadData = reader.ConstructinBreakdownHeadData
                        construnctionBreakdownDetailData = reader.ConstructionBreakdownDetailData
                        unitPriceIdentificationData = reader.UnitPriceIdentificationData
                        unitPriceListData = reader.UnitPriceListData

                        reader.Dispose()

                    Case Else
                        '上記以外

                End Select
                ProgressScreen.PerformStep()

                ' The template prints {0} to {5} and {8}. The two unit-price counts passed as {6}
                ' and {7} do not appear in the text, and {8} receives 正常 or 異常.
                logMessage = "[ＰＤＦ・Ｅｘｃｅｌ取込情報]" & vbCrLf
                logMessage &= "取込ファイルアドレス:{0}" & vbCrLf
                logMessage &= "基本設計情報：{1}件, 本工事費内訳表(直接工事)：{2}件, 本工事費内訳表(共通仮設)：{3}件, 本工事費内訳表(直接工事単価)：{4}件, 本工事費内訳表(共通仮設単価)：{5}件 " & vbCrLf
                logMessage &= "処理結果：{8}終了"

                'PDFデータのインポート
                Using DataOperator As New Robin.PDFImporter.DataOperators.PdfImportDataOperator("local")

                    ' Two transactions run on one operator. The first empties the work tables and
                    ' is committed on its own, so the tables stay cleared even if the inserts
                    ' below roll back. The second transaction holds every insert.
                    Try
                        'PDFインポートの前に施工管理側の取り込み用テーブルをクリア
                        Try
                            '削除トランザクションの開始
                            DataOperator.BeginTransaction()
                            'PDFの取り込みテーブル内データをTrancate
                            DataOperator.DeleteWorkTables()
                            'コミット
                            DataOperator.Commit()
                        Catch ex As Exception
                            ' A failed clear is logged here, then rethrown into the Catch at the
                            ' end of this block, which rolls back, logs the counts, and rethrows
                            ' to the outer handler.
                            Logger.WriteError(ex)
                            Environment.ExitCode = -1
                            Throw
                        End Try
                        ProgressScreen.PerformStep()

                        'トランザクションの開始
                        DataOperator.BeginTransaction()

                        ' Header rows decide everything that follows: if none are inserted, the
                        ' detail loops are skipped and the run rolls back. The value each Insert
                        ' call returns is added to the count slot for its table, with header in
                        ' slot 0 and the six detail lists in slots 1 to 6.
                        For Each item As KoujiHEntity In construnctionHeaderData
                            cntInsert(0) += DataOperator.InsertWorkConstructionHeader(item)
                        Next

                        If cntInsert(0) > 0 Then

                            For Each item As KoujiUchiwakeDEntity In construnctionDetailDirectData
                                cntInsert(1) += DataOperator.InsertWorkConstractionDetailDirect(item)
                            Next

                            'インポートエンティティ(共通仮設)
                            For Each item As KoujiUchiwakeKEntity In construnctionDetailCommon
                                cntInsert(2) += DataOperator.InsertWorkConstractionDetailCommon(item)
                            Next

                            For Each item As KoujiSekoUchiwakeEntity In construnctionBreakdownHeadData
                                cntInsert(3) += DataOperator.InsertConstructionBreakdown(item)
                            Next

                            For Each item As KoujiSekouUchiwakeDEntity In construnctionBreakdownDetailData
                                cntInsert(4) += DataOperator.InsertConstructionBreakdownDetail(item)
                            Next

                            For Each item As KoujiTankaTokuteiEntity In unitPriceIdentificationData
                                cntInsert(5) += DataOperator.InsertUnitPriceSpecificationConditionSetting(item)
                            Next

                            For Each item As KoujiTankaIchiranEntity In unitPriceListData
                                cntInsert(6) += DataOperator.InsertUnitPriceList(item)
                            Next

                        End If

                        ProgressScreen.PerformStep()

                        ' Slots 1 to 9 are summed, leaving out the header slot 0. Slots 7 to 9 are
                        ' never filled in this method and stay 0. Example: header 1 and direct
                        ' detail 12, everything else 0, gives a total of 12 and a commit. Header 1
                        ' with every detail list empty gives 0 and a rollback.
                        Dim intTotalCntInsert As Integer = 0
                        For intIdx As Integer = 1 To cntInsert.GetUpperBound(0)
                            intTotalCntInsert += cntInsert(intIdx)
                        Next

                        'コミット判定
                        If cntInsert(0) > 0 AndAlso intTotalCntInsert > 0 Then

                            DataOperator.Commit()
                            'ログ出力
                            Logger.WriteInformation(String.Format(logMessage, excelFileAddress, cntInsert(0), cntInsert(1), cntInsert(2), cntInsert(3), cntInsert(4), cntInsert(5), cntInsert(6), "正常"))

                        Else

                            ' The exception thrown below passes through the Catch that follows,
                            ' which logs the counts again and rethrows to the outer handler.
                            DataOperator.Rollback()
                            'ログ出力
                            Logger.WriteInformation(String.Format(logMessage, excelFileAddress, cntInsert(0), cntInsert(1), cntInsert(2), cntInsert(3), cntInsert(4), cntInsert(5), cntInsert(6), "異常"))

                            'エラーメッセージを出力
                            Throw New Exception("追加できませんでした。")

                        End If

                    Catch ex As Exception

                        ' This undoes any uncommitted inserts. It is reached for insert failures,
                        ' for a failed clear, and for the no-rows case above.
                        DataOperator.Rollback()

                        'ログ出力
                        Logger.WriteInformation(String.Format(logMessage, excelFileAddress, cntInsert(0), cntInsert(1), cntInsert(2), cntInsert(3), cntInsert(4), cntInsert(5), cntInsert(6), "異常"))
                        Throw

                    End Try

                End Using
                ProgressScreen.PerformStep()

                'インポート後の処理
                Dim udateFunctionAfterImport As New UpdateFunctionAfterImport()
                Try
                    ' This runs only after the inserts were committed. A failure is rethrown, so
                    ' the outer Catch sets exit code -1 even though the imported rows are already
                    ' committed.
                    udateFunctionAfterImport.UpdateImportTables()
                Catch ex As Exception
                    '現在は、実行ログがないため、呼び出し元にエラーを返す
                    '今後は呼び出しもとにエラーを返すためスロー
                    Throw
                End Try

                ProgressScreen.PerformStep()

                ' This is the only place the code is set to 1, so reaching it means every stage
                ' completed.
                Environment.ExitCode = 1

            Catch ex As Exception

                ' Every thrown path ends here: an agency mismatch, clear or insert failures, the
                ' rollback case, and post-import update errors.
                Logger.WriteError(ex)
                Environment.ExitCode = -1
            Finally
                ' This runs on every exit from the Try, including the Exit Sub paths taken before
                ' the screen was displayed.
                ProgressScreen.Close()
            End Try

        End Sub

        ''' <summary>
        ''' ローカル初期化処理
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function InitializeLocal() As Boolean

            ' Returns False when CheckParameter rejects the arguments or when anything here
            ' throws. Otherwise it sets _unitPriceListKind from the work category: "A" for
            ' category 3 and "T" for any other. JudgementAgricultureForestry reads this value
            ' during detection. _constructionNumber is filled only when the argument count equals
            ' PDFImportDefinition.ArgIndex.MaximumNumber.
            Dim blnReturn As Boolean = True

            Try

                ' 入力パラメータチェック
                blnReturn = CheckParameter()

                ' Exit Try skips the remaining setup and returns the False from CheckParameter.
                If blnReturn = False Then

                    ' パラメータチェックエラーの場合
                    Exit Try

                End If

                '単価特定用1（共通仮設費／純工事費）取込区分設定
                If Integer.Parse(_args.GetValue(PDFImportDefinition.ArgIndex.WorkKubun)) = 3 Then

                    '見積用
                    _unitPriceListKind = "A"

                Else
                    '工事用
                    _unitPriceListKind = "T"
                End If

                '施工管理用仮処理
                If _args.Count = PDFImportDefinition.ArgIndex.MaximumNumber Then

                    '数量以外実行用
                    _constructionNumber = _args(PDFImportDefinition.ArgIndex.ConstructionNumber)

                End If

            Catch ex As Exception

                Logger.WriteError(ex)
                blnReturn = False

            End Try

            Return blnReturn

        End Function

        ''' <summary>
        ''' 入力パラメータチェック処理
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function CheckParameter() As Boolean

            ' Checks three arguments in order and stops at the first failure. The work category
            ' must parse to 1 through 4, the contracting agency code must parse to a positive
            ' integer, and the source file must exist. Only the integer value of the code is
            ' checked. MatchContractingAgency later compares the raw text, so "01" and "1" both
            ' pass here, but only "01" can match there.
            Dim blnReturn As Boolean
            Dim contractingAgencyKind As Integer = 0        'パラメータチェック用：発注機関区分
            Dim contractingAgencyCode As Integer = 0        'パラメータチェック用：発注機関コード

            '第1パラメータ(発注機関区分)のチェック
            If Integer.TryParse(_args(PDFImportDefinition.ArgIndex.WorkKubun), contractingAgencyKind) = False Then

                Logger.WriteError(Messenger.GetMessage(3005, "積算区分"))

                blnReturn = False
                Exit Function

            ElseIf contractingAgencyKind <= 0 Or contractingAgencyKind > 4 Then

                ' Zero, negative values and values of 5 or more are rejected with the same message
                ' as text that does not parse.
                Logger.WriteError(Messenger.GetMessage(3005, "積算区分"))

                blnReturn = False
                Exit Function

            End If

            '第2パラメータのチェック
            If Integer.TryParse(_args(PDFImportDefinition.ArgIndex.ContractingAgencyCode), contractingAgencyCode) = False Then

                Logger.WriteError(Messenger.GetMessage(3005, "発注機関コード"))

                blnReturn = False
                Exit Function

            ElseIf contractingAgencyCode <= 0 Then

                ' Values such as "0" or "-3" parse but are rejected here.
                Logger.WriteError(Messenger.GetMessage(3005, "発注機関コード"))

                blnReturn = False
                Exit Function

            End If

            ' ファイル存在チェック
            If IO.File.Exists(_args(PDFImportDefinition.ArgIndex.FileAdress)) = False Then

                ' ファイルが存在しない場合

                ' ログファイル出力とコンソール表示
                Logger.WriteError(Messenger.GetMessage(3005, "取込み対象ファイルアドレス"))

                ' チェックエラー
                blnReturn = False
                Exit Function

            End If

            ' Reached only when all three checks have passed.
            blnReturn = True

            Return blnReturn

        End Function

        ''' <summary>
        ''' PdfをExcelに変換
        ''' </summary>
        ''' <param name="excelFileAddress"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ConvertPdfToExcel(ByRef excelFileAddress As String) As Boolean

            ' Sets excelFileAddress through ByRef. For a .pdf source it becomes the converted
            ' workbook; for any other extension it is the argument path unchanged. Returns False
            ' when the converter reports a nonzero code or anything throws, and excelFileAddress
            ' then stays as it was passed in.
            Dim blnReturn As Boolean = True

            Try

                '引数の拡張子が.xlsならばcopyする。
                Dim SourceFileInfo As IO.FileInfo = New IO.FileInfo(_args(PDFImportDefinition.ArgIndex.FileAdress)) 'PDF

                ' The extension is lowercased, so .PDF and .Pdf are converted too. The workbook
                ' path is built here, not returned by the converter: the file name with its
                ' extension text removed, plus .xls, in the same folder. For example, plan.PDF
                ' yields plan.xls next to it.
                If SourceFileInfo.Extension.ToLower = ".pdf" Then

                    '//# PDF -> Excel 出力 ( PDFAnalyze.dll 側で エラー時は msgbox を出しています )
                    Dim analyzer As New PDFAnalyze.Analyze(_args(PDFImportDefinition.ArgIndex.FileAdress), Environment.CurrentDirectory & "\Adobe-Japan1-UCS2") '//# PDFAnalyze.Analyzeクラスのインスタンスを生成
                    '                                                     //# 第1引数 : 変換したいPDFのファイル名
                    '                                                     //# 第2引数 : PDFに含まれるフォント情報格納先ディレクトリ (省略時は PDFAnalyze.dll と PDFAnalyzeEXE.exe のあるディレクトリ)
                    '                                                     //# 第3引数 : 出力するExcelのファイル名 (省略時は PDFの名前.xls で 第1引数の PDFと同じ階層に作成)


                    If analyzer.Analyze_Retuen = 0 Then

                        '取り込み対象となるExcelファイル名（第1パラメータの拡張子をxlsに変更）
                        Dim excelFileName As String = SourceFileInfo.Name.Replace(SourceFileInfo.Extension, String.Empty) & ".xls"

                        'Excelファイルの格納ディレクトリ+ファイル名
                        excelFileAddress = SourceFileInfo.DirectoryName & "\" & excelFileName

                    Else

                        ' Any nonzero converter return is treated as a failure and logged with its
                        ' value.
                        Dim errorMessage As String = String.Format("PDF->Excel変換エラーです。Returnコードは {0} です。", analyzer.Analyze_Retuen.ToString)

                        Logger.WriteError(errorMessage)

                        'エラー終了
                        blnReturn = False

                    End If

                Else

                    'Excelファイル名の格納ディレクトリ+ファイル
                    excelFileAddress = _args(PDFImportDefinition.ArgIndex.FileAdress)

                End If


            Catch ex As Exception

                Logger.WriteError(ex)
                blnReturn = False
            End Try

            Return blnReturn

        End Function

        ''' <summary>
        ''' PDFファイルの発注機関判定
        ''' </summary>
        ''' <param name="excelFileAddress"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetFileContractingAgencyCode(ByVal excelFileAddress As String) As String

            'PDFの発注機関コード
            Dim strFileContractingAgencyCode As String = String.Empty

            '発注機関マスタ取得
            Dim decisionContractingAgencyData As DataTable

            ' Produces the layout code in two stages. Stage one reads the master rows in order and
            ' takes the code of the first row whose trimmed decision_text equals the cell at its
            ' sheet_number, row_number and column_number. Rows that name a sheet beyond the
            ' workbook are skipped. Stage two, for any code except "2", refines the result by
            ' scanning the sheets before the 本工事費内訳 sheet. An exception is logged, sets exit code
            ' -1, and returns whatever code had been set so far.
            Try

                decisionContractingAgencyData = GetContractingAgencyMastarData()

                'Excelオペレータのインスタンス化
                Using excelOperator As New NpoiOperator(excelFileAddress)

                    'Excelオープン
                    excelOperator.Open()

                    If Not (decisionContractingAgencyData Is Nothing) _
                        AndAlso decisionContractingAgencyData.Rows.Count > 0 Then


                        ' This default applies once master rows exist: a workbook that matches no
                        ' row is treated as layout "1" and goes on to the agriculture/forestry
                        ' check.
                        strFileContractingAgencyCode = "1"

                        ' データ行の数で繰り返し
                        For Each Row As DataRow In decisionContractingAgencyData.Rows

                            '第○シート番号の方が、Excelファイルシート数と同数もしくは少ない場合
                            If Row.Item("sheet_number") <= excelOperator.NumberOfSheets Then

                                ' Row values are converted through ToString and Integer.Parse. A
                                ' non-numeric sheet, row or column value throws, and detection
                                ' ends with the "1" set above.
                                Dim cellValue As String = excelOperator.GetCellString(Integer.Parse(Row.Item("sheet_number").ToString), _
                                                                                      Integer.Parse(Row.Item("row_number").ToString), _
                                                                                      Integer.Parse(Row.Item("column_number").ToString), _
                                                                                      False, True)

                                'セル文字列とレコードの判定文字列が一致している場合
                                If Row.Item("decision_text").ToString.Trim.Equals(cellValue) Then

                                    ' The first matching row wins, so the order of the master rows
                                    ' decides between two rows that would both match.
                                    strFileContractingAgencyCode = Row.Item("contracting_agency_code").ToString
                                    Exit For

                                End If

                            End If

                        Next

                    End If

                    '一般市土木
                    '宮崎市かどうか判定
                    If strFileContractingAgencyCode <> "2" Then

                        ' The result is -1 when no cell in rows 2–6, columns 1–4 of any sheet
                        ' starts with 本工事費内訳. Every refinement below is then skipped and the
                        ' stage-one result stands. Refinements run in order: "1" goes through the
                        ' agriculture/forestry scan, which can yield "0", "1" or "6". A resulting
                        ' "0" or "6" goes through the water-supply scan, which can yield "5", "7",
                        ' "6" or "0". A code that is still "0" is scanned once more.
                        Dim KanbetsuSheet As Integer = GetConstructionCostsDetailSheetIndex(excelOperator)

                        '農林判定
                        If strFileContractingAgencyCode = "1" AndAlso KanbetsuSheet >= 0 Then

                            'Excel判定
                            strFileContractingAgencyCode = JudgementAgricultureForestryFile(excelOperator, KanbetsuSheet)

                        End If

                        '上水判定
                        If (strFileContractingAgencyCode = "0" Or strFileContractingAgencyCode = "6") AndAlso KanbetsuSheet >= 0 Then

                            'Excel判定
                            strFileContractingAgencyCode = JudgementWaterAndSewageFile(excelOperator, KanbetsuSheet)

                        End If

                        '上水一般土木県判定
                        If strFileContractingAgencyCode = "0" AndAlso KanbetsuSheet >= 0 Then

                            'Excel判定
                            strFileContractingAgencyCode = JudgementWaterAndSewageFile(excelOperator, KanbetsuSheet)


                        End If


                    End If

                    'Excelクローズ
                    excelOperator.Close()

                End Using

                If Not decisionContractingAgencyData Is Nothing Then
                    decisionContractingAgencyData.Dispose()
                End If

                decisionContractingAgencyData = Nothing

            Catch ex As Exception

                ' The -1 set here is replaced by -1000 in Start when the returned code is empty.
                Logger.WriteError(ex)
                Environment.ExitCode = -1

            End Try

            Return strFileContractingAgencyCode

        End Function

        ''' <summary>
        ''' Loads the master rows for stage-one detection through its own "local" data operator,
        ''' passing today's date as yyyy/MM/dd text in TargetDate. Returns Nothing when the query
        ''' throws, and GetFileContractingAgencyCode then leaves the code empty.
        ''' </summary>
        Private Function GetContractingAgencyMastarData() As DataTable

            Dim decisionContractingAgencyData As DataTable = Nothing

            Try

                '発注機関マスタの取得
                Dim importEntity As New PdfImportEntity
                importEntity.TargetDate = DateTime.Now.ToString("yyyy/MM/dd")

                Using DataOperator As New DataOperators.PdfImportDataOperator("local")

                    decisionContractingAgencyData = DataOperator.GetDesisionContractingAgencyMasterData(importEntity)

                End Using


            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return decisionContractingAgencyData

        End Function

        ''' <summary>
        ''' Scans each sheet before the detail sheet for a title in rows 2–6, columns 1–4. For each
        ''' known title it locates the name and place labels beneath it and, for most titles, judges
        ''' the unit-price date on the sheets that follow. Along the way it appends to _KoujiName
        ''' and _KoujiPlace and moves _KoujiRow/_KoujiCol. The first non-empty judgement ends the
        ''' row and sheet loops. If no title settles the file, the result is "1". An exception
        ''' returns whatever judgement had been reached, possibly empty.
        ''' </summary>
        Private Function JudgementAgricultureForestryFile(ByVal npo As NpoiOperator, ByVal detailSheetIndex As Integer) As String

            '検索範囲行（始点、終点）
            Dim searchRowRange As Integer() = New Integer() {2, 6}
            '検索範囲列（始点、終点）
            Dim searchColumnRange As Integer() = New Integer() {1, 4}

            '==================================================
            ' 日置市判定用フラグ
            ' 2020/11/11 条件追加
            '==================================================
            Dim flgHioki As Boolean = False

            Dim strCodeJudgement As String = String.Empty

            Try


                ' With detailSheetIndex equal to 1 the loop body never runs, and the method
                ' returns "1".
                For intCnt As Integer = 1 To detailSheetIndex - 1

                    ' JudgementAgricultureForestry switches sheets while it scans ahead and sets
                    ' this sheet back before returning, so the row and column loops here keep
                    ' reading the right sheet.
                    npo.SetWorksheet(intCnt)

                    For intLoopRow As Integer = searchRowRange(0) To searchRowRange(1)
                        For intLoopCol As Integer = searchColumnRange(0) To searchColumnRange(1)

                            Dim strGetCellStringValue As String = npo.GetCellString(intLoopRow, intLoopCol, False, True)

                            If Not strGetCellStringValue.Equals(String.Empty) Then

                                Select Case strGetCellStringValue

                                    ' A design summary title settles the file as "0" without
                                    ' consulting any unit-price date, provided a 工事名 label is
                                    ' found within the six rows below.
                                    Case "設計概要"

                                        Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, intLoopRow + 6}
                                        Dim tempColumnRange As Integer() = New Integer() {1, 4}

                                        ' MatchingRegionCellValueString records the label position
                                        ' in _KoujiRow/_KoujiCol, and pattern 1 then uses it as
                                        ' its anchor. The label must sit in columns 1–4 of those
                                        ' rows.
                                        If MatchingRegionCellValueString(npo, _
                                                                          tempRowRange, _
                                                                          tempColumnRange, _
                                                                          "工事名") Then

                                            '工事名、工事場所の取得
                                            GetConstrunctionNameAndPlace(npo, 1)

                                            '農林判定
                                            strCodeJudgement = "0"

                                            '判定結果beak
                                            Exit For

                                        End If

                                    ' The label search is the same as above, but the code comes
                                    ' from the unit-price date on the sheets after this one.
                                    Case "見積用閲覧書"

                                        Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, intLoopRow + 6}
                                        Dim tempColumnRange As Integer() = New Integer() {1, 4}

                                        If MatchingRegionCellValueString(npo, _
                                                                          tempRowRange, _
                                                                          tempColumnRange, _
                                                                          "工事名") Then

                                            '工事名、工事場所の取得
                                            GetConstrunctionNameAndPlace(npo, 1)

                                            strCodeJudgement = JudgementAgricultureForestry(npo, intCnt, detailSheetIndex)
                                            '判定結果beak
                                            Exit For

                                        End If

                                    ' The label search is done inline, over columns 1–5, because
                                    ' it accepts either 工事名 or 件名 and then looks for the place
                                    ' label one or two rows lower.
                                    Case "閲覧設計書"
                                        Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, intLoopRow + 6}
                                        Dim tempColumnRange As Integer() = New Integer() {1, 5}

                                        '判定処理
                                        '終点まで

                                        Dim strTemp As String
                                        For intTempRow As Integer = tempRowRange(0) To tempRowRange(1)
                                            For intTempCol As Integer = tempColumnRange(0) To tempColumnRange(1)
                                                strTemp = npo.GetCellString(intTempRow, intTempCol, False, True)
                                                ' Pattern 2 reads only the name, from the four cells
                                                ' to the right of the label. The place label is then
                                                ' looked for one row down (three spellings accepted)
                                                ' and, failing that, two rows down (工事箇所 only).
                                                ' Either hit feeds pattern 3.
                                                If strTemp.Equals("工事名") OrElse strTemp.Equals("件名") Then
                                                    _KoujiRow = intTempRow
                                                    _KoujiCol = intTempCol
                                                    ' 工事名、工事場所の取得
                                                    GetConstrunctionNameAndPlace(npo, 2)
                                                    strTemp = npo.GetCellString(intTempRow + 1, intTempCol, False, True)
                                                    If strTemp.Equals("工事箇所") OrElse strTemp.Equals("工事場所") OrElse strTemp.Equals("工事等の場所") Then
                                                        _KoujiRow = intTempRow + 1
                                                        _KoujiCol = intTempCol
                                                        '工事名、工事場所の取得
                                                        GetConstrunctionNameAndPlace(npo, 3)
                                                    Else
                                                        strTemp = npo.GetCellString(intTempRow + 2, intTempCol, False, True)
                                                        If strTemp.Equals("工事箇所") Then
                                                            _KoujiRow = intTempRow + 2
                                                            _KoujiCol = intTempCol
                                                            '工事名、工事場所の取得
                                                            GetConstrunctionNameAndPlace(npo, 3)
                                                        End If
                                                    End If
                                                    ' 農林判定
                                                    strCodeJudgement = JudgementAgricultureForestry(npo, intCnt, detailSheetIndex)
                                                    Exit For
                                                Else
                                                    ' Some layouts put the label and its value in one
                                                    ' cell, separated by a full-width colon. InStr is
                                                    ' 1-based, so passing its result as the start of the
                                                    ' zero-based Substring used in the prefix test skips
                                                    ' the colon: 工事名：ABC gives 4 and yields ABC. The
                                                    ' place is taken the same way from the next row, and
                                                    ' it is assigned, not appended.
                                                    If CommonFunctions.Substring(strTemp, 0, 4).Equals("工事名：") Then
                                                        Dim intTemp As Integer = InStr(strTemp, "：")
                                                        If intTemp > 0 Then
                                                            _KoujiName &= CommonFunctions.Substring(strTemp, intTemp)
                                                            strTemp = npo.GetCellString(intTempRow + 1, intTempCol, False, True)
                                                            intTemp = InStr(strTemp, "：")
                                                            If intTemp > 0 Then
                                                                _KoujiPlace = CommonFunctions.Substring(strTemp, intTemp)
                                                            End If
                                                        End If
                                                        ' 農林判定
                                                        strCodeJudgement = JudgementAgricultureForestry(npo, intCnt, detailSheetIndex)
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            If Not strCodeJudgement.Equals(String.Empty) Then
                                                Exit For
                                            End If
                                        Next
                                        ' Continue For resumes the title scan at the next column
                                        ' of the same row, so cells further right are still
                                        ' examined. The check after the column loop then stops the
                                        ' row and sheet loops once a judgement exists.
                                        Continue For

                                    ' This title is handled the same way as 見積用閲覧書.
                                    Case "閲覧工事設計書"

                                        Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, intLoopRow + 6}
                                        Dim tempColumnRange As Integer() = New Integer() {1, 4}

                                        If MatchingRegionCellValueString(npo, _
                                                                          tempRowRange, _
                                                                          tempColumnRange, _
                                                                          "工事名") Then

                                            '工事名、工事場所の取得
                                            GetConstrunctionNameAndPlace(npo, 1)

                                            strCodeJudgement = JudgementAgricultureForestry(npo, intCnt, detailSheetIndex)
                                            '判定結果beak
                                            Exit For

                                        End If

                                    ' Reads every row from the one below the title down to
                                    ' LastRowNum + 1, across columns 1–10. If 日置市 is seen before
                                    ' the place label, judgement moves to the dedicated search
                                    ' further down instead of scanning later sheets.
                                    Case "工事設計書"

                                        Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, npo.LastRowNum + 1}
                                        Dim tempColumnRange As Integer() = New Integer() {1, 10}

                                        '2020/11/10 追加
                                        '日置市かどうかの判定
                                        For tempRowIndex As Integer = tempRowRange(0) To tempRowRange(1)
                                            For tempColIndex As Integer = tempColumnRange(0) To tempColumnRange(1)

                                                '日置市かどうか
                                                If npo.GetCellString(tempRowIndex, tempColIndex, False, True).Equals("日置市") Then
                                                    ' flgHioki is declared once per call, so once it is
                                                    ' set it stays set for all later titles and sheets
                                                    ' in the same call.
                                                    flgHioki = True
                                                End If

                                                '2020/11/2 最終行に"鹿屋市"の文字列があれば"土木"と判定するように変更
                                                If npo.GetCellString(tempRowIndex, tempColIndex, False, True).Equals("鹿屋市") Then
                                                    ' Only a 鹿屋市 cell on row LastRowNum + 1, the last
                                                    ' row this loop reads, sets "0". The same text on a
                                                    ' higher row has no effect.
                                                    If (tempRowIndex = npo.LastRowNum + 1) Then
                                                        strCodeJudgement = "0"
                                                    End If
                                                End If

                                                Select Case npo.GetCellString(tempRowIndex, tempColIndex, False, True)

                                                    ' A place label anchors pattern 5, which reads ten
                                                    ' cells to the right: the place from the label's row
                                                    ' and the name from the row below it.
                                                    Case "施工位置", "工事箇所"

                                                        _KoujiRow = tempRowIndex
                                                        _KoujiCol = tempColIndex

                                                        ' 工事名、工事場所の取得
                                                        GetConstrunctionNameAndPlace(npo, 5)

                                                        If _KoujiName.Equals(String.Empty) Then

                                                            ' The search stays in the place label's column and
                                                            ' covers rows one to five below it.
                                                            For tempRowIndex2 As Integer = (tempRowIndex + 1) To (tempRowIndex + 5)

                                                                If npo.GetCellString(tempRowIndex2, tempColIndex, False, True).Equals("工事名") Then

                                                                    _KoujiRow = tempRowIndex2
                                                                    _KoujiCol = tempColIndex
                                                                    '工事名、工事場所の取得
                                                                    GetConstrunctionNameAndPlace(npo, 6)
                                                                    Exit For

                                                                End If

                                                            Next

                                                        End If

                                                        '2020/11/10 追加
                                                        '日置市でなければ農林判定
                                                        If Not flgHioki Then

                                                            ' 農林判定
                                                            strCodeJudgement = JudgementAgricultureForestry(npo, intCnt, detailSheetIndex)

                                                        End If

                                                        'Excel判定をexit
                                                        Exit For

                                                End Select

                                            Next

                                            ' The Exit For above leaves only the column loop, so
                                            ' this check is what ends the row scan once a
                                            ' judgement is set.
                                            If Not strCodeJudgement.Equals(String.Empty) Then

                                                Exit For

                                            End If

                                        Next

                                        '2020/11/10 追加

                                        '日置市ならば
                                        If flgHioki Then
                                            '以下、日置市専用の判定部分

                                            Dim hiokiRowRange As Integer() = New Integer() {5, 15}
                                            ' Rows 5–15 and columns 9–15 are fixed positions on
                                            ' this same sheet, independent of where the 工事設計書
                                            ' title was found. The three cells to the right of the
                                            ' date label go straight to
                                            ' JudgementAgricultureForestryCore.
                                            Dim hiokiColumnRange As Integer() = New Integer() {9, 15}

                                            For intHiokiRow As Integer = hiokiRowRange(0) To hiokiRowRange(1)
                                                For intHiokiCol As Integer = hiokiColumnRange(0) To hiokiColumnRange(1)

                                                    '基礎単価適用年月日を探す
                                                    npo.GetCellString(intHiokiRow, intHiokiCol, False, True)
                                                    If npo.GetCellString(intHiokiRow, intHiokiCol, False, True).Equals("基礎単価適用年月日") Then

                                                        '取得対象列
                                                        Dim effectiveDateColumnRange As Integer() = New Integer() _
                                                        {intHiokiCol + 1, intHiokiCol + 3}

                                                        'テキスト整形
                                                        strCodeJudgement = JudgementAgricultureForestryCore(npo,
                                                                                                            intHiokiRow,
                                                                                                            effectiveDateColumnRange)

                                                        Exit For

                                                    End If

                                                Next

                                                '判定できた場合はループを抜ける
                                                If Not strCodeJudgement.Equals(String.Empty) Then
                                                    Exit For
                                                End If

                                            Next

                                            '日置市の場合
                                            Continue For

                                        End If

                                        '2020/11/10 追加ここまで

                                    Case "当初設計"

                                        ' Follows the same pattern as 設計概要, but the label is 工事名称,
                                        ' and the judgement kept is the one
                                        ' JudgementAgricultureForestry returns.
                                        Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, intLoopRow + 6}
                                        Dim tempColumnRange As Integer() = New Integer() {1, 4}

                                        If MatchingRegionCellValueString(npo, _
                                                                          tempRowRange, _
                                                                          tempColumnRange, _
                                                                          "工事名称") Then

                                            '工事名、工事場所の取得
                                            GetConstrunctionNameAndPlace(npo, 1)

                                            '農林判定
                                            strCodeJudgement = "0"

                                            'Excel判定をexit
                                            strCodeJudgement = JudgementAgricultureForestry(npo, intCnt, detailSheetIndex)
                                            Exit For

                                        End If

                                    Case Else

                                        ' Covers titles that only start with 閲覧設計書; the exact
                                        ' title is handled above. These look for 施行位置 within
                                        ' fifteen rows and settle "0", as the design summary does.
                                        If CommonFunctions.Substring(strGetCellStringValue, 0, 5).Equals("閲覧設計書") Then
                                            '項目は文字列だがフォーマットが違うもの

                                            Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, intLoopRow + 15}
                                            Dim tempColumnRange As Integer() = New Integer() {1, 4}

                                            If MatchingRegionCellValueString(npo, _
                                                                             tempRowRange, _
                                                                             tempColumnRange, _
                                                                             "施行位置") Then

                                                '工事名、工事場所の取得
                                                GetConstrunctionNameAndPlace(npo, 1)

                                                '農林判定
                                                strCodeJudgement = "0"

                                                'Excel判定をexit
                                                Exit For

                                            End If

                                        End If

                                End Select

                            End If


                        Next

                        If Not strCodeJudgement.Equals(String.Empty) Then

                            Exit For

                        End If

                    Next

                    If Not strCodeJudgement.Equals(String.Empty) Then

                        Exit For

                    End If

                Next

                ' No title settled the file on any sheet, so the stage-one result "1" is kept.
                If strCodeJudgement.Equals(String.Empty) Then

                    '一般土木と判断
                    strCodeJudgement = "1"

                End If

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return strCodeJudgement

        End Function

        ''' <summary>
        ''' Looks at the sheets after currentSheetIndex and before the 本工事費内訳 sheet for the unit
        ''' price date text and returns 0, 1, 6 or empty. It switches worksheets and then sets the
        ''' caller's operator back on currentSheetIndex.
        ''' </summary>
        Private Function JudgementAgricultureForestry(ByVal npo As NpoiOperator, _
                                                       ByVal currentSheetIndex As Integer, _
                                                       ByVal detailSheetIndex As Integer) As String

            Dim strCodeJudgement As String = String.Empty


            Try
                '検索範囲行（始点、終点）
                Dim searchRowRange As Integer() = New Integer() {2, 6}
                '検索範囲列（始点、終点）
                Dim searchColumnRange As Integer() = New Integer() {1, 4}

                ' The pre-scan runs only for construction imports (a work category other than 3)
                ' with more than four sheets between the current and detail sheets. For example,
                ' current 1 and detail 7 gives 6 and scans sheets 2–6. A 設計概要 or 工事設計書 title found
                ' there sets "0".
                If _unitPriceListKind = "T" Then

                    '工事
                    If detailSheetIndex - currentSheetIndex > 4 Then

                        For intCnt As Integer = currentSheetIndex + 1 To detailSheetIndex - 1

                            npo.SetWorksheet(intCnt)

                            For intLoopRow As Integer = searchRowRange(0) To searchRowRange(1)
                                For intLoopCol As Integer = searchColumnRange(0) To searchColumnRange(1)

                                    Dim strGetCellStringValue As String = npo.GetCellString(intLoopRow, intLoopCol, False, True)

                                    Select Case strGetCellStringValue

                                        Case "設計概要", "工事設計書"

                                            ' Exit For leaves only the column loop, so the
                                            ' remaining rows and sheets are still read. This
                                            ' cannot change the value, because "0" is the only
                                            ' value assigned here.
                                            strCodeJudgement = "0"

                                            'Excel判定をexit
                                            Exit For

                                    End Select

                                Next
                            Next

                        Next

                    End If

                End If

                ' The main scan runs whether or not the pre-scan ran. If the pre-scan set "0", the
                ' loop stops after the first row it reads (row 2, columns 1–4 of the next sheet),
                ' so "0" stands unless a title in that row replaces it. With no sheet between the
                ' current and detail sheets, the method returns empty.
                For intCnt As Integer = currentSheetIndex + 1 To detailSheetIndex - 1

                    npo.SetWorksheet(intCnt)

                    For intLoopRow As Integer = searchRowRange(0) To searchRowRange(1)
                        For intLoopCol As Integer = searchColumnRange(0) To searchColumnRange(1)


                            Dim strGetCellStringValue As String = npo.GetCellString(intLoopRow, intLoopCol, False, True)

                            Select Case strGetCellStringValue

                                ' The date label is searched for in the fifteen rows below, across
                                ' columns 1–18. The three cells to its right are joined and
                                ' judged.
                                Case "工事設計書", "工事等設計書"

                                    'Excel判定
                                    Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, intLoopRow + 15}
                                    Dim tempColumnRange As Integer() = New Integer() {1, 18}

                                    'セル内容判定
                                    For intMainLoopRow As Integer = tempRowRange(0) To tempRowRange(1)
                                        For intMainLoopCol As Integer = tempColumnRange(0) To tempColumnRange(1)

                                            Dim strCellValue As String = npo.GetCellString(intMainLoopRow, intMainLoopCol, False, True)

                                            ' Either label is accepted. The first one found in a
                                            ' row ends that row's column loop.
                                            If strCellValue.Equals("単価適用日") OrElse _
                                               strCellValue.Equals("基礎単価適用年月日") Then

                                                '列数変数
                                                Dim effectiveDateColumnRange As Integer() = New Integer() {intMainLoopCol + 1, intMainLoopCol + 3}

                                                'テキスト整形
                                                strCodeJudgement = JudgementAgricultureForestryCore(npo, _
                                                                                                    intMainLoopRow, _
                                                                                                    effectiveDateColumnRange)

                                                Exit For

                                            End If
                                        Next
                                        If Not strCodeJudgement.Equals(String.Empty) Then
                                            Exit For
                                        End If

                                    Next

                                ' For layouts headed by a year, the gap between the year label and
                                ' its value is measured first and reused as the offset from the
                                ' date label. A year label in column 2 with its value in column 4
                                ' gives intAddNum 2, so a date label in column 1 reads columns 3
                                ' and 4. If all ten cells are empty, intAddNum ends at 10.
                                Case "工事年度", "執行年度"

                                    Dim intAddNum As Integer = 0
                                    For intTempCol As Integer = intLoopCol + 1 To intLoopCol + 10
                                        intAddNum = intAddNum + 1
                                        If Not npo.GetCellString(intLoopRow, intTempCol, True, True).Equals(String.Empty) Then
                                            Exit For
                                        End If
                                    Next

                                    Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, intLoopRow + 25}
                                    Dim tempColumnRange As Integer() = New Integer() {1, 4}

                                    For intRangeRow As Integer = tempRowRange(0) To tempRowRange(1)

                                        For intRangeCol As Integer = tempColumnRange(0) To tempColumnRange(1)

                                            ' The column loop has no Exit For, so a later match in
                                            ' the same row replaces the judgement before the row
                                            ' check below runs.
                                            If npo.GetCellString(intRangeRow, intRangeCol, False, True).Equals("単価適用年月日") Then
                                                Dim effectiveDateColumnRange As Integer() = New Integer() _
                                                {intRangeCol + intAddNum, intRangeCol + intAddNum + 1}

                                                'テキスト整形
                                                strCodeJudgement = JudgementAgricultureForestryCore(npo,
                                                                                                    intRangeRow,
                                                                                                    effectiveDateColumnRange)

                                            End If

                                        Next

                                        If Not strCodeJudgement.Equals(String.Empty) Then
                                            Exit For
                                        End If

                                    Next

                            End Select

                        Next

                        If Not strCodeJudgement.Equals(String.Empty) Then
                            Exit For
                        End If

                    Next

                    If Not strCodeJudgement.Equals(String.Empty) Then
                        Exit For
                    End If

                Next

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            ' This sits outside the Try, so the caller's sheet is restored even when the scan
            ' threw.
            npo.SetWorksheet(currentSheetIndex)
            Return strCodeJudgement

        End Function

        ''' <summary>
        ''' Joins the cells of one row across the given columns and classifies the date text by the
        ''' two characters after the first 付. 公共 or 災害 gives "6" with _dobokuNorinFlg set to 1. Any
        ''' other text gives "1" with the flag set to 0. No 付 at all gives "1" with the flag set to
        ''' 1. For example, text containing 付公共 gives "6". The flag is read later by
        ''' JudgementWaterAndSewageCore and passed to the agriculture reader in Start.
        ''' </summary>
        Private Function JudgementAgricultureForestryCore(ByVal npo As NpoiOperator, _
                                                           ByVal row As Integer, _
                                                           ByVal effectiveDateColumnRange As Integer()) As String

            Dim strCodeJudgement As String = String.Empty

            Try

                Dim strEffectiveDate As String = String.Empty

                'ループし、文字を連結する
                For intRangeCol As Integer = effectiveDateColumnRange(0) To effectiveDateColumnRange(1)

                    ' Cells are joined with no separator, so a date split over several cells is
                    ' judged as one string.
                    strEffectiveDate &= npo.GetCellString(row, intRangeCol, False, True)

                Next

                Dim intPosition As Integer = strEffectiveDate.IndexOf("付")

                ' IndexOf is zero-based, so a 付 at position 0 fails this test and is treated like
                ' no 付 at all.
                If intPosition > 0 Then

                    If CommonFunctions.Substring(strEffectiveDate, intPosition + 1, 2).Equals("公共") OrElse _
                            CommonFunctions.Substring(strEffectiveDate, intPosition + 1, 2).Equals("災害") Then

                        '公共（災害）の場合は土木判定
                        _dobokuNorinFlg = 1
                        strCodeJudgement = "6"

                    Else

                        '一般の場合は一般土木判定
                        _dobokuNorinFlg = 0
                        strCodeJudgement = "1"

                    End If

                Else

                    '土木
                    _dobokuNorinFlg = 1
                    strCodeJudgement = "1"

                End If

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return strCodeJudgement

        End Function

        ''' <summary>
        ''' Scans the sheets before the detail sheet for a design-document title or a 工事年度 heading
        ''' and judges the work-type text found near it. Returns "0" when nothing is found. It
        ''' leaves the operator on the last sheet it set, unlike JudgementAgricultureForestry, which
        ''' restores the caller's sheet.
        ''' </summary>
        Private Function JudgementWaterAndSewageFile(ByVal npo As NpoiOperator, ByVal detailSheetIndex As Integer) _
            As String

            Dim strCodeJudgement As String = String.Empty

            Dim firstSheetIndex As Integer = 1

            Try

                '検索範囲行（始点、終点）
                Dim searchRowRange As Integer() = New Integer() {2, 6}
                '検索範囲列（始点、終点）
                Dim searchColumnRange As Integer() = New Integer() {1, 4}

                ' The scan normally starts at sheet 2 and skips the first sheet. When the detail
                ' sheet is 1 or 2 it starts at sheet 1 instead. Example: detail 5 scans sheets
                ' 2–4, detail 2 scans only sheet 1, and detail 1 scans none.
                If detailSheetIndex <= 2 Then
                    '初期値は1
                    firstSheetIndex = 0
                End If

                For intCnt As Integer = firstSheetIndex + 1 To detailSheetIndex - 1

                    npo.SetWorksheet(intCnt)

                    For intLoopRow As Integer = searchRowRange(0) To searchRowRange(1)
                        For intLoopCol As Integer = searchColumnRange(0) To searchColumnRange(1)

                            Dim strGetCellStringValue As String = npo.GetCellString(intLoopRow, intLoopCol, False, True)

                            Select Case strGetCellStringValue

                                Case "工事設計書", "工事等設計書"

                                    '上水判定
                                    Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, intLoopRow + 15}
                                    Dim tempColumnRange As Integer() = New Integer() {1, 18}

                                    'セル内容判定
                                    For intMainLoopRow As Integer = tempRowRange(0) To tempRowRange(1)
                                        For intMainLoopCol As Integer = tempColumnRange(0) To tempColumnRange(1)

                                            Dim strCellValue As String = npo.GetCellString(intMainLoopRow, intMainLoopCol, False, True)

                                            Select Case strCellValue

                                                ' 工種 reads the two cells to its right with pattern
                                                ' 0, and 工種区分 reads them with pattern 1. The first
                                                ' hit ends this row's column loop.
                                                Case "工種"

                                                    '列数変数
                                                    Dim searchColumn As Integer() = New Integer() {intMainLoopCol + 1, intMainLoopCol + 2}
                                                    'テキスト整形
                                                    strCodeJudgement = JudgementWaterAndSewageCore(npo,
                                                                                                   intMainLoopRow,
                                                                                                   searchColumn,
                                                                                                   0)
                                                    Exit For

                                                Case "工種区分"

                                                    '列数変数
                                                    Dim searchColumn As Integer() = New Integer() {intMainLoopCol + 1, intMainLoopCol + 2}
                                                    'テキスト整形

                                                    strCodeJudgement = JudgementWaterAndSewageCore(npo,
                                                                                                   intMainLoopRow,
                                                                                                   searchColumn,
                                                                                                   1)
                                                    Exit For

                                            End Select


                                        Next
                                        If Not strCodeJudgement.Equals(String.Empty) Then
                                            Exit For
                                        End If

                                    Next

                                ' Only 工事年度 is recognized here, not 執行年度 as in
                                ' JudgementAgricultureForestry.
                                Case "工事年度"

                                    '日付見出し行番号(初期は２行 上水土木県判定）
                                    Dim intAddNum As Integer = 0
                                    '日付見出し行の調整メソッド
                                    For intTempCol As Integer = intLoopCol + 1 To intLoopCol + 10

                                        ' intAddNum is the distance from the year label to the first
                                        ' non-empty cell on its right, at most 10. It offsets the
                                        ' cells read next to 工種区分.
                                        intAddNum = intAddNum + 1

                                        If Not npo.GetCellString(intLoopRow, intTempCol, True, True) _
                                                           .Equals(String.Empty) Then

                                            Exit For

                                        End If

                                    Next

                                    Dim tempRowRange As Integer() = New Integer() {intLoopRow + 1, intLoopRow + 15}
                                    Dim tempColumnRange As Integer() = New Integer() {1, 18}


                                    'セル内容判定
                                    For intMainLoopRow As Integer = tempRowRange(0) To tempRowRange(1)
                                        For intMainLoopCol As Integer = tempColumnRange(0) To tempColumnRange(1)

                                            ' The cells read are offset by intAddNum rather than
                                            ' by the fixed +1 and +2 used under the
                                            ' design-document title.
                                            If npo.GetCellString(intMainLoopRow, intMainLoopCol, False, True) _
                                                .Equals("工種区分") Then

                                                '列数変数
                                                Dim searchColumn As Integer() = New Integer() {intMainLoopCol + intAddNum, intMainLoopCol + intAddNum + 1}
                                                'テキスト整形
                                                strCodeJudgement = JudgementWaterAndSewageCore(npo,
                                                                                                   intMainLoopRow,
                                                                                                   searchColumn,
                                                                                                   1)
                                                Exit For
                                            End If

                                        Next
                                        If Not strCodeJudgement.Equals(String.Empty) Then
                                            Exit For
                                        End If

                                    Next


                            End Select


                        Next

                        If Not strCodeJudgement.Equals(String.Empty) Then
                            Exit For
                        End If

                    Next

                    If Not strCodeJudgement.Equals(String.Empty) Then
                        Exit For
                    End If

                Next

                ' When no work-type text is found, "0" is returned whatever the incoming code was,
                ' so a "6" that reaches this method comes back as "0".
                If strCodeJudgement.Equals(String.Empty) Then
                    strCodeJudgement = "0"
                End If

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return strCodeJudgement

        End Function

        ''' <summary>
        ''' Joins the cells across the range and compares the first four characters with 開削工事, シールド
        ''' and 構造物工. Pattern 0 first drops two leading characters and strips characters with
        ''' PdfImportCommon's pattern One. A match gives "5" for pattern 0, or "7" for pattern 1
        ''' with _dobokuNorinFlg set to 1. No match gives "6" when the flag is already 1, and "0"
        ''' otherwise. Example: pattern 1 with cells 構造物工 and 事 gives 構造物工事, cut to 構造物工, hence "7".
        ''' </summary>
        Private Function JudgementWaterAndSewageCore(ByVal npo As NpoiOperator, _
                                                      ByVal row As Integer, _
                                                      ByVal workTypeColumnRange As Integer(), _
                                                      ByVal pattern As Integer) As String

            Dim strCodeJudgement As String = String.Empty

            'ユーティリティクラスインスタンス化
            Dim importCommon As New PdfImportCommon

            Try

                Dim strWorkType As String = String.Empty

                'ループし、文字を連結する
                For intRangeCol As Integer = workTypeColumnRange(0) To workTypeColumnRange(1)

                    ' Cells are joined with no separator before trimming, so text split across two
                    ' cells is compared as one string.
                    strWorkType &= npo.GetCellString(row, intRangeCol, False, True)

                Next

                '不要な文字列の削除
                If pattern = 0 Then

                    strWorkType = importCommon.DeleteUnnecessaryCharacter(CommonFunctions.Substring(strWorkType, 2),
                                                                               PdfImportCommon.DeleteCharacterPattern.One)

                End If

                If strWorkType.Length > 4 Then

                    strWorkType = strWorkType.Substring(0, 4)

                End If

                If CommonFunctions.MatchingValues(strWorkType, New String() {"開削工事", "シールド", "構造物工"}) Then

                    If pattern = 0 Then

                        '上水
                        strCodeJudgement = "5"

                    Else

                        '土木
                        _dobokuNorinFlg = 1

                        '土木(一般県市工事)
                        strCodeJudgement = "7"

                    End If
                Else
                    ' The flag set earlier by JudgementAgricultureForestryCore decides between "6"
                    ' and "0", so this result depends on the order of the scans in
                    ' GetFileContractingAgencyCode.
                    If _dobokuNorinFlg = 1 Then
                        '農林
                        strCodeJudgement = "6"

                    Else
                        '一般土木
                        strCodeJudgement = "0"
                    End If

                End If

            Catch ex As Exception

                Logger.WriteError(ex)

            End Try

            Return strCodeJudgement

        End Function

        ''' <summary>
        ''' 工事名、工事場所の取得
        ''' </summary>
        ''' <returns>値が取得できない場合false</returns>
        ''' <remarks></remarks>
        Private Function GetConstrunctionNameAndPlace(ByVal npo As NpoiOperator, ByVal Partten As Integer) As Boolean

            ' Appends cell text to _KoujiName and/or _KoujiPlace, reading the cells to the right
            ' of the anchor at _KoujiRow/_KoujiCol, which the caller must set first. This method
            ' only appends and never clears, so every hit during detection adds to the same
            ' strings. Patterns 2 to 4 read four cells: 2 reads the name from the anchor row, 3
            ' the place from the anchor row, and 4 the place from the row below. Patterns 5 and 6
            ' read ten cells. Returns False only when reading throws.
            Dim blnReturn As Boolean = True

            Try

                'Patternをもとに実行処理の判定

                Select Case Partten
                    ' Pattern 1 appends the four cells of the anchor row to the name and those of
                    ' the row below to the place.
                    Case 1

                        '終点まで

                        For intTempCol As Integer = _KoujiCol + 1 To _KoujiCol + 4
                            ' Example: an anchor at row 4, column 1 reads columns 2–5 of row 4
                            ' into the name and columns 2–5 of row 5 into the place.
                            _KoujiName &= npo.GetCellString(_KoujiRow, intTempCol, False, True)
                            _KoujiPlace &= npo.GetCellString(_KoujiRow + 1, intTempCol, False, True)
                        Next

                    Case 2
                        '終点まで
                        For intTempCol As Integer = _KoujiCol + 1 To _KoujiCol + 4
                            _KoujiName &= npo.GetCellString(_KoujiRow, intTempCol, False, True)

                        Next
                    Case 3
                        '終点まで
                        For intTempCol As Integer = _KoujiCol + 1 To _KoujiCol + 4
                            _KoujiPlace &= npo.GetCellString(_KoujiRow, intTempCol, False, True)

                        Next

                    Case 4
                        '終点まで
                        For intTempCol As Integer = _KoujiCol + 1 To _KoujiCol + 4
                            _KoujiPlace &= npo.GetCellString(_KoujiRow + 1, intTempCol, False, True)
                        Next

                    ' Here the name comes from the row below the anchor and the place from the
                    ' anchor row itself, the reverse of pattern 1.
                    Case 5
                        '終点まで
                        For intTempCol As Integer = _KoujiCol + 1 To _KoujiCol + 10
                            _KoujiName &= npo.GetCellString(_KoujiRow + 1, intTempCol, False, True)
                            _KoujiPlace &= npo.GetCellString(_KoujiRow, intTempCol, False, True)
                        Next

                    Case 6
                        '終点まで
                        For intTempCol As Integer = _KoujiCol + 1 To _KoujiCol + 10
                            _KoujiName &= npo.GetCellString(_KoujiRow, intTempCol, False, True)
                        Next

                End Select

            Catch ex As Exception

                Logger.WriteError(ex)

                blnReturn = False

            End Try

            Return blnReturn

        End Function

        ''' <summary>
        ''' 文字列比較
        ''' </summary>
        ''' <param name="npo">Excelモジュール</param>
        ''' <param name="rowArea">行：範囲（始点、終点）</param>
        ''' <param name="columnArea">列：範囲（始点、終点）</param>
        ''' <param name="compareText">文字列</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function MatchingRegionCellValueString(ByVal npo As NpoiOperator,
                                                       ByVal rowArea As Integer(),
                                                       ByVal columnArea As Integer(),
                                                       ByVal compareText As String) As Boolean

            ' Scans rows, then columns, and stops at the first cell equal to compareText,
            ' recording its position in _KoujiRow/_KoujiCol for GetConstrunctionNameAndPlace. The
            ' fields are left unchanged when nothing matches. An exception is logged and reported
            ' as no match.
            Dim blnReturn As Boolean = False

            Try
                For rowIndex As Integer = rowArea(0) To rowArea(1)
                    For columnIndex As Integer = columnArea(0) To columnArea(1)

                        ' The comparison is an exact String.Equals, so a longer label such as 工事名称
                        ' does not match 工事名.
                        If npo.GetCellString(rowIndex, columnIndex, False, True).Equals(compareText) Then
                            _KoujiRow = rowIndex
                            _KoujiCol = columnIndex
                            blnReturn = True
                            Exit For
                        End If

                    Next

                    If blnReturn Then
                        Exit For
                    End If

                Next
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return blnReturn

        End Function

        ''' <summary>
        ''' 本工事費内訳のシートインデックス取得
        ''' </summary>
        ''' <param name="npo">Excelモジュール</param>
        ''' <returns></returns>
        ''' <remarks>見つかりなければ-1を返す</remarks>
        Private Function GetConstructionCostsDetailSheetIndex(ByVal npo As NpoiOperator) As Integer

            '検索範囲行（始点、終点）
            Dim searchRowRange As Integer() = New Integer() {2, 6}
            '検索範囲列（始点、終点）
            Dim searchColumnRange As Integer() = New Integer() {1, 4}

            ' Visits sheets 1 to NumberOfSheets, and the first match wins. The operator is left on
            ' the sheet where the search stopped, so later helpers set their own sheet before
            ' reading.
            Dim detailSheetIndex As Integer = -1

            Try

                Dim intSheetCount As Integer = npo.NumberOfSheets

                For intCnt As Integer = 1 To intSheetCount

                    npo.SetWorksheet(intCnt)

                    For intLoopRow As Integer = searchRowRange(0) To searchRowRange(1)
                        For intLoopCol As Integer = searchColumnRange(0) To searchColumnRange(1)
                            ' The first six characters are compared (the length of 本工事費内訳), so a
                            ' cell reading 本工事費内訳書 also matches.
                            If CommonFunctions.Substring(npo.GetCellString(intLoopRow, intLoopCol, False, True), 0, _
                                                         "本工事費内訳".Length).Equals("本工事費内訳") Then
                                detailSheetIndex = intCnt
                                Exit For
                            End If
                        Next
                        If Not detailSheetIndex.Equals(-1) Then
                            Exit For
                        End If
                    Next

                    If Not detailSheetIndex.Equals(-1) Then
                        Exit For
                    End If
                Next
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
            Return detailSheetIndex
        End Function
        ''' <summary>
        ''' 発注機関が、パラメータで指定された発注機関と一致するか判定
        ''' </summary>
        ''' <param name="fileAgencyCode">発注機関コード（ファイル名による判定）</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function MatchContractingAgency(ByVal fileAgencyCode As String) As Boolean
            ' Accepts a detected code only in its pairing with both arguments. Work category 1
            ' accepts codes 0, 6 or 2 with agency argument 11 or 01. Category 2 accepts code 1
            ' with 12. Category 3 accepts code 3 with 13, or code 4 with 03. Category 4 accepts
            ' codes 5 or 7 with 11. The agency argument is compared as text, so 1 does not equal
            ' 01.
            Dim blnReturn As Boolean = False
            ' This parse cannot fail here, because CheckParameter has already confirmed that the
            ' work category parses to 1–4.
            Dim argAgencyKind As Integer = Integer.Parse(_args(PDFImportDefinition.ArgIndex.WorkKubun))

            Select Case argAgencyKind
                Case 1
                    '一般土木
                    Select Case fileAgencyCode
                        Case "0", "6", "2"
                            '"0"=一般土木県 , "6" =一般土木県,"2"=一般土木(国土交通省）
                            If _args(PDFImportDefinition.ArgIndex.ContractingAgencyCode) = "11" Or _args(PDFImportDefinition.ArgIndex.ContractingAgencyCode) = "01" Then
                                '鹿屋市(日置市発注工事を同時取込)の場合
                                blnReturn = True
                            End If
                    End Select
                Case 2
                    '治山・林道：県

                    Select Case fileAgencyCode

                        '"1"＝治山・林道:県の場合
                        Case "1"
                            If _args(PDFImportDefinition.ArgIndex.ContractingAgencyCode) = "12" Then

                                blnReturn = True

                            End If

                    End Select


                Case 3
                    '土地改良：県・局

                    Select Case fileAgencyCode

                        Case "3"
                            If _args(PDFImportDefinition.ArgIndex.ContractingAgencyCode) = "13" Then

                                blnReturn = True

                            End If

                            '局の場合
                        Case "4"
                            If _args(PDFImportDefinition.ArgIndex.ContractingAgencyCode) = "03" Then

                                blnReturn = True

                            End If

                    End Select

                Case 4
                    Select Case fileAgencyCode

                        '上水
                        Case "5", "7"
                            If _args(PDFImportDefinition.ArgIndex.ContractingAgencyCode) = "11" Then
                                blnReturn = True

                            End If


                    End Select

            End Select

            Return blnReturn

        End Function

    End Class
End Namespace
