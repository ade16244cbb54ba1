' Stand-in for the in-house framework Tortalix.Standard, which is not available.
' Only the members that src/ calls are declared here, written from their callers.
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Namespace Tortalix.Standard.Controls

    ''' <summary>
    ''' A progress bar that can show its position as "NN%" over the bar. It paints itself
    ''' (UserPaint), so the text shows the same way under .NET Framework and Mono.
    ''' </summary>
    Public Class ProgressBarEx
        Inherits ProgressBar

        Public Enum BarDisplayStringFormatType
            None
            Percent
        End Enum

        Private _displayStringFormat As BarDisplayStringFormatType = BarDisplayStringFormatType.None

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        ''' <summary>Which text is drawn over the bar.</summary>
        Public Property DisplayStringFormat As BarDisplayStringFormatType
            Get
                Return _displayStringFormat
            End Get
            Set(value As BarDisplayStringFormatType)
                _displayStringFormat = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim bounds As New Rectangle(0, 0, Width - 1, Height - 1)
            g.FillRectangle(SystemBrushes.Control, 0, 0, Width, Height)

            Dim range As Integer = Maximum - Minimum
            Dim ratio As Double = If(range > 0, (Value - Minimum) / CDbl(range), 0.0)
            Dim filled As Integer = CInt(Math.Round((Width - 2) * ratio))
            If filled > 0 Then
                g.FillRectangle(Brushes.LimeGreen, 1, 1, filled, Height - 2)
            End If
            g.DrawRectangle(SystemPens.ControlDark, bounds)

            If _displayStringFormat = BarDisplayStringFormatType.Percent Then
                Dim text As String = CInt(Math.Floor(ratio * 100)).ToString() & "%"
                Using format As New StringFormat()
                    format.Alignment = StringAlignment.Center
                    format.LineAlignment = StringAlignment.Center
                    g.DrawString(text, Font, Brushes.Black, New RectangleF(0, 0, Width, Height), format)
                End Using
            End If
        End Sub

    End Class

End Namespace
