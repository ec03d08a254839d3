Imports System.Windows.Forms
Imports FluXX

<Collection("stand-in")>
Public Class EvaluateTests

    ''' <summary>
    ''' The FluXX folder under the user's local application data. The tests expect the working
    ''' copies of dropped frames and the saved RGB.txt and .wcs files here, and Header deletes
    ''' earlier files from it.
    ''' </summary>
    Friend Shared ReadOnly WorkingDirectory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FluXX")

    ''' <summary>Drops a file on a file box, as a user does.</summary>
    Friend Shared Sub Drop(box As TextBox, file As String)
        ' Invokes the protected OnDragDrop through Raise, passing a FileDrop data object that
        ' holds the one path. The box's own drop handling therefore runs just as for a real drag.
        Raise(box, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {file}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    ''' <summary>Loads the three frames of object name into the main window and runs Evaluate to its end.</summary>
    Friend Shared Sub Load(f As Form1, frames As String())
        ' Only drops the files and never presses Evaluate. frames(0) goes to tb0, frames(1) to tb1
        ' and frames(2) to tb2; JobsTests shows tb0 taking the _R copy and tb1 the _G copy.
        Drop(f.tb0, frames(0)) : Drop(f.tb1, frames(1)) : Drop(f.tb2, frames(2))
    End Sub

    ''' <summary>
    ''' Drops the frames, then presses Evaluate and takes btn1 becoming enabled again as the end of
    ''' the run. Every assertion carries rtb's text as its message, so a failure shows the program's
    ''' log.
    ''' </summary>
    Friend Shared Sub Evaluate(f As Form1, frames As String())
        Load(f, frames)
        Assert.True(f.btnEvaluation.Enabled, f.rtb.Text)
        ' Cleared first, so a non-empty tbR at the end proves this run wrote a factor and that it
        ' was not left over from an earlier run.
        f.tbR.Text = ""
        f.btnEvaluation.PerformClick()
        ' Fails if WaitFor reports that btn1 did not become enabled within its limit of 300.
        Assert.True(StandIn.WaitFor(Function() f.btn1.Enabled, 300), f.rtb.Text)
        Assert.True(f.tbR.Text <> "", f.rtb.Text)
    End Sub

    ''' <summary>File > Astrometry Key, as a user sets it.</summary>
    Friend Shared Sub SetKey(f As Form1, key As String)
        ' The key dialog is modal, so WithDialog's timer fills in the key while the dialog is
        ' open. Setting DialogResult to OK closes the modal Dialog1 and keeps the typed key.
        WithDialog(Of Dialog1)(Sub() f.AstrometryKeyToolStripMenuItem.PerformClick(),
                               Sub(d)
                                   d.tbAPIkey.Text = key
                                   d.DialogResult = DialogResult.OK
                               End Sub)
    End Sub

    ''' <summary>
    ''' Deletes every file in WorkingDirectory whose name contains the object name with its spaces
    ''' removed. For example, "M67 blue" removes M67blue* files left by earlier runs. It then
    ''' returns header cards with that OBJECT and fixed coordinates.
    ''' </summary>
    Friend Shared Function Header(name As String) As Dictionary(Of String, Object)
        For Each old In Directory.GetFiles(WorkingDirectory, "*" & name.Replace(" ", "") & "*")
            File.Delete(old)
        Next
        ' These are the RA and Dec that JobsTests expects back in tbRa and tbDec after a drop.
        Return New Dictionary(Of String, Object) From {{"OBJECT", name}, {"OBJCTRA", "08 51 18.000"}, {"OBJCTDEC", "+11 48 00.00"}}
    End Function

    ''' <summary>
    ''' Extinction is switched off, so the factors compared are the uncorrected ones. Frames written
    ''' with {1, 1, 1} must give factors between 0.95 and 1. Frames differing only in their third
    ''' value, {1, 1, 2}, must bring the blue factor to about 0.5.
    ''' </summary>
    <Fact>
    Public Sub EvaluateGivesTheFactorsAndABlueResponseChangesTheBlueFactor()
        ' Written and cleared once, before both sessions. This lets the second session find the
        ' WCS and catalog that the first session saved for "M67 blue".
        Dim blue = WriteRGB("blue", {1, 1, 2}, Header("M67 blue"))
        Using f = ShowMain()
            f.ExtinctionToolStrip.Checked = False
            SetKey(f, "test-key")
            Evaluate(f, WriteRGB("even", {1, 1, 1}, Header("M67 even")))
            ' Parsed with the invariant culture because the factors are shown with a decimal point
            ' whatever the machine's culture.
            Dim even = {f.tbR.Text, f.tbG.Text, f.tbB.Text}.Select(Function(t) Double.Parse(t, Globalization.CultureInfo.InvariantCulture)).ToArray
            For Each factor In even
                Assert.InRange(factor, 0.95, 1.0)
            Next
            ' The evaluation writes RGB.txt, and the blue factor shown must appear in it.
            Assert.Contains(f.tbB.Text, File.ReadAllText(Path.Combine(WorkingDirectory, "RGB.txt")))

            Evaluate(f, blue)
            Assert.InRange(Double.Parse(f.tbB.Text, Globalization.CultureInfo.InvariantCulture), 0.45, 0.55)
            Assert.DoesNotContain("Catalog radius".PadRight(20) & "0 arcmin", f.rtb.Text)
        End Using
        ' A later session offers the saved WCS and re-uses the saved catalog.
        Using f = ShowMain()
            f.ExtinctionToolStrip.Checked = False
            ' The message box offering the saved WCS opens during the evaluation, so Evaluate runs
            ' inside WithDialog. WithDialog(Of Form) catches the first visible modal form.
            ' Answering Yes means the log shows no astrometry status and no catalog download, yet
            ' the blue factor still lands near 0.5.
            WithDialog(Of Form)(Sub() Evaluate(f, blue), Sub(m)
                                                             Assert.Contains("WCS available", MessageText(m))
                                                             Answer(m, "Yes")
                                                         End Sub)
            Assert.DoesNotContain("Astrometry status", f.rtb.Text)
            Assert.DoesNotContain("Catalog download", f.rtb.Text)
            Assert.InRange(Double.Parse(f.tbB.Text, Globalization.CultureInfo.InvariantCulture), 0.45, 0.55)
        End Using
    End Sub

End Class
