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

End Class
