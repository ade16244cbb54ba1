Imports Tortalix.Standard.Utilities

''' <summary>Start, sign-in and parameter check (MyApplication_Startup, PdfImportBatch.CheckParameter).</summary>
Public Class StartTests

    <Fact>
    Public Sub TooFewArgumentsLogTheMissingArgumentMessageAndImportNothing()
        ClearTables()
        Execute("INSERT INTO wk_kj_kouji_h (kouji_nbr, kouji_name) VALUES ('00001', '前回の工事')")
        Dim result = RunProgram("user01", "1", "11")
        Assert.Contains("アプリケーションのコマンドライン引数が不足しています", result.Log)
        Assert.Equal("前回の工事", Query("SELECT kouji_name FROM wk_kj_kouji_h").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Authenticator.BatchAuthenticate with args(0): an empty or blank account stops the start
    ''' before the batch; a good one is signed in, and the rows written carry the contract id of
    ''' App.config (1) and the account in insert_id and update_id.
    ''' </summary>
    <Fact>
    Public Sub TheAccountIsSignedInAndWrittenWithItsContractIdIntoTheRows()
        ClearTables()
        AddAgriculturalBureauMasters()
        Dim file As String = MakeAgriculturalBureauWorkbook(NewFolder())
        Execute("INSERT INTO wk_kj_kouji_h (kouji_nbr, kouji_name) VALUES ('00001', '前回の工事')")

        For Each account As String In {"", "  "}
            Dim refused = RunProgram(account, "3", "03", file)
            Assert.Contains("認証に失敗しました", refused.Log)
            Assert.DoesNotContain("取込情報", refused.Log)
            Assert.Equal("前回の工事", Query("SELECT kouji_name FROM wk_kj_kouji_h").Rows(0)(0))
        Next

        Dim result = RunProgram("clerk7", "3", "03", file)

        Assert.True(1 = result.ExitCode, result.Log & result.Output)
        For Each table As String In {"wk_kj_kouji_h", "wk_kj_uchiwake_d", "wk_kj_uchiwake_k"}
            Dim rows = Query("SELECT DISTINCT contract_id, insert_id, update_id FROM " & table).Rows
            Assert.Equal(1, rows.Count)
            Assert.Equal("1|clerk7|clerk7", String.Join("|", rows(0).ItemArray))
        Next
    End Sub

    ''' <summary>
    ''' CheckParameter: a kind that is not 1 to 4, an agency code that is not a positive number and a
    ''' file that does not exist each log message 3005 naming that argument and exit -2.
    ''' </summary>
    <Fact>
    Public Sub EachInvalidArgumentLogsMessage3005WithItsNameAndExitsMinus2()
        Dim file As String = MakeWorkbook(Path.Combine(NewFolder(), "a.xls"), New Sheet("a").Row(1, 1, "X"))
        Dim cases = {({"0", "11", file}, "積算区分"), ({"5", "11", file}, "積算区分"), ({"一", "11", file}, "積算区分"),
                     ({"1", "0", file}, "発注機関コード"), ({"1", "-11", file}, "発注機関コード"), ({"1", "x", file}, "発注機関コード"),
                     ({"1", "11", file & ".none"}, "取込み対象ファイルアドレス")}
        For Each c In cases
            Dim result = RunProgram("user01", c.Item1(0), c.Item1(1), c.Item1(2))
            Assert.Equal(254, result.ExitCode)
            Assert.Contains(Messenger.GetMessage(3005, c.Item2), result.Log)
        Next
    End Sub

    ''' <summary>
    ''' InitializeLocal: kind 3 takes unit-price list kind A, the others T. Only with T does a cover
    ''' title with more than four sheets before the 本工事費内訳 sheet let another 設計概要 sheet in
    ''' between decide 一般土木：県 (code 0); with A the file stays 治山・林道：県 (code 1). A fifth
    ''' argument (the construction number) is accepted.
    ''' </summary>
    <Fact>
    Public Sub KindThreeTakesListKindAAndTheOthersT()
        ClearTables()
        AddDecisionRow(1, 1, 1, "該当なし", 3)
        Dim sheets As New List(Of Sheet) From {New Sheet("表紙").Row(2, 1, "閲覧工事設計書").Row(3, 1, "工事名", "林道A線"),
                                              New Sheet("概要").Row(2, 1, "設計概要")}
        For i As Integer = 3 To 6
            sheets.Add(New Sheet("s" & i).Row(1, 1, "-"))
        Next
        sheets.Add(New Sheet("内訳").Row(2, 1, "本工事費内訳書"))
        Dim file As String = MakeWorkbook(Path.Combine(NewFolder(), "a.xls"), sheets.ToArray)

        Assert.Contains("一般土木：県のデータ", RunProgram("user01", "2", "99", file, "K-001").Log)
        Assert.Contains("治山・林道：県のデータ", RunProgram("user01", "3", "99", file, "K-001").Log)
    End Sub

End Class
