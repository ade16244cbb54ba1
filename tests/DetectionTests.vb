Imports System.Text.RegularExpressions

''' <summary>
''' Agency detection (PdfImportBatch.GetFileContractingAgencyCode with ma_decision_contracting_agency
''' and the cover-sheet judgements) and the agency check (MatchContractingAgency). The detected code
''' is read from the caution the agency check logs when the kind and agency given do not fit it.
''' </summary>
Public Class DetectionTests

    Private Const Ken As String = "一般土木：県"
    Private Const Chisan As String = "治山・林道：県"
    Private Const Jousui As String = "上水道"

    ''' <summary>The sheet that ends the cover sheets.</summary>
    Private Shared Function Detail() As Sheet
        Return New Sheet("内訳").Row(2, 1, "本工事費内訳書")
    End Function

    ''' <summary>A cover sheet with a title and, below it, its name label and the name.</summary>
    Private Shared Function Cover(title As String, Optional label As String = "工事名", Optional row As Integer = 4, Optional column As Integer = 1) As Sheet
        Return New Sheet("表紙").Row(2, 1, title).Row(row, column, label, "林道A線")
    End Function

    ''' <summary>The sheet after the cover with the unit-price date (cells right of 単価適用日).</summary>
    Private Shared Function DateSheet(ParamArray texts() As String) As Sheet
        Return New Sheet("設計書").Row(2, 1, "工事等設計書").Row(5, 2, {"単価適用日"}.Concat(texts).ToArray)
    End Function

    ''' <summary>
    ''' Runs the program with kind 2 (or the one given) and agency 99, which fits no code, and returns
    ''' the kind the caution names, or the exit code when there is no caution.
    ''' </summary>
    Private Shared Function Detected(sheets As Sheet(), Optional kind As String = "2") As String
        Dim result = RunProgram("user01", kind, "99", MakeWorkbook(Path.Combine(NewFolder(), "a.xls"), sheets))
        Dim m As Match = Regex.Match(result.Log, "指定されたファイルは、(.+?)のデータです。")
        Return If(m.Success, m.Groups(1).Value, "exit " & result.ExitCode)
    End Function

    ''' <summary>A master row that matches nothing, so that detection starts from code 1.</summary>
    Private Shared Sub MasterWithoutMatch()
        ClearTables()
        AddDecisionRow(1, 1, 1, "該当なし", 3)
    End Sub

    <Fact>
    Public Sub WithoutMasterRowsTheAgencyIsNotDetectedAndTheRunExitsMinus1000()
        ClearTables()
        AddDecisionRow(1, 1, 1, "X", 3)
        Execute("UPDATE ma_decision_contracting_agency SET apply_date_end = '2001-03-31'")
        Execute("INSERT INTO wk_kj_kouji_h (kouji_nbr, kouji_name) VALUES ('00001', '前回の工事')")

        Dim result = RunProgram("user01", "3", "13", MakeWorkbook(Path.Combine(NewFolder(), "a.xls"), New Sheet("a").Row(1, 1, "X"), Detail()))

        Assert.Equal(24, result.ExitCode)
        Assert.Contains("発注機関が判断できませんでした。", result.Log)
        Assert.Equal("前回の工事", Query("SELECT kouji_name FROM wk_kj_kouji_h").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Master rows valid today are tried in the order code, id; the first whose text stands at its
    ''' sheet, row and column gives the code; rows past the workbook's last sheet are skipped. Code
    ''' 2 and codes 3, 4, 5, 7 are kept although the cover would refine 1, 0 and 6.
    ''' </summary>
    <Fact>
    Public Sub TheFirstMasterRowWhoseTextStandsAtItsCellGivesTheCode()
        ClearTables()
        AddDecisionRow(1, 1, 1, "X", 2)
        Execute("UPDATE ma_decision_contracting_agency SET apply_date_end = '2001-03-31'")
        AddDecisionRow(3, 1, 1, "X", 2)
        AddDecisionRow(1, 1, 2, "X", 3)
        AddDecisionRow(1, 1, 1, "X", 5)
        AddDecisionRow(1, 1, 1, " X ", 4)
        Dim book = {New Sheet("a").Row(1, 1, "X", "Y").Row(2, 1, "設計概要").Row(3, 1, "工事名", "林道A線"), Detail()}
        Assert.Equal("土地改良：農政局", Detected(book))

        For Each c In {(2, "一般土木：国土交通省"), (3, "土地改良：県耕地"), (7, Jousui)}
            ClearTables()
            AddDecisionRow(1, 1, 1, "X", c.Item1)
            Assert.Equal(c.Item2, Detected(book, "3"))
        Next
    End Sub

    ''' <summary>
    ''' With code 1 the cover sheets before 本工事費内訳 are searched for a title with its name label:
    ''' 設計概要 and a title starting 閲覧設計書 (with 施行位置) give 0; 見積用閲覧書, 閲覧設計書, 閲覧工事設計書,
    ''' 工事設計書 and 当初設計 go on to the date text, here 付公共 (code 6). Without a title, or without the
    ''' label under it, the code stays 1.
    ''' </summary>
    <Fact>
    Public Sub EachCoverTitleWithItsLabelLeadsToTheForestryJudgement()
        MasterWithoutMatch()
        Dim covers = {(Cover("設計概要"), Ken), (Cover("見積用閲覧書"), Ken), (Cover("閲覧設計書", "件名", 3, 5), Ken),
                      (Cover("閲覧工事設計書", "工事名", 8), Ken), (Cover("工事設計書", "工事箇所", 9, 3), Ken),
                      (Cover("当初設計", "工事名称"), Ken), (Cover("閲覧設計書（当初）", "施行位置", 17), Ken),
                      (Cover("設計概要", "工事名", 9), Chisan), (Cover("設計書", "工事名"), Chisan)}
        For Each c In covers
            Assert.Equal(c.Item2, Detected({c.Item1, DateSheet("令和01年10月01日付公共"), Detail()}))
        Next
    End Sub

    ''' <summary>
    ''' The date text, joined from the three cells right of its label: 付 followed by 公共 or 災害
    ''' gives 6 (一般土木：県), any other 付 text or none gives 1, as does a 付 at the start.
    ''' </summary>
    <Fact>
    Public Sub TsukiFollowedByKoukyouOrSaigaiGivesCivilEngineering()
        MasterWithoutMatch()
        Dim dates = {({"令和01年10月01日付公共"}, Ken), ({"令和01年10月01日", "付", "災害"}, Ken),
                     ({"令和01年10月01日付一般"}, Chisan), ({"令和01年10月01日"}, Chisan), ({"付公共"}, Chisan)}
        For Each d In dates
            Assert.Equal(d.Item2, Detected({Cover("閲覧工事設計書"), DateSheet(d.Item1), Detail()}))
        Next
    End Sub

    ''' <summary>
    ''' With code 0 or 6 the 工事設計書 sheets are searched for the work type: after 工種 (its first two
    ''' characters dropped) or 工種区分, a text starting 開削工事, シールド or 構造物工 gives 上水道 (5 or 7);
    ''' any other work type keeps 一般土木：県.
    ''' </summary>
    <Fact>
    Public Sub KaisakuShieldOrKouzoubutsuAfterTheWorkTypeLabelGivesWaterSupply()
        MasterWithoutMatch()
        Dim types = {({"工種", "01", "開削工事"}, Jousui), ({"工種区分", "シールド工事"}, Jousui), ({"工種区分", "構造物工事"}, Jousui),
                     ({"工種区分", "道路改良工事"}, Ken), ({"工種", "01", "道路改良工事"}, Ken)}
        For Each t In types
            Dim sheet2 = New Sheet("設計書").Row(2, 1, "工事設計書").Row(6, 3, t.Item1)
            Assert.Equal(t.Item2, Detected({Cover("設計概要"), sheet2, Detail()}))
        Next
    End Sub

    ''' <summary>
    ''' MatchContractingAgency: a detected code that does not fit the kind and agency given shows and
    ''' logs the caution naming the file's kind and exits -1 before any reader runs.
    ''' </summary>
    <Fact>
    Public Sub ACodeThatDoesNotFitTheArgumentsShowsTheCautionAndExitsMinus1()
        ClearTables()
        AddDecisionRow(1, 1, 1, "X", 0)
        Execute("INSERT INTO wk_kj_kouji_h (kouji_nbr, kouji_name) VALUES ('00001', '前回の工事')")

        Dim result = RunProgram("user01", "2", "12", MakeWorkbook(Path.Combine(NewFolder(), "a.xls"), New Sheet("a").Row(1, 1, "X")))

        Assert.Equal(255, result.ExitCode)
        Assert.Contains("指定されたファイルは、一般土木：県のデータです。確認をお願いします。", result.Log)
        Assert.DoesNotContain("取込情報", result.Log)
        Assert.Equal("前回の工事", Query("SELECT kouji_name FROM wk_kj_kouji_h").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' The pairs the agency check accepts (no caution; the reader runs): kind 1 with 0, 6, 2 and agency
    ''' 11 or 01; kind 2 with 1 and 12; kind 3 with 3 and 13 or 4 and 03; kind 4 with 5, 7 and 11. The
    ''' agency is compared as text. A workbook without a 本工事費内訳 sheet keeps the master's code.
    ''' </summary>
    <Fact>
    Public Sub TheAgencyCheckAcceptsOnlyTheKindAndAgencyPairsOfTheDetectedCode()
        Dim file As String = MakeWorkbook(Path.Combine(NewFolder(), "a.xls"), New Sheet("a").Row(1, 1, "X"))
        Dim cases = {(0, "1", "11", True), (0, "1", "01", True), (0, "1", "1", False), (6, "1", "01", True),
                     (2, "1", "11", True), (2, "2", "12", False), (1, "2", "12", True), (1, "1", "11", False),
                     (3, "3", "13", True), (3, "3", "03", False), (4, "3", "03", True), (4, "3", "13", False),
                     (5, "4", "11", True), (5, "4", "12", False), (7, "4", "11", True)}
        For Each c In cases
            ClearTables()
            AddDecisionRow(1, 1, 1, "X", c.Item1)
            Dim log As String = RunProgram("user01", c.Item2, c.Item3, file).Log
            Assert.True(c.Item4 = Not log.Contains("確認をお願いします"), String.Format("code {0}, kind {1}, agency {2}: {3}", c.Item1, c.Item2, c.Item3, log))
        Next
    End Sub

End Class
