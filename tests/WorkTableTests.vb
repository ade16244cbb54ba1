Imports Robin.PDFImporter.Batch

''' <summary>
''' Writing the work tables (PdfImportBatch.Start with PdfImportDataOperator) and the after-import
''' updates (UpdateFunctionAfterImport with UpdateFunctionAfterImportDataOperator).
''' </summary>
Public Class WorkTableTests

    ''' <summary>The five tables whose tani_code the unit master sets.</summary>
    Private Shared ReadOnly UnitTables As String() = {"wk_kj_uchiwake_d", "wk_kj_uchiwake_k", "wk_kj_sekouchiwake", "wk_kj_sekouchiwake_d", "wk_kj_tanka_ichiran"}

    ''' <summary>
    ''' Runs the after-import updates in the test process, with no import before them, so each test
    ''' seeds the work tables itself.
    ''' </summary>
    Private Shared Sub RunAfterImportUpdates()
        Dim u As New UpdateFunctionAfterImport()
        u.UpdateImportTables()
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row; a query that returns no row fails here.
    ''' </summary>
    Private Shared Function Value(sql As String, ParamArray values() As Object) As Object
        Return Query(sql, values).Rows(0)(0)
    End Function

    ''' <summary>
    ''' name5 is optional: the U005 row below has name1 "x" and name5 "本", and tani_name "本" still
    ''' gets U005.
    ''' </summary>
    Private Shared Sub AddUnitCode(user As String, eda As String, codeId As String, key As String, name1 As String, Optional name5 As String = Nothing)
        Execute("INSERT INTO ma_code_data (user_code, user_code_eda, code_id, code_key, name1, name5) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                user, eda, codeId, key, name1, name5)
    End Sub

    ''' <summary>
    ''' Without an end date, IFNULL makes the row valid up to 9999-03-31, and the start is always
    ''' 2000-01-01.
    ''' </summary>
    Private Shared Sub AddArea(prefecture As String, code As String, name As String, Optional applyEnd As String = Nothing)
        Execute("INSERT INTO ma_area (prefectures_code, area_code, area_name, apply_date_start, apply_date_end) VALUES (@p0, @p1, @p2, '2000-01-01', IFNULL(@p3, '9999-03-31'))",
                prefecture, code, name, applyEnd)
    End Sub

    ''' <summary>A header and one row in each detail table, all with this construction number.</summary>
    Private Shared Sub AddConstruction(kouji As String, tikuName As String, tikuCode As String)
        ' tikuCode may be "", which the updates fill from the area master, while a non-empty code
        ' is kept.
        Execute("INSERT INTO wk_kj_kouji_h (kouji_nbr, tiku_name, tiku_code, tan_tek_ymd) VALUES (@p0, @p1, @p2, '2025/04/01 0:00:00')", kouji, tikuName, tikuCode)
        Execute("INSERT INTO wk_kj_uchiwake_d (kouji_nbr, tiku_code) VALUES (@p0, @p1)", kouji, tikuCode)
        Execute("INSERT INTO wk_kj_uchiwake_k (kouji_nbr, tiku_code) VALUES (@p0, @p1)", kouji, tikuCode)
    End Sub

    ''' <summary>
    ''' Gives the tiku_code of the header and both detail tables joined by commas, so ",," means all
    ''' three are empty text, and NULL would show as the word NULL.
    ''' </summary>
    Private Shared Function AreaCodes(kouji As String) As String
        Return String.Join(",", {"wk_kj_kouji_h", "wk_kj_uchiwake_d", "wk_kj_uchiwake_k"}.Select(
            Function(t) Value("SELECT IFNULL(tiku_code, 'NULL') FROM " & t & " WHERE kouji_nbr = @p0", kouji).ToString))
    End Function

    <Fact>
    Public Sub UnitCodesComeFromTheUnitMasterRowsOfUser000000000Branch00CodeZZA01004()
        ClearTables()
        ' Only rows of user 000000000, branch 00 and code ZZA01004 count. X1, X2 and X3 each
        ' differ in one of the three, so kg stays unmatched.
        AddUnitCode("000000000", "00", "ZZA01004", "U001", "㎥")
        AddUnitCode("000000000", "00", "ZZA01004", "U005", "x", "本")
        AddUnitCode("000000001", "00", "ZZA01004", "X1", "kg")
        AddUnitCode("000000000", "01", "ZZA01004", "X2", "kg")
        AddUnitCode("000000000", "00", "ZZA01005", "X3", "kg")
        For Each t As String In UnitTables
            ' ' ㎥ ' with spaces still matches ㎥, and a row with no match keeps its old code rather
            ' than being cleared.
            Execute("INSERT INTO " & t & " (kouji_nbr, tani_name, tani_code) VALUES ('00001', ' ㎥ ', 'old'), ('00002', '本', 'old'), ('00003', 'kg', 'old')")
        Next

        RunAfterImportUpdates()

        For Each t As String In UnitTables
            Dim codes = Query("SELECT tani_code FROM " & t & " ORDER BY kouji_nbr").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString)
            Assert.Equal({"U001", "U005", "old"}, codes)
        Next
    End Sub

    <Fact>
    Public Sub ZeroRateOrLabourBecomesOneOnlyWhereKousyuNbrIs6()
        ClearTables()
        For Each t As String In {"wk_kj_uchiwake_d", "wk_kj_uchiwake_k"}
            ' Only kousyu_nbr 6 rows with a zero are raised to 1. The values 0.5 and 2 are kept,
            ' and the kousyu_nbr 5 row keeps its zeros.
            Execute("INSERT INTO " & t & " (kouji_nbr, kousyu_nbr, keijyo_ritsu, roumu) VALUES ('00001', 6, 0, 0), ('00002', 6, 0.5, 2), ('00003', 5, 0, 0)")
        Next

        RunAfterImportUpdates()

        For Each t As String In {"wk_kj_uchiwake_d", "wk_kj_uchiwake_k"}
            Dim values = Query("SELECT keijyo_ritsu, roumu FROM " & t & " ORDER BY kouji_nbr").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0)) & "/" & CDbl(r(1)))
            Assert.Equal({"1/1", "0.5/2", "0/0"}, values)
        Next
    End Sub

    <Fact>
    Public Sub EmptyCommonCodeOfTheUnitPriceListBecomesUFConstructionBarNarrowTankaCodeCutTo15()
        ClearTables()
        ' Full-width ＡＢ１２３４５６７ becomes AB1234567 and the result is cut to 15 characters:
        ' "UF00001|" takes 8, leaving AB12345. A non-empty common_code is not rewritten.
        Execute("INSERT INTO wk_kj_tanka_ichiran (kouji_nbr, tanka_code, common_code) VALUES ('00001', 'ＡＢ１２３４５６７', ''), ('00002', 'ＣＤ', 'KEEP')")

        RunAfterImportUpdates()

        Assert.Equal("UF00001|AB12345", Value("SELECT common_code FROM wk_kj_tanka_ichiran WHERE kouji_nbr = '00001'"))
        Assert.Equal("KEEP", Value("SELECT common_code FROM wk_kj_tanka_ichiran WHERE kouji_nbr = '00002'"))
    End Sub

    <Fact>
    Public Sub AreaCodeIsTakenFromTheAreaMasterOfPrefecture46()
        ' Each case: areas (prefecture, code, name[, end date]), constructions (number, tiku_name,
        ' tiku_code), then the expected tiku_code of the header and both detail tables per construction.
        Dim cases = {
            ({"46,00010,東", "46,00011,東地区", "47,00012,東"}, {"00001,東,"}, {"00010,00010,00010"}),
            ({"46,00020,西地区", "47,00021,西"}, {"00001,西,"}, {"00020,00020,00020"}),
            ({"46,00030,南", "46,00031,北"}, {"00001,南,", "00002,北,"}, {"00001,00001,00001", "00001,00001,00001"}),
            ({"46,00040,中"}, {"00001,中,00099"}, {"00099,00099,00099"}),
            ({"47,00050,北"}, {"00001,北,"}, {",,"}),
            ({"46,00060,東,2010-03-31", "46,00061,東"}, {"00001,東,"}, {"00061,00061,00061"})}
        ' Per case: 東 takes 00010 of the exact name, not 東地区 or prefecture 47's 東. 西 takes 西地区 as
        ' the only prefecture-46 match. An existing 00099 is kept. A name found only under 47
        ' leaves "". An area ended 2010-03-31 gives way to the open one.
        For Each c In cases
            ' Clearing at the head of each case keeps the areas and constructions of one case out
            ' of the next.
            ClearTables()
            For Each a As String In c.Item1
                Dim f = a.Split(","c)
                ' ElementAtOrDefault gives Nothing for three-field entries, so the default end
                ' date applies.
                AddArea(f(0), f(1), f(2), f.ElementAtOrDefault(3))
            Next
            For Each k As String In c.Item2
                Dim f = k.Split(","c)
                AddConstruction(f(0), f(1), f(2))
            Next

            RunAfterImportUpdates()

            For i As Integer = 0 To c.Item2.Length - 1
                Assert.Equal(c.Item3(i), AreaCodes(c.Item2(i).Split(","c)(0)))
            Next
        Next
    End Sub

    <Fact>
    Public Sub AFailingStepRollsBackEveryUpdate()
        ClearTables()
        AddUnitCode("000000000", "00", "ZZA01004", "U001", "㎥")
        AddArea("46", "00010", "東")
        AddConstruction("00001", "東", "")
        Execute("UPDATE wk_kj_uchiwake_d SET tani_name = '㎥', kousyu_nbr = 6, keijyo_ritsu = 0, roumu = 0")
        Execute("INSERT INTO wk_kj_tanka_ichiran (kouji_nbr, tanka_code, common_code) VALUES ('00001', 'ＡＢ', '')")
        ' The last step, the area code of wk_kj_uchiwake_k, fails.
        Execute("CREATE TRIGGER wk_fail BEFORE UPDATE ON wk_kj_uchiwake_k FOR EACH ROW SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'test failure'")
        Try
            Assert.ThrowsAny(Of Exception)(Sub() RunAfterImportUpdates())
        Finally
            ' Dropped in Finally so the trigger cannot break later tests, whatever the assertion
            ' does.
            Execute("DROP TRIGGER wk_fail")
        End Try

        ' Every earlier step is undone: tani_code is still NULL, keijyo_ritsu still 0, tiku_code
        ' still "" in all three tables and common_code still "", so the steps share one
        ' transaction.
        Dim d = Query("SELECT tani_code, keijyo_ritsu, tiku_code FROM wk_kj_uchiwake_d").Rows(0)
        Assert.True(IsDBNull(d(0)))
        Assert.Equal(0D, CDec(d(1)))
        Assert.Equal(",,", AreaCodes("00001"))
        Assert.Equal("", Value("SELECT common_code FROM wk_kj_tanka_ichiran"))
    End Sub

    ''' <summary>The seven work tables, each with a row of an earlier import (kouji_nbr 99999).</summary>
    Private Shared ReadOnly WorkTables As String() = Tables.Take(7).ToArray

    Private Shared Sub AddEarlierImport()
        For Each t As String In WorkTables
            ' 99999 marks these rows so the test can tell them from the imported ones.
            Execute("INSERT INTO " & t & " (kouji_nbr) VALUES ('99999')")
        Next
    End Sub

    Private Shared Function Count(table As String) As Integer
        Return CInt(Value("SELECT COUNT(*) FROM " & table))
    End Function

    <Fact>
    Public Sub AnImportEmptiesTheWorkTablesAndCommitsItsRows()
        ClearTables()
        AddAgriculturalBureauMasters()
        AddEarlierImport()

        ' Kind 3 with agency 03 on the agricultural-bureau workbook, where ExitCode 1 is the
        ' successful run.
        Dim result = RunProgram("user01", "3", "03", MakeAgriculturalBureauWorkbook(NewFolder()))

        ' The log and output are the assertion message, so a failed run shows why.
        Assert.True(1 = result.ExitCode, result.Log & result.Output)
        Assert.Contains("[ＰＤＦ・Ｅｘｃｅｌ取込情報]", result.Log)
        Assert.Contains("基本設計情報：1件, 本工事費内訳表(直接工事)：4件, 本工事費内訳表(共通仮設)：2件", result.Log)
        Assert.Contains("処理結果：正常終了", result.Log)
        For Each t As String In WorkTables
            ' No 99999 row survives, so the work tables are emptied before the new rows go in.
            Assert.Equal(0, CInt(Value("SELECT COUNT(*) FROM " & t & " WHERE kouji_nbr = '99999'")))
        Next
        Assert.Equal({1, 4, 2}, {Count("wk_kj_kouji_h"), Count("wk_kj_uchiwake_d"), Count("wk_kj_uchiwake_k")})
        Assert.Equal("user01", Value("SELECT insert_id FROM wk_kj_kouji_h"))
    End Sub

    <Fact>
    Public Sub WithAHeaderAndNoOtherRowOrWhenAnInsertFailsTheInsertsAreRolledBackAndTheRunEndsWithMinusOne()
        ' The sheet has a title, a reference note and column headings but no item rows, so only
        ' the header row can be written.
        Dim breakdown = New Sheet("本工事費内訳").
            Row(2, 1, "本工事費内訳表").
            Row(3, 3, "積算参考資料").
            Row(4, 1, "工種・種目", "規格", "単位", "数量", "金額", "備考")
        ' A workbook with a header and no other row; then the full workbook whose wk_kj_uchiwake_k
        ' insert fails after the header and wk_kj_uchiwake_d rows were written.
        Dim cases = {(MakeWorkbook(Path.Combine(NewFolder(), "header-only.xls"), AgriculturalBureauCover(), breakdown), "1件, 本工事費内訳表(直接工事)：0件, 本工事費内訳表(共通仮設)：0件", False, "追加できませんでした。"),
                     (MakeAgriculturalBureauWorkbook(NewFolder()), "1件, 本工事費内訳表(直接工事)：4件, 本工事費内訳表(共通仮設)：0件", True, "test failure")}
        ' Each case is the workbook, the expected counts, whether a trigger breaks
        ' wk_kj_uchiwake_k inserts, and the expected message.
        For Each c In cases
            ClearTables()
            AddAgriculturalBureauMasters()
            AddEarlierImport()
            If c.Item3 Then Execute("CREATE TRIGGER wk_fail BEFORE INSERT ON wk_kj_uchiwake_k FOR EACH ROW SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'test failure'")
            Dim result As RunResult
            Try
                result = RunProgram("user01", "3", "03", c.Item1)
            Finally
                If c.Item3 Then Execute("DROP TRIGGER wk_fail")
            End Try

            ' The program ends with -1, and as a process exit code it is read as its low byte,
            ' 255, just as -2 reads as 254.
            Assert.Equal(255, result.ExitCode)
            Assert.Contains(c.Item4, result.Log)
            Assert.Contains("基本設計情報：" & c.Item2, result.Log)
            Assert.Contains("処理結果：異常終了", result.Log)
            Assert.DoesNotContain("処理結果：正常終了", result.Log)
            For Each t As String In WorkTables
                ' Every work table is empty, the 99999 rows included: the inserts are undone while
                ' the emptying before them stands.
                Assert.Equal(0, Count(t))
            Next
        Next
    End Sub

    <Fact>
    Public Sub WhenAConstructionBreakdownInsertFailsTheImportIsRolledBackAndTheRunEndsWithMinusOne()
        ' Masters and workbook come from PrefectureEngniaringWorksTests, and kind 1 with agency 11
        ' makes the run write wk_kj_sekouchiwake, where the trigger fails.
        PrefectureEngniaringWorksTests.AddJobMasters()
        AddEarlierImport()
        Execute("CREATE TRIGGER wk_fail BEFORE INSERT ON wk_kj_sekouchiwake FOR EACH ROW SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'test failure'")
        Dim result As RunResult
        Try
            result = RunProgram("user01", "1", "11", PrefectureEngniaringWorksTests.JobWorkbook(Path.Combine(NewFolder(), "doboku.xls"), "01道路改良"))
        Finally
            Execute("DROP TRIGGER wk_fail")
        End Try

        Assert.Equal(255, result.ExitCode)
        Assert.Contains("test failure", result.Log)
        Assert.Contains("処理結果：異常終了", result.Log)
        For Each t As String In WorkTables
            Assert.Equal(0, Count(t))
        Next
    End Sub

    <Fact>
    Public Sub AfterTheImportTheUpdatesRunOnItsRowsAndAFailingStepEndsTheRunWithMinusOne()
        ClearTables()
        AddAgriculturalBureauMasters()
        AddUnitCode("000000000", "00", "ZZA01004", "U001", "m3")
        Dim file As String = MakeAgriculturalBureauWorkbook(NewFolder())

        Dim result = RunProgram("user01", "3", "03", file)

        Assert.True(1 = result.ExitCode, result.Log & result.Output)
        ' Both m3 rows of wk_kj_uchiwake_d get U001 because the import is followed by the updates.
        ' m2 has no master row yet, so its code stays empty text, not NULL.
        Assert.Equal({"U001", "U001"}, Query("SELECT tani_code FROM wk_kj_uchiwake_d WHERE tani_name = 'm3'").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        Assert.Equal("", Value("SELECT tani_code FROM wk_kj_uchiwake_k WHERE tani_name = 'm2'"))

        ' The unit code of wk_kj_uchiwake_k fails: every update is rolled back, the imported rows stay.
        Execute("INSERT INTO ma_code_data (user_code, user_code_eda, code_id, code_key, name1) VALUES ('000000000', '00', 'ZZA01004', 'U002', 'm2')")
        Execute("CREATE TRIGGER wk_fail BEFORE UPDATE ON wk_kj_uchiwake_k FOR EACH ROW SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'test failure'")
        Try
            result = RunProgram("user01", "3", "03", file)
        Finally
            Execute("DROP TRIGGER wk_fail")
        End Try

        Assert.Equal(255, result.ExitCode)
        Assert.Contains("test failure", result.Log)
        ' The four imported rows stay but no tani_code is set, so the U001 update of
        ' wk_kj_uchiwake_d was undone with the failing step while the import itself was committed.
        Assert.Equal(4, Count("wk_kj_uchiwake_d"))
        Assert.Equal(0, CInt(Value("SELECT COUNT(*) FROM wk_kj_uchiwake_d WHERE tani_code <> ''")))
    End Sub

End Class
