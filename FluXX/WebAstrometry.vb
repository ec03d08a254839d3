' Plate-solves a star field through the astrometry web API and reports the sky position of the
' image centre. Star pixel positions become a text buffer. A background worker then runs the steps
' in a fixed order: log in with the API key, upload the buffer with options that include the
' session, poll the submission until a job id appears, poll the job until it succeeds or fails,
' and download the WCS FITS header. Each step writes the shared success_, fatalError_ and
' fatalErrorResponse_ fields, and the worker loop reads them to decide what to do next. Callers
' set APIKey, call Solve, and read the results after AstrometrySolved or AstrometryFailed.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports NetServ.Net.Json
Imports Krystalware.UploadHelper
Imports System.ComponentModel
Imports System.Globalization
Imports System.Net.Sockets
Public Class WebAstrometry
    Implements IDisposable

    ''' <summary>
    ''' Set by Dispose(Boolean); there are no resources to release, so this flag is all that
    ''' changes.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' A fresh worker is created on each Solve. It is disposed when the run completes, and the
    ''' Disposed handler then sets this field back to Nothing.
    ''' </summary>
    Dim WithEvents bgwSolver As BackgroundWorker
    Private culture As CultureInfo
    Private imagebuffer() As Byte
    Private apikey_ As String
    Private declination_ As Double
    Private fatalError_ As Boolean
    Private fatalErrorResponse_ As String
    Private isBusy As Boolean
    ''' <summary>
    ''' Empty means no job is known yet. DoWork briefly stores the text "null" here to mean the
    ''' submission had no job yet.
    ''' </summary>
    Private jobid_ As String = String.Empty
    Private jobstatus_ As JobStatusLevels
    Private laststatusresponse_ As String
    Private loginmessage_ As String
    Private loginrequest_ As String
    Private loginresponse_ As String
    ''' <summary>
    ''' Sent as the search radius only when target coordinates are set.
    ''' </summary>
    Public Property Radius As Double = 10.0#
    Private requestjson_ As String
    Private rightascension_ As Double
    Private session_ As String
    Private solved_ As Boolean
    Private success_ As Boolean
    ''' <summary>
    ''' Managed thread id of the worker thread, recorded in DoWork so wrt can tell whether it is
    ''' running on the worker.
    ''' </summary>
    Private solvertaskid As Integer
    Private starCount_ As Integer
    Private starStrings_ As StringBuilder
    Private subid_ As String
    Private targetdeclination_ As Double
    Private targetrightascension_ As Double
    Private targetSet As Boolean
    ''' <summary>
    ''' Gets timestamped lines only off the worker thread. Worker messages reach it through
    ''' ProgressChanged.
    ''' </summary>
    Private tracelist_ As New StringBuilder
    Private uploadfilename_ As String
    ''' <summary>
    ''' Endpoint paths are appended directly to this base, so it must end with a slash. Solve
    ''' replaces it.
    ''' </summary>
    Private url_ As String = "http://nova.astrometry.net/"
    Private _width As Integer = 0
    Private _height As Integer = 0
    Private _valid As Boolean
    Private visibility_ As VisibilityOpt = VisibilityOpt.no
    Private wcs_ As WCSTransform.WCS
    Private wcsresponsebuffer_ As String


    Public Event AstrometrySolved(sender As Object)
    Public Event AstrometryFailed(sender As Object)
    Public Event AstrometryStatus(sender As Object, stat As BackgroundSolverProgress)
    Public Event AstrometryTrace(sender As Object, trace As String)


    ''' <summary>
    ''' If the extractor finds no stars, imagebuffer stays Nothing and Solve returns False. Width
    ''' and height stay 0, so no image size is sent. OBJCTRA is read as hours and OBJCTDEC as
    ''' degrees.
    ''' </summary>
    Public Sub New(filename As String) 'Solve an image file, get target data from header
        culture = CultureInfo.CreateSpecificCulture("en-US")
        Dim sx As New SExtractor.SExtractor.StarExtractor("extract")

        Dim starlist As List(Of SExtractor.SExtractor.StarExtractor.star) = sx.getStars(filename)
        If starlist.Count > 0 Then
            starCount_ = starlist.Count
            imagebuffer = starsToBuffer(starlist)
        End If

        Dim f As New FITSIO.FITSHeader(filename)
        f.read()
        If (f.ContainsTarget) Then
            targetdeclination_ = Utilities.DMSToDegrees(f.getString("OBJCTDEC"))
            targetrightascension_ = Utilities.HMSToHours(f.getString("OBJCTRA"))
            targetSet = True
        End If
        f = Nothing

        uploadfilename_ = Path.GetFileName(filename)
        ' Spaces are removed from the upload file name.
        uploadfilename_ = uploadfilename_.Replace(" ", String.Empty)
    End Sub

    ''' <summary>
    ''' targetSet is False, so GetOptions sends no centre or radius and the whole sky is searched.
    ''' </summary>
    Public Sub New(stars As List(Of SExtractor.SExtractor.StarExtractor.star), width As Integer, height As Integer) ' Solve star field without RA and Dec
        culture = CultureInfo.CreateSpecificCulture("en-US")
        starCount_ = stars.Count
        imagebuffer = starsToBuffer(stars)
        uploadfilename_ = "stars.xyls"
        Me.width = width
        Me.height = height
        targetSet = False


    End Sub
    ''' <summary>
    ''' RightAscension is in hours; GetOptions multiplies it by 15 to get degrees. Declination and
    ''' Radius are sent as given.
    ''' </summary>
    Public Sub New(stars As List(Of SExtractor.SExtractor.StarExtractor.star),
                   RightAscension As Double, Declination As Double, Radius As Double,
                   width As Integer, height As Integer) ' Solve known deep sky object with RA and Dec
        culture = CultureInfo.CreateSpecificCulture("en-US")
        starCount_ = stars.Count
        imagebuffer = starsToBuffer(stars)
        Me.Radius = Radius
        targetrightascension_ = RightAscension
        targetdeclination_ = Declination
        uploadfilename_ = "deepSky.fit"
        Me.width = width
        Me.height = height
        targetSet = True
    End Sub

    ''' <summary>
    ''' Writes one "x y" line per star with six decimals, using en-US so the decimal separator is
    ''' always a period. For example, X 12.5 and Y 300 becomes "12.500000 300.000000". It also sets
    ''' starCount_ and starStrings_. It returns Nothing for an empty list, which later makes Solve
    ''' refuse to start.
    ''' </summary>
    Private Function starsToBuffer(stars As List(Of SExtractor.SExtractor.StarExtractor.star)) As Byte()
        Dim buf() As Byte
        If stars.Count > 0 Then
            Dim starline As String
            starCount_ = stars.Count
            starStrings_ = New StringBuilder
            For i As Integer = 0 To starCount_ - 1
                starline = stars(i).X_IMAGE.ToString("0.000000", culture) & " " &
                    stars(i).Y_IMAGE.ToString("0.000000", culture)
                starStrings_.AppendLine(starline)
            Next
            buf = Encoding.ASCII.GetBytes(starStrings_.ToString)

        Else
            buf = Nothing
        End If

        Return buf
    End Function

    ''' <summary>
    ''' Returns True when the background run has started, not when the field is solved; the outcome
    ''' arrives through the events. Per-run state is cleared first so that results from an earlier
    ''' run cannot leak into this one.
    ''' </summary>
    Public Function Solve(URL As String) As Boolean
        url_ = URL
        If isBusy Then
            MsgBox("Solver is busy", MsgBoxStyle.Information Or MsgBoxStyle.SystemModal)
            Return False
        End If
        fatalError_ = False
        fatalErrorResponse_ = Nothing
        jobid_ = String.Empty
        jobstatus_ = JobStatusLevels.NoJob
        requestjson_ = Nothing
        session_ = Nothing
        solved_ = False
        subid_ = Nothing

        If imagebuffer Is Nothing Then Return False

        bgwSolver = New BackgroundWorker
        isBusy = True
        With bgwSolver
            .WorkerReportsProgress = True
            .WorkerSupportsCancellation = True
            .RunWorkerAsync()
        End With

        Return True
    End Function

    ''' <summary>
    ''' Only requests cancellation. DoWork checks for it at the top of each polling pass, so a login
    ''' or upload already in progress runs to the end first. Any exceptions are ignored.
    ''' </summary>
    Public Sub abort()
        Try
            If bgwSolver IsNot Nothing AndAlso bgwSolver.IsBusy Then
                bgwSolver.CancelAsync()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub bgwSolver_Disposed(sender As Object, e As EventArgs) Handles bgwSolver.Disposed
        bgwSolver = Nothing
        wrt("Background worker disposed")
    End Sub

    ''' <summary>
    ''' The en-US culture keeps number formatting on the worker the same as on the calling side.
    ''' Progress codes map to BackgroundSolverProgress: 2 LoginStart, 1 Login, 5 Submission, 6
    ''' JobStatus.
    ''' </summary>
    Private Sub bgwSolver_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgwSolver.DoWork
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        wcsresponsebuffer_ = Nothing
        solvertaskid = Thread.CurrentThread.ManagedThreadId
        bgwSolver.ReportProgress(2)

        Login()
        ' If login fails, DoWork ends with success_ False, so RunWorkerCompleted raises
        ' AstrometryFailed.
        If success_ Then
            bgwSolver.ReportProgress(1)

            If String.IsNullOrEmpty(session_) Then
                wrt("Session not open")
                Exit Sub
            End If

            Upload()
            If success_ Then
                bgwSolver.ReportProgress(5)
                ' Waits before the first submission query to give the server time to register the
                ' upload.
                Thread.Sleep(3000)
            Else
                Exit Sub
            End If

            ' Each pass either obtains a job id from the submission or queries the job's status,
            ' then sleeps 5 seconds. The loop ends on cancel, job success, job failure or a fatal
            ' error.
            Do
                If bgwSolver.CancellationPending Then
                    success_ = False
                    fatalError_ = True
                    fatalErrorResponse_ = "Canceled"
                    Exit Sub
                End If
                If String.IsNullOrEmpty(jobid_) Then
                    ReadSubmissionStatus()
                    If success_ Then
                        If String.IsNullOrEmpty(jobid_) Then
                            wrt("No Jobs")
                            ' The submission was read but has no job yet. The "null" marker makes
                            ' the next block clear jobid_, wait, and query the submission again.
                            jobid_ = "null"
                        Else
                            wrt("JobID " & jobid_)
                        End If
                    Else
                        ' A failed submission read does not stop polling by itself; only
                        ' fatalError_ at the bottom of the loop does.
                        jobstatus_ = JobStatusLevels.undef
                        bgwSolver.ReportProgress(5)
                    End If
                End If

                If Not String.IsNullOrEmpty(jobid_) Then
                    If jobid_ = "null" Then
                        jobid_ = String.Empty
                        Thread.Sleep(5000)
                        Continue Do
                    End If
                    ReadJobStatus()
                    ' A "failure" or unrecognised job status leaves success_ False, so the loop
                    ' ends here with the run reported as failed.
                    If Not success_ Then Exit Do
                    bgwSolver.ReportProgress(6)

                    If jobstatus_ = JobStatusLevels.Success Then
                        ' ReadWCSfits sets success_ from the download result, and that value
                        ' decides whether Solved or Failed is raised.
                        ReadWCSfits()
                        Exit Sub
                    ElseIf jobstatus_ = JobStatusLevels.Failure Then
                        Exit Do

                    End If
                End If
                If fatalError_ Then Exit Do
                Thread.Sleep(5000)
            Loop
        End If
    End Sub
    ''' <summary>
    ''' These values travel as ProgressPercentage. Trace (10) carries its text in UserState and is
    ''' turned into a trace line instead of a status event.
    ''' </summary>
    Public Enum BackgroundSolverProgress
        Cancel = 0
        Login = 1
        LoginStart = 2
        LoginFailed = 3
        Upload = 4
        Submission = 5
        JobStatus = 6
        JobStatusFailed = 7
        WCSRead = 8
        WCSReadFailed = 9
        Trace = 10
    End Enum

    ''' <summary>
    ''' Runs away from the worker thread, so the wrt call here appends to the trace and raises
    ''' AstrometryTrace. Exceptions thrown by status event handlers are swallowed.
    ''' </summary>
    Private Sub bgwSolver_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles bgwSolver.ProgressChanged
        Dim stat As BackgroundSolverProgress = CType(e.ProgressPercentage, BackgroundSolverProgress)
        If stat = BackgroundSolverProgress.Trace Then
            Dim s As String = CStr(e.UserState)
            wrt(s)
        Else
            Try
                RaiseEvent AstrometryStatus(Me, stat)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' The event is chosen from success_ as DoWork left it; cancellation has already set it to
    ''' False. Disposing the worker triggers bgwSolver_Disposed, which clears the field.
    ''' </summary>
    Private Sub bgwSolver_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgwSolver.RunWorkerCompleted
        isBusy = False
        wrt("Success " & success_.ToString)
        Try
            If success_ Then
                solved_ = True
                RaiseEvent AstrometrySolved(Me)
            Else
                RaiseEvent AstrometryFailed(Me)
            End If
        Catch ex As Exception
        End Try

        bgwSolver.Dispose() 'Bye-bye
    End Sub

    ''' <summary>
    ''' Posts a form body of the form request-json={"apikey":...}. A response whose status is
    ''' "success" supplies the session that Upload sends later. On failure, loginresponse_ is
    ''' replaced with a readable error text, which the loginResponse property exposes.
    ''' </summary>
    Private Sub Login()
        loginresponse_ = String.Empty
        ' An empty key fails at once, without any network request.
        If String.IsNullOrEmpty(apikey_) Then
            loginresponse_ = "Astrometry API key empty, login failed"
            success_ = False
            Exit Sub
        End If
        Dim jlogin As New JsonObject
        jlogin.Add("apikey", apikey_.Trim)
        loginrequest_ = "request-json=" & JSONToString(jlogin)
        wrt("Login " & url_ & "api/login")

        loginresponse_ = GetWebResponse(url_ & "api/login", loginrequest_)
        wrt("Login response " & loginresponse_)
        If Not String.IsNullOrEmpty(loginresponse_) Then
            Dim strreader As New System.IO.StringReader(loginresponse_)
            Try
                Dim parser As New JsonParser(strreader, True)
                Dim jsonResult As JsonObject = parser.ParseObject()
                If jsonResult.ContainsKey("status") Then
                    Dim statusResponse As JsonString = CType(jsonResult("status"), JsonString)
                    If jsonResult.ContainsKey("message") Then
                        Dim loginMessage As JsonString = CType(jsonResult("message"), JsonString)
                        Dim loginSession As JsonString = CType(jsonResult("session"), JsonString)
                        strreader.Close()
                        strreader.Dispose()
                        success_ = statusResponse.ToString = "success"
                        If success_ Then
                            loginmessage_ = loginMessage.ToString
                            session_ = loginSession.ToString
                            wrt("Session " & session_)
                        Else
                            loginresponse_ = "Bad response from login" & vbNewLine & statusResponse.ToString
                        End If

                    ElseIf jsonResult.ContainsKey("errormessage") Then
                        Dim errorMessage As JsonString = CType(jsonResult("errormessage"), JsonString)
                        loginresponse_ = "Bad response from login" & vbNewLine & errorMessage.ToString
                        success_ = False
                    End If

                End If
            Catch ex As Exception
                success_ = False
                loginresponse_ &= ControlChars.NewLine & ex.Message
            End Try
        Else
            loginresponse_ = "No response from login"
            success_ = False
        End If
    End Sub

    ''' <summary>
    ''' Returns the first IPv4 address the DNS lookup yields, or an empty string if it yields only
    ''' other address families.
    ''' </summary>
    Public Shared Function GetIPAddress(ByVal hostname As String) As String

        For Each address In System.Net.Dns.GetHostEntry(hostname).AddressList
            If address.AddressFamily = AddressFamily.InterNetwork Then
                Return address.ToString()

            End If
        Next
        Return String.Empty

    End Function

    ''' <summary>
    ''' Sends a POST with a form-encoded body when parm is given, and a GET otherwise. In VB an
    ''' empty string equals Nothing, so an empty parm also produces a GET. Any exception is logged
    ''' and Nothing is returned, which callers treat as "no response".
    ''' </summary>
    Private Function GetWebResponse(url As String, Optional ByVal parm As String = Nothing) As String
        Dim responsestring As String = Nothing
        Dim bytearray As Byte() = Nothing
        If parm <> Nothing Then
            bytearray = Encoding.ASCII.GetBytes(parm)
        End If

        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            With request
                .Credentials = CredentialCache.DefaultCredentials
                ' -1 is an infinite timeout, so a stalled server blocks the worker, and abort
                ' cannot interrupt the call.
                .Timeout = -1

                If bytearray IsNot Nothing Then
                    .Method = "POST"
                    .ContentLength = bytearray.Length
                    .ContentType = "application/x-www-form-urlencoded"
                    Using datastream As Stream = .GetRequestStream()
                        datastream.Write(bytearray, 0, bytearray.Length)
                    End Using
                End If

                Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                    Using responseStream As Stream = response.GetResponseStream()
                        Using reader As New StreamReader(responseStream)
                            responsestring = reader.ReadToEnd()
                        End Using
                    End Using
                End Using
            End With

        Catch ex As Exception
            If parm = Nothing Then
                wrt("Error in GetWebResponse, URL: " & url & vbNewLine & ex.Message)

            Else
                wrt("Error in GetWebResponse, URL: " & url & vbNewLine & "parm length:" & parm.Length.ToString & vbNewLine & ex.Message)
            End If
        End Try
        Return responsestring
    End Function
    ''' <summary>
    ''' undef covers an unrecognised job status and a failed submission read.
    ''' </summary>
    Public Enum JobStatusLevels
        NoJob
        Failure
        Processing
        Solving
        Success
        undef
    End Enum

    ''' <summary>
    ''' GETs api/jobs/{id}. Only "success", "solving" and "processing" set success_ True; anything
    ''' else leaves it False for DoWork to act on. An empty response or a parse error is fatal.
    ''' </summary>
    Private Sub ReadJobStatus()

        success_ = False
        Dim jsurl As String = url_ & "api/jobs/" & jobid_
        Dim jobresponse As String = GetWebResponse(jsurl)
        If String.IsNullOrEmpty(jobresponse) Then
            fatalErrorResponse_ = "No response on " & jsurl
            fatalError_ = True
            Exit Sub
        End If
        Try
            Using strreader As New StringReader(jobresponse)
                Dim parser As New JsonParser(strreader, False)
                Dim jsonResult As JsonObject = parser.ParseObject()
                Dim tx As String = JSONToString(jsonResult)
                Dim s As String = "Jobstatus " & jobid_ & " returned " & tx
                ' Logs only when the response text changes, so repeated identical polls do not
                ' flood the trace.
                If laststatusresponse_ <> s Then
                    laststatusresponse_ = s
                    wrt(laststatusresponse_)
                End If


                Dim statusResponse As JsonString = CType(jsonResult("status"), JsonString)

                If statusResponse.ToString = "success" Then
                    success_ = True
                    jobstatus_ = JobStatusLevels.Success
                ElseIf statusResponse.ToString = "failure" Then
                    jobstatus_ = JobStatusLevels.Failure
                ElseIf statusResponse.ToString = "solving" Then
                    success_ = True
                    jobstatus_ = JobStatusLevels.Solving
                ElseIf statusResponse.ToString = "processing" Then
                    success_ = True
                    jobstatus_ = JobStatusLevels.Processing
                Else
                    jobstatus_ = JobStatusLevels.undef
                End If

            End Using
        Catch ex As Exception
            wrt("ReadJobStatus, response error: " & ex.Message & ControlChars.NewLine &
                "From url " & jsurl & vbNewLine & jobresponse)
            fatalErrorResponse_ = jobresponse
            fatalError_ = True

        End Try

    End Sub

    ''' <summary>
    ''' GETs api/submissions/{subid} and takes the first entry of "jobs" as the job id. For example,
    ''' jobs [] with processing_finished "None" counts as still queued: success_ becomes True with
    ''' jobid_ empty, so DoWork retries. A finished submission with no jobs is fatal and carries
    ''' error_message if present.
    ''' </summary>
    Private Sub ReadSubmissionStatus()
        Dim url As String = url_ & "api/submissions/" & subid_
        wrt("query submission: " & url)

        Dim jsubresponse As String = GetWebResponse(url)
        ' Also true for an empty response, because VB compares an empty string equal to Nothing.
        If jsubresponse = Nothing Then
            success_ = False
            Exit Sub
        End If
        Try
            Using strreader As New StringReader(jsubresponse)
                Dim parser As New JsonParser(strreader, True)
                Dim jsonResult As JsonObject = parser.ParseObject()
                Dim tx As String = JSONToString(jsonResult)
                Dim s As String = "Submission " & subid_ & " returned " & tx
                If laststatusresponse_ <> s Then
                    laststatusresponse_ = s
                    wrt(laststatusresponse_)
                End If

                If jsonResult.ContainsKey("jobs") Then
                    Dim jobsarray As JsonArray = CType(jsonResult("jobs"), JsonArray)
                    success_ = False
                    If jobsarray.Count > 0 Then
                        jobid_ = jobsarray(0).ToString
                        success_ = True
                    Else
                        jobid_ = String.Empty
                    End If
                    wrt("JobID " & jobid_)

                    If Not success_ AndAlso jsonResult.ContainsKey("processing_finished") Then

                        Dim procstatus As String = CType(jsonResult("processing_finished"), JsonString).ToString
                        wrt("processing_finished " & procstatus)
                        If procstatus = "None" Then
                            success_ = True '' Continue 
                        Else
                            If jsonResult.ContainsKey("error_message") Then
                                Dim errorMessage As String = CType(jsonResult("error_message"), JsonString).ToString
                                fatalErrorResponse_ = errorMessage
                            End If
                            fatalError_ = True
                        End If

                    End If

                Else
                    ' No "jobs" key is not fatal: DoWork marks the status undef and keeps polling.
                    fatalErrorResponse_ = s
                    success_ = False
                End If
            End Using
        Catch ex As Exception
            wrt("ReadSubmissionStatus, response error: " & ex.Message & ControlChars.NewLine &
                "From url " & url & vbNewLine & jsubresponse)
            fatalErrorResponse_ = jsubresponse
            fatalError_ = True

        End Try

    End Sub

    ''' <summary>
    ''' GETs wcs_file/{id}. The body must start with "SIMPLE", the required first keyword of a FITS
    ''' header, before it is parsed into a WCS. RightAscension is in hours, as its HMS formatting
    ''' shows. The raw text is kept in wcsresponsebuffer_ even when it is not FITS.
    ''' </summary>
    Private Sub ReadWCSfits()
        Try
            Dim url As String = url_ & "wcs_file/" & jobid_
            wrt("Read " & url)

            wcsresponsebuffer_ = GetWebResponse(url)
            If Not String.IsNullOrEmpty(wcsresponsebuffer_) Then
                If wcsresponsebuffer_.StartsWith("SIMPLE") Then
                    Dim fh As New FITSIO.FITSHeader(wcsresponsebuffer_)
                    fh.read()
                    wcs_ = New WCSTransform.WCS(fh)
                    rightascension_ = wcs_.RightAscension
                    declination_ = wcs_.Declination
                    wrt("RAJ2000     " & Utilities.HoursToHMS(rightascension_, " ", " ", Nothing, 3))
                    wrt("DECJ2000    " & Utilities.DegreesToDMS(declination_, " ", " ", Nothing, 3))
                    success_ = True
                    wrt("wcs.fits read ok")
                Else
                    success_ = False
                    fatalError_ = True
                    fatalErrorResponse_ = "Invalid response when reading WCS:" & ControlChars.NewLine &
                        wcsresponsebuffer_
                    wrt("URL: " & url & " returned no FITS: " & wcsresponsebuffer_)

                End If

            Else
                fatalError_ = True
                fatalErrorResponse_ = "No response when reading WCS"
                success_ = False
            End If
        Catch ex As Exception
            fatalError_ = True
            fatalErrorResponse_ = "No response when reading WCS" & ControlChars.NewLine & ex.Message
            wrt(ex.Message)
            success_ = False
        End Try

    End Sub
    ''' <summary>
    ''' Multipart POST to api/upload with the star buffer as the "file" part and the options as
    ''' request-json. The options include session_, so Login must have succeeded first.
    ''' </summary>
    Private Sub Upload()

        Dim uploadStream As New MemoryStream(imagebuffer)
        requestjson_ = JSONToString(GetOptions)
        Dim subresponse As String = Nothing
        success_ = False
        Try
            Dim filePart As New UploadFile(uploadStream, "file", uploadfilename_, "application/octet-stream")
            Dim formFields As New Specialized.NameValueCollection
            formFields.Add("request-json", requestjson_)
            wrt("Upload   " & uploadfilename_ & ", " & imagebuffer.Length.ToString & " bytes with " & requestjson_)

            subresponse = HttpUploadHelper.Upload(url_ & "api/upload", New UploadFile() {filePart}, formFields)
            wrt("Response " & subresponse)
            Dim resp As JsonObject = Nothing
            Using strreader As New System.IO.StringReader(subresponse)
                Dim parser As New JsonParser(strreader, True)
                resp = parser.ParseObject()
            End Using
            If resp.ContainsKey("status") Then
                ' A status other than "success" leaves success_ False without a fatal error, and
                ' DoWork then stops after the upload.
                If resp("status").ToString = "success" Then
                    Dim s As String = resp("subid").ToString
                    If IsNumeric(s) Then
                        ' Rebuilt through CInt, so a subid such as "12.0" is stored as "12".
                        subid_ = CInt(s).ToString
                        success_ = True
                    Else
                        fatalError_ = True
                        fatalErrorResponse_ = "subid not numeric" & vbNewLine & subresponse
                    End If

                End If
            Else
                fatalError_ = True
                fatalErrorResponse_ = "No status received after upload" & vbNewLine & subresponse
            End If
        Catch ex As Exception
            fatalError_ = True
            fatalErrorResponse_ = ex.Message & vbNewLine & subresponse
            wrt("Upload " & ex.Message & vbNewLine & fatalErrorResponse_ & vbNewLine & ex.StackTrace)
        End Try
        uploadStream.Close()
    End Sub

    ''' <summary>
    ''' Serialises the object with JsonWriter; used both for request bodies and for trace text.
    ''' </summary>
    Private Function JSONToString(jobj As JsonObject) As String
        Dim jw As New JsonWriter
        jobj.Write(jw)
        Dim ret As String = jw.ToString
        jw.Close()
        Return ret
    End Function
    ''' <summary>
    ''' Must be set before Solve; Login trims it before sending.
    ''' </summary>
    Public Property APIKey As String
        Get
            Return apikey_
        End Get
        Set
            apikey_ = Value
        End Set
    End Property

    Public ReadOnly Property Declination As Double
        Get
            Return declination_
        End Get
    End Property
    Public ReadOnly Property fatalError As Boolean
        Get
            Return fatalError_
        End Get

    End Property
    Public ReadOnly Property fatalErrorResponse As String
        Get
            Return fatalErrorResponse_
        End Get

    End Property

    ''' <summary>
    ''' Declared without a type, so it returns the Boolean boxed as Object. True when target
    ''' coordinates came from the FITS header or the constructor.
    ''' </summary>
    Public ReadOnly Property hasCoordinates
        Get
            Return targetSet
        End Get
    End Property
    Public ReadOnly Property jobStatus As JobStatusLevels
        Get
            Return jobstatus_
        End Get
    End Property
    Public ReadOnly Property lastStatusResponse As String
        Get
            Return laststatusresponse_
        End Get

    End Property
    Public ReadOnly Property loginRequest As String
        Get
            Return loginrequest_
        End Get

    End Property
    Public ReadOnly Property loginResponse As String
        Get
            Return loginresponse_
        End Get
    End Property
    ''' <summary>
    ''' Hours, taken from the downloaded WCS; it keeps its previous value until a run succeeds.
    ''' </summary>
    Public ReadOnly Property RightAscension As Double
        Get
            Return rightascension_
        End Get

    End Property
    Public ReadOnly Property starCount As Integer
        Get
            Return starCount_
        End Get
    End Property

    Public ReadOnly Property starStrings As StringBuilder
        Get
            Return starStrings_
        End Get
    End Property

    ''' <summary>
    ''' Worker-thread messages arrive here only after ProgressChanged handles them, so the newest
    ''' lines may lag while the worker is running.
    ''' </summary>
    Public ReadOnly Property Trace As StringBuilder
        Get
            Return tracelist_
        End Get
    End Property

    ''' <summary>
    ''' On the worker thread, the text is sent as progress code 10 so that the trace list and event
    ''' are updated from ProgressChanged instead. Anywhere else it is timestamped, appended and
    ''' raised directly.
    ''' </summary>
    Private Sub wrt(text As String)
        If Thread.CurrentThread.ManagedThreadId = solvertaskid Then
            bgwSolver.ReportProgress(10, text)
        Else
            Dim s As String = Now.ToLongTimeString & ": " & text

            tracelist_.AppendLine(s)
            RaiseEvent AstrometryTrace(Me, s)
        End If
    End Sub

    ''' <summary>
    ''' Privacy flags are always "n". The centre RA is converted from hours to degrees; for example,
    ''' 5.5 h gives "82.500000", and the default radius gives "10.00000". The image size is sent
    ''' only when both width and height are positive.
    ''' </summary>
    Private Function GetOptions() As JsonObject
        Dim jobj As New JsonObject

        jobj.Add("publicly_visible", "n")
        jobj.Add("allow_modifications", "n")
        jobj.Add("allow_commercial_use", "n")
        If targetSet Then
            jobj.Add("radius", Radius.ToString("0.00000", culture))
            jobj.Add("center_ra", (targetrightascension_ * 15.0#).ToString("0.000000", culture))
            jobj.Add("center_dec", targetdeclination_.ToString("0.000000", culture))
        End If

        jobj.Add("crpix_center", True)
        If width > 0 And height > 0 Then
            jobj.Add("image_width", width)
            jobj.Add("image_height", height)
        End If
        jobj.Add("session", session_)

        Return jobj
    End Function
    ''' <summary>
    ''' Set only in RunWorkerCompleted after a successful run; Solve resets it.
    ''' </summary>
    Public ReadOnly Property solved As Boolean
        Get
            Return solved_

        End Get

    End Property

    Public Property width As Integer
        Get
            Return _width
        End Get
        Set
            _width = Value
        End Set
    End Property
    Public Property height As Integer
        Get
            Return _height
        End Get
        Set
            _height = Value
        End Set
    End Property

    Public ReadOnly Property valid As Boolean
        Get
            Return _valid
        End Get

    End Property

    Private Enum VisibilityOpt
        yes
        no
    End Enum

    ''' <summary>
    ''' Raw text returned by the last WCS request, FITS or not. It is cleared at the start of each
    ''' run.
    ''' </summary>
    Public ReadOnly Property WCS As String
        Get
            Return wcsresponsebuffer_
        End Get
    End Property
End Class
