Imports NPOI.SS.UserModel
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer

''' <summary>PDF -> workbook (PdfImportBatch.ConvertPdfToExcel with the PDFAnalyze stand-in), then the agency detection on it.</summary>
Public Class PdfConversionTests

    <Fact>
    Public Sub PdfBecomesAWorkbookBesideItAndTheAgencyIsDetectedFromIt()
        ClearTables()
        Dim folder As String = NewFolder()

        ' A PDF with a Japanese TrueType font: two words on the top line at separate x positions, one below.
        Dim pdf As String = Path.Combine(folder, "見積.pdf")
        Dim builder As New PdfDocumentBuilder()
        Dim font = builder.AddTrueTypeFont(File.ReadAllBytes("/usr/share/fonts/opentype/ipafont-gothic/ipag.ttf"))
        Dim page = builder.AddPage(UglyToad.PdfPig.Content.PageSize.A4)
        page.AddText("工事名", 10.5, New PdfPoint(50, 780), font)
        page.AddText("国土交通省", 10.5, New PdfPoint(200, 780), font)
        page.AddText("施工場所", 10.5, New PdfPoint(50, 760), font)
        File.WriteAllBytes(pdf, builder.Build())
        ' The converted sheet's cell (1, 2) gives code 2, which kind 2 with agency 12 does not fit.
        AddDecisionRow(1, 1, 2, "国土交通省", 2)

        Dim result = RunProgram("user01", "2", "12", pdf)

        Dim xls As String = Path.Combine(folder, "見積.xls")
        Assert.True(File.Exists(xls), "no workbook beside the PDF")
        Using stream As New FileStream(xls, FileMode.Open, FileAccess.Read)
            Dim sheet As ISheet = WorkbookFactory.Create(stream).GetSheetAt(0)
            Assert.Equal("工事名", sheet.GetRow(0).GetCell(0).StringCellValue)
            Assert.Equal("国土交通省", sheet.GetRow(0).GetCell(1).StringCellValue)
            Assert.Equal("施工場所", sheet.GetRow(1).GetCell(0).StringCellValue)
        End Using
        Assert.Contains("指定されたファイルは、一般土木：国土交通省のデータです。", result.Log)

        ' A file named .pdf that is not a PDF stops the run at the conversion.
        Dim notPdf As String = Path.Combine(folder, "text.pdf")
        File.WriteAllText(notPdf, "not a pdf")
        result = RunProgram("user01", "2", "12", notPdf)
        Assert.Contains("PDF->Excel変換エラーです。Returnコードは 1 です。", result.Log)
        Assert.DoesNotContain("指定されたファイルは", result.Log)
        Assert.False(File.Exists(Path.Combine(folder, "text.xls")))
    End Sub

End Class
