''' <summary>
''' The prefecture civil-engineering job (agency codes 0 and 5): PdfImportBatch detects the
''' workbook and hands it to PrefectureEngniaringWorksReader, whose rows fill the wk_kj_* tables.
''' </summary>
Public Class PrefectureEngniaringWorksTests

    ''' <summary>
    ''' A workbook laid out as the reader reads it: a cover sheet (設計概要 with 工事名) for the
    ''' detection, the design sheet (工事設計書) with the basic information, the 本工事費内訳表 with
    ''' direct and common temporary rows, two 施工内訳表 sheets (the first with two conditions under its
    ''' total) and a 登録単価一覧表.
    ''' </summary>
    Public Shared Function JobWorkbook(filePath As String, workType As String) As String
        Return MakeWorkbook(filePath, CoverSheet(), DesignSheet(workType, "　令和6年4月1日", "４０％"), DetailSheet(),
            BreakdownSheet("施工1", "第01-001号表", "掘削工", "バックホウ運転", "0.5", "日", "運転手（特殊）", "0.5", "人", "K=2 人力据付", "S=1 標準"),
            BreakdownSheet("施工2", "第01-002号表", "盛土工", "ブルドーザ運転", "0.3", "日", "普通作業員", "1.2", "人"),
            UnitListSheet())
    End Function

    ''' <summary>The cover sheet the detection reads the name and place from (設計概要 / 工事名).</summary>
    Private Shared Function CoverSheet() As Sheet
        Return New Sheet("表紙").Row(2, 2, "設計概要").Row(4, 1, "工事名", "県道改良工事").Row(5, 1, "工事場所", "鹿児島市谷山")
    End Function

    ''' <summary>
    ''' The design sheet (工事設計書 at row 3, column 2): labels in column 2, values in column 3. Each
    ''' sheet ends with a page-number row, as a converted PDF page does; the reader stops before a
    ''' sheet's last row.
    ''' </summary>
    Private Shared Function DesignSheet(workType As String, effectiveDate As String, prepayment As String) As Sheet
        Return New Sheet("設計書").Row(3, 2, "工事設計書").
            Row(7, 2, "単価適用地区", "01鹿児島").
            Row(8, 2, "単価適用日", effectiveDate).
            Row(9, 2, "前払率（％）", prepayment).
            Row(10, 2, "工種", workType).
            Row(11, 2, "施工地域", "（1）市街地 DID").
            Row(12, 2, "契約保証", "２　金銭的保証").
            Row(13, 2, "週休２日補正", "（２）４週８休").
            Row(14, 2, "ＩＣＴ３次元管理", "（２）対象").
            Row(15, 6, "- 1 -")
    End Function

    ''' <summary>The 本工事費内訳表: direct rows, then the common temporary rows up to their total.</summary>
    Private Shared Function DetailSheet() As Sheet
        Return New Sheet("内訳").Row(2, 1, "本工事費内訳表").
            Row(4, 1, "工事区分・工種・種別・細別", Nothing, Nothing, Nothing, "数量", "単位", "単価", "金額", "備考").
            Row(5, 1, "本工事費").Row(5, 9, "X0001").
            Row(6, 1, "道路土工").Row(6, 5, "1", "式").Row(6, 9, "Y11000000").
            Row(7, 1, "切土・盛土").
            Row(8, 1, "掘削").Row(8, 9, "S0001").
            Row(9, 1, "土砂 バックホウ").Row(9, 5, "1,200", "m3").
            Row(10, 1, "盛土").Row(10, 9, "F0002").
            Row(11, 1, "路体").Row(11, 5, "800", "m3").
            Row(12, 1, "直接工事費").
            Row(13, 1, "共通仮設").Row(13, 9, "X0002").
            Row(14, 1, "運搬費").
            Row(15, 1, "重機運搬").Row(15, 9, "F0003").
            Row(16, 1, "バックホウ 0.8m3").Row(16, 5, "2", "回").
            Row(17, 1, "交通誘導警備員").Row(17, 9, "F0004").
            Row(18, 1, "交通誘導警備員Ａ").Row(18, 5, "10", "人日").
            Row(19, 1, "＊＊共通仮設費計＊＊").
            Row(20, 8, "- 1 -")
    End Function

    ''' <summary>The 登録単価一覧表 with a two-row heading; code rows, each with its spec row below.</summary>
    Private Shared Function UnitListSheet(ParamArray extraRows()() As String) As Sheet
        Dim sheet = New Sheet("単価").Row(2, 1, "登録単価一覧表").
            Row(4, 1, "コード", "名称・規格１・規格２", "単位", "単価", "特殊", "集計").
            Row(5, 2, "（規格１・規格２）").
            Row(6, 1, "A0001", "普通作業員", "人", "22,500", Nothing, "1").
            Row(7, 2, "一般").
            Row(8, 1, "B0001", "軽油", "L", "150.5", Nothing, "2").
            Row(9, 2, "パトロール給油")
        For i As Integer = 0 To extraRows.Length - 1
            sheet.Row(10 + i, 1, extraRows(i))
        Next
        Return sheet.Row(10 + extraRows.Length + 1, 6, "- 1 -")
    End Function

    ''' <summary>Inserts the job's masters, writes the sheets to a workbook and runs kind 1, agency 11.</summary>
    Private Shared Sub RunJob(ParamArray sheets() As Sheet)
        AddJobMasters()
        Dim result = RunProgram("user01", "1", "11", MakeWorkbook(Path.Combine(NewFolder(), "doboku.xls"), sheets))
        Assert.True(1 = result.ExitCode, result.Log & result.Output)
    End Sub

    ''' <summary>
    ''' A 施工内訳表 sheet of layout 1 (名称・規格など searched from row 2) with two items, and the given
    ''' condition lines in column 2 under its total.
    ''' </summary>
    Private Shared Function BreakdownSheet(name As String, number As String, title As String,
                                           item1 As String, qty1 As String, unit1 As String,
                                           item2 As String, qty2 As String, unit2 As String,
                                           ParamArray conditions() As String) As Sheet
        Dim sheet = New Sheet(name)
        For i As Integer = 0 To conditions.Length - 1
            sheet.Row(13 + i, 2, conditions(i))
        Next
        Return sheet.Row(2, 3, "施工内訳表").
            Row(3, 1, title, Nothing, "A001", Nothing, Nothing, number).
            Row(4, 1, "土砂", Nothing, Nothing, Nothing, "バックホウ", Nothing, "100 m3当り").
            Row(5, 2, "名称・規格など", "数量", "単位", "単価", "金額", "備考").
            Row(6, 2, item1).Row(6, 7, "S0101").
            Row(7, 2, "山積0.8m3", qty1, unit1).
            Row(8, 2, "排出ガス対策型").
            Row(9, 2, item2).Row(9, 7, "V0102").
            Row(10, 3, qty2, unit2).
            Row(12, 2, "＊＊＊合計＊＊＊").
            Row(13 + conditions.Length, 6, "- 1 -")
    End Function

    ''' <summary>The master rows the job reads: the detection row, the kind and the effective dates.</summary>
    Public Shared Sub AddJobMasters()
        ClearTables()
        AddDecisionRow(1, 2, 2, "設計概要", 1)
        Execute("INSERT INTO ma_division VALUES (2, 1, 1, '010', '道路改良', '2000-01-01', '9999-03-31'), (2, 4, 4, '401', '開削及び小口径推進', '2000-01-01', '9999-03-31')")
        Execute("INSERT INTO ma_unit_cost_effective_date (anno_domini_date, ad_publications_date, years) VALUES ('2023-10-01', '2023-09-15', 5), ('2024-04-01', '2024-03-15', 6), ('2024-10-01', '2024-09-15', 6)")
    End Sub

    <Fact>
    Public Sub CivilEngineeringAndWaterWorkbooksAreImportedIntoTheWorkTables()
        ' Code 0 (general civil engineering, kind 1, agency 11) and code 5 (water works, kind 4,
        ' agency 11, 工種 開削工事) take the same reader.
        For Each c In {New With {.Kind = "1", .WorkType = "01道路改良", .Kousyu = "010"},
                       New With {.Kind = "4", .WorkType = "01開削工事", .Kousyu = "401"}}
            AddJobMasters()
            Dim file As String = JobWorkbook(Path.Combine(NewFolder(), "doboku.xls"), c.WorkType)

            Dim result = RunProgram("user01", c.Kind, "11", file)

            Assert.True(1 = result.ExitCode, result.Log & result.Output)
            Assert.Equal({"00001|" & c.Kind & "|" & c.Kind & "|県道改良工事|鹿児島市谷山|" & c.Kousyu & "|00001|鹿児島|2024/04/01 0:00:00|40|10|2|3|1|5"},
                         Rows("SELECT kouji_nbr, work_kbn, type_nbr, kouji_name, kouji_basyo, kousyu, tiku_code, tiku_name, tan_tek_ymd, maebarai, shohi_zei, hosyou, shukyu_flag, ict_flag, productivity_years FROM wk_kj_kouji_h"))
            Assert.Equal({"1|0,0|本工事費||式|1|X0001", "2|1,0|道路土工|切土・盛土|式|1|Y11000000",
                          "3|1,1|掘削|土砂 バックホウ|ｍ３|1200|S0001", "4|1,2|盛土|路体|ｍ３|800|F0002"},
                         Rows("SELECT nbr, CONCAT(block_nbr1, ',', meisai_nbr), meisyo, kikaku, tani_name, suryo1, bikou1 FROM wk_kj_uchiwake_d ORDER BY nbr"))
            Assert.Equal({"1|1,0|共通仮設||式|1|10110000", "2|2,0|運搬費||式|1|10000000",
                          "3|2,1|重機運搬|バックホウ 0.8m3|回|2|10000000", "4|2,2|交通誘導警備員|交通誘導警備員Ａ|人日|10|10000000"},
                         Rows("SELECT nbr, CONCAT(block_nbr1, ',', meisai_nbr), meisyo, kikaku, tani_name, suryo1, keihi_kbn FROM wk_kj_uchiwake_k ORDER BY nbr"))
            Assert.Equal({"施工01001号|A001|掘削工|土砂|バックホウ|100|m3", "施工01002号|A001|盛土工|土砂|バックホウ|100|m3"},
                         Rows("SELECT uchiwake_nbr, local_code, meisyo, kikaku, tekiyo, suryo, tani_name FROM wk_kj_sekouchiwake ORDER BY uchiwake_nbr"))
            Assert.Equal({"1|施工01001号|バックホウ運転|山積0.8m3|排出ガス対策型|0.5|日|S0101",
                          "2|施工01001号|運転手（特殊）|||0.5|人|V0102",
                          "3|施工01002号|ブルドーザ運転|山積0.8m3|排出ガス対策型|0.3|日|S0101",
                          "4|施工01002号|普通作業員|||1.2|人|V0102"},
                         Rows("SELECT meisai_gyo_nbr, uchiwake_nbr, meisyo, kikaku, tekiyo, suryo, tani_name, bikou1 FROM wk_kj_sekouchiwake_d ORDER BY meisai_gyo_nbr"))
            Assert.Equal({"A0001|普通作業員|一般|人|22500|1", "B0001|軽油|パトロール給油|L|150.5|2"},
                         Rows("SELECT tanka_code, meisyo, kikaku1, tani_name, tanka, syukei_kbn FROM wk_kj_tanka_ichiran ORDER BY tanka_code"))
            Assert.Equal({"施工01001号|K|2|人力据付", "施工01001号|S|1|標準"},
                         Rows("SELECT uchiwake_nbr, type_id, setting_value, setting_name FROM wk_kj_tanka_tokutei ORDER BY type_id"))
        Next
    End Sub


    <Fact>
    Public Sub DetailSheetRulesColumnsCodesQuantitiesAndPageBreak()
        ' Page 1 has only 備考 in its heading (the other columns lie at fixed offsets left of it);
        ' page 2 has five name columns. Y codes give the block level, # rows the expense category,
        ' an S row collects its formula (=) and 号表 reference, a quantity without a unit is carried
        ' to Suryo1, a Z10 subtotal adds nothing, and the next page is read after its heading.
        RunJob(CoverSheet(), DesignSheet("01道路改良", "　令和6年4月1日", "４０％"),
            New Sheet("内訳1").Row(2, 1, "本工事費内訳表").Row(4, 1, "名称").Row(4, 9, "備考").
                Row(5, 1, "本工事費").Row(5, 9, "X0001").
                Row(6, 1, "道路土工").Row(6, 5, "1", "式").Row(6, 9, "Y11000000").
                Row(7, 1, "切土").
                Row(8, 1, "掘削工").Row(8, 5, "1", "式").Row(8, 9, "Y11010000").
                Row(9, 1, "土砂").Row(9, 9, "夜間 1.14").
                Row(10, 1, "機械経費").Row(10, 9, "#40").
                Row(11, 1, "バックホウ運転").Row(11, 9, "S0001").
                Row(12, 1, "山積0.8m3").Row(12, 9, "K=2").
                Row(13, 5, "3.5").Row(13, 9, "第01-001号表").
                Row(14, 5, "20", "日").
                Row(15, 1, "労務費").Row(15, 9, "#20").
                Row(16, 1, "普通作業員").Row(16, 9, "V0002").
                Row(17, 5, "5", "人").
                Row(18, 1, "小計").Row(18, 9, "Z10").
                Row(19, 8, "- 1 -"),
            New Sheet("内訳2").Row(2, 1, "本工事費内訳表").
                Row(4, 1, "工事区分・工種・種別・細別", Nothing, Nothing, Nothing, Nothing, "数量", "単位", "単価", "金額", "備考").
                Row(5, 1, "盛土").Row(5, 10, "F0003").
                Row(6, 1, "路体").Row(6, 6, "800", "m3").
                Row(7, 1, "直接工事費").
                Row(8, 1, "＊＊共通仮設費計＊＊").
                Row(9, 9, "- 2 -"))

        Assert.Equal({"1|0,0,0|本工事費||式|1|0|10000000|X0001||",
                      "2|1,0,0|道路土工|切土|式|1|0|10000000|Y11000000||",
                      "3|1,1,0|掘削工|土砂|式|1|0|10000000|Y11010000|夜1.140割増|",
                      "4|1,1,1|バックホウ運転|山積0.8m3|日|3.5|20|41110000|S0001|施工01001号|K=2",
                      "5|1,1,2|普通作業員||人|5|0|65000101|V0002||",
                      "6|1,1,3|盛土|路体|ｍ３|800|0|65000101|F0003||"},
                     Rows("SELECT nbr, CONCAT(block_nbr1, ',', block_nbr2, ',', meisai_nbr), meisyo, kikaku, tani_name, suryo1, suryo2, keihi_kbn, bikou1, bikou2, bikou3 FROM wk_kj_uchiwake_d ORDER BY nbr"))
        Assert.Empty(Query("SELECT * FROM wk_kj_uchiwake_k").Rows)
    End Sub

    <Fact>
    Public Sub BreakdownSheetLayoutsTwoAndThree()
        ' Layout 2: 代表機労材規格 found from row 2; items of three fixed rows with the Tokyo columns.
        ' Layout 3: the title on row 3 and 名称・規格など found from row 3; the header's quantity and
        ' unit come from the tail of its spec, an item's note gives Bikou1, ZappiHosei and the
        ' 施工内訳 reference, and an indented third row belongs to the item.
        RunJob(CoverSheet(), DesignSheet("01道路改良", "　令和6年4月1日", "４０％"), DetailSheet(),
            New Sheet("施工A").Row(2, 3, "施工内訳表").
                Row(3, 1, "舗装工", Nothing, "B001", Nothing, "第02-001号表").
                Row(4, 1, "表層  t=5cm", Nothing, Nothing, Nothing, Nothing, "100", "m2当り").
                Row(5, 2, "代表機労材規格", "数量", "単位", "単価", "金額", "代表機労材規格(東京地区)", "単価(東京地区)", "備考").
                Row(6, 2, "アスファルト混合物").Row(6, 7, "アスファルト混合物(東京)").Row(6, 9, "T0201").
                Row(7, 2, "密粒度13").Row(7, 7, "密粒度13").Row(7, 9, "K=1").
                Row(8, 2, "t=5cm").
                Row(9, 2, "乳剤").Row(9, 9, "T0202").
                Row(10, 2, "PK-3").
                Row(12, 2, "＊＊＊合計＊＊＊").
                Row(13, 6, "- 1 -"),
            New Sheet("施工B").Row(3, 3, "施工内訳表").
                Row(4, 1, "土工", Nothing, "C001", Nothing, Nothing, "第03-001号表").
                Row(5, 1, "土砂  掘削  10  m3  当り").
                Row(6, 2, "名称・規格など", "数量", "単位", "単価", "金額", "備考").
                Row(7, 2, "床掘り").Row(7, 7, "S0301 23 施工内訳03-001号表").
                Row(8, 2, "土砂", "12.5", "m3").
                Row(9, 2, "　機械施工").Row(9, 7, "K=1").
                Row(10, 2, "残土処理").Row(10, 7, "S0302").
                Row(11, 3, "12.5", "m3").
                Row(12, 2, "運搬").Row(12, 7, "S0303").
                Row(13, 2, "DID区間", "2", "km").
                Row(15, 2, "＊＊＊合計＊＊＊").
                Row(16, 6, "- 1 -"))

        Assert.Equal({"施工02001号|B001|舗装工|表層|t=5cm|100|m2", "施工03001号|C001|土工|土砂|掘削|10|m3"},
                     Rows("SELECT uchiwake_nbr, local_code, meisyo, kikaku, tekiyo, suryo, tani_name FROM wk_kj_sekouchiwake ORDER BY uchiwake_nbr"))
        Assert.Equal({"1|施工02001号|アスファルト混合物|密粒度13|t=5cm|0||T0201|K=1|||アスファルト混合物(東京)|密粒度13",
                      "2|施工02001号|乳剤|PK-3||0||T0202|||||",
                      "3|施工03001号|床掘り|土砂|機械施工|12.5|m3|S0301|施工03001号|K=1|23||",
                      "4|施工03001号|残土処理|||12.5|m3|S0302|||||",
                      "5|施工03001号|運搬|DID区間||2|km|S0303|||||"},
                     Rows("SELECT meisai_gyo_nbr, uchiwake_nbr, meisyo, kikaku, tekiyo, suryo, tani_name, bikou1, bikou2, bikou3, zappi_hosei, meisyo_tokyo, kikaku_tokyo FROM wk_kj_sekouchiwake_d ORDER BY meisai_gyo_nbr"))
    End Sub

    <Fact>
    Public Sub ChangedEffectiveDatePrepaymentNoteAndOddUnitListRows()
        ' A 単価適用日 longer than 14 characters marks a changed design (kouji_kbn 2) and is cut after
        ' its first 日; 元年 reads as year 1. "前払金保証対象外" gives 40. In the unit list a code
        ' repeating the one before is dropped, a row with neither unit nor price is skipped, and
        ' codes longer than 7 characters get a run counter in common_code.
        AddJobMasters()
        Execute("INSERT INTO ma_unit_cost_effective_date (anno_domini_date, ad_publications_date, years) VALUES ('2019-10-01', '2019-09-15', 1)")
        Dim result = RunProgram("user01", "1", "11", MakeWorkbook(Path.Combine(NewFolder(), "doboku.xls"),
            CoverSheet(), DesignSheet("01道路改良", "　令和元年10月1日（変更 令和6年10月1日）", "前払金保証対象外"), DetailSheet(),
            UnitListSheet({"B0001", "軽油", "L", "151"}, {"C0001", "見出し"},
                          {"D1234501", "鉄筋", "t", "95,000"}, {"D1234502", "鉄筋", "t", "96,000"})))

        Assert.True(1 = result.ExitCode, result.Log & result.Output)
        Assert.Equal({"2|2019/10/01 0:00:00|2019/09/15 0:00:00|40|1"},
                     Rows("SELECT kouji_kbn, tan_tek_ymd, tan_tek_ymd2, maebarai, productivity_years FROM wk_kj_kouji_h"))
        Assert.Equal({"A0001|UF00001|A0001|普通作業員|一般|人|22500", "B0001|UF00001|B0001|軽油|パトロール給油|L|150.5",
                      "D1234501|UF00001|D123450|鉄筋||t|95000", "D1234502|UF00001|D123451|鉄筋||t|96000"},
                     Rows("SELECT tanka_code, common_code, meisyo, kikaku1, tani_name, tanka FROM wk_kj_tanka_ichiran ORDER BY tanka_code"))
    End Sub

    <Fact>
    Public Sub BasicInformationOfTheThreeDesignLayouts()
        ' Layouts 1 (工事設計書, labels in column 2) and 2 (設計基本情報, labels in column 1): an
        ' image-up value with no half-width space is read to its end, and the rows below it still
        ' count. Layout 3 (積算条件表, then 経費計算条件表): labels in column 2, values in column 3.
        For Each design In {New Sheet("設計書").Row(3, 2, "工事設計書").Row(7, 2, "単価適用日", "　令和6年4月1日").
                                Row(8, 2, "現場環境改善費", "２．計上あり").Row(9, 2, "工種", "01道路改良").Row(10, 6, "- 1 -"),
                            New Sheet("基本情報").Row(2, 1, "設計基本情報").Row(8, 1, "単価適用日", "　令和6年4月1日").
                                Row(9, 1, "現場環境改善費", "２．計上あり").Row(10, 1, "工種", "01道路改良").Row(11, 6, "- 1 -")}
            RunJob(CoverSheet(), design, DetailSheet())
            Assert.Equal({"2024/04/01 0:00:00|2|010"}, Rows("SELECT tan_tek_ymd, image_up, kousyu FROM wk_kj_kouji_h"))
        Next

        RunJob(CoverSheet(), New Sheet("設計書").Row(3, 2, "工事設計書").Row(4, 6, "- 1 -"),
            New Sheet("積算条件").Row(2, 3, "積算条件表").Row(4, 2, "単価適用日", "　令和6年4月1日").
                Row(5, 2, "単価", "鹿児島地区").Row(7, 6, "- 1 -"),
            New Sheet("経費条件").Row(2, 3, "経費計算条件表").Row(4, 2, "工種区分", "01道路改良").
                Row(5, 2, "現場環境改善経費の補正", "計上あり").Row(7, 6, "- 2 -"),
            DetailSheet())
        Assert.Equal({"2024/04/01 0:00:00|鹿児島地区|2|010"}, Rows("SELECT tan_tek_ymd, tiku_name, image_up, kousyu FROM wk_kj_kouji_h"))
    End Sub

    <Fact>
    Public Sub WorkClassTableWithoutItsTotalStopsBeforeTheBreakdownSheets()
        ' The 本工事費内訳表 refers twice to a 工種明細 table that has no 単位当り計 row: unit cost 1
        ' reads its items into the detail rows, a 工種明細 note reads them as a breakdown. Both reads
        ' stop at the 施工内訳表 sheet after it. A Y row whose quantity is no number, in the direct rows
        ' (排水工), in the common temporary rows (仮設工) or in a table either reads (型枠工, 機械運搬),
        ' is not stored half filled, and the rows after it keep the block numbers and category
        ' they had before it.
        RunJob(CoverSheet(), DesignSheet("01道路改良", "　令和6年4月1日", "４０％"),
            New Sheet("内訳").Row(2, 1, "本工事費内訳表").
                Row(4, 1, "工事区分・工種・種別・細別", Nothing, Nothing, Nothing, "数量", "単位", "単価", "金額", "備考").
                Row(5, 1, "本工事費").Row(5, 9, "X0001").
                Row(6, 1, "道路土工").Row(6, 5, "1", "式").Row(6, 9, "Y11000000").
                Row(7, 5, "1").Row(7, 9, "工種明細0001号").
                Row(8, 1, "排水工").Row(8, 5, "一式", "式").Row(8, 9, "Y11010000").
                Row(9, 1, "側溝").Row(9, 9, "F0005").
                Row(10, 1, "U型").Row(10, 5, "20", "m").
                Row(11, 1, "舗装工").Row(11, 5, "1", "式").Row(11, 9, "Y11020000").
                Row(12, 5, "2").Row(12, 9, "工種明細0001号").
                Row(13, 1, "直接工事費").
                Row(14, 1, "共通仮設").Row(14, 9, "X0002").
                Row(15, 1, "運搬費").Row(15, 5, "1", "式").Row(15, 9, "Y12000000").
                Row(16, 5, "1").Row(16, 9, "工種明細0002号").
                Row(17, 1, "仮設工").Row(17, 5, "一式", "式").Row(17, 9, "Y12010000").
                Row(18, 1, "敷鉄板").Row(18, 9, "F0006").
                Row(19, 1, "22mm").Row(19, 5, "10", "枚").
                Row(20, 1, "＊＊共通仮設費計＊＊").
                Row(21, 8, "- 1 -"),
            New Sheet("工種明細2").Row(2, 1, "工種明細表").Row(3, 1, "工種明細0002号").
                Row(4, 1, "名称", Nothing, Nothing, "数量", "単位", "単価", "金額", "備考").
                Row(5, 1, "機械運搬").Row(5, 4, "一式", "式").Row(5, 8, "Y12010000").
                Row(6, 1, "普通作業員").Row(6, 8, "V0002").
                Row(7, 4, "3", "人").
                Row(8, 1, "＊＊＊単位当り計＊＊＊").
                Row(9, 7, "- 1 -"),
            New Sheet("工種明細").Row(2, 1, "工種明細表").Row(3, 1, "工種明細0001号").
                Row(4, 1, "名称", Nothing, Nothing, "数量", "単位", "単価", "金額", "備考").
                Row(5, 1, "型枠工").Row(5, 4, "一式", "式").Row(5, 8, "Y11010000").
                Row(6, 1, "普通作業員").Row(6, 8, "V0001").
                Row(7, 4, "2", "人").
                Row(8, 7, "- 1 -"),
            BreakdownSheet("施工1", "第01-001号表", "掘削工", "バックホウ運転", "0.5", "日", "運転手（特殊）", "0.5", "人"),
            UnitListSheet())

        Assert.Equal({"1|0,0,0|本工事費|1|式|X0001|10000000", "2|1,0,0|道路土工|1|式|Y11000000|10000000",
                      "3|0,0,1|普通作業員|2|人|V0001|10000000", "4|1,0,1|側溝|20|ｍ|F0005|10000000",
                      "5|1,1,0|舗装工|2||M0001|10000000"},
                     Rows("SELECT nbr, CONCAT(block_nbr1, ',', block_nbr2, ',', meisai_nbr), meisyo, suryo1, tani_name, bikou1, keihi_kbn FROM wk_kj_uchiwake_d ORDER BY nbr"))
        Assert.Equal({"1|工種明細0001|普通作業員", "2|施工01001号|バックホウ運転", "3|施工01001号|運転手（特殊）"},
                     Rows("SELECT meisai_gyo_nbr, uchiwake_nbr, meisyo FROM wk_kj_sekouchiwake_d ORDER BY meisai_gyo_nbr"))
        Assert.Equal({"1|1,0,0|共通仮設|1|式|X0002|10110000", "2|1,1,0|運搬費|1|式|Y12000000|10110000",
                      "3|0,0,1|普通作業員|3|人|V0002|10110000", "4|1,1,1|敷鉄板|10|枚|F0006|10110000"},
                     Rows("SELECT nbr, CONCAT(block_nbr1, ',', block_nbr2, ',', meisai_nbr), meisyo, suryo1, tani_name, bikou1, keihi_kbn FROM wk_kj_uchiwake_k ORDER BY nbr"))
    End Sub

    <Fact>
    Public Sub BreakdownHeadsAndConditionsOfOddInput()
        ' 施工1 (layout 1) has a quantity cell without a space ("m3当り": 1 m3) and no total row;
        ' 施工2, the next sheet, starts another breakdown (layout 3, "m3当り" too), read with its own
        ' heading and columns, and one of its conditions has no name. 施工3's spec has more fields
        ' than the heading holds: its failed heading is not stored. A unit list without its 集計
        ' heading is logged.
        AddJobMasters()
        Dim result = RunProgram("user01", "1", "11", MakeWorkbook(Path.Combine(NewFolder(), "doboku.xls"),
            CoverSheet(), DesignSheet("01道路改良", "　令和6年4月1日", "４０％"), DetailSheet(),
            BreakdownSheet("施工1", "第01-001号表", "掘削工", "バックホウ運転", "0.5", "日", "運転手（特殊）", "0.5", "人").
                Row(4, 7, "m3当り").Row(12, 2, ""),
            New Sheet("施工2").Row(3, 3, "施工内訳表").
                Row(4, 1, "土工", Nothing, "C001", Nothing, Nothing, "第03-001号表").
                Row(5, 1, "土砂", Nothing, Nothing, Nothing, "掘削", Nothing, "m3当り").
                Row(6, 2, "名称・規格など", "数量", "単位", "単価", "金額", "備考").
                Row(7, 2, "床掘り").Row(7, 7, "S0301").
                Row(8, 2, "土砂", "12.5", "m3").
                Row(10, 2, "＊＊＊合計＊＊＊").
                Row(11, 2, "K=2").Row(12, 2, "S=1 標準").
                Row(13, 6, "- 1 -"),
            BreakdownSheet("施工3", "第01-003号表", "盛土工", "ブルドーザ運転", "0.3", "日", "普通作業員", "1.2", "人").
                Row(4, 1, "土砂  バックホウ  山積0.8m3  排出ガス対策型  クローラ型  標準  昼間  普通土  DID区間  片道  10km"),
            New Sheet("単価").Row(2, 1, "登録単価一覧表").Row(4, 1, "コード", "名称・規格１・規格２", "単位", "単価").
                Row(5, 1, "A0001", "普通作業員", "人", "22,500").Row(7, 4, "- 1 -")))

        Assert.True(1 = result.ExitCode, result.Log & result.Output)
        Assert.Equal({"施工01001号|A001|掘削工|土砂|バックホウ|1|m3", "施工03001号|C001|土工|土砂|掘削|1|m3"},
                     Rows("SELECT uchiwake_nbr, local_code, meisyo, kikaku, tekiyo, suryo, tani_name FROM wk_kj_sekouchiwake ORDER BY uchiwake_nbr"))
        Assert.Equal({"1|施工01001号|バックホウ運転|0.5|日", "2|施工01001号|運転手（特殊）|0.5|人", "3|施工03001号|床掘り|12.5|m3"},
                     Rows("SELECT meisai_gyo_nbr, uchiwake_nbr, meisyo, suryo, tani_name FROM wk_kj_sekouchiwake_d ORDER BY meisai_gyo_nbr"))
        Assert.Equal({"施工03001号|K|2|", "施工03001号|S|1|標準"},
                     Rows("SELECT uchiwake_nbr, type_id, setting_value, setting_name FROM wk_kj_tanka_tokutei ORDER BY type_id"))
        Assert.Contains("登録単価一覧表データではありません", result.Log)
    End Sub

End Class
