' Stand-in for the third-party PDFAnalyze.dll (not available).
' It converts a PDF into an Excel workbook for real: PdfPig (NuGet) reads each page's words with their
' positions and NPOI (NuGet) writes "<pdf name without extension>.xls" beside the PDF: one sheet a page
' ("Sheet1", "Sheet2", ...), one row a text line (top to bottom), one cell a column of words (left to right),
' every value a text string. Only what the program calls is here.
' The real DLL showed its own message box on error; this one shows no dialog (a batch must never wait on one),
' it only sets Analyze_Retuen.

Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

Namespace PDFAnalyze

    Public Class Analyze

        ''' <summary>Converted without error.</summary>
        Private Const ResultSuccess As Integer = 0
        ''' <summary>The PDF does not exist or can't be read as a PDF.</summary>
        Private Const ResultPdfUnreadable As Integer = 1
        ''' <summary>The workbook could not be written.</summary>
        Private Const ResultWorkbookNotWritten As Integer = 2

        Private ReadOnly _result As Integer

        ''' <summary>
        ''' Converts the PDF at once; the result is in Analyze_Retuen.
        ''' </summary>
        ''' <param name="pdfFileName">the PDF to convert</param>
        ''' <param name="fontDirectory">
        ''' the folder of the font information (CMaps) the real DLL needed. Accepted and unused:
        ''' PdfPig carries its own CMaps and needs no external CMap folder.
        ''' </param>
        Public Sub New(pdfFileName As String, fontDirectory As String)
            _result = Convert(pdfFileName)
        End Sub

        ''' <summary>
        ''' 0 on success; 1 when the PDF is missing or can't be read; 2 when the workbook can't be written.
        ''' </summary>
        Public ReadOnly Property Analyze_Retuen As Integer
            Get
                Return _result
            End Get
        End Property

        Private Shared Function Convert(pdfFileName As String) As Integer

            ' Read: each page becomes a list of lines, each line a list of cell texts.
            Dim pages As New List(Of List(Of List(Of String)))
            Try
                Using document As PdfDocument = PdfDocument.Open(pdfFileName)
                    For Each page As Page In document.GetPages()
                        pages.Add(ReadPage(page))
                    Next
                End Using
            Catch ex As Exception
                Return ResultPdfUnreadable
            End Try

            ' Write: <pdf name without extension>.xls beside the PDF, overwriting an existing one.
            Try
                Dim pdfFullName As String = Path.GetFullPath(pdfFileName)
                Dim xlsFileName As String = Path.Combine(Path.GetDirectoryName(pdfFullName),
                                                         Path.GetFileNameWithoutExtension(pdfFullName) & ".xls")
                Dim workbook As New HSSFWorkbook()
                For pageIndex As Integer = 0 To pages.Count - 1
                    Dim sheet As ISheet = workbook.CreateSheet("Sheet" & (pageIndex + 1).ToString())
                    Dim lines As List(Of List(Of String)) = pages(pageIndex)
                    For rowIndex As Integer = 0 To lines.Count - 1
                        Dim row As IRow = sheet.CreateRow(rowIndex)
                        For columnIndex As Integer = 0 To lines(rowIndex).Count - 1
                            row.CreateCell(columnIndex).SetCellValue(lines(rowIndex)(columnIndex))
                        Next
                    Next
                Next
                If pages.Count = 0 Then
                    workbook.CreateSheet("Sheet1")
                End If
                Using stream As New FileStream(xlsFileName, FileMode.Create, FileAccess.Write)
                    workbook.Write(stream)
                End Using
            Catch ex As Exception
                Return ResultWorkbookNotWritten
            End Try

            Return ResultSuccess

        End Function

        ''' <summary>
        ''' The page's words as lines (top to bottom) of cells (left to right).
        ''' </summary>
        Private Shared Function ReadPage(page As Page) As List(Of List(Of String))

            Dim words As List(Of Word) = page.GetWords().Where(Function(w) w.Text.Trim().Length > 0).ToList()
            Dim result As New List(Of List(Of String))
            If words.Count = 0 Then
                Return result
            End If

            ' Words whose baselines are within half the typical (median) word height share a line.
            Dim heights As List(Of Double) = words.Select(Function(w) w.BoundingBox.Height).OrderBy(Function(h) h).ToList()
            Dim tolerance As Double = heights(heights.Count \ 2) / 2

            ' PDF coordinates grow upwards: the top line has the largest Y.
            Dim lines As New List(Of List(Of Word))
            Dim lineBaseline As Double = 0
            For Each word As Word In words.OrderByDescending(Function(w) Baseline(w))
                If lines.Count = 0 OrElse lineBaseline - Baseline(word) > tolerance Then
                    lines.Add(New List(Of Word))
                    lineBaseline = Baseline(word)
                End If
                lines(lines.Count - 1).Add(word)
            Next

            For Each line As List(Of Word) In lines
                result.Add(SplitIntoCells(line.OrderBy(Function(w) w.BoundingBox.Left).ToList()))
            Next
            Return result

        End Function

        ''' <summary>
        ''' Splits one line's words (ordered left to right) into cells: a gap wider than 1.5 times the line's
        ''' average letter width starts a new cell. Within a cell, words are joined with one space when there is
        ''' a gap between them and without one when they touch (as Japanese letters do).
        ''' </summary>
        Private Shared Function SplitIntoCells(line As List(Of Word)) As List(Of String)

            Dim letterWidths As List(Of Double) = line.SelectMany(Function(w) w.Letters).
                Where(Function(l) l.Value.Trim().Length > 0).
                Select(Function(l) LetterWidth(l)).ToList()
            Dim averageWidth As Double = If(letterWidths.Count > 0, letterWidths.Average(), 0)
            Dim cellGap As Double = averageWidth * 1.5
            Dim touchGap As Double = averageWidth * 0.2

            Dim cells As New List(Of String)
            Dim cell As New System.Text.StringBuilder(line(0).Text)
            For index As Integer = 1 To line.Count - 1
                Dim gap As Double = line(index).BoundingBox.Left - line(index - 1).BoundingBox.Right
                If gap > cellGap Then
                    cells.Add(cell.ToString())
                    cell.Clear()
                ElseIf gap > touchGap Then
                    cell.Append(" "c)
                End If
                cell.Append(line(index).Text)
            Next
            cells.Add(cell.ToString())
            Return cells

        End Function

        ''' <summary>The baseline height of a word (its first letter's).</summary>
        Private Shared Function Baseline(word As Word) As Double
            Return word.Letters(0).StartBaseLine.Y
        End Function

        ''' <summary>The advance width of a letter; the glyph's width when the advance is not known.</summary>
        Private Shared Function LetterWidth(letter As Letter) As Double
            Dim width As Double = Math.Abs(letter.Width)
            If width <= 0 Then
                width = letter.BoundingBox.Width
            End If
            Return width
        End Function

    End Class

End Namespace
