Imports System.Windows.Forms
Imports FluXX

Public Class FormsTests

    <Fact>
    Public Sub MainWindowOpensWithItsResourcesAndMenuIcons()
        Using f = ShowMain()
            Assert.True(f.Visible)
            Assert.NotNull(f.Icon)
            Assert.Equal(2, f.ImageList1.Images.Count)
            Assert.NotNull(f.toolImageR.Image)
            Assert.NotNull(f.RBRegression.Image)
            Assert.Contains("0.128", f.rtbHelpExtinction.Text)
            Assert.False(String.IsNullOrEmpty(f.ToolTip1.GetToolTip(f.btnEvaluation)))
        End Using
    End Sub

    <Fact>
    Public Sub AboutInfoShowsItsText()
        Using f = ShowMain()
            WithDialog(Of AboutBox1)(Sub() f.InfoToolStripMenuItem.PerformClick(),
                                     Sub(dlg) Assert.Contains("RGB", dlg.RichTextBox1.Text))
        End Using
    End Sub

End Class
