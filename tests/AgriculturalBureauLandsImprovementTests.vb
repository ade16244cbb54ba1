''' <summary>
''' The agricultural-bureau land-improvement job (農政局, agency code 4): PdfImportBatch detects the
''' workbook and AgriculturalBureauLandsImprovementReader fills wk_kj_kouji_h, wk_kj_uchiwake_d and
''' wk_kj_uchiwake_k.
''' </summary>
Public Class AgriculturalBureauLandsImprovementTests

    <Fact>
    Public Sub ImportsTheAgriculturalBureauWorkbookIntoTheWorkTables()
        ClearTables()
        AddAgriculturalBureauMasters()
        Dim file As String = MakeAgriculturalBureauWorkbook(NewFolder())

        Dim result = RunProgram("user01", "3", "03", file)

        Assert.True(1 = result.ExitCode, result.Log & result.Output)
        Assert.Contains("本工事費内訳表(直接工事)：4件, 本工事費内訳表(共通仮設)：2件", result.Log)
        Assert.Contains("処理結果：正常終了", result.Log)
        Dim h = Query("SELECT * FROM wk_kj_kouji_h").Rows
        Assert.Equal(1, h.Count)
        Assert.Equal("令和6年度　南谷地区用水路工事", h(0)("kouji_name"))
        Assert.Equal("31", h(0)("kousyu"))
        Assert.Equal("03", h(0)("hatyu"))
        Assert.Equal("3", h(0)("work_kbn").ToString)
        Assert.Equal("3", h(0)("type_nbr").ToString)
        Assert.Equal("00001", h(0)("kouji_nbr"))
        Assert.Equal(10.0, CDbl(h(0)("shohi_zei")))
        Assert.Equal(Date.Today.ToString("yyyy/MM/dd"), h(0)("sakusei").ToString)

        Assert.Equal({"1|直接工事費|||式|1|1,0,0,0,0",
                      "2|・・用水路工|||式|1|1,1,0,0,0",
                      "3|・・・・掘削|土砂||m3|120|1,1,0,1,0",
                      "4|・・・・埋戻し|良質土||m3|80.5|1,1,0,2,0"}, Lines("wk_kj_uchiwake_d"))
        Assert.Equal({"1|・・・・準備費|伐開||m2|300|0,0,0,1,0",
                      "2|・・・・安全費|交通誘導||人日|20|0,0,0,2,0"}, Lines("wk_kj_uchiwake_k"))
        Assert.Equal("10110000", Query("SELECT DISTINCT keihi_kbn FROM wk_kj_uchiwake_k").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' The cover sheet (GetConstrunctionNameAndPlace): every 積算参考資 line adds the row above it to
    ''' the name; 【工種区分：X】 and 【工種別：X】 look X up in ma_division, a name starting 開削工事 as 開削;
    ''' 九州農政局 stops the scan and puts the breakdown on sheet 2; without it the breakdown is read
    ''' from sheet 1.
    ''' </summary>
    <Fact>
    Public Sub CoverSheetGivesTheNameTheKindAndTheBreakdownSheet()
        Dim cases = {
            New With {.Cover = New Sheet("表紙").Row(3, 1, "第1工区").Row(4, 1, "積算参考資料").Row(5, 1, "南谷地区").Row(6, 1, "積算参考資料").
                                 Row(7, 1, "【工種区分：用水路工】").Row(8, 1, "九州農政局").Row(9, 1, "【工種別：開削工事】"),
                      .Name = "第1工区南谷地区", .Kind = "31"},
            New With {.Cover = New Sheet("表紙").Row(3, 1, "北谷地区").Row(4, 1, "積算参考資料").Row(5, 1, "【工種別：開削工事（その2）】").Row(6, 1, "九州農政局"),
                      .Name = "北谷地区", .Kind = "41"},
            New With {.Cover = DirectCast(Nothing, Sheet), .Name = "", .Kind = ""}}
        For Each c In cases
            ClearTables()
            AddAgriculturalBureauMasters()
            AddDecisionRow(1, 8, 1, "九州農政局", 4)
            AddDecisionRow(1, 2, 1, "本工事費内訳表", 4)
            Execute("INSERT INTO ma_division (identity_id, work_division, type_number, division_number, division_name, apply_date_start, apply_date_end) VALUES (2, 3, 3, '41', '開削', '2000-01-01', '9999-03-31')")
            Dim folder As String = NewFolder()
            Dim file As String = If(c.Cover Is Nothing,
                MakeWorkbook(Path.Combine(folder, "a.xls"), AgriculturalBureauBreakdown()),
                MakeWorkbook(Path.Combine(folder, "a.xls"), c.Cover, AgriculturalBureauBreakdown()))

            Dim result = RunProgram("user01", "3", "03", file)

            Assert.True(1 = result.ExitCode, result.Log)
            Dim h = Query("SELECT kouji_name, kousyu FROM wk_kj_kouji_h").Rows(0)
            Assert.Equal(c.Name, h("kouji_name").ToString)
            Assert.Equal(c.Kind, h("kousyu").ToString)
            Assert.Equal(4, Lines("wk_kj_uchiwake_d").Length)
        Next
    End Sub

    ''' <summary>
    ''' The heading row (GetSheetColumnIndex) is searched in rows 2 to 4, columns 1 to 26, up to 備考;
    ''' 工種･種目 may have a half-width dot and a heading right of 備考 is not taken. A first
    ''' breakdown sheet without 備考 imports nothing.
    ''' </summary>
    <Fact>
    Public Sub HeadingRowGivesTheColumns()
        ClearTables()
        AddAgriculturalBureauMasters()
        Dim sheet = New Sheet("本工事費内訳").Row(3, 1, "工種･種目", "数量", "積算参考資料", "単位", "規格", "備考", "規格").
            Row(4, 1, "直接工事費").
            Row(5, 1, "・・・・掘削", "12", Nothing, "m3", "土砂", "", "右の規格")
        Dim result = RunProgram("user01", "3", "03", MakeWorkbook(Path.Combine(NewFolder, "a.xls"), AgriculturalBureauCover(), sheet))
        Assert.True(1 = result.ExitCode, result.Log)
        Assert.Equal({"1|直接工事費|||式|1|1,0,0,0,0", "2|・・・・掘削|土砂||m3|12|1,0,0,1,0"}, Lines("wk_kj_uchiwake_d"))

        ClearTables()
        AddAgriculturalBureauMasters()
        sheet = New Sheet("本工事費内訳").Row(3, 3, "積算参考資料").Row(4, 1, "工種・種目", "規格", "単位", "数量").
            Row(5, 1, "直接工事費").Row(6, 1, "・・・・掘削", "土砂", "m3", "12")
        result = RunProgram("user01", "3", "03", MakeWorkbook(Path.Combine(NewFolder, "a.xls"), AgriculturalBureauCover(), sheet))
        Assert.Contains("工事内訳書データではありません！", result.Log)
        Assert.Equal(0, Query("SELECT * FROM wk_kj_uchiwake_d").Rows.Count)
    End Sub

    ''' <summary>
    ''' The rows (GetDetailDirect, GetDetailDirectData, GetDetailTemporaryData): the level is the
    ''' count of ・ or － marks after the first, levels 0-2 are one 式, deeper ones read unit and
    ''' quantity; rows without a mark (other than the listed headings) or without a name are skipped;
    ''' a note starting 数量 adds a row with the sheet's quantity, in the common temporary list under
    ''' its code; a row whose quantity is empty is stored with 0; a later sheet without 積算参考資料 at (3,3) keeps the columns and starts on row 3, its last
    ''' row included; 間接工事費 starts the common temporary list numbered from 1, where (1)運搬費 is
    ''' skipped; a 工事設計書 sheet ends the reading.
    ''' </summary>
    <Fact>
    Public Sub DetailRowsFollowTheMarksHeadingsNotesAndSheets()
        ClearTables()
        AddAgriculturalBureauMasters()
        Dim first = New Sheet("内訳1").Row(2, 1, "本工事費内訳表").Row(3, 3, "積算参考資料").
            Row(4, 1, "工種・種目", "規格", "単位", "数量", "金額", "備考").
            Row(5, 1, "直接工事費").
            Row(6, 1, "小計", "", "", "", "1000").
            Row(7, 1, "", "名称なし", "m", "1").
            Row(8, 1, "－－用水路工").
            Row(9, 1, "・・・用水路", "", "m", "45", "", "数量計算書 No.1").
            Row(10, 1, "・・・・掘削", "土砂", "m3", "").
            Row(11, 1, "・・・・埋戻し", "良質土", "m3", "1,200")
        Dim second = New Sheet("内訳2").Row(1, 1, "本工事費内訳表").
            Row(3, 1, "・・・・床掘", "", "m3", "30").
            Row(4, 1, "間接工事費").
            Row(5, 1, "(1)運搬費").
            Row(6, 1, "・・・・運搬", "ダンプ", "台", "5").
            Row(7, 1, "・・・・安全費", "交通誘導", "人日", "20", "", "数量計算書 No.2")
        Dim design = New Sheet("設計書").Row(3, 2, "工事設計書").Row(5, 1, "・・・・設計書の行", "", "m", "1")

        Dim result = RunProgram("user01", "3", "03", MakeWorkbook(Path.Combine(NewFolder, "a.xls"), AgriculturalBureauCover(), first, second, design))

        Assert.True(1 = result.ExitCode, result.Log)
        Assert.Equal({"1|直接工事費|||式|1|1,0,0,0,0",
                      "2|－－用水路工|||式|1|1,1,0,0,0",
                      "3|・・・用水路||数量計算書 No.1|式|1|1,1,1,0,0",
                      "4|・・・用水路||数量計算書 No.1|m|45|1,1,2,0,0",
                      "5|・・・・掘削|土砂||m3|0|1,1,2,1,0",
                      "6|・・・・埋戻し|良質土||m3|1200|1,1,2,2,0",
                      "7|・・・・床掘|||m3|30|1,1,2,3,0"}, Lines("wk_kj_uchiwake_d"))
        Assert.Equal("6", Query("SELECT kousyu_nbr FROM wk_kj_uchiwake_d WHERE nbr = 4").Rows(0)(0).ToString)
        Assert.Equal({"1|・・・・運搬|ダンプ||台|5|0,0,0,1,0",
                      "2|・・・・安全費|交通誘導|数量計算書 No.2|人日|20|0,0,0,2,0",
                      "3|・・・・安全費|交通誘導|数量計算書 No.2|人日|20|0,0,0,3,0"}, Lines("wk_kj_uchiwake_k"))
        Assert.Equal(0, Query("SELECT * FROM wk_kj_uchiwake_k WHERE keihi_kbn <> '10110000'").Rows.Count)
    End Sub

    ''' <summary>One text a row of a detail table: number, name, spec, note, unit, quantity, block numbers.</summary>
    Friend Function Lines(table As String) As String()
        Dim result As New List(Of String)
        For Each r As DataRow In Query("SELECT nbr, meisyo, kikaku, bikou1, tani_name, suryo1, block_nbr1, block_nbr2, block_nbr3, block_nbr4, block_nbr5 FROM " & table & " ORDER BY nbr").Rows
            result.Add(String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6},{7},{8},{9},{10}", CDbl(r(0)), r(1), r(2), r(3), r(4), CDbl(r(5)),
                                     CDbl(r(6)), CDbl(r(7)), CDbl(r(8)), CDbl(r(9)), CDbl(r(10))))
        Next
        Return result.ToArray
    End Function

End Class
