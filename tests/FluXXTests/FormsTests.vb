Imports System.Windows.Forms
Imports FluXX

''' <summary>
''' Has no Collection attribute. The assembly-wide DisableTestParallelization in FormsHelper still
''' keeps it from running beside the other test classes.
''' </summary>
Public Class FormsTests

    <Fact>
    Public Sub MainWindowOpensWithItsResourcesAndMenuIcons()
        Using f = ShowMain()
            Assert.True(f.Visible)
            Assert.NotNull(f.Icon)
            Assert.Equal(2, f.ImageList1.Images.Count)
            Assert.NotNull(f.toolImageR.Image)
            Assert.NotNull(f.RBRegression.Image)
            ' 0.128 is the default red extinction, which JobsTests also expects after
            ' toolSetDefaultExtinction.
            Assert.Contains("0.128", f.rtbHelpExtinction.Text)
            Assert.False(String.IsNullOrEmpty(f.ToolTip1.GetToolTip(f.btnEvaluation)))
        End Using
    End Sub

    <Fact>
    Public Sub AboutInfoShowsItsText()
        Using f = ShowMain()
            ' The about box is modal, so its text is checked from WithDialog's timer while it is
            ' open.
            WithDialog(Of AboutBox1)(Sub() f.InfoToolStripMenuItem.PerformClick(),
                                     Sub(dlg) Assert.Contains("RGB", dlg.RichTextBox1.Text))
        End Using
    End Sub

    <Fact>
    Public Sub ViewBoxCentresATallImageMapsFlippedSelectionsAndLeavesTheCallersImage()
        ' A frame 60 wide and 400 tall in a 300 by 200 client area at zoom 1. It is narrower than
        ' the control but taller, so a vertical scroll bar appears and the image is centred across
        ' the remaining width.
        Dim tall = WriteFrame("viewbox_tall.fit", 60, 400, {})
        Using form As New Form With {.ClientSize = New Drawing.Size(300, 200)}
            Dim vb As New ViewBox.ViewBox With {.Dock = DockStyle.Fill, .Zoom = 1}
            form.Controls.Add(vb)
            form.Show()
            vb.CreateFromFile(tall)
            Application.DoEvents()
            Dim canvas = CType(GetType(ViewBox.ViewBox).GetField("_canvas", Hidden).GetValue(vb), Control)
            Dim vscb = CType(GetType(ViewBox.ViewBox).GetField("_vscb", Hidden).GetValue(vb), Control)
            ' Centring subtracts the scroll bar's width. For example, with a 300-pixel client
            ' width and a 17-pixel bar, (300 - 17 - 60) \ 2 = 111.
            Assert.Equal((vb.ClientSize.Width - vscb.Width - 60) \ 2, canvas.Left)
            vb.MoveImage(0, -20)
            ' After a purely vertical move, viewPoint.X must be 30, half the image's 60-pixel
            ' width.
            Assert.Equal(30, CType(GetType(ViewBox.ViewBox).GetField("viewPoint", Hidden).GetValue(vb), Drawing.Point).X)
            vb.Geometry = ImageData.View.ImageFlip.Horizontal
            ' With a horizontal flip, a 10-pixel-wide view rectangle at x 0 maps to image x 60 - 0
            ' - 10 = 50.
            Assert.Equal(50, vb.ViewToImage(New Drawing.Rectangle(0, 0, 10, 10)).X)
            ' Clearing the view box after CreateFromImage must leave the caller's image intact:
            ' its PixelArray is still set afterwards.
            Dim own As New ImageData.Image(tall)
            vb.CreateFromImage(own)
            vb.Clear()
            Assert.NotNull(own.PixelArray)
        End Using
    End Sub

End Class
