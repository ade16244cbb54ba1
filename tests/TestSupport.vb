Imports System.Diagnostics
Imports System.Text
Imports MySqlConnector
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the built program run as the suite runs it, the database and small
''' workbooks made with NPOI.
''' </summary>
Public Module TestSupport

    ''' <summary>The program's own connection string "local", read from the built exe's config.</summary>
    Public ReadOnly Property ConnectionString As String
        Get
            Dim config = System.Configuration.ConfigurationManager.OpenExeConfiguration(Path.Combine(ExeDirectory(), "RobinPDFImporter.exe"))
            Return config.ConnectionStrings.ConnectionStrings("local").ConnectionString
        End Get
    End Property

    ''' <summary>The work tables the program fills and the master tables the tests fill.</summary>
    Public ReadOnly Tables As String() = {"wk_kj_kouji_h", "wk_kj_uchiwake_d", "wk_kj_uchiwake_k", "wk_kj_sekouchiwake",
        "wk_kj_sekouchiwake_d", "wk_kj_tanka_tokutei", "wk_kj_tanka_ichiran", "ma_decision_contracting_agency",
        "ma_division", "ma_area", "ma_code_data", "ma_unit_cost_effective_date"}

    Public Class RunResult
        Public ExitCode As Integer
        Public Output As String
        Public Log As String
    End Class

    Public Function RepoRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "src", "RobinPDFImporter.vbproj"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return dir
    End Function

    Public Function ExeDirectory() As String
        Return Path.Combine(RepoRoot(), "src", "bin", "Debug", "net48")
    End Function

    Public Function LogPath() As String
        Return Path.Combine(ExeDirectory(), "Log", "RobinPDFImporter.log")
    End Function

    ''' <summary>A new empty folder for one test's files.</summary>
    Public Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "robin-tests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Starts the built exe under Mono as the suite starts it and waits for it. A message box
    ''' that it shows is closed with xdotool, so no test waits on a dialog.
    ''' </summary>
    Public Function RunProgram(ParamArray args() As String) As RunResult
        Dim logStart As Long = If(File.Exists(LogPath), New FileInfo(LogPath).Length, 0)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(ExeDirectory(), "RobinPDFImporter.exe") & """ " &
                                          String.Join(" ", args.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.StandardOutputEncoding = Encoding.UTF8
        info.WorkingDirectory = ExeDirectory()
        info.EnvironmentVariables("LANG") = "ja_JP.UTF-8"
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim output As New StringBuilder
        Using p As Process = Process.Start(info)
            Dim append = Sub(s As Object, e As DataReceivedEventArgs)
                             SyncLock output
                                 output.AppendLine(e.Data)
                             End SyncLock
                         End Sub
            AddHandler p.OutputDataReceived, append
            AddHandler p.ErrorDataReceived, append
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()
            Dim waited As Integer = 0
            Do Until p.WaitForExit(500)
                CloseMessageBoxes()
                waited += 500
                If waited > 180000 Then p.Kill() : Throw New TimeoutException("the program did not end")
            Loop
            p.WaitForExit()
            Dim result As New RunResult With {.ExitCode = p.ExitCode, .Output = output.ToString}
            result.Log = ""
            If File.Exists(LogPath) Then
                Dim bytes As Byte() = File.ReadAllBytes(LogPath)
                result.Log = Encoding.UTF8.GetString(bytes, CInt(logStart), CInt(bytes.Length - logStart))
            End If
            Return result
        End Using
    End Function

    ''' <summary>Presses Return on every message box the stand-in shows (titled RobinPDFImporter).</summary>
    Public Sub CloseMessageBoxes()
        Try
            Using x As Process = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name ""^RobinPDFImporter$"" windowfocus --sync key Return") With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
                x.WaitForExit(3000)
            End Using
        Catch
        End Try
    End Sub

    Public Sub Execute(sql As String, ParamArray values() As Object)
        Using con As New MySqlConnection(ConnectionString)
            con.Open()
            Command(con, sql, values).ExecuteNonQuery()
        End Using
    End Sub

    Public Function Query(sql As String, ParamArray values() As Object) As DataTable
        Using con As New MySqlConnection(ConnectionString)
            con.Open()
            Dim table As New DataTable
            table.Load(Command(con, sql, values).ExecuteReader())
            Return table
        End Using
    End Function

    ''' <summary>The rows of a query as text, one line a row: columns joined with "|", NULL as "", numbers without trailing zeros.</summary>
    Public Function Rows(sql As String, ParamArray values() As Object) As String()
        Return Rows(Query(sql, values))
    End Function

    Public Function Rows(table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(
            Function(v) If(TypeOf v Is Decimal OrElse TypeOf v Is Double, CDbl(v).ToString(), If(IsDBNull(v), "", v.ToString()))))).ToArray
    End Function

    ''' <summary>A command whose parameters @p0, @p1, ... take the values in order.</summary>
    Private Function Command(con As MySqlConnection, sql As String, values() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, con)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    ''' <summary>Empties every work and master table.</summary>
    Public Sub ClearTables()
        For Each name As String In Tables
            Execute("DELETE FROM " & name)
        Next
    End Sub

    ''' <summary>A detection master row valid today: the text at sheet, row, column gives the code.</summary>
    Public Sub AddDecisionRow(sheet As Integer, row As Integer, column As Integer, text As String, code As Integer)
        Execute("INSERT INTO ma_decision_contracting_agency (sheet_number, `row_number`, column_number, decision_text, contracting_agency_code, apply_date_start, apply_date_end) VALUES (@p0, @p1, @p2, @p3, @p4, '2000-01-01', '9999-03-31')",
                sheet, row, column, text, code)
    End Sub

    ''' <summary>
    ''' Writes an .xls workbook. Each sheet is a name and its cells as (row, column, text), 1-based
    ''' like the program's NpoiOperator.
    ''' </summary>
    Public Function MakeWorkbook(filePath As String, ParamArray sheets() As Sheet) As String
        Dim book As New HSSFWorkbook
        For Each s As Sheet In sheets
            Dim sh As ISheet = book.CreateSheet(s.Name)
            For Each c In s.Cells
                Dim r As IRow = If(sh.GetRow(c.Item1 - 1), sh.CreateRow(c.Item1 - 1))
                r.CreateCell(c.Item2 - 1).SetCellValue(c.Item3)
            Next
        Next
        Using fs As New FileStream(filePath, FileMode.Create)
            book.Write(fs)
        End Using
        Return filePath
    End Function

    Public Class Sheet
        Public Name As String
        Public Cells As New List(Of Tuple(Of Integer, Integer, String))

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>Sets the texts of one row from the given column on.</summary>
        Public Function Row(rowIndex As Integer, column As Integer, ParamArray texts() As String) As Sheet
            For i As Integer = 0 To texts.Length - 1
                If texts(i) IsNot Nothing Then Cells.Add(Tuple.Create(rowIndex, column + i, texts(i)))
            Next
            Return Me
        End Function
    End Class

End Module
