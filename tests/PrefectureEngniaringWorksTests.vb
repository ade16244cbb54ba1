''' <summary>
''' The prefecture civil-engineering job (agency codes 0 and 5): PdfImportBatch detects the
''' workbook and hands it to PrefectureEngniaringWorksReader, whose rows fill the wk_kj_* tables.
''' </summary>
Public Class PrefectureEngniaringWorksTests

    ''' <summary>
    ''' A workbook laid out as the reader reads it: a cover sheet (設計概要 with 工事名) for the
    ''' detection, the design sheet (工事設計書) with the basic information, the 本工事費内訳表 with
    ''' direct and common temporary rows, two 施工内訳表 sheets and a 登録単価一覧表.
    ''' </summary>
    Public Shared Function JobWorkbook(filePath As String, workType As String) As String
        Return MakeWorkbook(filePath,
            New Sheet("表紙").Row(2, 2, "設計概要").Row(4, 1, "工事名", "県道改良工事").Row(5, 1, "工事場所", "鹿児島市谷山"),
            New Sheet("設計書").Row(3, 2, "工事設計書").
                Row(7, 2, "単価適用地区", "01鹿児島").
                Row(8, 2, "単価適用日", "　令和6年4月1日").
                Row(9, 2, "前払率（％）", "４０％").
                Row(10, 2, "工種", workType).
                Row(11, 2, "施工地域", "（1）市街地 DID").
                Row(12, 2, "契約保証", "２　金銭的保証").
                Row(13, 2, "週休２日補正", "（２）４週８休").
                Row(14, 2, "ＩＣＴ３次元管理", "（２）対象").
                Row(15, 6, "- 1 -"),
            New Sheet("内訳").Row(2, 1, "本工事費内訳表").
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
                Row(20, 8, "- 1 -"),
            BreakdownSheet("施工1", "第01-001号表", "掘削工", "バックホウ運転", "0.5", "日", "運転手（特殊）", "0.5", "人"),
            BreakdownSheet("施工2", "第01-002号表", "盛土工", "ブルドーザ運転", "0.3", "日", "普通作業員", "1.2", "人"),
            New Sheet("単価").Row(2, 1, "登録単価一覧表").
                Row(4, 1, "コード", "名称・規格１・規格２", "単位", "単価", "特殊", "集計").
                Row(5, 2, "（規格１・規格２）").
                Row(6, 1, "A0001", "普通作業員", "人", "22,500", Nothing, "1").
                Row(7, 2, "一般").
                Row(8, 1, "B0001", "軽油", "L", "150.5", Nothing, "2").
                Row(9, 2, "パトロール給油"))
    End Function

    ''' <summary>A 施工内訳表 sheet of layout 1 (名称・規格など searched from row 2) with two items.</summary>
    Private Shared Function BreakdownSheet(name As String, number As String, title As String,
                                           item1 As String, qty1 As String, unit1 As String,
                                           item2 As String, qty2 As String, unit2 As String) As Sheet
        Return New Sheet(name).Row(2, 3, "施工内訳表").
            Row(3, 1, title, Nothing, "A001", Nothing, Nothing, number).
            Row(4, 1, "土砂", Nothing, Nothing, Nothing, "バックホウ", Nothing, "100 m3当り").
            Row(5, 2, "名称・規格など", "数量", "単位", "単価", "金額", "備考").
            Row(6, 2, item1).Row(6, 7, "S0101").
            Row(7, 2, "山積0.8m3", qty1, unit1).
            Row(8, 2, "排出ガス対策型").
            Row(9, 2, item2).Row(9, 7, "V0102").
            Row(10, 3, qty2, unit2).
            Row(12, 2, "＊＊＊合計＊＊＊").
            Row(13, 6, "- 1 -")
    End Function

    ''' <summary>The master rows the job reads: the detection row, the kind and the effective dates.</summary>
    Public Shared Sub AddJobMasters()
        ClearTables()
        AddDecisionRow(1, 2, 2, "設計概要", 1)
        Execute("INSERT INTO ma_division VALUES (2, 1, 1, '010', '道路改良', '2000-01-01', '9999-03-31'), (2, 4, 4, '401', '開削及び小口径推進', '2000-01-01', '9999-03-31')")
        Execute("INSERT INTO ma_unit_cost_effective_date (anno_domini_date, ad_publications_date, years) VALUES ('2023-10-01', '2023-09-15', 5), ('2024-04-01', '2024-03-15', 6), ('2024-10-01', '2024-09-15', 6)")
    End Sub

    ''' <summary>One text a row of a work table: the given columns joined with "|", numbers without trailing zeros.</summary>
    Public Shared Function Lines(sql As String) As String()
        Dim result As New List(Of String)
        For Each r As DataRow In Query(sql).Rows
            result.Add(String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is Decimal OrElse TypeOf v Is Double, CDbl(v).ToString(), v.ToString()))))
        Next
        Return result.ToArray
    End Function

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
                         Lines("SELECT kouji_nbr, work_kbn, type_nbr, kouji_name, kouji_basyo, kousyu, tiku_code, tiku_name, tan_tek_ymd, maebarai, shohi_zei, hosyou, shukyu_flag, ict_flag, productivity_years FROM wk_kj_kouji_h"))
            Assert.Equal({"1|0,0|本工事費||式|1|X0001", "2|1,0|道路土工|切土・盛土|式|1|Y11000000",
                          "3|1,1|掘削|土砂 バックホウ|ｍ３|1200|S0001", "4|1,2|盛土|路体|ｍ３|800|F0002"},
                         Lines("SELECT nbr, CONCAT(block_nbr1, ',', meisai_nbr), meisyo, kikaku, tani_name, suryo1, bikou1 FROM wk_kj_uchiwake_d ORDER BY nbr"))
            Assert.Equal({"1|1,0|共通仮設||式|1|10110000", "2|2,0|運搬費||式|1|10000000",
                          "3|2,1|重機運搬|バックホウ 0.8m3|回|2|10000000", "4|2,2|交通誘導警備員|交通誘導警備員Ａ|人日|10|10000000"},
                         Lines("SELECT nbr, CONCAT(block_nbr1, ',', meisai_nbr), meisyo, kikaku, tani_name, suryo1, keihi_kbn FROM wk_kj_uchiwake_k ORDER BY nbr"))
            Assert.Equal({"施工01001号|A001|掘削工|土砂|バックホウ|100|m3", "施工01002号|A001|盛土工|土砂|バックホウ|100|m3"},
                         Lines("SELECT uchiwake_nbr, local_code, meisyo, kikaku, tekiyo, suryo, tani_name FROM wk_kj_sekouchiwake ORDER BY uchiwake_nbr"))
            Assert.Equal({"1|施工01001号|バックホウ運転|山積0.8m3|排出ガス対策型|0.5|日|S0101",
                          "2|施工01001号|運転手（特殊）|||0.5|人|V0102",
                          "3|施工01002号|ブルドーザ運転|山積0.8m3|排出ガス対策型|0.3|日|S0101",
                          "4|施工01002号|普通作業員|||1.2|人|V0102"},
                         Lines("SELECT meisai_gyo_nbr, uchiwake_nbr, meisyo, kikaku, tekiyo, suryo, tani_name, bikou1 FROM wk_kj_sekouchiwake_d ORDER BY meisai_gyo_nbr"))
            Assert.Equal({"A0001|普通作業員|一般|人|22500|1", "B0001|軽油|パトロール給油|L|150.5|2"},
                         Lines("SELECT tanka_code, meisyo, kikaku1, tani_name, tanka, syukei_kbn FROM wk_kj_tanka_ichiran ORDER BY tanka_code"))
        Next
    End Sub

End Class
