Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports Robin.PDFImporter.Utility
Imports Pattern = Robin.PDFImporter.Utility.PdfImportCommon.DeleteCharacterPattern

''' <summary>The rules the readers rest on: NpoiOperator's addressing and flags, PdfImportCommon's cleaning and conversions.</summary>
Public Class UtilityTests

    ''' <summary>Two sheets: text cells from TestSupport, then a formatted number added with NPOI.</summary>
    Private Function MakeBook() As String
        ' Row(4, 1, "") stores a cell with empty text, since Row skips only Nothing, and it serves
        ' as the empty-cell case of the first test. The sheets hold text only, so the number is
        ' added after the file is written.
        Dim file As String = MakeWorkbook(Path.Combine(NewFolder(), "book.xls"),
                                          New Sheet("一").Row(1, 1, "A1").Row(2, 3, "　 C2 ").Row(4, 1, ""),
                                          New Sheet("二").Row(3, 2, "B3"))
        Dim book As IWorkbook
        ' The read stream is closed before the same path is reopened below with FileMode.Create to
        ' write the book back.
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read)
            book = New HSSFWorkbook(stream)
        End Using
        Dim style As ICellStyle = book.CreateCellStyle()
        ' With format "#,##0.00" the value 1234.5 renders as "1,234.50" when formatting is asked
        ' for, and as "1234.5" otherwise.
        style.DataFormat = book.CreateDataFormat().GetFormat("#,##0.00")
        ' NPOI counts from 0, so row 5, cell 1 here is row 6, column 2 in NpoiOperator's 1-based
        ' addressing. It is also the last row, so LastRowNum reads 5.
        Dim cell As ICell = book.GetSheetAt(0).CreateRow(5).CreateCell(1)
        cell.SetCellValue(1234.5)
        cell.CellStyle = style
        Using stream As New FileStream(file, FileMode.Create)
            book.Write(stream)
        End Using
        Return file
    End Function

    <Fact>
    Public Sub NpoiOperatorCountsFromOneAndGivesEmptyTextForWhatIsNotThere()
        Using npo As New NpoiOperator(MakeBook())
            npo.Open()
            Assert.Equal(2, npo.NumberOfSheets)
            Assert.Equal(1, npo.WorksheetIndex)
            ' The four-argument form reads the current sheet, and its flags are trim, then format.
            Assert.Equal("A1", npo.GetCellString(1, 1, True, False))
            Assert.Equal("C2", npo.GetCellString(2, 3, True, False))
            ' The five-argument form takes the sheet first: sheet 2, row 3, column 2 holds "B3",
            ' and the current sheet stays 1.
            Assert.Equal("B3", npo.GetCellString(2, 3, 2, True, False))
            Assert.Equal(1, npo.WorksheetIndex)
            ' The last row is LastRowNum + 1.
            Assert.Equal(5, npo.LastRowNum)
            ' An empty cell, a missing cell, a missing row, row or column 0: all "".
            For Each address In {({4, 1}), ({2, 2}), ({50, 1}), ({0, 1}), ({1, 0})}
                Assert.Equal("", npo.GetCellString(address(0), address(1), False, True))
            Next
            ' The next sheet by WorksheetIndex + 1; past the last one it throws.
            npo.SetWorksheet(npo.WorksheetIndex + 1)
            Assert.Equal("B3", npo.GetCellString(3, 2, True, False))
            ' With two sheets, index 3 throws both through SetWorksheet and through the sheet
            ' argument of GetCellString.
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() npo.SetWorksheet(npo.WorksheetIndex + 1))
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() npo.GetCellString(3, 1, 1, True, True))
        End Using
    End Sub

    <Fact>
    Public Sub NpoiOperatorTrimsWithTheFirstFlagAndFormatsNumbersWithTheSecond()
        Using npo As New NpoiOperator(MakeBook())
            npo.Open()
            ' Flag 1 trims half- and full-width spaces at both ends; without it the text is as stored.
            Assert.Equal("　 C2 ", npo.GetCellString(2, 3, False, True))
            Assert.Equal("C2", npo.GetCellString(2, 3, True, True))
            ' Flag 2 renders a number as the cell shows it; without it the plain value, as GetCellNumString does.
            Assert.Equal("1,234.50", npo.GetCellString(6, 2, True, True))
            Assert.Equal("1234.5", npo.GetCellString(6, 2, True, False))
            ' GetCellNumString ignores the format flag and gives "" for a cell holding text.
            Assert.Equal("1234.5", npo.GetCellNumString(6, 2, True, True))
            Assert.Equal("", npo.GetCellNumString(1, 1, True, True))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteUnnecessaryCharacterCleansByPattern()
        Dim common As New PdfImportCommon
        ' One removes spaces, tabs and line breaks. Two and Three remove only spaces, keeping
        ' full-width letters, brackets and tabs. Five also turns full-width parentheses and digits
        ' half-width. Six drops commas and turns full-width digits, period, minus and U+2212 into
        ' ASCII.
        Dim cases As New List(Of Tuple(Of Pattern, String, String)) From {
            Tuple.Create(Pattern.One, " 工事　名" & vbTab & "称" & vbCrLf, "工事名称"),
            Tuple.Create(Pattern.Two, "市街地　【 Ａ 】", "市街地【Ａ】"),
            Tuple.Create(Pattern.Three, " 名 称　" & vbTab & "x", "名称" & vbTab & "x"),
            Tuple.Create(Pattern.Five, "市街地　（１） ", "市街地(1)"),
            Tuple.Create(Pattern.Six, " １，２３４．５ ", "1234.5"),
            Tuple.Create(Pattern.Six, "－１" & ChrW(&H2212) & "２", "-1-2"),
            Tuple.Create(Pattern.Six, "　", "")}
        For Each c In cases
            Assert.Equal(c.Item3, common.DeleteUnnecessaryCharacter(c.Item2, c.Item1))
        Next
        ' Nothing is treated as empty text.
        Assert.Equal("", common.DeleteUnnecessaryCharacter(Nothing, Pattern.One))
    End Sub

    <Fact>
    Public Sub NumberConversionsGiveZeroForTextThatIsNotANumber()
        Dim common As New PdfImportCommon
        ' Full-width digits give 0 here, while StringToInteger converts them. Commas and
        ' surrounding spaces are accepted, so " 1,234.5 " gives 1234.5.
        For Each value As Object In {Nothing, DBNull.Value, "", "  ", "式", "1.2.3", "１２"}
            Assert.Equal(0.0, common.NullValueToDouble(value))
        Next
        Assert.Equal(1234.5, common.NullValueToDouble(" 1,234.5 "))
        Assert.Equal(-0.25, common.NullValueToDouble("-0.25"))
        For Each value As String In {Nothing, "", "#", "2.5", "二十"}
            Assert.Equal(0, common.StringToInteger(value))
        Next
        Assert.Equal(20, common.StringToInteger("２０"))
        Assert.Equal(30, common.StringToInteger(" 30 "))
        Assert.Equal("", common.NullValueToString(DBNull.Value))
    End Sub

End Class
