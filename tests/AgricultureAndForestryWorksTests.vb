Imports System.Reflection
Imports Robin.PDFImporter.Utility

''' <summary>
''' Agriculture, forestry and city works (agency codes 1, 6 and 7): PdfImportBatch detects the
''' workbook and AgricultureAndForestryWorksReader reads it into the wk_kj_* work tables.
''' </summary>
Public Class AgricultureAndForestryWorksTests

    ''' <summary>
    ''' The workbook the reader expects: a cover sheet with name and place (閲覧設計書), the design
    ''' sheet whose labels in columns 9 and 10 give the basic information (工事設計書), the
    ''' 本工事費内訳書 sheet, a 明細書 sheet linked from it by 明1, a 施工単価表 and a
    ''' ローカルマスタ一覧表. dateText decides the code (付公共 gives 6) and kousyu the water check
    ''' (構造物工 gives 7). Condition rows, if given, stand under a [条件] row after the 計 of the
    ''' 施工単価表, each row's texts from column 2 on.
    ''' </summary>
    Private Shared Function Workbook(dateText As String, kousyu As String, ParamArray conditions()() As String) As String
        Dim cover = New Sheet("表紙").Row(2, 4, "閲覧設計書").Row(3, 1, "工事名", "林道開設工事").Row(4, 1, "工事箇所", "霧島市牧園町")
        Dim design = New Sheet("設計書").Row(2, 2, "工事設計書").
            Row(4, 9, "工種区分", kousyu).Row(5, 9, "基礎単価適用年月日", dateText).Row(6, 9, "単価地区", "東地区").
            Row(7, 9, "施工地域による補正", "市街地(1)").Row(8, 9, "現場環境改善費", "計上しない").Row(9, 9, "契約保証に掛る補正", "契約保証する場合").Row(10, 1, "- 0 -")
        Dim summary = New Sheet("内訳").Row(2, 1, "本工事費内訳書").
            Row(3, 1, "費目・工種・種別・細目", "数量", "単位", "単価", "明細単価番号", "摘要").
            Row(4, 1, "本工事費").Row(5, 2, "1", "式").
            Row(6, 1, "  道路改良").Row(7, 2, "1", "式").
            Row(8, 1, "    掘削工").Row(9, 2, "1", "式", Nothing, "明1").
            Row(10, 1, "    法面工").Row(11, 1, "土羽", "50", "m2", Nothing, "S0001").
            Row(12, 1, "直接工事費計").Row(13, 1, "共通仮設費（積上げ）").
            Row(14, 1, "運搬費").Row(15, 2, "1", "式").
            Row(16, 1, "  ダンプ運搬").Row(17, 1, "10t車", "20", "台", Nothing, "S0002").
            Row(18, 1, "安全施設").Row(19, 2, "1", "式").
            Row(20, 1, "  交通誘導").Row(21, 1, "警備員", "10", "人日", Nothing, "S0003").
            Row(22, 1, "共通仮設費計").Row(23, 1, "純工事費").Row(24, 1, "工事価格").Row(25, 1, "-").Row(26, 1, "- 1 -")
        Dim detail = New Sheet("明細").Row(2, 1, "第1明細書").
            Row(4, 2, "名称・規格", "数量", "単位", "単価", "金額", "明細単価番号", "摘要").
            Row(5, 2, "バックホウ掘削").Row(5, 7, "S0101").Row(6, 2, "山積0.8m3", "120", "m3", "850").
            Row(7, 2, "ダンプトラック運搬").Row(7, 7, "S0102").Row(8, 2, "10t積", "120", "m3", "640").
            Row(9, 2, "計").Row(10, 1, "-").Row(11, 1, "- 2 -")
        Dim breakdown = New Sheet("単価表").Row(2, 2, "【第1号施工単価表】").Row(3, 2, "掘削工 100 m3 当り").Row(4, 2, "土砂 普通").
            Row(5, 2, "名称・規格", "数量", "単位", "単価", "金額", "明細単価番号", "摘要").
            Row(6, 2, "バックホウ運転").Row(7, 2, "山積0.8m3", "2.5", "日", "45000", Nothing, "単1").
            Row(8, 2, "普通作業員").Row(9, 2, "世話役含む", "1", "人", "21000").
            Row(10, 2, "計")
        If conditions.Length > 0 Then breakdown.Row(11, 2, "[条件]")
        For i As Integer = 0 To conditions.Length - 1
            breakdown.Row(12 + i, 2, conditions(i))
        Next
        Dim pageRow As Integer = If(conditions.Length > 0, 12 + conditions.Length, 11)
        breakdown.Row(pageRow, 1, "-").Row(pageRow + 1, 1, "- 3 -")
        Dim unitList = New Sheet("単価一覧").Row(2, 1, "ローカルマスタ一覧表").
            Row(3, 1, "名称・規格", "数量", "単位", "単価", "金額", "明細単価番号", "摘要").
            Row(4, 1, "生コンクリート").Row(5, 1, "18-8-40").Row(5, 6, "L0001", "高炉").Row(6, 1, "BB", Nothing, "m3", "15000").
            Row(7, 1, "異形棒鋼").Row(8, 1, "D13").Row(8, 6, "L0002").Row(9, 1, "SD345", Nothing, "t", "98000").Row(10, 1, "- 4 -")
        Return MakeWorkbook(Path.Combine(NewFolder(), "norin.xls"), cover, design, summary, detail, breakdown, unitList)
    End Function

    ''' <summary>The master rows the job needs: detection gives 1, then the cover sheets refine it.</summary>
    Private Shared Sub AddMasters(kind As Integer, kousyu As String)
        ClearTables()
        AddDecisionRow(1, 2, 4, "閲覧設計書", 1)
        Execute("INSERT INTO ma_division VALUES (2, @p0, @p0, '110', @p1, '2000-01-01', '9999-03-31')", kind, kousyu)
        Execute("INSERT INTO ma_unit_cost_effective_date (anno_domini_date, ad_publications_date, years) VALUES ('2022-10-01', '2022-10-01', 2022), ('2023-04-01', '2023-04-15', 2023), ('2023-10-01', '2023-10-01', 2023)")
        Execute("INSERT INTO ma_area VALUES ('46', '00007', '東地区', '2000-01-01', '9999-03-31')")
    End Sub

    <Fact>
    Public Sub ImportsTheWorkbookForEachCodeThroughTheExe()
        For Each c In {Tuple.Create("1", "2", "12", "令和5年4月1日付一般", "道路改良"),
                       Tuple.Create("6", "1", "11", "令和5年4月1日付公共", "道路改良"),
                       Tuple.Create("7", "4", "11", "令和5年4月1日付公共", "構造物工")}
            AddMasters(CInt(c.Item2), c.Item5)
            Dim result = RunProgram("user01", c.Item2, c.Item3, Workbook(c.Item4, c.Item5))
            Assert.True(result.ExitCode = 1, "code " & c.Item1 & ": " & result.Log)
            Assert.Contains("処理結果：正常終了", result.Log)
            ' Cover sheets: name and place from detection; date, area, rates and work type from the design sheet.
            Assert.Equal({c.Item2 & "|00001|林道開設工事|霧島市牧園町|" & If(c.Item1 = "1", "12", "11") & "|110|東地区|00007|2023/04/01 0:00:00|2023/04/15 0:00:00|2022|003|0|40|1"},
                         Rows("SELECT work_kbn, kouji_nbr, kouji_name, kouji_basyo, hatyu, kousyu, tiku_name, tiku_code, tan_tek_ymd, tan_tek_ymd2, productivity_years, tiku_hosei, image_up, maebarai, hosyou FROM wk_kj_kouji_h"))
            ' 本工事費内訳書, with the 明細書 rows read through the 明1 link and numbered on.
            Assert.Equal({"1|1|0|0|0|本工事費||1|式|", "2|1|1|0|0|道路改良||1|式|", "3|1|1|1|0|掘削工||1|式|明1",
                          "4|1|1|1|1|バックホウ掘削|山積0.8m3|120|m3|S0101", "5|1|1|1|2|ダンプトラック運搬|10t積|120|m3|S0102",
                          "6|1|1|1|3|法面工|土羽|50|m2|S0001"},
                         Rows("SELECT nbr, block_nbr1, block_nbr2, block_nbr3, meisai_nbr, meisyo, kikaku, suryo1, tani_name, bikou1 FROM wk_kj_uchiwake_d ORDER BY nbr"))
            ' 安全施設 has no code: code 1 stores it as a detail line, 6 and 7 as a heading by its indent.
            Assert.Equal({"1|1|0|運搬費||1|式|", "2|1|1|ダンプ運搬|10t車|20|台|S0002",
                          If(c.Item1 = "1", "3|1|2|安全施設||1|式|", "3|2|0|安全施設||1|式|"),
                          If(c.Item1 = "1", "4|1|3|交通誘導|警備員|10|人日|S0003", "4|2|1|交通誘導|警備員|10|人日|S0003")},
                         Rows("SELECT nbr, block_nbr1, meisai_nbr, meisyo, kikaku, suryo1, tani_name, bikou2 FROM wk_kj_uchiwake_k ORDER BY nbr"))
            Assert.Equal({"第1号施工単価表|掘削工|土砂 普通|100|m3"},
                         Rows("SELECT uchiwake_nbr, meisyo, kikaku, suryo, tani_name FROM wk_kj_sekouchiwake"))
            Assert.Equal({"第1号施工単価表|1|バックホウ運転|山積0.8m3|2.5|日|45000|第1単価表", "第1号施工単価表|2|普通作業員|世話役含む|1|人|21000|"},
                         Rows("SELECT uchiwake_nbr, meisai_gyo_nbr, meisyo, kikaku, suryo, tani_name, tanka, bikou2 FROM wk_kj_sekouchiwake_d ORDER BY meisai_gyo_nbr"))
            Assert.Equal({"L0001|UF00001|L0001|生コンクリート|18-8-40|高炉|m3|15000", "L0002|UF00001|L0002|異形棒鋼|D13||t|98000"},
                         Rows("SELECT tanka_code, common_code, meisyo, kikaku1, kikaku2, tani_name, tanka FROM wk_kj_tanka_ichiran ORDER BY tanka_code"))
        Next
    End Sub

    <Fact>
    Public Sub ConditionRowsUnderTheUnitPriceTableFillTheUnitPriceIdentification()
        ' The rows under [条件] give one condition per "[name]= value text" pair: a pair from
        ' column 2 (its text may go on in column 3) and one from column 4 on, each under the
        ' table's number. The rows are read up to the sheet's last row.
        AddMasters(2, "道路改良")
        Dim result = RunProgram("user01", "2", "12", Workbook("令和5年4月1日付一般", "道路改良",
            {"[土質]= 1 砂質土", Nothing, "[施工規模]= 2 中規模"},
            {"[作業時間帯]", "= 3 夜間 作業"}))
        Assert.True(result.ExitCode = 1, result.Log)
        Assert.Equal({"第1号施工単価表|土質|1|砂質土", "第1号施工単価表|施工規模|2|中規模", "第1号施工単価表|作業時間帯|3|夜間作業"},
                     Rows("SELECT uchiwake_nbr, type_id, setting_value, setting_name FROM wk_kj_tanka_tokutei"))
        Assert.Equal(2, Rows("SELECT * FROM wk_kj_sekouchiwake_d").Length)
    End Sub

    ' ---- Quantities over two columns, short names and rows below a detail line, through the exe (code 6) ----

    ''' <summary>Runs code 6 on the cover and design sheets of Workbook, the given sheets before and after the design sheet.</summary>
    Private Shared Function RunCode6(before As Sheet(), ParamArray after() As Sheet) As RunResult
        AddMasters(1, "道路改良")
        Dim cover = New Sheet("表紙").Row(2, 4, "閲覧設計書").Row(3, 1, "工事名", "林道開設工事").Row(4, 1, "工事箇所", "霧島市牧園町")
        Dim design = New Sheet("設計書").Row(2, 2, "工事設計書").Row(4, 9, "工種区分", "道路改良").Row(5, 9, "基礎単価適用年月日", "令和5年4月1日付公共").Row(10, 1, "- 0 -")
        Dim sheets = {cover}.Concat(before).Concat({design}).Concat(after).ToArray
        Dim result = RunProgram("user01", "1", "11", MakeWorkbook(Path.Combine(NewFolder(), "norin.xls"), sheets))
        Assert.True(result.ExitCode = 1, result.Log)
        Return result
    End Function

    <Fact>
    Public Sub QuantitiesOverTwoColumnsAndRowsBelowADetailLineAreStored()
        ' 数量 spans two columns (the unit two columns right of it). A heading without a quantity
        ' stores 0; 準備費 without a code is a heading; a row indented under a heading after a
        ' detail line is a detail line too. The 施工単価表 (title on row 3) joins ".5" from the
        ' second quantity column also when a blank row stands under the name.
        Dim summary = New Sheet("内訳").Row(2, 1, "本工事費内訳書").Row(3, 1, "費目・工種・種別・細目", "数量", Nothing, "単位", "単価", "明細単価番号", "摘要").
            Row(4, 1, "本工事費").Row(5, 2, "1", Nothing, "式").Row(6, 1, "  準備費").Row(7, 2, "1", Nothing, "式").
            Row(8, 1, "    掘削工").Row(9, 2, "1", Nothing, "式").
            Row(10, 1, "      バックホウ掘削").Row(11, 1, "山積0.8m3", "120", Nothing, "m3", Nothing, "S0101").
            Row(12, 1, "      床掘り").Row(13, 2, "12", ".5", "m3").Row(14, 1, "    法面工").Row(15, 4, "式").
            Row(16, 1, "直接工事費計").Row(17, 1, "共通仮設費（積上げ）").Row(18, 1, "運搬費").Row(19, 2, "1", Nothing, "式").
            Row(20, 1, "  ダンプ運搬").Row(21, 1, "10t車", "20", Nothing, "台", Nothing, "S0002").
            Row(22, 1, "  交通誘導").Row(23, 1, "警備員", "10", Nothing, "人日").Row(24, 1, "安全施設").Row(25, 4, "式").
            Row(26, 1, "工事価格").Row(27, 1, "-").Row(28, 1, "- 1 -")
        Dim breakdown = New Sheet("単価表").Row(3, 2, "【第1号施工単価表】").Row(4, 2, "掘削工 100 m3 当り").Row(5, 2, "土砂 普通").
            Row(6, 2, "名称・規格", "数量", Nothing, "単位", "単価", "金額", "明細単価番号", "摘要").
            Row(7, 2, "バックホウ運転").Row(8, 2, "山積0.8m3", "2", ".5", "日", "45000").
            Row(9, 2, "普通作業員").Row(11, 2, "世話役含む", "1", ".5", "人", "21000").
            Row(12, 2, "特殊作業員").Row(14, 3, "3", Nothing, "人", "24000").Row(15, 2, "計").Row(16, 1, "-").Row(17, 1, "- 2 -")
        RunCode6({}, summary, breakdown)
        Assert.Equal({"1|1|0|0|0|本工事費||1|式|", "2|1|1|0|0|準備費||1|式|", "3|1|1|1|0|掘削工||1|式|",
                      "4|1|1|1|1|バックホウ掘削|山積0.8m3|120|m3|S0101", "5|1|1|1|2|床掘り||12.5|m3|", "6|1|1|2|0|法面工||0|式|"},
                     Rows("SELECT nbr, block_nbr1, block_nbr2, block_nbr3, meisai_nbr, meisyo, kikaku, suryo1, tani_name, bikou1 FROM wk_kj_uchiwake_d ORDER BY nbr"))
        Assert.Equal({"1|1|0|運搬費||1|式|", "2|1|1|ダンプ運搬|10t車|20|台|S0002", "3|1|2|交通誘導|警備員|10|人日|", "4|2|0|安全施設||0|式|"},
                     Rows("SELECT nbr, block_nbr1, meisai_nbr, meisyo, kikaku, suryo1, tani_name, bikou2 FROM wk_kj_uchiwake_k ORDER BY nbr"))
        Assert.Equal({"1|バックホウ運転|山積0.8m3|2.5|日|45000", "2|普通作業員|世話役含む|1.5|人|21000", "3|特殊作業員||3|人|24000"},
                     Rows("SELECT meisai_gyo_nbr, meisyo, kikaku, suryo, tani_name, tanka FROM wk_kj_sekouchiwake_d ORDER BY meisai_gyo_nbr"))
    End Sub

    <Fact>
    Public Sub NamesEndingInACodeKeepTheirLevelsAndShortNames()
        ' Under 積算条件表 a code may end the name; names shorter than five characters are kept,
        ' the level follows the indent, and a heading without a quantity stores 0.
        Dim conditions = New Sheet("条件").Row(2, 2, "積算条件表").Row(4, 1, "単価適用年月日", Nothing, "：令和5年4月1日").Row(5, 1, "単価", Nothing, "東地区").Row(6, 1, "-")
        Dim summary = New Sheet("内訳").Row(2, 1, "本工事費内訳書").Row(3, 1, "費目・工種・施工名称など", "数量", Nothing, "単位", "単価", "備考").
            Row(4, 1, "道路改良工事その1").Row(5, 2, "1", Nothing, "式").Row(6, 1, "  擁壁設置工").Row(7, 2, "1", Nothing, "式").
            Row(8, 1, "    床掘りS0012").Row(9, 2, "12", ".5", "m3").Row(10, 1, "  土工").Row(11, 2, "1", Nothing, "式").
            Row(12, 1, "直接工事費計").Row(13, 1, "運搬費").Row(14, 2, "1", Nothing, "式").
            Row(15, 1, "  ダンプ運搬S0002").Row(16, 1, "10t車", "20", Nothing, "台").Row(17, 1, "交通安全施設").Row(18, 4, "式").
            Row(19, 1, "工事価格").Row(20, 1, "-").Row(21, 1, "- 1 -")
        RunCode6({conditions}, summary)
        Assert.Equal({"1|1|0|0|道路改良工事その1||1|式|", "2|1|1|0|擁壁設置工||1|式|", "3|1|1|1|床掘り||12.5|m3|S0012", "4|1|2|0|土工||1|式|"},
                     Rows("SELECT nbr, block_nbr1, block_nbr2, meisai_nbr, meisyo, kikaku, suryo1, tani_name, bikou1 FROM wk_kj_uchiwake_d ORDER BY nbr"))
        Assert.Equal({"1|1|0|運搬費||1|式|", "2|1|1|ダンプ運搬|10t車|20|台|S0002", "3|2|0|交通安全施設||0|式|"},
                     Rows("SELECT nbr, block_nbr1, meisai_nbr, meisyo, kikaku, suryo1, tani_name, bikou1 FROM wk_kj_uchiwake_k ORDER BY nbr"))
    End Sub

    ' ---- The reader's own rules, read in this process (the reader is Public, its members Friend) ----

    ''' <summary>Runs AgricultureAndForestryWorksReader.Read on a workbook, as PdfImportBatch does.</summary>
    Private Shared Function ReadBook(name As String, ParamArray sheets() As Sheet) As Object
        Dim file As String = MakeWorkbook(Path.Combine(NewFolder(), "book.xls"), sheets)
        Dim reader As Object = Activator.CreateInstance(GetType(AgricultureAndForestryWorksReader), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {"2", file, 1, name, If(name = "", "", "場所")}, Nothing)
        reader.GetType.GetMethod("Read", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(reader, Nothing)
        Return reader
    End Function

    ''' <summary>Friend members of an object, joined as text with "|".</summary>
    Private Shared Function Fields(item As Object, ParamArray names() As String) As String
        Return String.Join("|", names.Select(Function(n) Convert.ToString(item.GetType.GetProperty(n, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(item))))
    End Function

    ''' <summary>One of the reader's lists, each item as Fields.</summary>
    Private Shared Function List(reader As Object, name As String, ParamArray names() As String) As String()
        Dim items = CType(reader.GetType.GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(reader), IEnumerable)
        Return items.Cast(Of Object).Select(Function(o) Fields(o, names)).ToArray
    End Function

    ''' <summary>A 本工事費内訳書 sheet with two direct items and the end row.</summary>
    Private Shared Function Summary(Optional title As String = "本工事費内訳書") As Sheet
        Return New Sheet("内訳").Row(2, 1, title).Row(3, 1, "費目・工種・種別・細目", "数量", "単位", "単価", "明細単価番号", "摘要").
            Row(4, 1, "本工事費").Row(5, 2, "1", "式").Row(6, 1, "  現場環境改善費").Row(7, 1, "看板", "2", "基", Nothing, "S0009").
            Row(8, 1, "工事価格").Row(9, 1, "-").Row(10, 1, "- 1 -")
    End Function

    <Fact>
    Public Sub EachCoverLayoutFillsTheHeaderFromItsOwnLabels()
        AddMasters(2, "道路改良")
        Execute("INSERT INTO ma_unit_cost_effective_date (anno_domini_date, ad_publications_date, years) VALUES ('2019-05-01', '2019-05-01', 2019)")
        Dim cover = New Sheet("表紙").Row(2, 4, "表紙")
        Dim cases = {
            Tuple.Create("設計書データ一覧表: digits narrowed and padded, spaces and width dropped, the 15% advance class, 4週8休",
                New Sheet("一覧").Row(2, 2, "設計書データ一覧表").Row(3, 1, "工種区分", "道路 改良").Row(4, 1, "基礎単価適用年度", "令和５年４月１日").
                    Row(5, 1, "単価地区", "西地区").Row(6, 1, "施工地域及び工事場所", "山間僻地及び離島").Row(7, 1, "前払い金支出割合", "１５％以下").
                    Row(8, 1, "週休2日補正", "4週8休補正").Row(9, 1, "-"),
                "2023/04/01 0:00:00|2022|西地区||110|010|10|0|3|1"),
            Tuple.Create("工事設計書 + 設計書総括情報: 付 and what follows dropped, 元年, code and name split, 金銭的保証",
                New Sheet("設計書").Row(2, 2, "工事設計書").Row(3, 2, "設計書総括情報").Row(8, 1, "単価適用年月日", "令和元年5月1日付").
                    Row(9, 1, "単価適用地区", "東地区").Row(10, 1, "前払率（％）", "2").Row(11, 1, "工種", "道路", "改良").
                    Row(12, 1, "施工地域補正区分", "市街地(2)").Row(13, 1, "現場環境改善費", "対象以外").Row(14, 1, "契約保証", "金銭的保証を要す").Row(15, 1, "-"),
                "2019/05/01 0:00:00|2018|東地区||110|006|30|1|0|1"),
            Tuple.Create("工事年度: values as far right of each label as the year's value is, 備考 anchors three rows",
                New Sheet("年度").Row(2, 2, "工事年度", Nothing, "令和5年度").Row(3, 1, "工種", Nothing, "道路改良").Row(4, 1, "単価適用年月日", Nothing, "令和5年10月2日").
                    Row(5, 1, "単価地区", Nothing, "南地区").Row(6, 1, Nothing, Nothing, "施工地域：市街地(1)").Row(7, 1, "備考").
                    Row(8, 1, Nothing, Nothing, "契約保証に係る補正を行わない").Row(9, 1, "-"),
                "2023/10/01 0:00:00|2023|南地区||110|003|40|9|0|")}
        For Each c In cases
            Dim reader = ReadBook("工事", cover, c.Item2, Summary())
            Dim h As Object = CType(reader.GetType.GetProperty("ConstructionHeaderData", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(reader), IList)(0)
            Dim got As String = Fields(h, "TanTekYmd", "ProductivityYears", "TikuName", "TikuCode", "Kousyu", "TikuHosei", "Maebarai", "Hosyou", "ShukyuFlag", "ImageUp")
            Assert.True(c.Item3 = got, c.Item1 & ": " & got)
        Next
    End Sub

    <Fact>
    Public Sub CoverValuesAreReadWhateverTheirLengthOrClass()
        AddMasters(2, "道路改良")
        Dim cover = New Sheet("表紙").Row(2, 4, "表紙")
        Dim header = Function(r As Object) Fields(CType(r.GetType.GetProperty("ConstructionHeaderData", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(r), IList)(0),
                                                  "KoujiName", "KoujiBasyo", "TikuCode", "TikuName", "Maebarai", "Hosyou", "ImageUp")
        Dim got As New List(Of String)
        ' 設計書データ一覧表: the name as read, the 25% class, a guarantee text under four characters.
        got.Add(header(ReadBook("", cover, New Sheet("一覧").Row(2, 2, "設計書データ一覧表").Row(3, 1, "工事名称", "林道工事").
                                    Row(4, 1, "前払い金支出割合", "２５％以下").Row(5, 1, "契約保証", "なし").Row(6, 1, "-"), Summary())))
        ' 設計書総括情報: the advance rate by its first digit or by its class.
        For Each advance In {"１", "２５％以下", "３５％以下"}
            got.Add(header(ReadBook("工事", cover, New Sheet("設計書").Row(2, 2, "工事設計書").Row(3, 2, "設計書総括情報").Row(8, 1, "前払率（％）", advance).Row(9, 1, "-"), Summary())))
        Next
        ' 経費計算条件表: the rate read is kept, a one-character guarantee is read, and the area
        ' correction has the code of the other layouts.
        Dim expense = ReadBook("工事", cover, New Sheet("経費").Row(2, 2, "経費計算条件表").Row(3, 1, "前払金支出割合区分", Nothing, "２").
                                   Row(4, 1, "施工地域・工事場所", "一般交通影響有り(2)").Row(5, 1, "契約保証補正の有無", Nothing, "無").Row(6, 1, "消費税率の選択").Row(7, 1, "-"), Summary())
        got.Add(header(expense))
        ' 工事年度: a two-digit area code, a short value above 備考, the class after the
        ' advance-payment label, and rows below 備考 left unread.
        got.Add(header(ReadBook("工事", cover, New Sheet("年度").Row(2, 2, "工事年度", Nothing, "令和5年度").Row(3, 1, "単価地区", Nothing, "46南地区").
                                    Row(4, 1, "工種", Nothing, "道路").Row(5, 1, "備考", Nothing, "前払金支出割合区分：２５％以下").
                                    Row(6, 1, Nothing, Nothing, "契約保証に係る補正を行わない").Row(7, 1, "単価地区", Nothing, "北地区").Row(8, 1, "-"), Summary())))
        ' A title sheet with the name above the place.
        got.Add(header(ReadBook("", New Sheet("表紙").Row(3, 1, "工事名", "林道工事").Row(4, 1, "施工位置", "霧島市").Row(5, 1, "-"), Summary())))
        Assert.Equal({"林道工事||||20|9|1", "工事|場所|||20|0|", "工事|場所|||20|0|", "工事|場所|||30|0|", "工事|場所|||30|9|",
                      "工事|場所|46|南地区|20|9|", "林道工事|霧島市|||0|0|"}, got)
        Assert.Equal({"005"}, List(expense, "ConstructionHeaderData", "TikuHosei"))
    End Sub

    <Fact>
    Public Sub CommonTemporaryDetailSheetRowsWithoutQuantityAreKept()
        ' A 共通仮設費 row links 明2, a 明細書 whose quantity runs over two columns: a row with
        ' no quantity is stored with 0.
        AddMasters(2, "道路改良")
        Dim cover = New Sheet("表紙").Row(2, 4, "表紙")
        Dim design = New Sheet("設計書").Row(2, 2, "工事設計書").Row(5, 9, "基礎単価適用年月日", "令和5年4月1日").Row(6, 9, "契約保証に掛る補正", "しない").Row(7, 1, "-")
        Dim summary = New Sheet("内訳").Row(2, 1, "本工事費内訳書").Row(3, 1, "費目・工種・種別・細目", "数量", "単位", "単価", "明細単価番号", "摘要").
            Row(4, 1, "本工事費").Row(5, 2, "1", "式").Row(6, 1, "  法面工").Row(7, 1, "土羽", "50", "m2", Nothing, "S0001").
            Row(8, 1, "直接工事費計").Row(9, 1, "共通仮設費（積上げ）").Row(10, 1, "運搬費").Row(11, 2, "1", "式", Nothing, "明2").
            Row(12, 1, "共通仮設費計").Row(13, 1, "純工事費").Row(14, 1, "工事価格").Row(15, 1, "-").Row(16, 1, "- 1 -")
        Dim detail = New Sheet("明細").Row(2, 1, "第2明細書").Row(4, 1, "名称・規格", "数量", Nothing, "単位", "単価", "金額", "明細単価番号", "摘要").
            Row(5, 1, "ダンプ運搬").Row(6, 1, "10t車", "2", "0", "台").Row(7, 1, "交通誘導").Row(8, 1, "警備員", Nothing, Nothing, "人日").
            Row(9, 1, "計").Row(10, 1, "-").Row(11, 1, "- 2 -")
        Dim reader = ReadBook("工事", cover, design, summary, detail)
        Assert.Equal({"運搬費||1|式", "ダンプ運搬|10t車|20|台", "交通誘導|警備員|0|人日"},
                     List(reader, "CommonTemporaryInstallation", "Meisyo", "Kikaku", "Suryo1", "TaniName"))
    End Sub

    <Fact>
    Public Sub LinkedUnitPriceSheetIsReadUpToItsTotal()
        ' A detail row whose code links M1 and whose remark is a unit-price table reads the sheet
        ' holding M1 below its title, row after row up to its 計.
        AddMasters(2, "道路改良")
        Dim cover = New Sheet("表紙").Row(2, 4, "表紙")
        Dim design = New Sheet("設計書").Row(2, 2, "工事設計書").Row(5, 9, "基礎単価適用年月日", "令和5年4月1日").Row(6, 9, "契約保証に掛る補正", "しない").Row(7, 1, "-")
        Dim summary = New Sheet("内訳").Row(2, 1, "本工事費内訳書").Row(3, 1, "費目・工種・種別・細目", "数量", "単位", "単価", "明細単価番号", "摘要").
            Row(4, 1, "本工事費").Row(5, 2, "1", "式").Row(6, 1, "  掘削工").Row(6, 5, "M1").Row(7, 1, "土砂", "100", "m3", Nothing, "施1").
            Row(8, 1, "工事価格").Row(9, 1, "-").Row(10, 1, "- 1 -")
        Dim linked = New Sheet("明細").Row(2, 1, "第1明細書").Row(3, 2, "M1 掘削工").Row(4, 2, "名称・規格", "数量", "単位", "単価", "金額", "明細単価番号", "摘要").
            Row(5, 2, "バックホウ運転").Row(6, 2, "山積0.8m3", "2.5", "日", "45000").Row(7, 2, "普通作業員").Row(8, 2, "世話役含む", "1", "人", "21000").
            Row(9, 2, "計").Row(10, 1, "-").Row(11, 1, "- 2 -")
        Dim reader = ReadBook("工事", cover, design, summary, linked)
        Assert.Equal({"バックホウ運転|山積0.8m3|2.5", "普通作業員|世話役含む|1"}, List(reader, "ConstructionBreakdownDetailData", "Meisyo", "Kikaku", "Suryo"))
    End Sub

    <Fact>
    Public Sub DirectRowsFollowTheHeaderColumnsOfEitherLayout()
        AddMasters(2, "道路改良")
        Dim cover = New Sheet("表紙").Row(2, 4, "表紙")
        Dim design = New Sheet("設計書").Row(2, 2, "工事設計書").Row(5, 9, "基礎単価適用年月日", "令和5年4月1日").Row(6, 9, "契約保証に掛る補正", "しない").Row(7, 1, "-")
        ' The other header names, with the name split over two columns left of 数: a lone ※ row
        ' is passed over with the row after it, a quantity loses leading non-digits, and a unit
        ' on the name row makes a one-row item.
        Dim other = New Sheet("内訳").Row(2, 1, "本工事費内訳書").Row(3, 1, "費目 ・ 工種 ・ 施工名称など", Nothing, "数", "量単位", "単価", "額明細単価番号", "号摘").
            Row(4, 1, "本工事費").Row(5, 3, "1", "式").Row(6, 1, "※").Row(7, 1, "読まれない行").
            Row(8, 1, "  掘削", "工").Row(9, 1, "土砂", Nothing, "*3.5", "m3", Nothing, "S0001").
            Row(10, 1, "  床掘り", Nothing, "12", "m3", Nothing, "S0002").Row(11, 1, "工事価格").Row(12, 1, "-").Row(13, 1, "- 1 -")
        Dim reader = ReadBook("工事", cover, design, other)
        Assert.Equal({"1|本工事費||1|式", "2|掘削工|土砂|3.5|m3", "3|床掘り||12|m3"},
                     List(reader, "ConstrunctionDetailDirectData", "Number", "Meisyo", "Kikaku", "Suryo1", "TaniName"))
        ' 積算条件表 switches to the layout whose names end in a five-character code (a trailing
        ' comma dropped; other letters stay in the name) and whose 備考 column holds the remark.
        Dim conditions = New Sheet("条件").Row(2, 2, "積算条件表").Row(4, 1, "単価適用年月日", Nothing, "：令和5年4月1日").Row(5, 1, "単価", Nothing, "北地区").Row(6, 1, "-")
        Dim aira = New Sheet("内訳").Row(2, 1, "本工事費内訳書").Row(3, 1, "費目・工種・施工名称など", "数量", "単位", "単価", "備考").
            Row(4, 1, "道路改良工事").Row(5, 2, "1", "式").Row(6, 1, "掘削工S0012，").Row(7, 1, "土砂", "40", "m3").
            Row(8, 1, "工事価格").Row(9, 1, "-").Row(10, 1, "- 1 -")
        reader = ReadBook("工事", cover, conditions, aira)
        Assert.Equal({"1|0|道路改良工事|1|式|", "2|1|掘削工|40|m3|S0012"},
                     List(reader, "ConstrunctionDetailDirectData", "Number", "MeisaiNumber", "Meisyo", "Suryo1", "TaniName", "Bikou1"))
        Assert.Equal("2023/04/01 0:00:00|北地区", List(reader, "ConstructionHeaderData", "TanTekYmd", "TikuName")(0))
    End Sub

    <Fact>
    Public Sub SheetsAreFoundByTheirTitles()
        AddMasters(2, "道路改良")
        ' Without a name from detection it is read from the sheet two before the summary (本工事内訳書
        ' is the other summary title; here the place comes first); a ローカルマスタ一覧表 title may sit in column 3 and the list
        ' goes on while the next sheet has it at the same place. A price that is no number leaves
        ' the record at 0.
        Dim title = New Sheet("表紙").Row(3, 1, "施工位置", "霧島市").Row(4, 1, "工事名", "林道", "工事").Row(5, 1, "-")
        Dim list1 = New Sheet("一覧1").Row(2, 3, "ローカルマスタ一覧表").Row(3, 1, "名称・規格", "単位", "単価", "明細単価番号", "摘要").
            Row(4, 1, "砕石").Row(5, 1, "RC-40", Nothing, Nothing, "L0001").Row(6, 1, Nothing, "m3", "3500").Row(7, 1, "-")
        Dim list2 = New Sheet("一覧2").Row(2, 3, "ローカルマスタ一覧表").Row(3, 1, "名称・規格", "単位", "単価", "明細単価番号", "摘要").
            Row(4, 1, "鉄板").Row(5, 1, "22mm", Nothing, Nothing, "L0002").Row(6, 1, Nothing, "枚", "見積").Row(7, 1, "-")
        Dim list3 = New Sheet("一覧3").Row(2, 1, "ローカルマスタ一覧表").Row(3, 1, "名称・規格", "単位", "単価", "明細単価番号", "摘要").
            Row(4, 1, "読まれない").Row(5, 1, "X", Nothing, Nothing, "L0003").Row(6, 1, Nothing, "t", "1").Row(7, 1, "-")
        Dim reader = ReadBook("", title, Summary("本工事内訳書"), list1, list2, list3)
        Assert.Equal({"00001|林道工事|霧島市"}, List(reader, "ConstructionHeaderData", "KoujiNumber", "KoujiName", "KoujiBasyo"))
        Assert.Equal(2, List(reader, "ConstrunctionDetailDirectData", "Meisyo").Length)
        Assert.Equal({"L0001|砕石|RC-40|m3|3500", "L0002|鉄板|22mm|枚|0"}, List(reader, "UnitPriceListData", "TankaCode", "Meisyo", "Kikaku1", "TaniName", "Tanka"))
        Assert.Empty(List(reader, "ConstructinBreakdownHeadData", "Meisyo"))
        ' Without a summary sheet only the numbered header is left.
        reader = ReadBook("", title, list1)
        Assert.Equal({"00001|"}, List(reader, "ConstructionHeaderData", "KoujiNumber", "KoujiName"))
        Assert.Empty(List(reader, "ConstrunctionDetailDirectData", "Meisyo"))
    End Sub

End Class
