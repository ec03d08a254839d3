' Shows an about dialog: on load it fills the title and labels from the assembly info and loads an
' embedded RTF resource into the rich text box. Clicked links are opened with Process.Start. The
' background is painted as a horizontal red-green-blue gradient with a black border.
Imports System.Drawing.Drawing2D
Imports System.IO

Public NotInheritable Class AboutBox1

    Private Sub AboutBox1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Titel des Formulars festlegen.
        Dim ApplicationTitle As String
        ' If no title is set, the assembly name without extension is used instead.
        If My.Application.Info.Title <> "" Then
            ApplicationTitle = My.Application.Info.Title
        Else
            ApplicationTitle = Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Me.Text = String.Format("Info {0}", ApplicationTitle)
        ' Initialisieren Sie LabelVersion mit der Versionsinformation für die Anwendung.
        Me.LabelProductName.Text = My.Application.Info.ProductName
        Me.LabelVersion.Text = String.Format("Version {0}", My.Application.Info.Version.ToString)
        Me.LabelCopyright.Text = My.Application.Info.Copyright
        Dim filename As String = "info.rtf"
        Dim Buffer As Byte()
        Buffer = GetResourceBuffer(filename)
        ' The resource bytes are decoded as UTF-8 before being set as RTF text.
        Me.RichTextBox1.Rtf = System.Text.Encoding.UTF8.GetString(Buffer)
    End Sub
    Private Function GetResourceBuffer(filename As String) As Byte()
        Dim Buffer As Byte()
        ' Takes the first manifest resource whose name contains the filename, ignoring case, so a
        ' namespaced name such as "X.info.rtf" matches "info.rtf".
        Dim s1 As String() = System.Reflection.Assembly.GetCallingAssembly.GetManifestResourceNames()
        Dim s2 As String
        For Each s2 In s1
            If InStr(s2, filename, CompareMethod.Text) Then
                Dim stream As Stream = System.Reflection.Assembly.GetCallingAssembly.GetManifestResourceStream(s2)
                ' VB array bounds are inclusive, so Length-1 gives exactly Length bytes.
                ReDim Buffer(stream.Length - 1)
                stream.Read(Buffer, 0, Buffer.Length)
                stream.Close()
                Return Buffer
            End If
        Next
        ' Reached when no resource name matches.
        Return Nothing
    End Function

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

    Private Sub RichTextBox1_LinkClicked(sender As Object, e As LinkClickedEventArgs) Handles RichTextBox1.LinkClicked
        Process.Start(e.LinkText)
    End Sub

    Private Sub AboutBox1_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' One pixel is subtracted so the rectangle drawn by DrawRectangle stays inside the client
        ' area.
        Dim w As Integer = Me.ClientRectangle.Width - 1
        Dim h As Integer = Me.ClientRectangle.Height - 1
        Dim r As Rectangle = New Rectangle(0, 0, w, h)
        Using mybrush As LinearGradientBrush = New LinearGradientBrush(r, Color.Blue, Color.White, 0.0F)
            Dim cb As New ColorBlend()
            cb.Colors = New Color() {Color.Red, Color.Green, Color.Blue}
            ' At angle 0 the blend runs left to right, with green at the middle.
            cb.Positions = New Single() {0.0F, 0.5F, 1.0F}
            mybrush.InterpolationColors = cb
            e.Graphics.SmoothingMode = SmoothingMode.HighQuality
            e.Graphics.FillRectangle(mybrush, r)
            e.Graphics.DrawRectangle(Pens.Black, r)
        End Using
    End Sub

End Class
