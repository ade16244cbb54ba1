Imports System.Globalization
Imports System.IO
Imports NPOI.SS.UserModel

Namespace Utility

    ''' <summary>
    ''' NPOI によるExcelブック(.xls / .xlsx)の読込
    ''' シート番号、行番号、列番号はすべて1から始まる。
    ''' </summary>
    Public Class NpoiOperator
        Implements IDisposable

        Private ReadOnly _fileAddress As String
        ''' <summary>
        ''' The stream stays open for the workbook's lifetime because WorkbookFactory.Create reads
        ''' from it; only Close disposes it.
        ''' </summary>
        Private _stream As FileStream
        Private _workbook As IWorkbook
        Private _sheet As ISheet
        ''' <summary>
        ''' Holds the 1-based number of the current sheet; 0 means no sheet is current, which is
        ''' what Close restores.
        ''' </summary>
        Private _sheetIndex As Integer = 0
        ''' <summary>
        ''' One DataFormatter is reused for every non-General numeric cell read by CellToString.
        ''' </summary>
        Private ReadOnly _formatter As New DataFormatter()

        ''' <summary>
        ''' コンストラクタ(ファイルは開かない。Open で開く)
        ''' </summary>
        ''' <param name="fileAddress">Excelファイルのパス</param>
        Public Sub New(fileAddress As String)
            _fileAddress = fileAddress
        End Sub

        ''' <summary>
        ''' Excelファイルのパス
        ''' </summary>
        Public ReadOnly Property FileAddress As String
            Get
                Return _fileAddress
            End Get
        End Property

        ''' <summary>
        ''' シート数(開いていない場合は0)
        ''' </summary>
        Public ReadOnly Property NumberOfSheets As Integer
            Get
                ' Before Open and after Close this is 0, so GetSheet rejects every sheet number in
                ' that state.
                If _workbook Is Nothing Then
                    Return 0
                End If
                Return _workbook.NumberOfSheets
            End Get
        End Property

        ''' <summary>
        ''' 現在のシート番号(1から)
        ''' </summary>
        Public ReadOnly Property WorksheetIndex As Integer
            Get
                Return _sheetIndex
            End Get
        End Property

        ''' <summary>
        ''' 現在のシートの最終行番号(NPOI の ISheet.LastRowNum のまま、0から)
        ''' 1から数えた最終行は LastRowNum + 1 となる。
        ''' </summary>
        Public ReadOnly Property LastRowNum As Integer
            Get
                If _sheet Is Nothing Then
                    Return 0
                End If
                ' This is NPOI's 0-based index, while GetCellString takes 1-based rows: for a
                ' sheet whose last used 1-based row is 10, this returns 9.
                Return _sheet.LastRowNum
            End Get
        End Property

        ''' <summary>
        ''' ブックを開き、1シート目を現在のシートにする
        ''' ファイルは読取専用、他プロセスの読み書きを許可して開く。
        ''' </summary>
        Public Sub Open()
            ' Closing first means a second Open releases the earlier stream and workbook instead
            ' of holding two file handles.
            Close()
            ' FileShare.ReadWrite lets the file be opened even while another process has it open
            ' for writing.
            _stream = New FileStream(_fileAddress, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Try
                ' WorkbookFactory.Create tells .xls from .xlsx by the stream content, so one path
                ' handles both formats.
                _workbook = WorkbookFactory.Create(_stream)
            Catch
                ' If the content cannot be parsed, the stream is released before the original
                ' exception is rethrown.
                Close()
                Throw
            End Try
            ' A workbook with no sheets leaves _sheet as Nothing; GetCellString then returns ""
            ' and LastRowNum returns 0.
            If _workbook.NumberOfSheets > 0 Then
                SetWorksheet(1)
            End If
        End Sub

        ''' <summary>
        ''' ブックを閉じる(何度呼んでもよい)
        ''' </summary>
        Public Sub Close()
            If _workbook IsNot Nothing Then
                Try
                    _workbook.Close()
                Catch
                    ' 読込専用のため、閉じる際の失敗は無視する
                End Try
                ' Clearing each reference makes repeated Close and Dispose calls do nothing
                ' further.
                _workbook = Nothing
            End If
            If _stream IsNot Nothing Then
                _stream.Dispose()
                _stream = Nothing
            End If
            _sheet = Nothing
            _sheetIndex = 0
        End Sub

        ''' <summary>
        ''' 現在のシートを設定する
        ''' </summary>
        ''' <param name="sheetIndex">シート番号(1から)</param>
        ''' <exception cref="ArgumentOutOfRangeException">1未満、またはシート数より大きい場合</exception>
        Public Sub SetWorksheet(sheetIndex As Integer)
            ' GetSheet throws before either field changes, so a bad number leaves the current
            ' sheet as it was.
            _sheet = GetSheet(sheetIndex)
            _sheetIndex = sheetIndex
        End Sub

        ''' <summary>
        ''' 現在のシートのセル文字列を取得する(行、セルがない場合は "")
        ''' </summary>
        ''' <param name="rowIndex">行番号(1から)</param>
        ''' <param name="columnIndex">列番号(1から)</param>
        ''' <param name="isTrim">True:前後の空白(全角空白を含む)を除去する</param>
        ''' <param name="isFormat">True:数値・数式・論理値のセルをExcelの表示書式で文字列にする。
        ''' False:書式を付けない値(数値は "1234.5" の形、日付は表示書式)。文字列セルはどちらも同じ。</param>
        ''' <returns>セルの文字列</returns>
        Public Function GetCellString(rowIndex As Integer, columnIndex As Integer, Optional isTrim As Boolean = True, Optional isFormat As Boolean = False) As String
            ' A missing row or cell, or no current sheet, reaches CellToString as Nothing and
            ' comes back as "".
            Return CellToString(GetCell(_sheet, rowIndex, columnIndex), isTrim, isFormat)
        End Function

        ''' <summary>
        ''' 指定シートのセル文字列を取得する(現在のシートは変えない)
        ''' </summary>
        ''' <param name="sheetIndex">シート番号(1から)</param>
        ''' <param name="rowIndex">行番号(1から)</param>
        ''' <param name="columnIndex">列番号(1から)</param>
        ''' <param name="isTrim">True:前後の空白(全角空白を含む)を除去する</param>
        ''' <param name="isFormat">True:Excelの表示書式で文字列にする(GetCellString と同じ)</param>
        ''' <returns>セルの文字列</returns>
        Public Function GetCellString(sheetIndex As Integer, rowIndex As Integer, columnIndex As Integer, isTrim As Boolean, isFormat As Boolean) As String
            ' This overload still throws ArgumentOutOfRangeException for a sheet number outside 1
            ' to NumberOfSheets.
            Return CellToString(GetCell(GetSheet(sheetIndex), rowIndex, columnIndex), isTrim, isFormat)
        End Function

        ''' <summary>
        ''' 現在のシートの数値セルの値を文字列で取得する(CDbl で変換できる "1234.5" の形)
        ''' 数値(数式の結果を含む)でないセル、空のセルは ""。
        ''' </summary>
        ''' <param name="rowIndex">行番号(1から)</param>
        ''' <param name="columnIndex">列番号(1から)</param>
        ''' <param name="isTrim">数値のため影響しない</param>
        ''' <param name="isFormat">数値のため影響しない</param>
        ''' <returns>数値の文字列</returns>
        Public Function GetCellNumString(rowIndex As Integer, columnIndex As Integer, isTrim As Boolean, isFormat As Boolean) As String
            Dim cell As ICell = GetCell(_sheet, rowIndex, columnIndex)
            ' Formula cells are judged by their cached result, so a formula yielding a number
            ' returns that number, while a text cell holding digits returns "".
            If cell Is Nothing OrElse GetValueType(cell) <> CellType.Numeric Then
                Return String.Empty
            End If
            Return NumberToString(cell.NumericCellValue)
        End Function

        ''' <summary>
        ''' 解放(Close 後に呼んでもよい)
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' 1から数えたシート番号のシートを返す
        ''' </summary>
        Private Function GetSheet(sheetIndex As Integer) As ISheet
            If sheetIndex < 1 OrElse sheetIndex > NumberOfSheets Then
                Throw New ArgumentOutOfRangeException("sheetIndex", sheetIndex, "シート番号が範囲外です。")
            End If
            ' NPOI sheet indexes start at 0, so sheet 1 is GetSheetAt(0).
            Return _workbook.GetSheetAt(sheetIndex - 1)
        End Function

        ''' <summary>
        ''' 1から数えた行、列のセルを返す(ない場合は Nothing)
        ''' </summary>
        Private Function GetCell(sheet As ISheet, rowIndex As Integer, columnIndex As Integer) As ICell
            ' Indexes below 1 give Nothing instead of throwing, so out-of-range reads simply yield
            ' "".
            If sheet Is Nothing OrElse rowIndex < 1 OrElse columnIndex < 1 Then
                Return Nothing
            End If
            Dim row As IRow = sheet.GetRow(rowIndex - 1)
            If row Is Nothing Then
                Return Nothing
            End If
            Return row.GetCell(columnIndex - 1)
        End Function

        ''' <summary>
        ''' セルの値の種類(数式は計算結果の種類)
        ''' </summary>
        Private Function GetValueType(cell As ICell) As CellType
            ' No formula is recalculated; the value is the result last cached in the file.
            If cell.CellType = CellType.Formula Then
                Return cell.CachedFormulaResultType
            End If
            Return cell.CellType
        End Function

        ''' <summary>
        ''' セルを文字列にする(Nothing は "")
        ''' </summary>
        Private Function CellToString(cell As ICell, isTrim As Boolean, isFormat As Boolean) As String
            Dim value As String = String.Empty
            If cell IsNot Nothing Then
                Select Case GetValueType(cell)
                    Case CellType.String
                        value = cell.StringCellValue
                    Case CellType.Numeric
                        Dim number As Double = cell.NumericCellValue
                        ' Built-in format index 0 is General, which is also matched by its format
                        ' string below.
                        Dim formatIndex As Integer = cell.CellStyle.DataFormat
                        Dim formatString As String = cell.CellStyle.GetDataFormatString()
                        ' 標準書式(General)は書式を付けない値と同じにする(DataFormatter は 0.3 を ".3" にするため)
                        Dim isGeneral As Boolean = formatIndex = 0 OrElse String.Equals(formatString, "General", StringComparison.OrdinalIgnoreCase)
                        ' Date formats are applied even when isFormat is False, since the raw
                        ' value would be a serial number. With format "#,##0.0", 1234.5 gives
                        ' "1,234.5" when isFormat is True and "1234.5" when False.
                        If Not isGeneral AndAlso (isFormat OrElse DateUtil.IsADateFormat(formatIndex, formatString)) Then
                            value = _formatter.FormatRawCellContents(number, formatIndex, formatString)
                        Else
                            value = NumberToString(number)
                        End If
                    ' Blank and error cells fall through every case and leave the value as "".
                    Case CellType.Boolean
                        value = If(cell.BooleanCellValue, "TRUE", "FALSE")
                End Select
            End If
            ' Guards against a Nothing string cell value so callers always receive a string.
            If value Is Nothing Then
                Return String.Empty
            End If
            If isTrim Then
                ' String.Trim は全角空白(U+3000)も除去する
                Return value.Trim()
            End If
            Return value
        End Function

        ''' <summary>
        ''' 数値を桁区切りなしの文字列にする(例:1234.5)
        ''' </summary>
        Private Function NumberToString(number As Double) As String
            ' Up to ten decimals, no grouping, and the invariant culture so the separator is
            ' always ".": 2 gives "2", 1234.5 gives "1234.5", one third gives "0.3333333333".
            Return number.ToString("0.##########", CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
