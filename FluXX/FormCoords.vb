''' <summary>
''' Holds one RA/Dec pair and pushes it to every open form with a public SetCoordView(Double,
''' Double). Remove calls ResetCoordView() the same way.
''' </summary>
Public Class FormCoords

    Private ra_ As Double
    Public Property RA As Double
        Get
            Return ra_
        End Get
        Set(value As Double)
            ra_ = value
            ' Writing the formatted value back shows the user how the input was read.
            tbRa.Text = Utilities.HoursToHMS(RA, " ", " ", String.Empty, 3)
        End Set
    End Property

    Private de_ As Double
    Public Property DE As Double
        Get
            Return de_
        End Get
        Set(value As Double)
            de_ = value
            tbDec.Text = Utilities.DegreesToDMS(DE, " ", " ", String.Empty, 3)
        End Set
    End Property

    Private Sub cbOnTop_CheckedChanged(sender As Object, e As EventArgs) Handles cbOnTop.CheckedChanged
        Me.TopMost = cbOnTop.Checked
    End Sub

    Private Sub btnSet_Click(sender As Object, e As EventArgs) Handles btnSet.Click
        Try
            ' create new data records
            RA = Utilities.HMSToHours(tbRa.Text)
            ' RA is parsed first, so a bad DEC still updates RA but sends nothing.
            DE = Utilities.DMSToDegrees(tbDec.Text)
            ' fire event to all open forms that have a listener
            For Each c As Form In Application.OpenForms
                ' Get a MethodInfo object for the method to call.
                Dim pAdd As Reflection.MethodInfo = c.GetType.GetMethod("SetCoordView")
                ' Call the method, passing arguments if any.
                If pAdd IsNot Nothing Then
                    ' Errors raised inside a receiver also end up in the catch below.
                    pAdd.Invoke(c, New Object() {RA, DE})
                End If
            Next
        Catch ex As Exception
            ' SystemModal keeps the box above this form while it is TopMost.
            MsgBox("Input error: " & ex.Message, MsgBoxStyle.Information Or MsgBoxStyle.SystemModal)
        End Try
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        ' fire event to all open forms that have a listener
        For Each c As Form In Application.OpenForms
            ' Get a MethodInfo object for the method to call.
            Dim pAdd As Reflection.MethodInfo = c.GetType.GetMethod("ResetCoordView")
            ' Call the method, passing arguments if any.
            If pAdd IsNot Nothing Then
                pAdd.Invoke(c, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only direct children get the handlers. Every control here is one and has AllowDrop set.
    ''' </summary>
    Private Sub FormCoords_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' drag and drop functionality
        AddHandler Me.DragDrop, AddressOf c_DragDrop
        AddHandler Me.DragEnter, AddressOf c_DragEnter
        For Each c As Control In Me.Controls
            AddHandler c.DragDrop, AddressOf c_DragDrop
            AddHandler c.DragEnter, AddressOf c_DragEnter
        Next
    End Sub
    Private Sub c_DragEnter(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.Text) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
    Private Sub c_DragDrop(sender As Object, e As DragEventArgs)
        ' Expects "RA<tab>DEC" and ignores any other text. It only fills the boxes; nothing is
        ' sent until Set is pressed.
        Dim s() As String = Split(CStr(e.Data.GetData(DataFormats.Text)), ControlChars.Tab)
        If s.Length = 2 Then
            tbRa.Text = s(0)
            tbDec.Text = s(1)
        End If
    End Sub

    Private Sub FormCoords_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' drag and drop functionality
        RemoveHandler DragDrop, AddressOf c_DragDrop
        RemoveHandler DragEnter, AddressOf c_DragEnter
        For Each c As Control In Me.Controls
            RemoveHandler c.DragDrop, AddressOf c_DragDrop
            RemoveHandler c.DragEnter, AddressOf c_DragEnter
        Next
    End Sub
End Class
