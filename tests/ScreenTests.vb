Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading.Tasks
Imports MySqlConnector

''' <summary>The progress window during an import (ProgressScreen as PdfImportBatch drives it) and the main form.</summary>
Public Class ScreenTests

    ''' <summary>The ids of the visible windows whose title is exactly the given one (xdotool under Xvfb).</summary>
    Private Function VisibleWindows(title As String) As Long()
        Using x As Process = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name ""^" & title & "$""") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim ids As String = x.StandardOutput.ReadToEnd()
            x.WaitForExit(3000)
            Return ids.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(id) Long.Parse(id)).ToArray()
        End Using
    End Function

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (display As IntPtr) As IntPtr
    Private Declare Function XSelectInput Lib "libX11.so.6" (display As IntPtr, window As IntPtr, mask As IntPtr) As Integer
    Private Declare Function XSync Lib "libX11.so.6" (display As IntPtr, discard As Integer) As Integer
    Private Declare Function XPending Lib "libX11.so.6" (display As IntPtr) As Integer
    Private Declare Function XNextEvent Lib "libX11.so.6" (display As IntPtr, xevent As IntPtr) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (display As IntPtr) As Integer
    Private Const DestroyNotify As Integer = 17, UnmapNotify As Integer = 18, MapNotify As Integer = 19

    ''' <summary>Adds the pending map, unmap and destroy events of top-level windows, in the X server's order.</summary>
    Private Sub ReadWindowEvents(display As IntPtr, events As List(Of Tuple(Of Integer, Long)))
        Dim buffer As IntPtr = Marshal.AllocHGlobal(192)
        Try
            Do While XPending(display) > 0
                XNextEvent(display, buffer)
                Dim type As Integer = Marshal.ReadInt32(buffer)
                ' XMapEvent, XUnmapEvent, XDestroyWindowEvent: the window follows type, serial, send_event, display, event.
                If type >= DestroyNotify AndAlso type <= MapNotify Then events.Add(Tuple.Create(type, Marshal.ReadInt64(buffer, 40)))
            Loop
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
    End Sub

    <Fact>
    Public Sub ImportShowsTheProgressWindowAndClosesItBeforeTheCautionAndAtTheEnd()
        ClearTables()
        Dim xls As String = MakeWorkbook(Path.Combine(NewFolder(), "est.xls"), New Sheet("表紙").Row(1, 1, "国土交通省"))
        AddDecisionRow(1, 1, 1, "国土交通省", 2)

        ' The X server reports every top-level window mapped or gone during the run.
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        Assert.NotEqual(IntPtr.Zero, display)
        XSelectInput(display, XDefaultRootWindow(display), New IntPtr(1 << 19)) ' SubstructureNotifyMask
        XSync(display, 0)
        Dim events As New List(Of Tuple(Of Integer, Long))

        ' The master table is locked, so the run waits in the agency detection with the window shown.
        Dim progress As Long() = {}
        Dim run As Task(Of RunResult)
        Using con As New MySqlConnection(ConnectionString)
            con.Open()
            Using cmd As New MySqlCommand("LOCK TABLES ma_decision_contracting_agency WRITE", con)
                cmd.ExecuteNonQuery()
            End Using
            ' Kind 2 with agency 12 does not fit code 2: the run ends early with a caution box.
            run = Task.Run(Function() RunProgram("user01", "2", "12", xls))
            Dim waited As New Stopwatch
            waited.Start()
            Do Until progress.Length > 0 OrElse run.IsCompleted OrElse waited.ElapsedMilliseconds > 60000
                Threading.Thread.Sleep(200)
                progress = VisibleWindows("PDFimporter")
            Loop
            Using cmd As New MySqlCommand("UNLOCK TABLES", con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Do Until run.Wait(100)
            ReadWindowEvents(display, events)
        Loop
        XSync(display, 0)
        ReadWindowEvents(display, events)
        XCloseDisplay(display)

        Assert.True(progress.Length = 1, "the progress window did not show during the run")
        ' From the progress window's mapping to its unmapping no other window (the caution box) may be mapped.
        Dim mapped As Integer = events.FindIndex(Function(e) e.Item1 = MapNotify AndAlso e.Item2 = progress(0))
        Dim gone As Integer = events.FindIndex(mapped + 1, Function(e) e.Item1 <> MapNotify AndAlso e.Item2 = progress(0))
        Dim caution As Integer = events.FindIndex(mapped + 1, Function(e) e.Item1 = MapNotify AndAlso e.Item2 <> progress(0))
        Dim trace As String = String.Join(" ", events.Select(Function(e) e.Item1 & ":" & e.Item2))
        Assert.True(mapped >= 0 AndAlso gone > mapped AndAlso caution > mapped, "window events: " & trace)
        Assert.True(gone < caution, "the progress window stayed open under the caution box; window events: " & trace)
        Assert.Contains("指定されたファイルは、一般土木：国土交通省のデータです。", run.Result.Log)
        Assert.Equal(255, run.Result.ExitCode)
        Assert.Empty(VisibleWindows("PDFimporter"))
    End Sub

    <Fact>
    Public Sub MainFormHasItsIconAndLogsOpeningAndClosing()
        ' The stand-in Logger writes <LogDirectory>/<entry assembly name>.log under the running code's folder;
        ' in the xunit console's test domain there is no entry assembly, so it is Log/application.log here.
        Dim entry As Assembly = Assembly.GetEntryAssembly()
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log",
                                         If(entry Is Nothing, "application", entry.GetName().Name) & ".log")
        Dim start As Long = If(File.Exists(log), New FileInfo(log).Length, 0)

        Using form As New Robin.PDFImporter.Forms.ApplicationBaseForm
            Assert.NotNull(form.Icon)
            form.Show()
            Windows.Forms.Application.DoEvents()
            form.Close()
        End Using

        Dim bytes As Byte() = File.ReadAllBytes(log)
        Dim written As String = Encoding.UTF8.GetString(bytes, CInt(start), CInt(bytes.Length - start))
        Assert.Contains("[OPERATION] フォームを起動しました。ID:ApplicationBaseForm", written)
        Assert.Contains("[OPERATION] フォームを終了しました。ID:ApplicationBaseForm", written)
    End Sub

End Class
