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
    Private Shared Function Detail() As Sheet
        Return New Sheet("本工事費内訳").Row(2, 1, "工事費明細書") _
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

    Private Shared Function Rows(sql As String) As String()
        Return Query(sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(IsDBNull(v), "", v.ToString)))).ToArray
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

End Class
