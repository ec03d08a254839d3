Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

''' <summary>
''' The stand-in web server of stubs/AstroServices on 127.0.0.1:8080, serving data/catalog.tsv and
''' data/names.tsv; started here unless already running (.ci/run starts it). Requests go to it as
''' to a proxy, as http_proxy does for the program.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Private ReadOnly server As Process

    Public Sub New()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:8080")
        If Listening() Then Return
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        server = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(dir, "AstroServices.exe") & """ --port 8080 --catalog """ &
            Path.Combine(dir, "data", "catalog.tsv") & """ --names """ & Path.Combine(dir, "data", "names.tsv") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        server.BeginOutputReadLine()
        Assert.True(WaitFor(AddressOf Listening, 20), "the stand-in server did not start")
    End Sub

    Private Shared Function Listening() As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", 8080)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If server IsNot Nothing AndAlso Not server.HasExited Then server.Kill()
    End Sub

    ''' <summary>Pumps the message loop until condition holds or seconds pass.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function
End Class

<CollectionDefinition("stand-in")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandIn)
End Class
