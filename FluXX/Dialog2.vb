Imports System.Reflection
Public Class Dialog2


    ' Propagate button status update to main form
    ReadOnly Property changed As Boolean
        Get
            Return changed_
        End Get
    End Property

    Private mainForm As Form1
    Dim changed_ As Boolean

    ' FluXX configuration
    Dim DETECT_MINAREA As Double
    Dim DETECT_THRESH As Double
    Dim ANALYSIS_THRESH As Double
    Dim ConvolutionFilter As Integer
    Dim FILTER As Boolean
    Dim FILTER_THRESH As Double
    Dim PHOT_APERTURES As Double
    Dim PHOT_AUTOPARAMS(1) As Double
    Dim SATUR_LEVEL As Double
    Dim MAG_ZEROPOINT As Double
    Dim SEEING_FWHM As Double


    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        ' store attributes
        Dim failedToParse As Integer = 0
        ' Or rather than OrElse, so every TryParse runs and every field is written. A failed parse
        ' leaves its field at 0, but then nothing reaches the main form.
        failedToParse = failedToParse Or If(Not Double.TryParse(tbDETECT_MINAREA.Text, DETECT_MINAREA), 1, 0) Or
            If(Not Double.TryParse(tbDETECT_THRESH.Text, DETECT_THRESH), 1, 0) Or
            If(Not Double.TryParse(tbANALYSIS_THRESH.Text, ANALYSIS_THRESH), 1, 0) Or
            If(Not Double.TryParse(tbFILTER_THRESH.Text, FILTER_THRESH), 1, 0) Or
            If(Not Double.TryParse(tbSATUR_LEVEL.Text, SATUR_LEVEL), 1, 0)
        ' Takes the leading number of the item text, e.g. "5x5" gives 5.
        ConvolutionFilter = Split(CStr(cmbConvolution.SelectedItem), "x")(0) ' Only first Integer
        FILTER = cbFilter.Checked

        If failedToParse <> 0 Then
            MsgBox("At least one parameter is not conform to it's type, nothing changed", vbInformation + vbSystemModal)
            DialogResult = DialogResult.Cancel
        Else
            ' now set data in main form
            Dim theProperty As PropertyInfo
            For Each theProperty In mainForm.GetType.GetProperties
                ' get property name
                Dim pName As String = theProperty.Name
                ' get corresponding field in current form
                Dim theField As FieldInfo = Me.GetType.GetField(pName, BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance)
                ' Fields are matched to main form properties by name only. Renaming either side
                ' silently drops that value from the copy.
                If Not theField Is Nothing Then
                    ' Arrays are copied element by element into the main form's own array, so that
                    ' array instance is kept. The source needs at least as many elements as the
                    ' target; PHOT_AUTOPARAMS(1) holds two.
                    If theProperty.PropertyType Is GetType(Double()) Then
                        Dim target As Double() = theProperty.GetValue(mainForm)
                        Dim source As Double() = theField.GetValue(Me)
                        For i = 0 To target.Count - 1
                            ' caution changed_ is inline
                            changed_ = changed_ Or (target(i) <> source(i))
                            target(i) = source(i)
                        Next
                    Else
                        Dim oldValue = theProperty.GetValue(mainForm)
                        Dim newValue = theField.GetValue(Me)
                        ' Late-bound comparison of the boxed values.
                        changed_ = changed_ Or (oldValue <> newValue)
                        theProperty.SetValue(mainForm, newValue)
                    End If
                End If
            Next
            DialogResult = DialogResult.OK
        End If
        Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub Dialog2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' the order in the Forms Collection is not alphabetic so we
        ' should find which of the forms is the main form.
        For Each aForm As Form In Application.OpenForms
            If aForm.GetType Is GetType(Form1) Then
                mainForm = aForm
                Exit For
            End If
        Next

        ' copy current values to ensure they appear well
        loadProperties(mainForm)
    End Sub

    Private Sub loadProperties(ByVal obj As Object)
        ' copy current values to ensure they appear well, all fields are copied (variables without corresponding fields are ignored)

        Dim theProperty As PropertyInfo
        Dim pValue As Object
        ' Fields without a control, such as PHOT_APERTURES, are still loaded here and written back
        ' on OK, so they pass through unchanged.
        For Each theProperty In obj.GetType.GetProperties
            ' get property name
            Dim pName As String = theProperty.Name
            ' get corresponding field in current form
            Dim theField As FieldInfo = Me.GetType.GetField(pName, BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance)
            If Not theField Is Nothing Then
                ' get current value in the property
                pValue = theProperty.GetValue(obj, Nothing)
                ' set value in current form
                theField.SetValue(Me, pValue)
            End If
        Next

        ' Double to String uses the current culture, matching the parse in OK_Button_Click.
        tbDETECT_MINAREA.Text = DETECT_MINAREA
        tbDETECT_THRESH.Text = DETECT_THRESH
        tbANALYSIS_THRESH.Text = ANALYSIS_THRESH

        cmbConvolution.SelectedItem = ConvolutionFilter.ToString + "x" + ConvolutionFilter.ToString
        cbFilter.Checked = FILTER
        tbFILTER_THRESH.Text = FILTER_THRESH
        tbSATUR_LEVEL.Text = SATUR_LEVEL
    End Sub
    Private Sub btnDefaults_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDefaults.Click
        ' load default values for standard parameter set
        Dim se As New SExtractor.SExtractor.StarExtractor("extract")
        ' Defaults only fill this dialog; the main form changes only on OK.
        loadProperties(se)
    End Sub

    Private Sub cbFilter_CheckedChanged(sender As Object, e As EventArgs) Handles cbFilter.CheckedChanged
        If cbFilter.Checked Then
            cbFilter.Text = "ON"
        Else
            cbFilter.Text = "OFF"
        End If
    End Sub
End Class
