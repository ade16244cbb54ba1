' Reads an estimate workbook through NpoiOperator into in-memory entity lists: one construction
' header, direct-cost breakdown rows and common temporary-cost rows. Read opens the workbook,
' creates fresh lists and the header entity Hent, then GetConstrunctionNameAndPlace scans the
' first sheet for the name and kind of construction and decides which sheet the breakdown starts
' on. GetDetailDirect then walks rows across sheets, finds the column headings with
' GetSheetColumnIndex and passes each row first to GetDetailDirectData and, after the switch, to
' GetDetailTemporaryData. Hent, _SkipFlg and _temporaryFlg are shared between these methods, and
' Read must run before the properties return lists. Exceptions are logged rather than thrown, so a
' failed read can leave the lists partly filled.
Imports Tortalix.Standard
Imports Tortalix.Standard.CommonFunctions
Imports Tortalix.Standard.Logging

Namespace Utility
    ''' <summary>
    ''' Owns the workbook operator. Dispose closes and disposes it, including one that a caller
    ''' passed in, so callers should not keep using that operator afterwards.
    ''' </summary>
    Public Class AgriculturalBureauLandsImprovementReader
        Implements IDisposable

#Region "enum"

#End Region

#Region "定数"
        ''' <summary>
        ''' Positions in the two-element {start, end} arrays that each scanning method uses for its
        ''' row and column ranges.
        ''' </summary>
        Const IdxMin As Integer = 0
        Const IdxMax As Integer = 1
#End Region

