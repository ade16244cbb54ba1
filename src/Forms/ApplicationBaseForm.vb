' Writes a user-operation log entry with the form's name and title when it loads and when it
' closes. On load it also marks the status bar when the environment check reports verification.
' Both handlers do nothing in design mode.
Imports System.ComponentModel
Imports Tortalix.Standard.Logging
Namespace Forms
Partial Public Class ApplicationBaseForm

    Private Sub ApplicationBaseForm_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' デザインモードでない場合
        If Not DesignMode Then
            ' ログ書き出し
            Logger.WriteUserOperation(String.Format("フォームを起動しました。ID:{0} Title:{1} :", Name, Text), "")

            ' 環境設定
            If Robin.Common.RobinEnvironment.IsVerifyEnvionment Then
                ' Set only on load and only for verification, so otherwise the label keeps its
                ' designer text.
                SupportMessageToolStripStatusLabel.Text = "(検証)"
            End If
        End If
    End Sub

    Private Sub ApplicationBaseForm_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' デザインモードでない場合
        If Not DesignMode Then
            ' ログ書き出し
            Logger.WriteUserOperation(String.Format("フォームを終了しました。ID:{0} Title:{1}", Name, Text), "")
        End If
    End Sub
End Class
End Namespace
