' Stand-in for ProgressControls.ProgressIndicator, a third-party spinning progress control that is
' not to be had here. Only the members that the tray program's forms set or call exist. It draws
' NumberOfCircles circles on a ring in CircleColor, CircleSize being each circle's diameter as a
' share of the distance between neighbouring circles; between Start and Stop a timer moves the
' brightest circle round the ring. With ShowText it draws its Text in the middle (the forms put
' their state there whatever the TextDisplay mode, so every mode draws Text).

Namespace ProgressControls

    Public Enum TextDisplayModes
        Text
        Percentage
        RetrySecondsAndPercentage
    End Enum

    Public Class ProgressIndicator
        Inherits Control

        Private WithEvents spinTimer As New Timer With {.Interval = 100}
        Private leadCircle As Integer
        Private circleColorField As Color = Color.DarkBlue

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        Public Property CircleColor As Color
            Get
                Return circleColorField
            End Get
            Set(value As Color)
                circleColorField = value
                Invalidate()
            End Set
        End Property

        Public Property CircleSize As Single = 1.0!
        Public Property NumberOfCircles As Integer = 8
        Public Property Percentage As Single
        Public Property ShowText As Boolean
        Public Property TextDisplay As TextDisplayModes

        Public Sub Start()
            spinTimer.Start()
        End Sub

        Public Sub [Stop]()
            spinTimer.Stop()
            Invalidate()
        End Sub

        Private Sub spinTimer_Tick(sender As Object, e As EventArgs) Handles spinTimer.Tick
            leadCircle = (leadCircle + 1) Mod Math.Max(NumberOfCircles, 1)
            Invalidate()
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim n As Integer = Math.Max(NumberOfCircles, 1)
            Dim outer As Single = Math.Min(Width, Height) / 2.0!
            Dim diameter As Single = Math.Min(CircleSize * 2.0! * CSng(Math.PI) * outer / n, outer)
            Dim ring As Single = outer - diameter / 2.0!
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            For i As Integer = 0 To n - 1
                ' While spinning, circles fade with their distance behind the lead circle.
                Dim alpha As Integer = 255
                If spinTimer.Enabled Then alpha = 255 - ((leadCircle - i + n) Mod n) * 200 \ n
                Dim angle As Double = 2 * Math.PI * i / n - Math.PI / 2
                Dim x As Single = Width / 2.0! + ring * CSng(Math.Cos(angle)) - diameter / 2.0!
                Dim y As Single = Height / 2.0! + ring * CSng(Math.Sin(angle)) - diameter / 2.0!
                Using b As New SolidBrush(Color.FromArgb(alpha, circleColorField))
                    e.Graphics.FillEllipse(b, x, y, diameter, diameter)
                End Using
            Next
            If ShowText AndAlso Not String.IsNullOrEmpty(Text) Then
                TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, ForeColor,
                    TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            End If
        End Sub
    End Class

End Namespace