#Region "メンバー変数"

        ''' <summary>
        ''' Copied into both WorkKubun and TypeNumber of the header and of every detail row, and
        ''' used as the estimate division when looking up the kind-of-construction code.
        ''' </summary>
        Private _estimateDivision As String = String.Empty

        Private _excelFileAddress As String = String.Empty

        ''' <summary>
        ''' Stays Nothing when the path constructor fails to open the file. Read then fails at Open,
        ''' logs the error and leaves every list Nothing.
        ''' </summary>
        Private _npo As NpoiOperator = Nothing

        Private _uchiwakeNumber As String = String.Empty

        ''' <summary>
        ''' False while rows go to the direct list and True once GetDetailDirectData has signalled
        ''' the switch. Within one GetDetailDirect call it is never set back to False.
        ''' </summary>
        Private _temporaryFlg As Boolean

        Private _AiraFlg As Integer = 0

        Private _DirectFlg As Integer = 0

        ''' <summary>
        ''' Shared by both detail readers. Set when a row's note starts with 算出数量, 出数量 or 数量, and
        ''' cleared only after the extra quantity row for that row has been written.
        ''' </summary>
        Private _SkipFlg As Boolean = False

        Private _NourinFlg As Boolean = False

        ''' <summary>
        ''' The single header entity built by Read. The detail readers copy WorkKubun, TypeNumber,
        ''' KoujiNumber and TanTekYmd from it, so it must exist before they run.
        ''' </summary>
        Dim Hent As Entities.KoujiHEntity = Nothing

        ''' <summary>
        ''' All lists are Nothing until Read runs, and each Read replaces them with new lists.
        ''' </summary>
        Private _header As List(Of Entities.KoujiHEntity) = Nothing

        Private _directDetail As List(Of Entities.KoujiUchiwakeDEntity) = Nothing

        Private _commonTemporary As List(Of Entities.KoujiUchiwakeKEntity) = Nothing

        Private _constHeader As List(Of Entities.KoujiSekoUchiwakeEntity) = Nothing

        Private _constDetail As List(Of Entities.KoujiSekouUchiwakeDEntity) = Nothing

        Private _unitPrice As List(Of Entities.KoujiTankaTokuteiEntity) = Nothing

        Private _unitList As List(Of Entities.KoujiTankaIchiranEntity) = Nothing

        ''' <summary>
        '''  詳細列のインデックスを属性として持つ構造体 
        ''' </summary>
        ''' <remarks></remarks>
        Private Structure DetailColumnIndex
            ''' <summary>
            ''' Column numbers are zero-based like the cell reads. A heading that is never found
            ''' leaves its column at 0.
            ''' </summary>
            Dim Construction As Integer '工種・種目
            Dim Standard As Integer     '規格
            Dim Unit As Integer         '単位
            Dim Quantity As Integer     '数量
            Dim Note As Integer         '備考
            Dim SheetIndex As Integer   'シートインデックス
            ''' <summary>
            '''  コンストラクタ 
            ''' </summary>
            ''' <param name="sheetIdx">シートインデックス</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal sheetIdx As Integer)
                ' Every column starts at 0, so a heading that GetSheetColumnIndex does not find
                ' makes reads of that field use column 0.
                Me.SheetIndex = sheetIdx
                Me.Construction = 0
                Me.Standard = 0
                Me.Unit = 0
                Me.Quantity = 0
                Me.Note = 0
            End Sub
        End Structure

#End Region

#Region "プロパティ"

        ''' <summary>
        ''' Each property returns the reader's own list rather than a copy, so changes made by a
        ''' caller are seen by the reader too. Before Read they return Nothing.
        ''' </summary>
        Friend ReadOnly Property ConstructionHeaderData As List(Of Entities.KoujiHEntity)
            Get
                Return _header
            End Get
        End Property

        Friend ReadOnly Property ConstrunctionDetailDirectData As List(Of Entities.KoujiUchiwakeDEntity)
            Get
                Return _directDetail
            End Get
        End Property

        Friend ReadOnly Property CommonTemporaryInstallation As List(Of Entities.KoujiUchiwakeKEntity)
            Get
                Return _commonTemporary
            End Get
        End Property

        Friend ReadOnly Property ConstructinBreakdownHeadData As List(Of Entities.KoujiSekoUchiwakeEntity)
            Get
                Return _constHeader
            End Get
        End Property

        Friend ReadOnly Property ConstructionBreakdownDetailData As List(Of Entities.KoujiSekouUchiwakeDEntity)
            Get
                Return _constDetail
            End Get
        End Property

        Friend ReadOnly Property UnitPriceIdentificationData As List(Of Entities.KoujiTankaTokuteiEntity)
            Get
                Return _unitPrice
            End Get
        End Property


        Friend ReadOnly Property UnitPriceListData As List(Of Entities.KoujiTankaIchiranEntity)
            Get
                Return _unitList
            End Get
        End Property

#End Region

#Region "コンストラクタ"

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' A failure to create the operator is only logged. The object is still built, with _npo
        ''' left as Nothing.
        ''' </summary>
        Friend Sub New(ByVal estimateDivision As String, ByVal excelFileAddress As String)
            Me.New()
            Me._estimateDivision = estimateDivision
            Me._excelFileAddress = excelFileAddress
            Try
                Me._npo = New NpoiOperator(Me._excelFileAddress)

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The operator must already exist. The file address is taken from it rather than passed
        ''' in.
        ''' </summary>
        Friend Sub New(ByVal estimateDivision As String, ByVal npo As NpoiOperator)
            Me.New()
            Me._estimateDivision = estimateDivision
            Me._npo = npo
            If Me._npo Is Nothing Then
                Throw New NullReferenceException("Npoi Operater のインスタンスが有効ではありません。")
            End If
            Me._excelFileAddress = Me._npo.FileAddress
        End Sub

#End Region

#Region "メソッド"

        ''' <summary>
        ''' Each call discards earlier results by creating new lists. Static counters in the detail
        ''' readers, however, carry over from earlier calls on the same instance.
        ''' </summary>
        Friend Sub Read()
            Dim importCommon As PdfImportCommon
            Try
                '共通関数インスタンス取得
                importCommon = New PdfImportCommon()

                ' The workbook is opened before any list is created. If Open throws, the lists
                ' stay as they were before this call.
                Me._npo.Open()

                Me._header = New List(Of Entities.KoujiHEntity)
                Me._directDetail = New List(Of Entities.KoujiUchiwakeDEntity)
                Me._commonTemporary = New List(Of Entities.KoujiUchiwakeKEntity)
                Me._constHeader = New List(Of Entities.KoujiSekoUchiwakeEntity)
                Me._constDetail = New List(Of Entities.KoujiSekouUchiwakeDEntity)
                Me._unitPrice = New List(Of Entities.KoujiTankaTokuteiEntity)
                Me._unitList = New List(Of Entities.KoujiTankaIchiranEntity)

                ' Hent is added to _header before its fields are filled in. The list holds the
                ' same object, so the later assignments, including those made by the other
                ' methods, show up in the list.
                Hent = New Entities.KoujiHEntity
                Me._header.Add(Hent)

                Hent.KoujiNumber = Definition.PDFImportDefinition.ConstrunctionNumber
                ' The creation date is today's date as text in yyyy/MM/dd form.
                Hent.Sakusei = (System.DateTime.Now.ToString("yyyy/MM/dd"))
                Hent.WorkKubun = Me._estimateDivision
                Hent.TypeNumber = Me._estimateDivision
                Hent.KoujiKubun = "1"
                ' The tax rate comes from the shared import helper when Read runs, not from the
                ' workbook.
                Hent.ShohiZei = importCommon.GetTaxRate()


                'デフォルト内訳書取得処理1
                Dim additionStartIndex As Integer = Me.GetConstrunctionNameAndPlace()
                '工事件名・場所、工事工期の開始シートインデックス
                Dim headerSheetStart As Integer = additionStartIndex
                '内訳データの開始シートインデックス
                Dim detailSheetStart As Integer = additionStartIndex

                ' Fills in the fixed header codes.
                Me.GetBasicInformation(headerSheetStart, detailSheetStart)

                ' Both start indexes hold the same value, so the breakdown is read from the sheet
                ' chosen by GetConstrunctionNameAndPlace.
                Me.GetDetailDirect(detailSheetStart)
            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            ' Runs after the catch as well, so the workbook is closed whether or not reading
            ' failed. It is skipped only when no operator exists.
            If Not Me._npo Is Nothing Then Me._npo.Close()
        End Sub

        ''' <summary>
        ''' Returns the sheet where the breakdown starts: 1 by default, or 2 when a row of sheet 1
        ''' starts with 九州農政局. On the way it fills Hent's construction name and kind code from rows
        ''' 4 to 10, column 1. An exception is logged and the value found so far is returned.
        ''' </summary>
        Private Function GetConstrunctionNameAndPlace() As Integer
            Dim addition As Integer = 1 'シートインデックス加算値
            Dim kousyuName As String = String.Empty
            Try
                ' The rows scanned on sheet 1 are 4 to 10 inclusive.
                Dim IdxLV() As Integer = {4, 10}

                Me._npo.SetWorksheet(addition)
                For idxL = IdxLV(IdxMin) To IdxLV(IdxMax)

                    Dim cellValue = Me._npo.GetCellString(idxL, 1, False, True)
                    ' Matching uses only the first five characters of the cell, so any text that
                    ' follows a heading does not affect which case is chosen.
                    Select Case Substring(cellValue, 0, 5)
                        Case "積算参考資"
                            ' Appends the row above the 積算参考資 line. When more than one such line
                            ' appears, the name parts are concatenated.
                            Hent.KoujiName &= Me._npo.GetCellString(idxL - 1, 1, True, False)

                        Case "【工種区分"
                            ' Cuts the five heading characters and their separator, then the
                            ' closing bracket. Example: "【工種区分：水路】" gives "水路】" after Substring
                            ' from 6, and "水路" after the last character is dropped.
                            kousyuName = Substring(cellValue, 6)
                            kousyuName = Substring(kousyuName, 0, kousyuName.Length - 1)
                            Hent.Kousyu = Me.GetKindOfConstructionCode(kousyuName)

                        Case "【工種別："
                            ' Here the heading is four characters plus the separator. Example:
                            ' "【工種別：水路】" gives "水路】" after Substring from 5, and then "水路".
                            kousyuName = Substring(cellValue, 5)
                            kousyuName = Substring(kousyuName, 0, kousyuName.Length - 1)
                            Hent.Kousyu = Me.GetKindOfConstructionCode(kousyuName)

                        Case "九州農政局"
                            ' Stops the scan, so rows below this one are not read for the name or
                            ' kind.
                            addition = 2
                            Exit For
                        Case Else
                    End Select

                Next

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return addition

        End Function

        Private Sub GetBasicInformation(ByVal sheetStart As Integer, ByVal detailSheetStart As Integer)

            Try
                ' Fixed header codes. They are set the same way for every workbook.
                Hent.Hatyu = "03"
                Hent.Kurai = "2"
                Hent.ShukyuFlag = "0"
                Hent.ShukyuFlag2 = "0"

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

        End Sub


        ''' <summary>
        ''' Walks the breakdown row by row from detailSheetStart across the following sheets. It
        ''' stops at the 共通仮設費（率計上） row, at the end of the workbook, or at a sheet whose title marks
        ''' the design sheets. IdxLV holds the first data row, 2, and the last row of the current
        ''' sheet, which is refreshed each time a sheet starts.
        ''' </summary>
        Private Sub GetDetailDirect(ByVal detailSheetStart As Integer)
            Dim IdxLV() As Integer = {2, 0}
            Dim detailSheetIdx As Integer
            Dim detailRowIdx As Integer
            Dim detailNumber As Integer
            Dim columnIndex As DetailColumnIndex

            Try
                detailSheetIdx = detailSheetStart    '内訳書の開始シートインデックスをセット
                detailRowIdx = IdxLV(IdxMin)         '内訳データの開始行インデックスをセット
                detailNumber = 0            '内訳データの通し番号の初期値をセット
                Me._npo.SetWorksheet(detailSheetIdx)
                Me._temporaryFlg = False
                Do
                    ' Runs once at the top of each sheet. Only sheets titled 積算参考資料 at cell (3,3)
                    ' get their columns located again, and other sheets keep the previous sheet's
                    ' columns.
                    If detailRowIdx = IdxLV(IdxMin) Then
                        IdxLV(IdxMax) = Me._npo.LastRowNum + 1    ' LastRowNum is 0-based; this is the sheet's last row.
                        If Me._npo.GetCellString(3, 3, True, True).Equals("積算参考資料") Then
                            '工事内訳書の場合
                            columnIndex = New DetailColumnIndex(detailSheetIdx)
                            ' GetSheetColumnIndex moves detailRowIdx to the heading row, and the
                            ' increment below moves past it. Example: headings on row 3 mean data
                            ' starts on row 4.
                            If Not Me.GetSheetColumnIndex(detailRowIdx, columnIndex) Then
                                ' A sheet without headings ends the walk normally once rows have
                                ' been numbered in the current mode. If no row has been numbered,
                                ' the exception is thrown and then logged by the catch below.
                                If 0 < detailNumber Then
                                    Exit Do
                                Else
                                    Throw New Exception("工事内訳書データではありません！")
                                End If
                            End If
                        End If
                        detailRowIdx += 1
                    End If

                    If Not Me._temporaryFlg Then
                        ' When the direct reader signals the switch, the same row is also handed
                        ' to the temporary reader on this pass, with numbering restarted at 0.
                        If Me.GetDetailDirectData(detailNumber, detailSheetIdx, detailRowIdx, columnIndex) Then
                            Me._temporaryFlg = True
                            detailNumber = 0    '仮設データに移行する場合、通し番号の初期化する。
                        End If
                    End If

                    If Me._temporaryFlg Then
                        ' The temporary reader returns True only on the 共通仮設費（率計上） row, and that
                        ' ends the whole walk.
                        If Me.GetDetailTemporaryData(detailNumber, detailSheetIdx, detailRowIdx, columnIndex) Then
                            Exit Do
                        End If
                    End If

                    detailRowIdx += 1
                    ' Past the sheet's last row, the walk moves to the next sheet and starts again
                    ' at row 2.
                    If detailRowIdx > IdxLV(IdxMax) Then
                        detailSheetIdx += 1
                        ' The walk also ends when the index passes the sheet count reported by the
                        ' operator.
                        If detailSheetIdx > Me._npo.NumberOfSheets Then
                            Exit Do
                        End If
                        Me._npo.SetWorksheet(detailSheetIdx)
                        ' Stops before reading a sheet whose cell (3,2) matches one of the listed
                        ' design-sheet titles, or whose cell (2,1) is 設計基本情報.
                        If CommonFunctions.MatchingValues(Me._npo.GetCellString(3, 2, False, True), {"工事設計書", "工事等設計書", "設計基本情報"}) OrElse Me._npo.GetCellString(2, 1, False, True).Equals("設計基本情報") Then
                            Exit Do
                        End If
                        detailRowIdx = IdxLV(IdxMin)
                    End If
                Loop

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Searches rows row to 4 and columns 1 to 26 for the heading texts and records the column
        ''' of each one. It returns True as soon as 備考 is found, so headings to the right of 備考 are
        ''' not recorded. row is ByRef and is left on the row where the search stopped. If 備考 is not
        ''' found by row 4, the function returns False with row left at 5.
        ''' </summary>
        Private Function GetSheetColumnIndex(ByRef row As Integer, ByRef columnIndex As DetailColumnIndex) As Boolean
            Dim result As Boolean = True
            Dim cellValue As String

            Try
                Dim IdxLV() As Integer = {row, 4}
                Dim IdxCV() As Integer = {1, 26}
                Dim idxC As Integer = IdxCV(IdxMin)

                Do
                    ' Matching is on the whole trimmed cell text. Both the half-width and
                    ' full-width middle-dot forms of 工種・種目 are accepted.
                    cellValue = Me._npo.GetCellString(row, idxC, True, True)
                    Select Case cellValue
                        Case "工種･種目", "工種・種目"
                            columnIndex.Construction = idxC
                        Case "規格"
                            columnIndex.Standard = idxC
                        Case "単位"
                            columnIndex.Unit = idxC
                        Case "数量"
                            columnIndex.Quantity = idxC
                        Case "備考"
                            columnIndex.Note = idxC
                            ' Leaving the Try here skips the result = False below, so finding 備考
                            ' is what makes the function return True.
                            Exit Try
                        Case Else
                    End Select

                    idxC += 1
                    ' After column 26 the search wraps to column 1 of the next row.
                    If idxC > IdxCV(IdxMax) Then
                        row += 1
                        idxC = IdxCV(IdxMin)
                        If row > IdxLV(IdxMax) Then
                            Exit Do
                        End If
                    End If
                Loop

                result = False

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Returns True on 共通仮設費（率計上） and on the headings that start the temporary
        ''' section. Rows with an empty name are skipped. number is
        ''' incremented once per stored row, or twice when the note adds the extra row.
        ''' </summary>
        Private Function GetDetailDirectData(ByRef number As Integer, ByRef sheet As Integer, ByRef row As Integer, ByVal columnIndex As DetailColumnIndex) As Boolean
            Dim result As Boolean = False
            Try
                ' Static locals in an instance method keep their values on this object between
                ' calls, including across separate Read calls. Because of this, block numbers
                ' continue from earlier rows rather than restarting per sheet.
                Static detailRow As Entities.KoujiUchiwakeDEntity = Nothing
                ' One counter per level, 0 to 4, forming the BlockNumber1 to BlockNumber5 position
                ' of the current row.
                Static blockInfo(4) As Integer
                Dim construction As String = String.Empty
                Dim character As String = String.Empty
                Dim kindinfo As String
                Dim level As Integer = 0
                Dim quantity As String
                ' Nothing shown changes this from 0, so GetKindOfConstructionNumber derives the
                ' kind from block depth.
                Static detailCount_f As Integer = 0
                Dim importCommon As New PdfImportCommon

                '工種・種目列の値を取得
                construction = Me._npo.GetCellString(sheet, row, columnIndex.Construction, False, False)

                construction = importCommon.DeleteUnnecessaryCharacter(construction, PdfImportCommon.DeleteCharacterPattern.Three)
                ' An empty name after cleanup stores nothing and returns False, so the walk moves
                ' to the next row.
                If construction.Equals(String.Empty) Then
                    'エンプティなら取込対象としない。
                    Exit Try
                ElseIf Substring(construction, 0, 10).Equals("共通仮設費（率計上）") Then
                    Return True
                Else
                    kindinfo = StrConv(Substring(construction, 0, 1), VbStrConv.Wide)
                    If kindinfo.Equals("・") Or kindinfo.Equals("－") Then
                        ' Index 0 is the mark already tested, so counting starts at the second
                        ' character, and full-width spaces are skipped without counting. Example:
                        ' "・・・掘削" gives level 2 and "・掘削" gives level 0. Only the first character is
                        ' widened, so a later half-width mark stops the count.
                        For i = 1 To construction.Length
                            character = Substring(construction, i, 1)
                            If character = "・" Or character = "－" Or character = "　" Then
                                If character <> "　" Then
                                    level += 1
                                End If
                                Continue For
                            Else
                                Exit For
                            End If
                        Next
                    Else
                        ' Rows without a leading mark get level 4 but are stored only when they
                        ' are the 直接工事費 heading, which is reset to level 0. Any other unmarked row
                        ' leaves without storing anything.
                        level = 4
                        ' The 運搬費 and 準備費 tests compare everything after the first three
                        ' characters, so they match only names whose tail is exactly that word.
                        ' The other tests compare a prefix.
                        If Substring(construction, 0, 5).Equals("直接工事費") _
                            Or Substring(construction, 0, 5).Equals("間接工事費") _
                            Or Substring(construction, 3).Equals("運搬費") _
                            Or Substring(construction, 3).Equals("準備費") _
                            Or Substring(construction, 0, 3).Equals("仮設費") _
                            Or Substring(construction, 0, 3).Equals("役務費") _
                            Or Substring(construction, 0, 3).Equals("営繕費") _
                            Or Substring(construction, 0, 5).Equals("技術管理費") _
                            Or Substring(construction, 0, 6).Equals("一括計上価格") _
                            Or Substring(construction, 0, 9).Equals("事業損失防止施設費") _
                            Or Substring(construction, 0, 11).Equals("無償貸与機械･支給品費") Then
                            level = 0
                            If Substring(construction, 0, 5).Equals("直接工事費") Then
                            Else
                                ' Returning True makes GetDetailDirect switch to temporary mode,
                                ' restart detailNumber and pass this same row to
                                ' GetDetailTemporaryData, which skips it. The heading row itself is
                                ' stored in neither list.
                                result = True
                                Exit Try
                            End If
                        Else
                            Exit Try
                        End If
                    End If
                End If

                '特記事項または備考
                If Substring(Me._npo.GetCellString(sheet, row, columnIndex.Note, True, False), 0, 4).Equals("算出数量") Then
                    _SkipFlg = True
                ElseIf Substring(Me._npo.GetCellString(sheet, row, columnIndex.Note, True, False), 0, 3).Equals("出数量") Then
                    _SkipFlg = True
                ElseIf Substring(Me._npo.GetCellString(sheet, row, columnIndex.Note, True, False), 0, 2).Equals("数量") Then
                    _SkipFlg = True
                End If
                ' The quantity is read as text before the level decides whether it is used. The
                ' extra row uses it as well.
                quantity = Me._npo.GetCellString(sheet, row, columnIndex.Quantity, True, False)

                detailRow = New Entities.KoujiUchiwakeDEntity
                detailRow.WorkKubun = Me.Hent.WorkKubun
                detailRow.TypeNumber = Me.Hent.TypeNumber
                detailRow.KoujiNumber = Me.Hent.KoujiNumber
                detailRow.TankaTekiyoubi = Me.Hent.TanTekYmd
                ' Direct rows always carry 10000000 as the cost division. The temporary reader
                ' uses 10110000.
                detailRow.KeihiKubun = "10000000"   '経費区分 直接工事費：10000000 共通仮設費(工事原価)：10110000
                ' Numbering is incremented before it is assigned, so the first row after a reset
                ' is number 1.
                number += 1
                detailRow.Number = number
                With detailRow
                    .Meisyo = Me._npo.GetCellString(sheet, row, columnIndex.Construction, True, False)
                    .Kikaku = Me._npo.GetCellString(sheet, row, columnIndex.Standard, True, False)
                    ' Levels 0 to 2 are summary rows stored as one 式. Only level 3 and deeper read
                    ' the unit and quantity cells. An empty or non-numeric quantity is stored as 0.
                    If level < 3 Then
                        .TaniName = "式"
                        .Suryo1 = 1
                        .Suryo2 = 0
                    Else
                        .TaniName = Me._npo.GetCellString(sheet, row, columnIndex.Unit, True, False)
                        .Suryo1 = If(IsNumeric(quantity), CDbl(quantity), 0)
                        .Suryo2 = 0
                    End If
                    .Bikou1 = Me._npo.GetCellString(sheet, row, columnIndex.Note, True, False)
                End With
                Me._directDetail.Add(detailRow)


                ' Counting a level resets every deeper level. Example: after (1,2,1,0,0), a level 1
                ' row gives (1,3,0,0,0) and a level 0 row gives (2,0,0,0,0). level 4 and above all
                ' count in the fifth level.
                Select Case level
                    Case 0
                        blockInfo(0) += 1
                        blockInfo(1) = 0
                        blockInfo(2) = 0
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                    Case 1
                        blockInfo(1) += 1
                        blockInfo(2) = 0
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                    Case 2
                        blockInfo(2) += 1
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                    Case 3
                        blockInfo(3) += 1
                        blockInfo(4) = 0
                    Case Else
                        blockInfo(4) += 1
                End Select
                detailRow.BlockNumber1 = blockInfo(0)
                detailRow.BlockNumber2 = blockInfo(1)
                detailRow.BlockNumber3 = blockInfo(2)
                detailRow.BlockNumber4 = blockInfo(3)
                detailRow.BlockNumber5 = blockInfo(4)

                ' The kind number is the position of the deepest nonzero counter plus one.
                ' Example: (1,3,0,0,0) gives 2 and (1,3,2,1,0) gives 4.
                detailRow.KousyuNumber = Me.GetKindOfConstructionNumber(blockInfo, detailCount_f)

                ' The extra row lands on the same level as the first, as its next sibling, because
                ' level is raised by one and the cases below are shifted by one too. Example: a level
                ' 1 row numbered (1,2,0,0,0) as 式 1 is followed by this row at (1,3,0,0,0) with
                ' the sheet quantity. Its unit and quantity are read whatever the level.
                If _SkipFlg Then
                    ' The extra row copies name, standard and note from the same sheet row, so the
                    ' two stored rows differ only in unit, quantity, numbering and block position.
                    detailRow = New Entities.KoujiUchiwakeDEntity
                    detailRow.WorkKubun = Me.Hent.WorkKubun
                    detailRow.TypeNumber = Me.Hent.TypeNumber
                    detailRow.KoujiNumber = Me.Hent.KoujiNumber
                    detailRow.TankaTekiyoubi = Me.Hent.TanTekYmd
                    detailRow.KeihiKubun = "10000000"   '経費区分 直接工事費：10000000 共通仮設費(工事原価)：10110000
                    number += 1
                    detailRow.Number = number
                    With detailRow
                        .Meisyo = Me._npo.GetCellString(sheet, row, columnIndex.Construction, True, False)
                        .Kikaku = Me._npo.GetCellString(sheet, row, columnIndex.Standard, True, False)
                        .TaniName = Me._npo.GetCellString(sheet, row, columnIndex.Unit, True, False)
                        .Suryo1 = If(IsNumeric(quantity), CDbl(quantity), 0)
                        .Suryo2 = 0
                        .Bikou1 = Me._npo.GetCellString(sheet, row, columnIndex.Note, True, False)
                    End With
                    Me._directDetail.Add(detailRow)

                    level += 1
                    Select Case level
                        Case 1
                            blockInfo(0) += 1
                            blockInfo(1) = 0
                            blockInfo(2) = 0
                            blockInfo(3) = 0
                            blockInfo(4) = 0
                        Case 2
                            blockInfo(1) += 1
                            blockInfo(2) = 0
                            blockInfo(3) = 0
                            blockInfo(4) = 0
                        Case 3
                            blockInfo(2) += 1
                            blockInfo(3) = 0
                            blockInfo(4) = 0
                        Case 4
                            blockInfo(3) += 1
                            blockInfo(4) = 0
                        Case Else
                            blockInfo(4) += 1
                    End Select
                    detailRow.BlockNumber1 = blockInfo(0)
                    detailRow.BlockNumber2 = blockInfo(1)
                    detailRow.BlockNumber3 = blockInfo(2)
                    detailRow.BlockNumber4 = blockInfo(3)
                    detailRow.BlockNumber5 = blockInfo(4)

                    ' The extra quantity row always gets kind number 6, whatever its depth.
                    detailRow.KousyuNumber = 6

                    ' Cleared here, so the flag never reaches the next row when the extra row is
                    ' written.
                    _SkipFlg = False

                End If

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Same row rules as GetDetailDirectData, but rows go to _commonTemporary with cost
        ''' division 10110000. Its Static counters are separate from the direct reader's, so block
        ''' numbering starts from its own values. Unlike the direct reader, headings other than
        ''' 直接工事費 are skipped without ending anything. It returns True only on 共通仮設費（率計上）.
        ''' </summary>
        Private Function GetDetailTemporaryData(ByRef number As Integer, ByRef sheet As Integer, ByRef row As Integer, ByVal columnIndex As DetailColumnIndex) As Boolean
            Dim result As Boolean = False
            Try
                Static detailRow As Entities.KoujiUchiwakeKEntity = Nothing
                Static blockInfo(4) As Integer
                Dim construction As String = String.Empty
                Dim character As String = String.Empty
                Dim kindinfo As String
                Dim level As Integer = 0
                Dim quantity As String
                Static detailCount_f As Integer = 0

                Dim importCommon As New PdfImportCommon

                '工種・種目列の値を取得
                construction = Me._npo.GetCellString(sheet, row, columnIndex.Construction, False, False)

                construction = importCommon.DeleteUnnecessaryCharacter(construction, PdfImportCommon.DeleteCharacterPattern.Three)

                ' There is no separate empty-name test here. A row that does not start with a mark
                ' and is not a listed heading leaves through the final Exit Try without storing
                ' anything.
                If Substring(construction, 0, 10).Equals("共通仮設費（率計上）") Then
                    Return True
                Else
                    kindinfo = StrConv(Substring(construction, 0, 1), VbStrConv.Wide)
                    If kindinfo.Equals("・") Or kindinfo.Equals("－") Then
                        For i = 1 To construction.Length
                            character = Substring(construction, i, 1)
                            If character = "・" Or character = "－" Or character = "　" Then
                                If character <> "　" Then
                                    level += 1
                                End If
                                Continue For
                            Else
                                Exit For
                            End If
                        Next
                    Else
                        level = 4
                        If Substring(construction, 0, 5).Equals("直接工事費") _
                            Or Substring(construction, 0, 5).Equals("間接工事費") _
                            Or Substring(construction, 3).Equals("運搬費") _
                            Or Substring(construction, 3).Equals("準備費") _
                            Or Substring(construction, 0, 3).Equals("仮設費") _
                            Or Substring(construction, 0, 3).Equals("役務費") _
                            Or Substring(construction, 0, 3).Equals("営繕費") _
                            Or Substring(construction, 0, 5).Equals("技術管理費") _
                            Or Substring(construction, 0, 6).Equals("一括計上価格") _
                            Or Substring(construction, 0, 9).Equals("事業損失防止施設費") _
                            Or Substring(construction, 0, 11).Equals("無償貸与機械･支給品費") Then
                            level = 0
                            If Substring(construction, 0, 5).Equals("直接工事費") Then
                            Else
                                ' Headings such as 間接工事費 are skipped here rather than signalled,
                                ' because the switch to this reader has already happened.
                                Exit Try
                            End If
                        Else
                            Exit Try
                        End If
                    End If
                End If

                '特記事項または備考
                If Substring(Me._npo.GetCellString(sheet, row, columnIndex.Note, True, False), 0, 4).Equals("算出数量") Then
                    _SkipFlg = True
                ElseIf Substring(Me._npo.GetCellString(sheet, row, columnIndex.Note, True, False), 0, 3).Equals("出数量") Then
                    _SkipFlg = True
                ElseIf Substring(Me._npo.GetCellString(sheet, row, columnIndex.Note, True, False), 0, 2).Equals("数量") Then
                    _SkipFlg = True
                End If
                quantity = Me._npo.GetCellString(sheet, row, columnIndex.Quantity, True, False)

                detailRow = New Entities.KoujiUchiwakeKEntity
                detailRow.WorkKubun = Me.Hent.WorkKubun
                detailRow.TypeNumber = Me.Hent.TypeNumber
                detailRow.KoujiNumber = Me.Hent.KoujiNumber
                detailRow.TankaTekiyoubi = Me.Hent.TanTekYmd

                ' Common temporary rows use 10110000, which keeps them apart from the direct rows'
                ' 10000000.
                detailRow.KeihiKubun = "10110000"

                number += 1
                detailRow.Number = number

                With detailRow
                    .Meisyo = Me._npo.GetCellString(sheet, row, columnIndex.Construction, True, False)
                    .Kikaku = Me._npo.GetCellString(sheet, row, columnIndex.Standard, True, False)
                    If level < 3 Then
                        .TaniName = "式"
                        .Suryo1 = 1
                        .Suryo2 = 0
                    Else
                        .TaniName = Me._npo.GetCellString(sheet, row, columnIndex.Unit, True, False)
                        .Suryo1 = If(IsNumeric(quantity), CDbl(quantity), 0)
                        .Suryo2 = 0
                    End If
                    .Bikou1 = Me._npo.GetCellString(sheet, row, columnIndex.Note, True, False)
                End With
                ' The row is added before its block numbers are set. The list holds the same
                ' object, so the later assignments show up in the list.
                Me._commonTemporary.Add(detailRow)

                Select Case level
                    Case 0
                        blockInfo(0) += 1
                        blockInfo(1) = 0
                        blockInfo(2) = 0
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                    Case 1
                        blockInfo(1) += 1
                        blockInfo(2) = 0
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                    Case 2
                        blockInfo(2) += 1
                        blockInfo(3) = 0
                        blockInfo(4) = 0
                    Case 3
                        blockInfo(3) += 1
                        blockInfo(4) = 0
                    Case Else
                        blockInfo(4) += 1
                End Select
                detailRow.BlockNumber1 = blockInfo(0)
                detailRow.BlockNumber2 = blockInfo(1)
                detailRow.BlockNumber3 = blockInfo(2)
                detailRow.BlockNumber4 = blockInfo(3)
                detailRow.BlockNumber5 = blockInfo(4)

                detailRow.KousyuNumber = Me.GetKindOfConstructionNumber(blockInfo, detailCount_f)

                ' Same extra quantity row as in the direct reader, one level deeper in the
                ' counters and always with kind number 6.
                If _SkipFlg Then
                    detailRow = New Entities.KoujiUchiwakeKEntity
                    detailRow.WorkKubun = Me.Hent.WorkKubun
                    detailRow.TypeNumber = Me.Hent.TypeNumber
                    detailRow.KoujiNumber = Me.Hent.KoujiNumber
                    detailRow.TankaTekiyoubi = Me.Hent.TanTekYmd
                    detailRow.KeihiKubun = "10110000"   '経費区分 直接工事費：10000000 共通仮設費(工事原価)：10110000
                    number += 1
                    detailRow.Number = number
                    With detailRow
                        .Meisyo = Me._npo.GetCellString(sheet, row, columnIndex.Construction, True, False)
                        .Kikaku = Me._npo.GetCellString(sheet, row, columnIndex.Standard, True, False)
                        .TaniName = Me._npo.GetCellString(sheet, row, columnIndex.Unit, True, False)
                        .Suryo1 = If(IsNumeric(quantity), CDbl(quantity), 0)
                        .Suryo2 = 0
                        .Bikou1 = Me._npo.GetCellString(sheet, row, columnIndex.Note, True, False)
                    End With
                    Me._commonTemporary.Add(detailRow)

                    ' The level is raised by one so that the shifted cases below count the extra
                    ' row as the next sibling of the row just stored.
                    level += 1
                    Select Case level
                        Case 1
                            blockInfo(0) += 1
                            blockInfo(1) = 0
                            blockInfo(2) = 0
                            blockInfo(3) = 0
                            blockInfo(4) = 0
                        Case 2
                            blockInfo(1) += 1
                            blockInfo(2) = 0
                            blockInfo(3) = 0
                            blockInfo(4) = 0
                        Case 3
                            blockInfo(2) += 1
                            blockInfo(3) = 0
                            blockInfo(4) = 0
                        Case 4
                            blockInfo(3) += 1
                            blockInfo(4) = 0
                        Case Else
                            blockInfo(4) += 1
                    End Select
                    detailRow.BlockNumber1 = blockInfo(0)
                    detailRow.BlockNumber2 = blockInfo(1)
                    detailRow.BlockNumber3 = blockInfo(2)
                    detailRow.BlockNumber4 = blockInfo(3)
                    detailRow.BlockNumber5 = blockInfo(4)

                    detailRow.KousyuNumber = 6

                    _SkipFlg = False

                End If

            Catch ex As Exception
                Logger.WriteError(ex)
            End Try

            Return result

        End Function

        ''' <summary>
        ''' When lastDetailNumber is 0, returns the 1-based position of the deepest nonzero counter,
        ''' scanning from index 4 down. Example: (2,1,0,0,0) gives 2. It returns 0 when all counters
        ''' are 0, and 6 for any other lastDetailNumber.
        ''' </summary>
        Private Function GetKindOfConstructionNumber(ByVal blockInfo() As Integer, ByVal lastDetailNumber As Integer) As Integer
            Dim result As Integer = 0
            Dim idx As Integer = 0

            Try
                If lastDetailNumber = 0 Then
                    For idx = blockInfo.GetUpperBound(0) To blockInfo.GetLowerBound(0) Step -1
                        If blockInfo(idx) > 0 Then
                            result = idx + 1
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
        ''' Looks up the kind-of-construction master for the given name and estimate division, with
        ''' a depth limit of 2. It returns the first row's division_number as text, or an empty
        ''' string when no row matches.
        ''' </summary>
        Private Function GetKindOfConstructionCode(ByVal value As String) As String
            Dim result As String = String.Empty
            Dim dataTable As DataTable = Nothing
            Dim limitDepth As Integer = 2
            Dim entity As New Entities.PdfImportEntity
            entity.EstimateDivision = Me._estimateDivision
            entity.TypeNumber = Me._estimateDivision
            ' Names starting with 開削工事 are looked up as just 開削.
            If Substring(value, 0, 4).Equals("開削工事") Then
                value = "開削"
            End If
            entity.KindOfConstructionName = value
            ' The data operator is opened on the "local" connection name and is disposed when the
            ' Using block ends, even when the query throws.
            Using dao As New DataOperators.PdfImportDataOperator("local")
                Try
                    dataTable = dao.GetKindOfConstructionMasterData(entity, limitDepth)
                Catch ex As Exception
                    Throw ex
                End Try
            End Using

            If (Not dataTable Is Nothing) AndAlso 0 < dataTable.Rows.Count Then
                result = dataTable.Rows(0)("division_number").ToString()
            End If

            dataTable.Dispose()
            dataTable = Nothing

            Return result
        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean ' 重複する呼び出しを検出するには

        ''' <summary>
        ''' disposedValue makes repeated calls do nothing after the first. The operator is closed
        ''' before it is disposed and then released, so a later Read on this object would fail at
        ''' Open.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If Not Me._npo Is Nothing Then
                    Me._npo.Close()
                    Me._npo.Dispose()
                    Me._npo = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
        Public Sub Dispose() Implements IDisposable.Dispose
            ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
            Dispose(True)
        End Sub
#End Region

#End Region

    End Class

End Namespace
