' Gates application startup: it refuses a second running instance, requires a minimum number of
' command-line arguments, authenticates the first argument in console mode, and then either sets
' the main form or runs a batch. The private fields choose which path runs; with the values shown,
' the console batch path with authentication is taken. In batch mode startup is cancelled after
' the batch starts, so no main form opens. Unhandled exceptions are logged and the application
' exits.
Imports Robin.Common.Security
Imports Tortalix.Standard.Utilities
Imports Tortalix.Standard.Logging
Imports Robin.PDFImporter.Forms
Imports Robin.PDFImporter.Batch
Imports Tortalix.Standard.BaseClass.Batch
Imports Tortalix.Standard

Namespace My

''' <summary>
''' マイ アプリケーション
''' </summary>
Partial Friend Class MyApplication

    ''' <summary>多重起動をチェックするか設定します。</summary>
    Private _dupulicateCheck As Boolean = True

    ''' <summary>認証フラグ</summary>
    Private _isAuthenticationFlag As Boolean = True

    ''' <summary>認証画面の型</summary>
    Private _authenticationFormType As Type = Nothing

    ''' <summary>コンソール起動かGUI起動かを保持します。</summary>
    Private _isGuiApplication As Boolean = False

    ''' <summary>バッチ型</summary>
    Private _mainBatchType As Type = GetType(PdfImportBatch)

    ''' <summary>メインフォーム型</summary>
    Private _mainFormType As Type = Nothing

    ''' <summary>
    ''' コマンドラインパラメータ
    ''' </summary>
    Private Enum ParameterNumbers As Integer
        ''' <summary>
        ''' RequiredMinimumNumber is an argument count, while AccountId and WorkDivision are
        ''' zero-based indexes into the argument array.
        ''' </summary>
        RequiredMinimumNumber = 4
        AccountId = 0
        WorkDivision = 1
    End Enum

    ''' <summary>
    ''' アプリケーションの起動時に発生します。
    ''' </summary>
    Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup

        Try
            ' 起動チェック
            If _dupulicateCheck = True Then
                ' The list includes this process, so it is filtered out by Id; with two copies
                ' running, one entry remains.
                Dim ps As Process() = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
                Dim ctrlProcessID As Integer = Process.GetCurrentProcess.Id
                ps = (From proc In ps
                      Where proc.Id <> ctrlProcessID).ToArray

                If ps.Length > 0 Then
                    ' Brings the already running instance forward, then cancels startup so this
                    ' copy ends.
                    AppActivate(ps(0).Id)
                    e.Cancel = True
                    Exit Sub
                End If
            End If

            ' 起動後の処理を定義します
            ' ↓ ↓ ↓ ↓ ↓   ここから   ↓ ↓ ↓ ↓ ↓

            ' コマンドライン引数チェック
            Dim args As String() = CommonFunctions.GetCommandLineParameter
            ' A missing or short argument array is logged, shown only in GUI mode, and ends
            ' startup.
            If IsCommandLineParameterCount(args) = False Then
                Logger.WriteError(Messenger.GetMessage(Messenger.MessageNumbers.アプリケーションのコマンドライン引数が不足しています))
                If _isGuiApplication = True Then
                    Messenger.Show(Messenger.MessageNumbers.アプリケーションのコマンドライン引数が不足しています)
                End If
                ' 後続処理を終了
                e.Cancel = True
                Exit Sub
            End If

            ' パスワードチェック
            If _isAuthenticationFlag = True Then
                Dim auth As New Authenticator
                Dim checkResult As Boolean = True

                ' Authentication only runs in console mode; in GUI mode checkResult stays True, so
                ' GUI startup is never blocked here.
                If _isGuiApplication = False Then
                    If args IsNot Nothing Then
                        ' args cannot be Nothing here, because the count check returns False for
                        ' Nothing.
                        checkResult = auth.BatchAuthenticate(args(ParameterNumbers.AccountId))
                    End If
                End If

                If checkResult = False Then
                    ' 後続処理を終了
                    e.Cancel = True
                    Exit Sub
                End If
            End If

            ' メイン起動処理
            If _isGuiApplication = True Then
                Me.MainForm = TransferForms.InitialzieMainForm(_mainFormType, Nothing)
            Else
                ' _mainBatchType must convert to ApplicationBatch and allow a parameterless
                ' constructor; otherwise the exception is handled by the Catch below.
                Dim batch As ApplicationBatch = CType(Activator.CreateInstance(_mainBatchType), ApplicationBatch)
                batch.Start()
                ' 後続処理を終了
                e.Cancel = True
                Exit Sub
            End If

            ' ↑ ↑ ↑ ↑ ↑   ここまで   ↑ ↑ ↑ ↑ ↑

        Catch ex As Exception
            ' Any startup failure is logged, shown in GUI mode, and cancels startup.
            Logger.WriteError(ex)
            If _isGuiApplication = True Then
                ExceptionScreen.Display(ex)
            End If
            e.Cancel = True
        End Try

    End Sub

    ''' <summary>
    ''' コマンドラインの件数が規定に満たないか判定します。
    ''' </summary>
    ''' <param name="args">受け取った引数</param>
    Private Function IsCommandLineParameterCount(ByVal args As String()) As Boolean

        Dim result As Boolean = False

        If args Is Nothing Then
            Return result
        End If

        Try
            ' For example, three arguments return False and four or more return True.
            If args.Count >= ParameterNumbers.RequiredMinimumNumber Then
                result = True
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return result
    End Function


    ''' <summary>
    ''' アプリケーション上で発生したすべての確認ポイントを除く未処理例外に応答します。
    ''' </summary>
    Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException

        ' A failure while logging or displaying is swallowed, so that ExitApplication is still
        ' set.
        Try
            Logger.WriteError("未ハンドルの例外が発生しました。", e.Exception)
            If _isGuiApplication = True Then
                ExceptionScreen.Display(e.Exception)
            End If
        Catch
        End Try

        ' 終了
        e.ExitApplication = True

    End Sub

End Class

End Namespace
