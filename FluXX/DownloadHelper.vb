Imports System.Net
''' <summary>
''' Wraps a single WebClient and raises its events with this helper as the sender.
''' </summary>
Public Class DownloadHelper
    Implements IDisposable
    'Eventhandler
    Public Event DownloadFileCompleted(sender As Object, Filename As String)
    Public Event DownloadProgress(sender As Object, e As System.Net.DownloadProgressChangedEventArgs)
    Public Event DownloadCancelled(sender As Object, e As System.Net.DownloadStringCompletedEventArgs)
    Public Event DownloadStringCompleted(sender As Object, result As String)

    Private filename_ As String  'File has to be delteted elsewhere later
    Private StringBuffer_ As String
    Private url_ As String
    ReadOnly Property Filename As String
        Get
            Return filename_
        End Get
    End Property
    ReadOnly Property StringBuffer As String
        Get
            Return StringBuffer_
        End Get
    End Property
    ReadOnly Property URL As String
        Get
            Return url_
        End Get
    End Property

    Public Sub New()
        web = New System.Net.WebClient()
    End Sub
    Private WithEvents web As WebClient
    ''' <summary>
    ''' A WebClient runs one operation at a time, and each call overwrites the stored URL and file
    ''' name.
    ''' </summary>
    Public Sub DownloadFile(url As String, filename As String)
        url_ = url
        filename_ = filename
        Dim uri As New Uri(url)
        web.DownloadFileAsync(uri, filename)
    End Sub
    Public Sub DownloadString(url As String)
        url_ = url
        Dim uri As New Uri(url)
        ' The returned task is not awaited, and the result arrives through the
        ' DownloadStringCompleted handler below.
        web.DownloadStringTaskAsync(uri)
    End Sub

    ''' <summary>
    ''' Raised only after success: a failed or cancelled download leaves no finished file to
    ''' hand on.
    ''' </summary>
    Private Sub web_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles web.DownloadFileCompleted
        If e.Error Is Nothing AndAlso Not e.Cancelled Then RaiseEvent DownloadFileCompleted(Me, filename_)
    End Sub
    Private Sub web_DownloadProgressChanged(sender As Object, e As System.Net.DownloadProgressChangedEventArgs) Handles web.DownloadProgressChanged
        RaiseEvent DownloadProgress(Me, e)
    End Sub
    Private Sub web_DownloadStringCompleted(sender As Object, e As System.Net.DownloadStringCompletedEventArgs) Handles web.DownloadStringCompleted
        ' Both cancellation and errors raise DownloadCancelled, and handlers tell them apart
        ' through e.Cancelled and e.Error; StringBuffer keeps its previous value.
        If e.Cancelled = True Then
            RaiseEvent DownloadCancelled(Me, e)
        ElseIf e.Error IsNot Nothing Then
            RaiseEvent DownloadCancelled(Me, e)
        Else
            StringBuffer_ = e.Result
            RaiseEvent DownloadStringCompleted(Me, StringBuffer_)
        End If
    End Sub
    ''' <summary>
    ''' Stop download
    ''' </summary>
    Public Sub Cancel()
        ' After Dispose the client is Nothing, so this does nothing.
        If web IsNot Nothing Then web.CancelAsync()
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' So feststellen, ob Aufrufe überflüssig sind.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls harmless.
        If Not Me.disposedValue Then
            If disposing Then
                If web IsNot Nothing Then
                    web.Dispose()
                    web = Nothing
                End If
            End If
            StringBuffer_ = String.Empty
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
    End Sub
#End Region
End Class
