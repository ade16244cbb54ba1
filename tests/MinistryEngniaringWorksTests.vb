''' <summary>
''' The 国土交通省 civil-engineering job (agency code 2): PdfImportBatch hands the workbook to
''' MinistryEngniaringWorksReader, and what it reads is written to the wk_kj_* work tables.
''' </summary>
Public Class MinistryEngniaringWorksTests

    ''' <summary>The master rows the job needs: detection (code 2), kinds of work, unit-cost dates.</summary>
    Private Shared Sub AddMasterRows()
        ClearTables()
        AddDecisionRow(1, 2, 1, "設計基本情報", 2)
        ' The reader looks kinds up with identity 2, the estimate kind as division and type, and the open end date.
        Execute("INSERT INTO ma_division VALUES (2, 1, 1, '0102', '河川改修', '2000-01-01', '9999-03-31'), (2, 1, 1, '0101', '道路改良', '2000-01-01', '9999-03-31')")
        Execute("INSERT INTO ma_unit_cost_effective_date (anno_domini_date, ad_publications_date, years) VALUES ('2024-04-01', '2024-03-01', 2024), ('2025-04-01', '2025-03-15', 2025), ('2099-04-01', '2099-03-01', 2099)")
    End Sub

    ''' <summary>Sheet 1: the cover, with the construction name beside 工事名.</summary>
    Private Shared Function Cover() As Sheet
        Return New Sheet("表紙").Row(2, 1, "設計基本情報").Row(3, 2, "工事名", "国道10号改良工事")
    End Function

    ''' <summary>Sheet 2: 見積参考資料（積算条件）, each label in column 1 and its value where the upper layout reads it.</summary>
    Private Shared Function Conditions(Optional titleRow As Integer = 2, Optional titleCol As Integer = 4, Optional kind As String = "道路改良") As Sheet
        Return New Sheet("積算条件" & kind).Row(titleRow, titleCol, "見積参考資料（積算条件）") _
            .Row(3, 1, "主たる工種", kind) _
            .Row(6, 1, "共通仮設費（率計上）", Nothing, Nothing, "市街地（ＤＩＤ補正）（１）－２") _
            .Row(8, 1, "現場環境改善費（率計上）", Nothing, Nothing, "市街地") _
            .Row(10, 1, "現場管理費") _
            .Row(16, 1, "一般管理費等") _
            .Row(17, 3, "前払金割合による補正", "２割") _
            .Row(18, 3, "契約保証に係る補正", "発注者が金銭的保証を必要とする場合") _
            .Row(19, 1, "その他", Nothing, "ＩＣＴ施工補正", "補正する") _
            .Row(20, 3, "週休２日の補正", "４週８休以上")
    End Function

    ''' <summary>The column header row of a 見積参考資料 sheet (A kind of work, C 規格, D 単位, E 数量, F-H 名称, 単位, 数量).</summary>
    Private Shared Function DetailSheet(name As String, Optional titleRow As Integer = 2, Optional titleCol As Integer = 5) As Sheet
        Return New Sheet(name).Row(titleRow, titleCol, "見積参考資料") _
            .Row(4, 1, "工事区分・工種・種別・細別・積算要素", Nothing, "規格", "単位", "数量(今回)", "名称", "単位", "数量")
    End Function

    ''' <summary>
    ''' Sheet 3: the direct lines (one with two breakdown rows under a per-100 basis, the first
    ''' followed by its two unit-price conditions), 直接工事費, two common temporary lines, 率計上 and 工事費計.
    ''' </summary>
    Private Shared Function Details(Optional titleRow As Integer = 2, Optional titleCol As Integer = 5) As Sheet
        Return DetailSheet("本工事費内訳", titleRow, titleCol) _
            .Row(5, 1, "道路改良", Nothing, Nothing, "式", "1") _
            .Row(6, 1, "　道路土工", Nothing, Nothing, "式", "1") _
            .Row(7, 1, "　　掘削工", Nothing, "土砂", Nothing, Nothing, "＜100 ｍ3当り＞") _
            .Row(8, 6, "バックホウ運転", "日", "0.5") _
            .Row(9, 6, "　規格=山積0.8m3;排出ガス対策型=第2次") _
            .Row(10, 1, Nothing, Nothing, Nothing, "m3", "1200", "土木一般世話役", "人", "0.3") _
            .Row(11, 1, "直接工事費", Nothing, Nothing, "式", "1") _
            .Row(12, 1, "共通仮設費", Nothing, Nothing, "式", "1") _
            .Row(13, 1, "　運搬費", Nothing, Nothing, "式", "1") _
            .Row(14, 1, "　　重機運搬", Nothing, "バックホウ", "回", "2") _
            .Row(15, 1, "共通仮設費（率計上）", Nothing, Nothing, "式", "1") _
            .Row(16, 1, "工事費計") _
            .Row(17, 1, "- 1 -")
    End Function

    ''' <summary>Sheet 4: 登録単価一覧表, header on row 2 ending at 図面番号, items from row 4.</summary>
    Private Shared Function UnitPrices(Optional titleRow As Integer = 1, Optional titleCol As Integer = 2) As Sheet
        Return New Sheet("登録単価一覧表").Row(titleRow, titleCol, "登録単価一覧表") _
            .Row(2, 1, "コード", "資材名", "規格（形状・品質規格）", "単位", "数量", "単価", "市況ゾーン", "特記事項", "図面番号") _
            .Row(4, 1, "A10010", "生コンクリート", "18-8-40", "m3", "12", "15000", "1", "高炉") _
            .Row(5, 1, "B20020", "異形棒鋼", "SD345 D13", "t", "1.5", "98000.5") _
            .Row(6, 1, "- 1 -")
    End Function

    <Fact>
    Public Sub MinistryWorkbookIsImportedIntoTheWorkTables()
        Dim result = Import(Cover(), Conditions(), Details(), UnitPrices())
        Assert.True(result.ExitCode = 1, result.Log)
        Assert.Contains("処理結果：正常終了", result.Log)

        Dim h = Query("SELECT * FROM wk_kj_kouji_h")
        Assert.Equal(1, h.Rows.Count)
        Dim hr = h.Rows(0)
        Assert.Equal("00001", hr("kouji_nbr"))
        Assert.Equal("国道10号改良工事", hr("kouji_name"))
        Assert.Equal("0101", hr("kousyu"))
        Assert.Equal("006", hr("tiku_hosei"))
        Assert.Equal("2", hr("image_up"))
        Assert.Equal(30.0, CDbl(hr("maebarai")))
        Assert.Equal("1", hr("hosyou"))
        Assert.Equal("1", hr("ict_flag"))
        Assert.Equal("3", hr("shukyu_flag"))
        Assert.Equal("1", hr("kouji_kbn"))
        Assert.StartsWith("2025/04/01", hr("tan_tek_ymd"))
        Assert.StartsWith("2025/03/15", hr("tan_tek_ymd2"))
        Assert.Equal(DateTime.Now.ToString("yyyy/MM/dd"), hr("sakusei"))

        Dim d = Query("SELECT nbr, meisyo, kikaku, tani_name, suryo1, block_nbr1, block_nbr2, kousyu_nbr, keihi_kbn, bikou2 FROM wk_kj_uchiwake_d ORDER BY nbr")
        Assert.Equal({"1|道路改良||式|1|1|0|1|10000000|", "2|道路土工||式|1|1|1|2|10000000|", "3|掘削工|土砂|ｍ３|1200|1|1|6|10000000|施工00001号"},
                     Rows(d))
        Dim k = Query("SELECT nbr, meisyo, kikaku, tani_name, suryo1, keihi_kbn FROM wk_kj_uchiwake_k ORDER BY nbr")
        Assert.Equal({"1|運搬費||式|1|10110000", "2|重機運搬|バックホウ|回|2|10110000"}, Rows(k))

        Assert.Equal({"施工00001号|掘削工|土砂|100|ｍ3|1"}, Rows(Query("SELECT uchiwake_nbr, meisyo, kikaku, suryo, tani_name, marume_code FROM wk_kj_sekouchiwake")))
        Assert.Equal({"1|施工00001号|バックホウ運転|規格=山積0.8m3;排出ガス対策型=第2次|土砂|日|0.5|施工00002号", "2|施工00001号|土木一般世話役|||人|0.3|施工00003号"},
                     Rows(Query("SELECT meisai_gyo_nbr, uchiwake_nbr, meisyo, kikaku, tekiyo, tani_name, suryo, bikou2 FROM wk_kj_sekouchiwake_d ORDER BY meisai_gyo_nbr")))
        Assert.Equal({"施工00001号|1|規格|山積0.8m3", "施工00001号|2|排出ガス対策型|第2次"},
                     Rows(Query("SELECT uchiwake_nbr, sequence, type_name, setting_name FROM wk_kj_tanka_tokutei ORDER BY sequence")))
        Assert.Equal({"A10010|生コンクリート|18-8-40|m3|15000|高炉", "B20020|異形棒鋼|SD345 D13|t|98000.5|"},
                     Rows(Query("SELECT tanka_code, meisyo, kikaku1, tani_name, tanka, bikou FROM wk_kj_tanka_ichiran ORDER BY tanka_code")))
    End Sub

    <Fact>
    Public Sub UnitPricePagesAfterTheFirstAndALineOverAPageBreakAreRead()
        ' The lines of Details() broken after バックホウ運転 (row 8) onto a second page of the same
        ' length, whose header is read again; the unit list goes on on a second page.
        Dim queries = {"SELECT nbr, meisyo, kikaku, tani_name, suryo1, block_nbr1, block_nbr2, bikou2 FROM wk_kj_uchiwake_d ORDER BY nbr",
                       "SELECT nbr, meisyo, kikaku, tani_name, suryo1 FROM wk_kj_uchiwake_k ORDER BY nbr",
                       "SELECT uchiwake_nbr, meisyo, kikaku, suryo, tani_name FROM wk_kj_sekouchiwake",
                       "SELECT meisai_gyo_nbr, meisyo, kikaku, tekiyo, tani_name, suryo, bikou2 FROM wk_kj_sekouchiwake_d ORDER BY meisai_gyo_nbr",
                       "SELECT sequence, type_name, setting_name FROM wk_kj_tanka_tokutei ORDER BY sequence"}
        Assert.Equal(1, Import(Cover(), Conditions(), Details(), UnitPrices()).ExitCode)
        Dim unbroken = queries.Select(Function(q) String.Join(",", Rows(q))).ToArray
        Dim page1 = DetailSheet("本工事費内訳1"), page2 = DetailSheet("本工事費内訳2")
        page1.Cells.AddRange(Details().Cells.Where(Function(c) c.Item1 >= 5 AndAlso c.Item1 <= 8))
        page2.Cells.AddRange(Details().Cells.Where(Function(c) c.Item1 >= 9).Select(Function(c) Tuple.Create(c.Item1 - 4, c.Item2, c.Item3)))
        Dim prices2 = New Sheet("登録単価一覧表2").Row(1, 2, "登録単価一覧表") _
            .Row(2, 1, "コード", "資材名", "規格（形状・品質規格）", "単位", "数量", "単価", "市況ゾーン", "特記事項", "図面番号") _
            .Row(4, 1, "C30030", "砕石", "RC-40", "m3", "5", "3000") _
            .Row(5, 1, "- 2 -")

        Dim result = Import(Cover(), Conditions(), page1.Row(13, 1, "- 1 -"), page2, UnitPrices(), prices2)

        Assert.True(result.ExitCode = 1, result.Log)
        Assert.Equal(unbroken, queries.Select(Function(q) String.Join(",", Rows(q))).ToArray)
        Assert.Equal({"A10010", "B20020", "C30030"}, Rows("SELECT tanka_code FROM wk_kj_tanka_ichiran ORDER BY tanka_code"))

        ' A first page shorter than the second: the second page is read to its own last row.
        Dim short1 = DetailSheet("本工事費内訳1")
        short1.Cells.AddRange(Details().Cells.Where(Function(c) c.Item1 >= 5 AndAlso c.Item1 <= 8))
        result = Import(Cover(), Conditions(), short1.Row(9, 1, "- 1 -"), page2, UnitPrices())
        Assert.True(result.ExitCode = 1, result.Log)
        Assert.Equal(unbroken, queries.Select(Function(q) String.Join(",", Rows(q))).ToArray)
    End Sub

    ''' <summary>Fresh master rows, the workbook written and the program run as the suite runs it.</summary>
    Private Shared Function Import(ParamArray sheets() As Sheet) As RunResult
        AddMasterRows()
        Return RunProgram("user01", "1", "11", MakeWorkbook(Path.Combine(NewFolder(), "mlit.xls"), sheets))
    End Function

    ''' <summary>The rows every detail sheet needs after its lines: 直接工事費, 率計上 and 工事費計, then a footer.</summary>
    Private Shared Function Closing(s As Sheet, row As Integer) As Sheet
        Return s.Row(row, 1, "直接工事費", Nothing, Nothing, "式", "1").Row(row + 1, 1, "共通仮設費（率計上）", Nothing, Nothing, "式", "1") _
            .Row(row + 2, 1, "工事費計").Row(row + 3, 1, "- 1 -")
    End Function

    <Fact>
    Public Sub SheetsAreFoundByTheirTitlesWithinTheirRanges()
        ' Titles at the far ends of the ranges searched: conditions rows 2-4 / columns 2-16, detail
        ' 2-4 / 2-20, unit list 1-3 / 2-4.
        Dim result = Import(Cover(), Conditions(4, 16), Details(3, 20), UnitPrices(3, 4))
        Assert.Equal(1, result.ExitCode)
        Assert.Equal("0101", Query("SELECT kousyu FROM wk_kj_kouji_h").Rows(0)(0))
        Assert.Equal(3, Query("SELECT * FROM wk_kj_uchiwake_d").Rows.Count)
        Assert.Equal(2, Query("SELECT * FROM wk_kj_tanka_ichiran").Rows.Count)

        ' 見積参考資料 at row 2, column 2 is not a detail title: nothing is found, and the header
        ' alone is rolled back.
        result = Import(Cover(), Conditions(), Details(2, 2), UnitPrices())
        Assert.Contains("見積参考資料が見つかりません。", result.Log)
        Assert.Contains("処理結果：異常終了", result.Log)
        Assert.Equal(0, Query("SELECT * FROM wk_kj_kouji_h").Rows.Count)
    End Sub

    <Fact>
    Public Sub DetailColumnsAreFoundByTheirHeadersAndTheSheetLength()
        ' A sheet of 42 rows or more has its header from row 8; here it spans rows 8 and 9, with
        ' ﾌﾟﾗｲｽ条件 as the standard, 契約単位 as the unit and a previous quantity.
        Dim s = New Sheet("本工事費内訳").Row(2, 5, "見積参考資料") _
            .Row(8, 1, "工事区分・工種・種別・ユニット区分", Nothing, "ﾌﾟﾗｲｽ条件・ﾌﾟﾗｲｽ条件区分") _
            .Row(9, 4, "契約単位", "数量（前回）", "数量（今回）", "名称", "単位", "数量") _
            .Row(10, 1, "舗装", Nothing, Nothing, "式", "1", "1") _
            .Row(11, 1, "　表層工", Nothing, "As t=5cm", "m2", "100", "120")
        Dim result = Import(Cover(), Conditions(), Closing(s, 12).Row(44, 1, "- 2 -"), UnitPrices())
        Assert.Equal(1, result.ExitCode)
        Assert.Equal({"舗装||式|1|1", "表層工|As t=5cm|ｍ２|100|120"}, Rows(Query("SELECT meisyo, kikaku, tani_name, suryo1, suryo2 FROM wk_kj_uchiwake_d ORDER BY nbr")))
        Assert.Equal("2", Query("SELECT kouji_kbn FROM wk_kj_kouji_h").Rows(0)(0))

        ' Without a 数量 header by row 13 the sheet is not a detail sheet, and no line is read.
        result = Import(Cover(), Conditions(), Closing(New Sheet("本工事費内訳").Row(2, 5, "見積参考資料").Row(4, 1, "工事区分・工種・種別・細別・積算要素", Nothing, "規格", "単位").Row(5, 1, "舗装", Nothing, Nothing, "式"), 6), UnitPrices())
        Assert.Contains("3シートは、見積参考資料ではありません！", result.Log)
        Assert.Equal(0, Query("SELECT * FROM wk_kj_uchiwake_d").Rows.Count)
    End Sub

    <Fact>
    Public Sub ConditionsInTheLowerLayoutAndTheNameBelowTheCoverLabel()
        ' From row 9/10/20 on, values sit 24 columns right of the label and the correction names
        ' 9 columns right; the cover gives the name on row 4 without its first four characters.
        Dim cover = New Sheet("表紙").Row(2, 1, "設計基本情報").Row(3, 2, "件　名").Row(4, 2, "工事名：国道10号舗装工事")
        Dim conditions = New Sheet("積算条件").Row(2, 4, "見積参考資料（積算条件）") _
            .Row(6, 1, "主たる工種", Nothing, Nothing, "道路改良") _
            .Row(12, 1, "共通仮設費（率計上）").Row(12, 25, "山間僻地及び離島") _
            .Row(15, 1, "現場環境改善費（率計上）").Row(15, 25, "市街地以外") _
            .Row(17, 1, "現場管理費") _
            .Row(23, 1, "一般管理費等") _
            .Row(25, 10, "前払金割合による補正").Row(25, 25, "１割") _
            .Row(26, 10, "契約保証に係る補正").Row(26, 25, "発注者が役務的保証を必要とする場合") _
            .Row(28, 1, "その他").Row(28, 10, "ＩＣＴ施工補正").Row(28, 25, "補正しない") _
            .Row(29, 10, "週休２日の補正").Row(29, 25, "交替制工事(４週６休)")
        Dim result = Import(cover, conditions, Details(), UnitPrices())
        Assert.Equal(1, result.ExitCode)
        Assert.Equal({"国道10号舗装工事|0101|010|1|20|2|0|0|4|4"},
                     Rows(Query("SELECT kouji_name, kousyu, tiku_hosei, image_up, maebarai, hosyou, ict_flag, ict_flag2, shukyu_flag, shukyu_flag2 FROM wk_kj_kouji_h")))
    End Sub

    <Fact>
    Public Sub ASecondConstructionFollowsItsOwnConditionsSheet()
        ' 工事費計 followed by a conditions sheet starts construction 2: its own number, the name with
        ' a full-width count, its conditions sheet, its lines, block and 施工 numbers from 1 again, and the
        ' unit list read once more under its number.
        Dim second = DetailSheet("本工事費内訳2") _
            .Row(5, 1, "河川改修", Nothing, Nothing, "式", "1") _
            .Row(6, 1, "　護岸工", Nothing, "ブロック", Nothing, Nothing, "ブロック積工", "m2", "50") _
            .Row(7, 4, "m2", "50")
        Dim result = Import(Cover(), Conditions(), Details(), Conditions(kind:="河川改修"), Closing(second, 8), UnitPrices())
        Assert.Equal(1, result.ExitCode)
        Assert.Equal({"00001|国道10号改良工事|0101", "00002|国道10号改良工事２|0102"}, Rows(Query("SELECT kouji_nbr, kouji_name, kousyu FROM wk_kj_kouji_h ORDER BY kouji_nbr")))
        Assert.Equal({"00002|河川改修|1", "00002|護岸工|1"}, Rows(Query("SELECT kouji_nbr, meisyo, block_nbr1 FROM wk_kj_uchiwake_d WHERE kouji_nbr = '00002' ORDER BY nbr")))
        Assert.Equal({"00001|施工00001号|掘削工", "00002|施工00001号|護岸工"}, Rows(Query("SELECT kouji_nbr, uchiwake_nbr, meisyo FROM wk_kj_sekouchiwake ORDER BY kouji_nbr")))
        Assert.Equal({"00001|A10010", "00001|B20020", "00002|A10010", "00002|B20020"}, Rows(Query("SELECT kouji_nbr, tanka_code FROM wk_kj_tanka_ichiran ORDER BY kouji_nbr, tanka_code")))
    End Sub

    <Fact>
    Public Sub EmptyAndOddCellsAreSkippedOrDefaulted()
        ' An empty cover name is taken from the conditions sheet's 工事名 (7 columns right from row
        ' 5 on); empty correction values give 012 and 0.
        Dim cover = New Sheet("表紙").Row(2, 1, "設計基本情報")
        Dim conditions = New Sheet("積算条件").Row(2, 4, "見積参考資料（積算条件）") _
            .Row(5, 1, "工事名").Row(5, 8, "県道改良工事") _
            .Row(6, 1, "共通仮設費（率計上）").Row(8, 1, "現場環境改善費（率計上）")
        ' A blank row is passed over, a line runs on until the row with its unit, a quantity that
        ' is not a number gives 0, and a repeated breakdown reuses its 施工 number.
        Dim details = DetailSheet("本工事費内訳") _
            .Row(5, 1, "道路改良", Nothing, Nothing, "式", "一式") _
            .Row(7, 1, "　排水構造物", Nothing, "Ｌ型") _
            .Row(8, 1, "　（側溝）", Nothing, "300", "m", "20") _
            .Row(9, 1, "直接工事費", Nothing, Nothing, "式", "1") _
            .Row(10, 1, "　仮設工", Nothing, Nothing, Nothing, Nothing, "足場工", "m2", "10") _
            .Row(11, 4, "式", "1") _
            .Row(12, 1, "　仮設工", Nothing, Nothing, Nothing, Nothing, "足場工", "m2", "10") _
            .Row(13, 4, "式", "1") _
            .Row(14, 1, "共通仮設費（率計上）", Nothing, Nothing, "式", "1") _
            .Row(15, 1, "工事費計").Row(16, 1, "- 1 -")
        ' Unit list: an empty code, a row without unit and price and a repeated code add nothing;
        ' an empty price gives 0.
        Dim prices = New Sheet("登録単価一覧表").Row(1, 2, "登録単価一覧表") _
            .Row(2, 1, "コード", "資材名", "規格（形状・品質規格）", "単位", "数量", "単価", "市況ゾーン", "特記事項", "図面番号") _
            .Row(4, 1, Nothing, "名前のみ", Nothing, "m3", Nothing, "100") _
            .Row(5, 1, "C30030", "単位なし") _
            .Row(6, 1, "D40040", "砕石", "RC-40", "m3") _
            .Row(7, 1, "D40040", "砕石", "RC-40", "m3", Nothing, "3000") _
            .Row(8, 1, "- 1 -")
        Dim result = Import(cover, conditions, details, prices)
        Assert.Equal(1, result.ExitCode)
        Assert.Equal({"県道改良工事|012|0"}, Rows(Query("SELECT kouji_name, tiku_hosei, image_up FROM wk_kj_kouji_h")))
        Assert.Equal({"1|道路改良|0", "2|排水構造物（側溝）|20"}, Rows(Query("SELECT nbr, meisyo, suryo1 FROM wk_kj_uchiwake_d ORDER BY nbr")))
        Assert.Equal({"1|施工00001号", "2|施工00001号"}, Rows(Query("SELECT nbr, bikou2 FROM wk_kj_uchiwake_k ORDER BY nbr")))
        Assert.Equal(1, Query("SELECT * FROM wk_kj_sekouchiwake").Rows.Count)
        Assert.Equal({"D40040|砕石|0"}, Rows(Query("SELECT tanka_code, meisyo, tanka FROM wk_kj_tanka_ichiran")))
    End Sub

End Class
