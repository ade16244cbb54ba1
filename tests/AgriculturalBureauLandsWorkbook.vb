''' <summary>
''' An agricultural-bureau land-improvement (農政局, agency code 4) workbook as
''' AgriculturalBureauLandsImprovementReader reads it, and the master rows its run needs.
''' </summary>
Public Module AgriculturalBureauLandsWorkbook

    ''' <summary>The cover sheet: the name on the row above 積算参考資料, the kind, and 九州農政局 (detection).</summary>
    Public Function AgriculturalBureauCover() As Sheet
        Return New Sheet("表紙").
            Row(3, 1, "令和6年度　南谷地区用水路工事").
            Row(4, 1, "積算参考資料").
            Row(5, 1, "【工種別：用水路工】").
            Row(6, 1, "九州農政局")
    End Function

    ''' <summary>
    ''' The 本工事費内訳 sheet: 積算参考資料 at (3,3), the heading row 4, two direct items under
    ''' 直接工事費, two common temporary items under 間接工事費, ended by 共通仮設費（率計上）.
    ''' </summary>
    Public Function AgriculturalBureauBreakdown() As Sheet
        Return New Sheet("本工事費内訳").
            Row(2, 1, "本工事費内訳表").
            Row(3, 3, "積算参考資料").
            Row(4, 1, "工種・種目", "規格", "単位", "数量", "金額", "備考").
            Row(5, 1, "直接工事費").
            Row(6, 1, "・・用水路工").
            Row(7, 1, "・・・・掘削", "土砂", "m3", "120").
            Row(8, 1, "・・・・埋戻し", "良質土", "m3", "80.5").
            Row(9, 1, "間接工事費").
            Row(10, 1, "・・・・準備費", "伐開", "m2", "300").
            Row(11, 1, "・・・・安全費", "交通誘導", "人日", "20").
            Row(12, 1, "共通仮設費（率計上）")
    End Function

    ''' <summary>Writes the workbook into folder and returns the .xls path.</summary>
    Public Function MakeAgriculturalBureauWorkbook(folder As String) As String
        Return MakeWorkbook(Path.Combine(folder, "nouseikyoku.xls"), AgriculturalBureauCover(), AgriculturalBureauBreakdown())
    End Function

    ''' <summary>
    ''' The detection row (九州農政局 at sheet 1, row 6, column 1 gives code 4) and the kind row for
    ''' 用水路工 (identity 2, kind 3, end date 9999/03/31 as the reader passes no date).
    ''' </summary>
    Public Sub AddAgriculturalBureauMasters()
        AddDecisionRow(1, 6, 1, "九州農政局", 4)
        Execute("INSERT INTO ma_division (identity_id, work_division, type_number, division_number, division_name, apply_date_start, apply_date_end) VALUES (2, 3, 3, @p0, @p1, '2000-01-01', '9999-03-31')",
                "31", "用水路工")
    End Sub

End Module
