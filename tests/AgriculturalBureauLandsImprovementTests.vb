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
