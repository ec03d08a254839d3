Public Class Dialog1

    ''' <summary>The Astrometry.net API key in the text box.</summary>
    Public Property APIkey As String
        Get
            Return tbAPIkey.Text.Trim
        End Get
        Set(value As String)
            tbAPIkey.Text = value
        End Set
    End Property

End Class
