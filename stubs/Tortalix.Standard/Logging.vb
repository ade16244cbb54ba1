' Stand-in for the in-house framework Tortalix.Standard, which is not available.
' Only the members that src/ calls are declared here, written from their callers.
Option Strict On

Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text

Namespace Tortalix.Standard.Logging

    ''' <summary>
    ''' Writes log entries "yyyy/MM/dd HH:mm:ss [LEVEL] text" to the log file and to the console.
    ''' The file is &lt;entry assembly name&gt;.log in the folder named by the appSettings key
    ''' "LogDirectory" (relative to the program folder; default "Log"). Logging never throws.
    ''' </summary>
    Public Module Logger

        Private ReadOnly _lock As New Object

        Public Sub WriteError(ex As Exception)
            Write("ERROR", ExceptionText(ex))
        End Sub

        Public Sub WriteError(ex As Exception, command As Tortalix.Standard.Data.DatabaseCommand)
            Dim text As New StringBuilder(ExceptionText(ex))
            If command IsNot Nothing Then
                text.AppendLine()
                text.Append("CommandText: ").Append(command.CommandText)
                For Each p As Tortalix.Standard.Data.DatabaseParameter In command.Parameters
                    text.AppendLine()
                    Dim value As String = If(p.Value Is Nothing OrElse TypeOf p.Value Is DBNull, "NULL", p.Value.ToString())
                    text.Append("  ").Append(p.ParameterName).Append("=").Append(value)
                Next
            End If
            Write("ERROR", text.ToString())
        End Sub

        Public Sub WriteError(message As String)
            Write("ERROR", message)
        End Sub

        Public Sub WriteError(message As String, ex As Exception)
            Write("ERROR", message & Environment.NewLine & ExceptionText(ex))
        End Sub

        Public Sub WriteInformation(message As String)
            Write("INFO", message)
        End Sub

        Public Sub WriteUserOperation(operation As String, detail As String)
            If String.IsNullOrEmpty(detail) Then
                Write("OPERATION", operation)
            Else
                Write("OPERATION", operation & " " & detail)
            End If
        End Sub

        Private Function ExceptionText(ex As Exception) As String
            If ex Is Nothing Then Return String.Empty
            Return ex.ToString()
        End Function

        Private Sub Write(level As String, text As String)
            Try
                Dim entry As String = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture) &
                    " [" & level & "] " & text
                SyncLock _lock
                    Try
                        Console.Out.WriteLine(entry)
                        Console.Out.Flush()
                    Catch
                    End Try
                    Try
                        Dim folder As String = LogDirectory()
                        Directory.CreateDirectory(folder)
                        File.AppendAllText(Path.Combine(folder, LogFileName()), entry & Environment.NewLine, New UTF8Encoding(False))
                    Catch
                    End Try
                End SyncLock
            Catch
            End Try
        End Sub

        Private Function LogDirectory() As String
            Dim folder As String = Nothing
            Try
                folder = ConfigurationManager.AppSettings("LogDirectory")
            Catch
            End Try
            If String.IsNullOrEmpty(folder) Then folder = "Log"
            If Not Path.IsPathRooted(folder) Then
                folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder)
            End If
            Return folder
        End Function

        Private Function LogFileName() As String
            Dim entry As Assembly = Assembly.GetEntryAssembly()
            If entry Is Nothing Then Return "application.log"
            Return entry.GetName().Name & ".log"
        End Function

    End Module

End Namespace
