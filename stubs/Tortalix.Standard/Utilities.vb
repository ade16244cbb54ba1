' Stand-in for the in-house framework Tortalix.Standard, which is not available.
' Only the members that src/ calls are declared here, written from their callers.
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms
Imports Tortalix.Standard.Controls

Namespace Tortalix.Standard.Utilities

    ''' <summary>Message catalogue and message boxes.</summary>
    Public NotInheritable Class Messenger

        ''' <summary>Catalogue numbers with a name.</summary>
        Public Enum MessageNumbers
            アプリケーションのコマンドライン引数が不足しています = 1001
        End Enum

        ''' <summary>Kind (icon) of a message box.</summary>
        Public Enum MessageTypes
            Information
            Caution
            [Error]
        End Enum

        Private Shared ReadOnly _catalogue As New Dictionary(Of Integer, String) From {
            {1001, "アプリケーションのコマンドライン引数が不足しています。"},
            {3005, "{0}が不正です。"}
        }

        Private Sub New()
        End Sub

        Public Shared Function GetMessage(number As MessageNumbers, ParamArray args() As Object) As String
            Return GetMessage(CInt(number), args)
        End Function

        ''' <summary>The catalogue text of the number, with args inserted by String.Format.</summary>
        Public Shared Function GetMessage(number As Integer, ParamArray args() As Object) As String
            Dim text As String = Nothing
            If Not _catalogue.TryGetValue(number, text) Then
                Return "メッセージ番号 " & number.ToString() & " は登録されていません。"
            End If
            If args Is Nothing OrElse args.Length = 0 Then Return text
            Try
                Return String.Format(text, args)
            Catch ex As FormatException
                Return text
            End Try
        End Function

        ''' <summary>Shows the catalogue message of the number.</summary>
        Public Shared Function Show(number As MessageNumbers, ParamArray args() As Object) As DialogResult
            Return Show(MessageTypes.Error, GetMessage(number, args))
        End Function

        ''' <summary>Shows a free text with the icon of the type.</summary>
        Public Shared Function Show(type As MessageTypes, message As String) As DialogResult
            Dim icon As MessageBoxIcon
            Select Case type
                Case MessageTypes.Caution
                    icon = MessageBoxIcon.Warning
                Case MessageTypes.Error
                    icon = MessageBoxIcon.Error
                Case Else
                    icon = MessageBoxIcon.Information
            End Select
            Return MessageBox.Show(message, Title(), MessageBoxButtons.OK, icon)
        End Function

        Friend Shared Function Title() As String
            Dim name As String = Nothing
            Try
                name = Application.ProductName
            Catch
            End Try
            If String.IsNullOrEmpty(name) Then name = "Application"
            Return name
        End Function

    End Class

    ''' <summary>Shared definitions.</summary>
    Public NotInheritable Class Definition

        Public Enum ProgressMessageKind
            Processing
        End Enum

        Private Sub New()
        End Sub

    End Class

    ''' <summary>A single progress window shown by a batch. All members are Shared.</summary>
    Public NotInheritable Class ProgressScreen

        Public Enum VisibleStyle
            All
        End Enum

        Private Shared _form As Form
        Private Shared _label As Label
        Private Shared _bar As ProgressBarEx
        Private Shared _formatType As ProgressBarEx.BarDisplayStringFormatType = ProgressBarEx.BarDisplayStringFormatType.None

        Private Sub New()
        End Sub

        ''' <summary>How the bar shows its position; kept for the window shown next.</summary>
        Public Shared WriteOnly Property ProgressbarStringFormatType As ProgressBarEx.BarDisplayStringFormatType
            Set(value As ProgressBarEx.BarDisplayStringFormatType)
                _formatType = value
                If _bar IsNot Nothing Then
                    _bar.DisplayStringFormat = value
                    Repaint()
                End If
            End Set
        End Property

        ''' <summary>Shows the window (not modal). A window already shown is closed first.</summary>
        Public Shared Sub Display(owner As Form, title As String, style As VisibleStyle)
            Close()

            _form = New Form() With {
                .Text = title,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .ControlBox = False,
                .StartPosition = FormStartPosition.CenterScreen,
                .ClientSize = New Size(380, 84)
            }
            _label = New Label() With {
                .Location = New Point(12, 12),
                .Size = New Size(356, 20)
            }
            _bar = New ProgressBarEx() With {
                .Location = New Point(12, 44),
                .Size = New Size(356, 26),
                .DisplayStringFormat = _formatType
            }
            _form.Controls.Add(_label)
            _form.Controls.Add(_bar)

            If owner Is Nothing Then
                _form.Show()
            Else
                _form.Show(owner)
            End If
            Repaint()
        End Sub

        Public Shared Sub InitializeProgressbar(minimum As Integer, maximum As Integer, [step] As Integer)
            If _bar Is Nothing Then Return
            _bar.Minimum = minimum
            _bar.Maximum = maximum
            _bar.Step = [step]
            _bar.Value = minimum
            Repaint()
        End Sub

        Public Shared Sub SetMessage(message As String, kind As Definition.ProgressMessageKind)
            If _label Is Nothing Then Return
            _label.Text = message
            Repaint()
        End Sub

        ''' <summary>Advances the bar by its step, stopping at the maximum.</summary>
        Public Shared Sub PerformStep()
            If _bar Is Nothing Then Return
            _bar.Value = Math.Min(_bar.Value + _bar.Step, _bar.Maximum)
            Repaint()
        End Sub

        ''' <summary>Closes the window; does nothing when none is shown.</summary>
        Public Shared Sub Close()
            If _form Is Nothing Then Return
            _form.Close()
            _form.Dispose()
            _form = Nothing
            _label = Nothing
            _bar = Nothing
            Application.DoEvents()
        End Sub

        Private Shared Sub Repaint()
            If _form Is Nothing Then Return
            _form.Refresh()
            Application.DoEvents()
        End Sub

    End Class

    ''' <summary>Exception dialog.</summary>
    Public NotInheritable Class ExceptionScreen

        Private Sub New()
        End Sub

        Public Shared Sub Display(ex As Exception)
            MessageBox.Show(If(ex Is Nothing, String.Empty, ex.Message), Messenger.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

    End Class

    ''' <summary>Creates forms.</summary>
    Public NotInheritable Class TransferForms

        Private Sub New()
        End Sub

        ''' <summary>Creates the main form of the type (the name is spelt as the callers spell it).
        ''' The parameter is not used.</summary>
        Public Shared Function InitialzieMainForm(formType As Type, parameter As Object) As Form
            Return CType(Activator.CreateInstance(formType), Form)
        End Function

    End Class

End Namespace
