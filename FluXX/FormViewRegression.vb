''' <summary>
''' Draws a scatter plot of the paired values in a Form1.regressionAnalysis against a red diagonal,
''' together with the line b + c·x and a marker where that line reaches 1. setParms supplies the
''' data, channel colour and scale. SizeChanged sizes a square plot area from the panel's width.
''' pnlPlot_Paint draws the data in flipped panel coordinates. The form's own Paint draws axis
''' numbers and titles around the panel in form coordinates. Both painters share units and f, so
''' labels and gridlines line up.
''' </summary>
Public Class FormViewRegression

    Private plotChannel As Integer = 1
    Private cColor As Color
    Private borderBottom As Integer = 50
    Private borderLeft As Integer = 100

    Private plotW As Integer
    Private plotRect As Rectangle
    ''' <summary>
    ''' Pixels per data unit, used by both Paint handlers to place points, gridlines and labels.
    ''' </summary>
    Private f As Single
    Private regression As Form1.regressionAnalysis
    ''' <summary>
    ''' Whole-number extent shared by both axes, which keeps the plot square.
    ''' </summary>
    Private units As Integer
    Private Sub FormViewRegression_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Public Sub setParms(channel As Integer, regression As Form1.regressionAnalysis)
        plotChannel = channel

        Me.regression = regression
        ' Channels other than 1 and 2 leave cColor unchanged.
        If channel = 1 Then
            cColor = Color.DarkGreen 'Green
        ElseIf channel = 2 Then
            cColor = Color.Blue 'Blue
        End If

        ' Rounds the largest value from either series up, so a maximum of 2.3 gives 3 units and
        ' both axes span 0 to 3.
        units = Math.Ceiling(Math.Max(regression.x.Max(), regression.y.Max()))
        ' Uses the plotW set by the latest SizeChanged; f is computed only here, so a later resize
        ' does not change it.
        f = plotW / units
        ' Indexing the string picks one letter: channel 1 gives "G", channel 2 gives "B" and
        ' channel 0 gives "R".
        Me.Text = "FluXX -  Regression R:" + "RGB"(channel)
    End Sub
    Private Sub FormViewRegression_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        With e.Graphics
            ' axis labels
            .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using fnt = New Font(Me.Font, FontStyle.Bold)
                Using sf = New StringFormat()
                    Dim s As SizeF = e.Graphics.MeasureString("0", Me.Font)
                    Dim col As Single = s.Width
                    Dim col3 As Single = s.Width * 3
                    Dim row As Single = s.Height
                    Dim row3 As Single = s.Height * 3

                    sf.Alignment = StringAlignment.Far
                    sf.LineAlignment = StringAlignment.Center
                    For x As Integer = 0 To units
                        ' Labels sit one character width left of the panel, and y subtracts x*f
                        ' because form coordinates grow downward.
                        .DrawString(x.ToString(), Me.Font, Brushes.Black, New PointF(plotRect.Left - col, plotRect.Bottom - x * f), sf)
                    Next

                    sf.Alignment = StringAlignment.Center
                    For x As Integer = 0 To units
                        .DrawString(x.ToString(), Me.Font, Brushes.Black, New PointF(plotRect.Left + x * f, plotRect.Bottom + row), sf)
                    Next

                    ' Title
                    sf.Alignment = StringAlignment.Far
                    s = e.Graphics.MeasureString("Catalog", Me.Font)
                    .DrawString("Catalog", fnt, Brushes.Black, New PointF(pnlPlot.Left - col3, plotRect.Y - col), sf)
                    .DrawString("R:" + "RGB"(plotChannel), fnt, Brushes.Black, New PointF(pnlPlot.Left - col3, plotRect.Y - col + s.Height), sf)
                    .DrawString("Image R:" + "RGB"(plotChannel), fnt, Brushes.Black, New PointF(plotRect.Right, plotRect.Bottom + row3), sf)


                    ' k is the x value at which b + c*x equals 1; it is printed here as the ratio
                    ' and marked inside the plot.
                    Dim k As Single = (1.0 - regression.b) / regression.c
                    Dim str As String = "Catalog / Image =" + k.ToString("0.0000")
                    sf.Alignment = StringAlignment.Center
                    .DrawString(str, Me.Font, Brushes.Black, New PointF(pnlPlot.Left + plotRect.Width / 2, plotRect.Bottom + row3), sf)
                End Using
            End Using
        End With
    End Sub

    Private Sub FormViewRegression_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        plotW = pnlPlot.ClientRectangle.Width
        ' The square takes its height from the panel's width and sits at the panel's location in
        ' form coordinates, so the form's labels line up with the panel's drawing.
        plotRect = New Rectangle(pnlPlot.Location, New Size(plotW, plotW))
        ' Both surfaces are repainted because the labels and the data drawing both depend on the
        ' new size.
        Me.Invalidate()
        pnlPlot.Invalidate()
    End Sub

    Private Sub pnlPlot_Paint(sender As Object, e As PaintEventArgs) Handles pnlPlot.Paint
        Dim plotArea As Rectangle = pnlPlot.ClientRectangle
        With e.Graphics
            ' flip y axis
            .Clear(Color.LightYellow)
            ' Mirroring and then shifting maps a data y of 0 to the panel's bottom edge and larger
            ' values upward; the translate acts on points before the scale.
            .ScaleTransform(1, -1)
            .TranslateTransform(0, -plotArea.Height)

            Dim k As Single = (1.0 - regression.b) / regression.c
            ' A 20-pixel red dot and a vertical line mark the point (k, 1) on the line b + c*x.
            .FillEllipse(Brushes.Red, k * f - 10, 1 * f - 10, 20, 20)
            .DrawLine(Pens.Black, k * f, 0, k * f, 1.25F * f)

            ' diagonal
            Dim pt1 = New PointF(0, 0)
            Dim pt2 As New PointF(units * f, units * f)
            Using p As Pen = New Pen(Color.Red, 2.0)
                .DrawLine(p, pt1, pt2)
            End Using

            ' gridlines
            For x As Integer = 1 To units - 1
                .DrawLine(Pens.Black, 0, x * f, plotArea.Right, x * f)
                .DrawLine(Pens.Black, x * f, 0, x * f, plotArea.Height)
            Next

            ' regression line
            Dim x0 As Single = (1.0 - regression.b) / regression.c
            Dim x1 As Single = 0
            Dim y1 As Single = regression.b + regression.c * x1
            Dim regrPt1 As New PointF(x1 * f, y1 * f)
            ' The line runs from x = 0 to units + x0, which goes past the right edge whenever x0
            ' is positive.
            x1 = units + x0
            y1 = regression.b + regression.c * x1
            Dim regrPt2 As New PointF(x1 * f, y1 * f)
            Using p As Pen = New Pen(cColor, 2.0)
                .DrawLine(p, regrPt1, regrPt2)
            End Using
            ' data points
            Using p As Pen = New Pen(cColor)
                For i As Integer = 0 To regression.x.Count() - 1
                    Dim x As Single = regression.x(i) * f
                    Dim y As Single = regression.y(i) * f
                    ' Each point is a cross 18 pixels across, reaching 10 pixels on the low side
                    ' and 8 on the high side.
                    .DrawLine(p, x - 10, y, x + 8, y)
                    .DrawLine(p, x, y - 10, x, y + 8)
                Next
            End Using

            .ResetTransform()
        End With
    End Sub
End Class
