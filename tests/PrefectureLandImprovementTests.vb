''' <summary>
''' Import of a prefecture land-improvement (県耕地) workbook: detection code 3, kind 3, agency 13,
''' read by PrefectureLandImprovementReader into the wk_kj_* work tables.
''' </summary>
Public Class PrefectureLandImprovementTests

    ''' <summary>Cover sheet 1 (積算書鏡, keys in column 1, values in column 3, rows 6 to 30).</summary>
    Private Shared Function Cover() As Sheet
        Return New Sheet("積算書鏡").Row(1, 1, "県耕地課").Row(2, 3, "積算書鏡") _
            .Row(6, 1, "工事名", Nothing, "県営ほ場整備事業　第１工区") _
            .Row(7, 1, "施工場所", Nothing, "南市　北町地内") _
            .Row(8, 1, "地域区分", Nothing, "南地区【05】") _
            .Row(9, 1, "単価期適用年月", Nothing, "令和5年4月")
    End Function

    ''' <summary>Second cover two sheets on (工事別鏡): kind, rates and corrections.</summary>
    Private Shared Function SecondCover() As Sheet
        Return New Sheet("工事別鏡").Row(2, 3, "工事別鏡") _
            .Row(6, 1, "工事名", Nothing, "読まない工事名") _
            .Row(7, 1, "工種区分", Nothing, "ほ場 整備工") _
            .Row(8, 1, "契約保証費", Nothing, "計上しない") _
            .Row(9, 1, "前払金支出割合", Nothing, "前払金 40%以下") _
            .Row(10, 1, "施工地域区分", Nothing, "山間僻地") _
            .Row(11, 1, "週休２日補正", Nothing, "4週8休以上") _
            .Row(12, 1, "現場環境改善費の計上", Nothing, "する")
    End Function

    ''' <summary>
    ''' 本工事費内訳 (工事費明細書): headings on row 4, each item on two lines (name; spec, quantity,
    ''' unit, price, amount, note). The direct section ends at 運搬費, where common temporary begins.
    ''' </summary>
    Private Shared Function Detail(Optional titleRow As Integer = 2) As Sheet
        Return New Sheet("本工事費内訳").Row(titleRow, 1, "工事費明細書") _
            .Row(4, 1, "名称（規格）", "数量", "単位", "単価", "金額", "備考") _
            .Row(5, 1, "直接工事費") _
            .Row(6, 1, "・整地工") _
            .Row(7, 1, Nothing, "1", "式") _
            .Row(8, 1, "・・掘削") _
            .Row(9, 1, "バックホウ 0.8m3", "120", "m3", "1500", "180000", "土砂") _
            .Row(10, 1, "・・盛土") _
            .Row(11, 1, "締固め", "80.5", "m3", "900", "72450") _
            .Row(12, 1, "運搬費") _
            .Row(13, 1, "・重機運搬") _
            .Row(14, 1, "往復", "2", "回", "50000", "100000")
    End Function

    ''' <summary>単価型明細ブロック表: headings on row 6; a ＊＊＊ block heading, a Ｂ単 header and two details.</summary>
    Private Shared Function Block() As Sheet
        Return New Sheet("単価型明細ブロック表").Row(2, 1, "単価型明細ブロック表") _
            .Row(6, 1, "コード", "名称（規格）", "数量", "単位", "単価", "金額", "備考") _
            .Row(7, 2, "＊＊＊Ｂ単－１号＊＊＊") _
            .Row(8, 2, "掘削工") _
            .Row(9, 2, "土砂", Nothing, "m3", Nothing, "100") _
            .Row(10, 1, "K001", "バックホウ運転") _
            .Row(11, 2, "山積0.8m3", "2.5", "日", "45000", "112500") _
            .Row(12, 1, "K002", "普通作業員", Nothing, Nothing, Nothing, Nothing, "労務") _
            .Row(13, 2, Nothing, "3", "人", "21000", "63000", "Ｓ単－２号")
    End Function

    ''' <summary>見積単価等: headings on row 6, two priced items.</summary>
    Private Shared Function PriceList() As Sheet
        Return New Sheet("見積単価等").Row(2, 1, "見積単価等一覧") _
            .Row(6, 1, "コード", "名称（規格）", "数量", "単位", "単価", "金額", "備考") _
            .Row(7, 2, "鉄筋") _
            .Row(8, 2, "SD345 D13", Nothing, "t", "98000") _
            .Row(9, 2, "生コンクリート") _
            .Row(10, 2, "18-8-40", Nothing, "m3", "15500")
    End Function

    ''' <summary>The masters detection and the reader need: code 3, the kind, the effective dates.</summary>
    Friend Shared Sub AddMasters()
        ClearTables()
        AddDecisionRow(1, 1, 1, "県耕地課", 3)
        Execute("INSERT INTO ma_division VALUES (2, 3, 3, '301', 'ほ場整備工', '2000-01-01', '9999-03-31')")
        Execute("INSERT INTO ma_unit_cost_effective_date (anno_domini_date, ad_publications_date, years) VALUES " &
                "('2022-10-01', '2022-09-15', 2022), ('2023-04-01', '2023-03-15', 2023), ('2023-10-01', '2023-09-15', 2023)")
    End Sub

    ''' <summary>Writes the workbook of the given sheets and runs the program on it as kind 3, agency 13.</summary>
    Friend Shared Function Import(ParamArray sheets() As Sheet) As RunResult
        Dim book As String = MakeWorkbook(Path.Combine(NewFolder(), "kouchi.xls"), sheets)
        Return RunProgram("user01", "3", "13", book)
    End Function

    <Fact>
    Public Sub LandImprovementWorkbookFillsTheWorkTables()
        AddMasters()
        Dim result = Import(Cover(), New Sheet("積算書鏡２"), SecondCover(), Detail(), Block(), PriceList())
        Assert.True(result.ExitCode = 1, result.Log)
        Assert.Contains("処理結果：正常終了", result.Log)
        Assert.DoesNotContain("[ERROR]", result.Log)

        Assert.Equal({"3|3|00001|県営ほ場整備事業　第１工区|南市　北町地内|13|2|301|南地区|2023/04/01 0:00:00|2022|9|40|010|1|3|3|10"},
                     Rows("SELECT work_kbn, type_nbr, kouji_nbr, kouji_name, kouji_basyo, hatyu, kurai, kousyu, tiku_name, tan_tek_ymd, productivity_years, hosyou, maebarai, tiku_hosei, image_up, shukyu_flag, shukyu_flag2, shohi_zei FROM wk_kj_kouji_h"))
        Assert.Equal({"1|直接工事費||式|1|1|0|0|10000000|",
                      "2|・整地工||式|1|1|1|0|10000000|",
                      "3|・・掘削|バックホウ 0.8m3|m3|120|1|1|1|10000000|土砂",
                      "4|・・盛土|締固め|m3|80.5|1|1|2|10000000|"},
                     Rows("SELECT nbr, meisyo, kikaku, tani_name, CAST(suryo1 AS DOUBLE), block_nbr1, block_nbr2, block_nbr3, keihi_kbn, bikou2 FROM wk_kj_uchiwake_d ORDER BY nbr"))
        Assert.Equal({"1|運搬費||式|1|10110000", "2|・重機運搬|往復|回|2|10110000"},
                     Rows("SELECT nbr, meisyo, kikaku, tani_name, CAST(suryo1 AS DOUBLE), keihi_kbn FROM wk_kj_uchiwake_k ORDER BY nbr"))
        Assert.Equal({"Ｂ単１号|掘削工|土砂|m3|100"},
                     Rows("SELECT uchiwake_nbr, meisyo, kikaku, tani_name, suryo FROM wk_kj_sekouchiwake"))
        Assert.Equal({"Ｂ単１号|1|バックホウ運転|山積0.8m3|日|2.5|K001|Ｓ単(1)号",
                      "Ｂ単１号|2|普通作業員||人|3|K002|Ｓ単－２号"},
                     Rows("SELECT uchiwake_nbr, meisai_gyo_nbr, meisyo, kikaku, tani_name, CAST(suryo AS DOUBLE), bikou1, bikou2 FROM wk_kj_sekouchiwake_d ORDER BY meisai_gyo_nbr"))
        Assert.Equal({"F0001|鉄筋|SD345 D13|t|98000", "F0002|生コンクリート|18-8-40|m3|15500"},
                     Rows("SELECT tanka_code, meisyo, kikaku1, tani_name, CAST(tanka AS DOUBLE) FROM wk_kj_tanka_ichiran ORDER BY tanka_code"))
        ' This reader fills no unit-price condition (単価特定) list.
        Assert.Empty(Rows("SELECT * FROM wk_kj_tanka_tokutei"))
    End Sub

    ''' <summary>
    ''' The construction layouts by title: 施工単価表 (a Ｓ単 header read from its own row down, details
    ''' with a ratio line) and the block table 特別単価表 (a Ｔ単 header over three rows, a (〃) line passed
    ''' over, a ratio stored as ％); then the 見積単価等 list with an empty price and a blank name row.
    ''' </summary>
    <Fact>
    Public Sub ConstructionLayoutsAndPriceListCells()
        AddMasters()
        Dim package = PackageSheetHead() _
            .Row(14, 2, "アスファルト合材").Row(15, 2, "密粒度13", "12.5", "t") _
            .Row(16, 2, "諸雑費").Row(17, 2, Nothing, "0.05")
        Dim special = SpecialSheetHead() _
            .Row(11, 2, "溶融式区画線").Row(12, 2, "15cm", "40", "m") _
            .Row(13, 2, "同上").Row(14, 3, "(〃)") _
            .Row(15, 2, "区画線諸雑費").Row(16, 2, Nothing, "0.03")
        Dim prices = PriceSheetHead() _
            .Row(7, 2, "鉄筋").Row(8, 2, "SD345", Nothing, "t") _
            .Row(10, 2, "型枠").Row(11, 2, "合板", Nothing, "m2", "3200")
        Dim result = Import(Cover(), New Sheet("積算書鏡２"), SecondCover(), Detail(), package, special, prices)
        Assert.True(result.ExitCode = 1, result.Log)

        Assert.Equal({"Ｓ単１号|舗装工|t=5cm|車道部|m2|50|備考A", "Ｔ単２号|区画線工|白線 15cm||箇所|3|備考T"},
                     Rows("SELECT uchiwake_nbr, meisyo, kikaku, tekiyo, tani_name, suryo, biko FROM wk_kj_sekouchiwake"))
        Assert.Equal({"Ｓ単１号|1|アスファルト合材|密粒度13|t|12.5|", "Ｓ単１号|2|諸雑費||％|5|",
                      "Ｔ単２号|1|溶融式区画線|15cm|m|40|Ｓ単(1)号", "Ｔ単２号|2|区画線諸雑費||％|3|Ｓ単(2)号"},
                     Rows("SELECT uchiwake_nbr, meisai_gyo_nbr, meisyo, kikaku, tani_name, CAST(suryo AS DOUBLE), bikou2 FROM wk_kj_sekouchiwake_d"))
        Assert.Equal({"F0001|鉄筋|SD345|t|0", "F0002|型枠|合板|m2|3200"},
                     Rows("SELECT tanka_code, meisyo, kikaku1, tani_name, CAST(tanka AS DOUBLE) FROM wk_kj_tanka_ichiran ORDER BY tanka_code"))
    End Sub

    ''' <summary>
    ''' The cover layouts: a 項目名 heading in column 4 puts keys in column 2 and values in column 4, on the
    ''' first cover and two sheets on, with the era-first-year date and the partial-text rates; with no
    ''' heading at all the name comes from row 4, column 3 of sheet 1 and the month from the clock.
    ''' </summary>
    <Fact>
    Public Sub CoverLayouts()
        AddMasters()
        Execute("INSERT INTO ma_unit_cost_effective_date (anno_domini_date, ad_publications_date, years) VALUES ('2019-10-01', '2019-09-15', 2019)")
        Dim first = New Sheet("項目名").Row(1, 1, "県耕地課").Row(3, 4, "項目名") _
            .Row(6, 2, "工事名", Nothing, "用水路改修工事") _
            .Row(7, 2, "施工場所", Nothing, "西町地内") _
            .Row(8, 2, "地域区分", Nothing, "【05】西地区") _
            .Row(9, 2, "単価期適用年月", Nothing, "令和元年10月")
        Dim second = New Sheet("項目名２").Row(3, 4, "項目名") _
            .Row(6, 2, "契約保証費", Nothing, "計上する") _
            .Row(7, 2, "前払金支出割合", Nothing, "前払金 35%以下") _
            .Row(8, 2, "施工地域区分", Nothing, "市街地1") _
            .Row(9, 2, "週休２日補正", Nothing, "4週6休(試行)") _
            .Row(10, 2, "現場環境改善費の計上", Nothing, "しない")
        Dim result = Import(first, New Sheet("空"), second, Detail(3))
        Assert.True(result.ExitCode = 1, result.Log)
        Assert.Equal({"用水路改修工事|西町地内|【05】西地区|2019/10/01 0:00:00|2019|1|30|006|0|4|4"},
                     Rows("SELECT kouji_name, kouji_basyo, tiku_name, tan_tek_ymd, productivity_years, hosyou, maebarai, tiku_hosei, image_up, shukyu_flag, shukyu_flag2 FROM wk_kj_kouji_h"))

        AddMasters()
        result = Import(New Sheet("表紙なし").Row(1, 1, "県耕地課").Row(4, 3, "表紙なし工事"), Detail())
        Assert.True(result.ExitCode = 1, result.Log)
        Assert.Equal({"表紙なし工事|" & Date.Now.ToString("yyyy/MM/01")}, Rows("SELECT kouji_name, tan_tek_ymd FROM wk_kj_kouji_h"))
        Assert.Equal(4, Rows("SELECT * FROM wk_kj_uchiwake_d").Length)
    End Sub

    ''' <summary>
    ''' The 工事費明細書 rules: headings found anew on each sheet (row 3 with the name over two columns, then
    ''' row 5); a leading token or six digits taken off the name, the latter as a level 5 line; a quantity
    ''' with "/" or a row without quantity and unit dropped; a Ｓ単 note taking the code from column 2, S02123
    ''' giving the disposal-fee division; the common temporary section from 準備費 on.
    ''' </summary>
    <Fact>
    Public Sub DetailSheetRules()
        AddMasters()
        Dim wide = New Sheet("明細１").Row(2, 1, "工事費明細書") _
            .Row(3, 1, "名称（規格）", Nothing, "数量", "単位", "単価", "金額", "備考") _
            .Row(4, 1, "直接工事費") _
            .Row(5, 1, "A1 舗装工", "（車道）").Row(6, 3, "1", "式") _
            .Row(7, 1, "010203路盤工").Row(8, 1, "粒調砕石 t=15", Nothing, "150", "m2", Nothing, Nothing, "下層") _
            .Row(9, 1, "・・区画線").Row(10, 1, "白線", Nothing, "1/2", "m") _
            .Row(11, 1, "山田 太郎").Row(12, 1, "")
        Dim narrow = New Sheet("明細２").Row(2, 1, "工事費明細書") _
            .Row(5, 1, "名称（規格）", "数量", "単位", "単価", "金額", "備考") _
            .Row(6, 1, "・・縁石工", "S02123　処分").Row(7, 1, "歩車道境界", "25", "m", Nothing, Nothing, "Ｓ単－３号") _
            .Row(8, 1, "準備費") _
            .Row(9, 1, "010101現場環境改善").Row(10, 1, Nothing, "1", "式")
        Dim result = Import(Cover(), New Sheet("積算書鏡２"), SecondCover(), wide, narrow)
        Assert.True(result.ExitCode = 1, result.Log)
        Assert.Equal({"直接工事費||式|1|10000000|0|1|",
                      "舗装工（車道）||式|1|10000000|0|1|",
                      "路盤工|粒調砕石 t=15|m2|150|10000000|1|6|下層",
                      "・・縁石工|歩車道境界|m|25|20000000|0|3|S02123"},
                     Rows("SELECT meisyo, kikaku, tani_name, CAST(suryo1 AS DOUBLE), keihi_kbn, CAST(keijyo_ritsu AS DOUBLE), kousyu_nbr, IF(bikou1 = '', bikou2, bikou1) FROM wk_kj_uchiwake_d ORDER BY nbr"))
        Assert.Equal({"1|準備費|式|1|10110000|0", "2|現場環境改善|式|1|10000000|1"},
                     Rows("SELECT nbr, meisyo, tani_name, CAST(suryo1 AS DOUBLE), keihi_kbn, CAST(keijyo_ritsu AS DOUBLE) FROM wk_kj_uchiwake_k ORDER BY nbr"))
    End Sub

    ''' <summary>
    ''' A 施工単価表 line with a one-character name and one whose quantity is no number, then an SP
    ''' header whose lines (one with a ratio below a quantity) are passed over, then a second
    ''' breakdown: the bad line is logged and passed over, the rest stored with their own numbers.
    ''' </summary>
    <Fact>
    Public Sub ConstructionTableWithAOneCharacterNameAndAQuantityThatIsNoNumber()
        AddMasters()
        Dim package = PackageSheetHead() _
            .Row(14, 2, "砂").Row(15, 2, "細目", "2", "m3") _
            .Row(16, 2, "アスファルト合材").Row(17, 2, "密粒度13", "約0.5", "t") _
            .Row(18, 2, "乳剤").Row(19, 2, "PK-3", "0.4", "L") _
            .Row(20, 2, "SP舗装", Nothing, "m2") _
            .Row(26, 2, "端数調整", "1").Row(27, 3, "0.05") _
            .Row(28, 2, "＊＊＊Ｓ単－２号＊＊＊") _
            .Row(30, 2, "Ｓ単－２号", Nothing, "m", Nothing, "10") _
            .Row(31, 2, "区画線工").Row(32, 2, "白線").Row(33, 2, "15cm").Row(34, 2, "名称") _
            .Row(35, 2, "溶融式区画線").Row(36, 2, "15cm", "10", "m") _
            .Row(37, 1, "- 1 -")
        Dim result = Import(Cover(), New Sheet("積算書鏡２"), SecondCover(), Detail(), package)
        Assert.True(result.ExitCode = 1, result.Log)
        Assert.Contains("Conversion from string ""約0.5""", result.Log)

        Assert.Equal({"Ｓ単１号|舗装工", "Ｓ単２号|区画線工"}, Rows("SELECT uchiwake_nbr, meisyo FROM wk_kj_sekouchiwake ORDER BY uchiwake_nbr"))
        Assert.Equal({"Ｓ単１号|1|砂|細目|m3|2", "Ｓ単１号|2|乳剤|PK-3|L|0.4", "Ｓ単２号|1|溶融式区画線|15cm|m|10"},
                     Rows("SELECT uchiwake_nbr, meisai_gyo_nbr, meisyo, kikaku, tani_name, CAST(suryo AS DOUBLE) FROM wk_kj_sekouchiwake_d ORDER BY uchiwake_nbr, meisai_gyo_nbr"))
    End Sub

    ''' <summary>
    ''' A header the block does not read: in the 特別単価表 before any ＊＊＊ heading (passed over by one
    ''' row), in the 施工単価表 under a Ｔ単 heading (passed over with its rows). Each keeps only its block
    ''' number; the run goes on and the blocks and lines after them are read, as is a Ｓ単 header on the
    ''' first row of the next 施工単価表 sheet.
    ''' </summary>
    <Fact>
    Public Sub HeaderOfNoOrAnotherBlockIsPassedOverAndOneAtASheetTopIsRead()
        AddMasters()
        Dim special = New Sheet("特別単価表").Row(2, 1, "特別単価表") _
            .Row(6, 1, "コード", "名称（規格）", "数量", "単位", "単価", "金額", "備考") _
            .Row(7, 2, "仮設工").Row(8, 2, "一式", Nothing, "式", Nothing, "1") _
            .Row(9, 2, "＊＊＊Ｔ単－２号＊＊＊").Row(10, 2, "Ｔ単－２号") _
            .Row(11, 2, "区画線工", Nothing, "箇所", Nothing, "3").Row(12, 2, "白線 15cm") _
            .Row(13, 2, "溶融式区画線").Row(14, 2, "15cm", "40", "m")
        Dim package = PackageSheetHead() _
            .Row(14, 2, "アスファルト合材").Row(15, 2, "密粒度13", "12.5", "t") _
            .Row(16, 2, "＊＊＊Ｔ単－３号＊＊＊") _
            .Row(18, 2, "Ｔ単－３号", Nothing, "m", Nothing, "10") _
            .Row(19, 2, "区画線工").Row(20, 2, "白線").Row(21, 2, "15cm").Row(22, 2, "名称") _
            .Row(23, 2, "溶融式区画線").Row(24, 2, "15cm", "10", "m") _
            .Row(25, 2, "＊＊＊Ｓ単－４号＊＊＊").Row(27, 1, "- 2 -")
        Dim nextPage = New Sheet("施工単価表２").Row(2, 1, "施工単価表") _
            .Row(6, 1, "コード", "名称", "数量", "単位", "単価", "金額", "備考") _
            .Row(7, 2, "Ｓ単－４号", Nothing, "m", Nothing, "8") _
            .Row(8, 2, "排水工").Row(9, 2, "U字溝").Row(10, 2, "300型").Row(11, 2, "名称") _
            .Row(12, 2, "U字溝据付").Row(13, 2, "300B", "20", "m")
        Dim result = Import(Cover(), New Sheet("積算書鏡２"), SecondCover(), Detail(), special, package, nextPage)
        Assert.True(result.ExitCode = 1, result.Log)

        Assert.Equal({"||||0", "Ｔ単２号|区画線工|白線 15cm|箇所|3", "Ｓ単１号|舗装工|t=5cm|m2|50", "Ｔ単３号||||0",
                      "Ｓ単４号|排水工|U字溝|m|8"},
                     Rows("SELECT uchiwake_nbr, meisyo, kikaku, tani_name, suryo FROM wk_kj_sekouchiwake"))
        Assert.Equal({"Ｔ単２号|1|溶融式区画線|15cm|m|40", "Ｓ単１号|1|アスファルト合材|密粒度13|t|12.5", "Ｔ単３号|1|溶融式区画線|15cm|m|10",
                      "Ｓ単４号|1|U字溝据付|300B|m|20"},
                     Rows("SELECT uchiwake_nbr, meisai_gyo_nbr, meisyo, kikaku, tani_name, CAST(suryo AS DOUBLE) FROM wk_kj_sekouchiwake_d"))
    End Sub

    ''' <summary>The 施工単価表 up to the Ｓ単－１号 header's rows (name, spec, summary, 名称).</summary>
    Private Function PackageSheetHead() As Sheet
        Return New Sheet("施工単価表").Row(2, 1, "施工単価表") _
            .Row(6, 1, "コード", "名称", "数量", "単位", "単価", "金額", "備考") _
            .Row(7, 2, "＊＊＊Ｓ単－１号＊＊＊") _
            .Row(9, 2, "Ｓ単－１号", Nothing, "m2", Nothing, "50", "備考A") _
            .Row(10, 2, "舗装工").Row(11, 2, "t=5cm").Row(12, 2, "車道部").Row(13, 2, "名称")
    End Function

    ''' <summary>The block table 特別単価表 up to the Ｔ単 header's name and spec rows.</summary>
    Private Function SpecialSheetHead() As Sheet
        Return New Sheet("特別単価表").Row(2, 1, "特別単価表") _
            .Row(6, 1, "コード", "名称（規格）", "数量", "単位", "単価", "金額", "備考") _
            .Row(7, 2, "＊＊＊Ｔ単－２号＊＊＊") _
            .Row(8, 2, "Ｔ単－２号", Nothing, Nothing, Nothing, Nothing, "備考T") _
            .Row(9, 2, "区画線工", Nothing, "箇所", Nothing, "3") _
            .Row(10, 2, "白線 15cm")
    End Function

    ''' <summary>The 見積単価等 list's title and heading rows.</summary>
    Private Function PriceSheetHead() As Sheet
        Return New Sheet("見積単価等").Row(2, 1, "見積単価等") _
            .Row(6, 1, "コード", "名称（規格）", "数量", "単位", "単価", "金額", "備考")
    End Function

    ''' <summary>
    ''' Odd cells that CDbl can't read: a 特別単価表 detail quantity with a unit and a ratio without
    ''' one, and a 見積単価等 price. Each is logged and its two rows are passed over; the run ends
    ''' and the good rows around them are imported with consecutive line numbers and codes.
    ''' </summary>
    <Fact>
    Public Sub NonNumericQuantityAndPriceAreSkipped()
        AddMasters()
        Dim special = SpecialSheetHead() _
            .Row(11, 2, "溶融式区画線").Row(12, 2, "15cm", "別途", "m") _
            .Row(13, 2, "区画線諸雑費").Row(14, 2, Nothing, "別途") _
            .Row(15, 2, "路面清掃").Row(16, 2, "機械", "2", "回")
        Dim prices = PriceSheetHead() _
            .Row(7, 2, "鉄筋").Row(8, 2, "SD345", Nothing, "t", "別途") _
            .Row(9, 2, "型枠").Row(10, 2, "合板", Nothing, "m2", "3200")
        Dim result = Import(Cover(), New Sheet("積算書鏡２"), SecondCover(), Detail(), special, prices)
        Assert.True(result.ExitCode = 1, result.Log)
        Assert.Contains("処理結果：正常終了", result.Log)
        Assert.Equal(3, result.Log.Split({"Conversion from string ""別途"""}, StringSplitOptions.None).Length - 1)

        Assert.Equal({"Ｔ単２号|1|路面清掃|機械|回|2"},
                     Rows("SELECT uchiwake_nbr, meisai_gyo_nbr, meisyo, kikaku, tani_name, CAST(suryo AS DOUBLE) FROM wk_kj_sekouchiwake_d"))
        Assert.Equal({"F0001|型枠|合板|m2|3200"},
                     Rows("SELECT tanka_code, meisyo, kikaku1, tani_name, CAST(tanka AS DOUBLE) FROM wk_kj_tanka_ichiran"))
    End Sub

End Class
