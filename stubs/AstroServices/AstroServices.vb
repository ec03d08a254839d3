' Stand-in server for the web services that FluXX calls and that cannot be reached here: VizieR's
' asu-tsv catalog query, CDS Sesame and the Astrometry.net web API. It answers by path, both when
' called directly and as an HTTP proxy (Mono sends WebClient/HttpWebRequest requests to the proxy
' named in http_proxy). Catalog rows and names come from the files named on the command line;
' plate solving hands on to Debian's astrometry.net (solve-field).
'   mono AstroServices.exe [--port 8080] --catalog catalog.tsv --names names.tsv
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Script.Serialization

Module AstroServices

    Private ReadOnly inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly latin As Encoding = Encoding.GetEncoding("ISO-8859-1")
    Private catalogFile As String
    Private namesFile As String

    ' Astrometry.net jobs: status "solving", "success" or "failure", and the WCS header found.
    Private Class Job
        Public Status As String = "solving"
        Public Wcs As String
    End Class
    Private ReadOnly jobs As New Dictionary(Of Integer, Job)
    Private ReadOnly sessions As New HashSet(Of String)

    Sub Main(args As String())
        Dim port As Integer = 8080
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--catalog" : catalogFile = args(i + 1)
                Case "--names" : namesFile = args(i + 1)
            End Select
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("AstroServices listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim head As New StringBuilder
                Do Until head.ToString.EndsWith(vbCrLf & vbCrLf)
                    Dim b As Integer = stream.ReadByte()
                    If b < 0 Then Return
                    head.Append(ChrW(b))
                Loop
                Dim lines As String() = head.ToString.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim headers = lines.Skip(1).Where(Function(l) l.Contains(":")).ToDictionary(
                    Function(l) l.Substring(0, l.IndexOf(":"c)).Trim.ToLowerInvariant, Function(l) l.Substring(l.IndexOf(":"c) + 1).Trim)
                If headers.ContainsKey("expect") Then Send(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                Dim body(If(headers.ContainsKey("content-length"), CInt(headers("content-length")), 0) - 1) As Byte
                Dim got As Integer = 0
                While got < body.Length
                    Dim n As Integer = stream.Read(body, got, body.Length - got)
                    If n <= 0 Then Exit While
                    got += n
                End While
                ' The target is a path, or a full URL when the request comes as to a proxy.
                Dim target As String = lines(0).Split(" "c)(1)
                If target.StartsWith("http://") Then
                    Dim slash As Integer = target.IndexOf("/"c, 7)
                    target = If(slash < 0, "/", target.Substring(slash))
                End If
                Dim status As String = "200 OK"
                Dim answer As String = Route(target, headers, body, status)
                Dim bytes As Byte() = latin.GetBytes(answer)
                Send(stream, "HTTP/1.1 " & status & vbCrLf & "Content-Type: text/plain" & vbCrLf &
                     "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(bytes, 0, bytes.Length)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
            End Try
        End Using
    End Sub

    Private Sub Send(stream As Stream, text As String)
        Dim b As Byte() = latin.GetBytes(text)
        stream.Write(b, 0, b.Length)
    End Sub

    Private Function Route(target As String, headers As Dictionary(Of String, String), body As Byte(), ByRef status As String) As String
        Dim path As String = target.Split("?"c)(0)
        Dim query As String = If(target.Contains("?"), target.Substring(target.IndexOf("?"c) + 1), "")
        Console.WriteLine(path)
        Dim id As Integer = 0
        Integer.TryParse(path.Substring(path.LastIndexOf("/"c) + 1), id)
        If path.Contains("asu-tsv") Then Return Vizier(query)
        If path.Contains("nph-sesame") Then Return Sesame(HttpUtility.UrlDecode(query))
        If path.EndsWith("api/login") Then Return Login(latin.GetString(body))
        If path.EndsWith("api/upload") Then Return Upload(headers("content-type"), body)
        ' Each submission is answered with processing_started always "now", processing_finished
        ' always "None" and no other fields, unlike Astrometry.net, which reports real times and
        ' further fields such as job_calibrations.
        If path.Contains("api/submissions/") Then Return ToJson(New Dictionary(Of String, Object) From {
            {"processing_started", "now"}, {"processing_finished", "None"}, {"jobs", If(jobs.ContainsKey(id), {id}, New Integer() {})}})
        ' Job ids here are the submission ids, whereas Astrometry.net numbers jobs separately from
        ' submissions.
        If path.Contains("api/jobs/") AndAlso jobs.ContainsKey(id) Then Return ToJson(New Dictionary(Of String, Object) From {{"status", jobs(id).Status}})
        If path.Contains("wcs_file/") AndAlso jobs.ContainsKey(id) AndAlso jobs(id).Wcs IsNot Nothing Then Return jobs(id).Wcs
        status = "404 Not Found"
        Return "Not found: " & path
    End Function

    Private Function ToJson(value As Object) As String
        Return New JavaScriptSerializer().Serialize(value)
    End Function

#Region "VizieR"
    ' A cone search over the catalog file: columns in -out, at most -out.max rows nearest the
    ' centre, and the constraints sent (ranges a..b, <a, >a, !a, or equality), in asu-tsv layout.
    Private Function Vizier(query As String) As String
        Dim parms As New List(Of KeyValuePair(Of String, String))
        For Each part In query.Split("&"c)
            Dim kv As String = HttpUtility.UrlDecode(part)
            If kv.Contains("=") Then parms.Add(New KeyValuePair(Of String, String)(kv.Substring(0, kv.IndexOf("="c)), kv.Substring(kv.IndexOf("="c) + 1)))
        Next
        Dim p = Function(key As String) parms.FirstOrDefault(Function(x) x.Key = key).Value
        ' A request without -c.ra, -c.dec or -c.rm throws here and the client gets no answer,
        ' unlike VizieR, which also answers queries that give no position.
        Dim ra As Double = Double.Parse(p("-c.ra"), inv), dec As Double = Double.Parse(p("-c.dec"), inv)
        Dim rm As Double = Double.Parse(p("-c.rm"), inv)
        Dim max As Integer = If(p("-out.max") Is Nothing, 50, CInt(p("-out.max")))

        ' Every query reads the one catalog file named on the command line, whatever -source
        ' names, unlike VizieR, which searches the catalog given in -source.
        Dim all As String() = File.ReadAllLines(catalogFile).Where(Function(l) l.Trim.Length > 0).ToArray
        Dim names As String() = all(0).Split(vbTab(0))
        Dim rows = all.Skip(1).Select(Function(l) l.Split(vbTab(0))).ToList
        Dim col = Function(name As String) Array.IndexOf(names, name)
        Dim wanted As String() = If(p("-out") Is Nothing, names, p("-out").Split(","c).Where(Function(n) col(n) >= 0).ToArray)
        Dim constraints = parms.Where(Function(x) Not x.Key.StartsWith("-") AndAlso col(x.Key) >= 0).ToList

        Dim selected = rows.Select(Function(r) New With {.Row = r, .Dist = Distance(ra, dec, Double.Parse(r(col("RAJ2000")), inv), Double.Parse(r(col("DEJ2000")), inv))}).
            Where(Function(x) x.Dist * 60 <= rm AndAlso constraints.All(Function(c) Satisfies(x.Row(col(c.Key)), c.Value))).
            OrderBy(Function(x) x.Dist).Take(max).Select(Function(x) x.Row).ToList

        Dim sb As New StringBuilder
        sb.AppendLine("#").AppendLine("#   VizieR stand-in").AppendLine("#")
        sb.AppendLine("#-source=" & p("-source"))
        sb.AppendLine("#-c.ra=" & ra.ToString("0.000000", inv))
        sb.AppendLine("#-c.dec=" & dec.ToString("0.000000", inv))
        sb.AppendLine("#-c.rm=" & rm.ToString("0.00", inv))
        sb.AppendLine("#")
        For Each name In wanted
            ' Each column's format is derived from the values in the file, unlike VizieR, which
            ' takes it from the catalog's own description.
            sb.AppendLine("#Column" & vbTab & name & vbTab & "(" & FortranFormat(rows.Select(Function(r) r(col(name)))) & ")" & vbTab & name)
        Next
        sb.AppendLine(String.Join(vbTab, wanted))
        ' Units are guessed from column names: deg for names ending in 2000, mag for names
        ' containing mag, blank otherwise. VizieR gives the units the catalog declares.
        sb.AppendLine(String.Join(vbTab, wanted.Select(Function(n) If(n.EndsWith("2000"), "deg", If(n.Contains("mag"), "mag", "")))))
        sb.AppendLine(String.Join(vbTab, wanted.Select(Function(n) New String("-"c, Math.Max(n.Length, 6)))))
        For Each r In selected
            sb.AppendLine(String.Join(vbTab, wanted.Select(Function(n) r(col(n)))))
        Next
        sb.AppendLine()
        Return sb.ToString
    End Function

    ' Angular distance in degrees.
    Private Function Distance(ra1 As Double, dec1 As Double, ra2 As Double, dec2 As Double) As Double
        Dim r As Double = Math.PI / 180
        Dim c As Double = Math.Sin(dec1 * r) * Math.Sin(dec2 * r) + Math.Cos(dec1 * r) * Math.Cos(dec2 * r) * Math.Cos((ra1 - ra2) * r)
        Return Math.Acos(Math.Min(1, Math.Max(-1, c))) / r
    End Function

    Private Function Satisfies(value As String, constraint As String) As Boolean
        Dim v As Double
        Dim numeric As Boolean = Double.TryParse(value, NumberStyles.Float, inv, v)
        Dim num = Function(s As String) Double.Parse(s, inv)
        If constraint.Contains("..") Then
            Dim ends As String() = constraint.Split({".."}, StringSplitOptions.None)
            Return numeric AndAlso v >= num(ends(0)) AndAlso v <= num(ends(1))
        End If
        If constraint.StartsWith("<") Then Return numeric AndAlso v < num(constraint.Substring(1))
        If constraint.StartsWith(">") Then Return numeric AndAlso v > num(constraint.Substring(1))
        If constraint.StartsWith("!") Then Return value.Trim <> constraint.Substring(1).Trim
        Dim c As Double
        If numeric AndAlso Double.TryParse(constraint, NumberStyles.Float, inv, c) Then Return v = c
        Return value.Trim = constraint.Trim
    End Function

    ' I for whole numbers, F width.decimals for reals, A for text.
    Private Function FortranFormat(values As IEnumerable(Of String)) As String
        Dim d As Double
        If values.All(Function(s) Integer.TryParse(s, NumberStyles.Integer, inv, Nothing)) Then Return "I" & Math.Max(1, values.Max(Function(s) s.Length))
        If values.All(Function(s) Double.TryParse(s, NumberStyles.Float, inv, d)) Then
            Return "F" & Math.Max(1, values.Max(Function(s) s.Length)) & "." & values.Max(Function(s) If(s.Contains("."), s.Length - s.IndexOf("."c) - 1, 0))
        End If
        Return "A" & Math.Max(1, values.Max(Function(s) s.Length))
    End Function
#End Region

#Region "Sesame"
    ' The names file holds name, RA and Dec (degrees), tab-separated; spaces and case are ignored.
    Private Function Sesame(query As String) As String
        Dim key = Function(s As String) s.Replace(" ", "").ToLowerInvariant
        Dim hit As String() = File.ReadAllLines(namesFile).Select(Function(l) l.Split(vbTab(0))).
            FirstOrDefault(Function(f) f.Length >= 3 AndAlso key(f(0)) = key(query))
        Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<Sesame>" & vbLf & "<Target option=""I"">" & vbLf)
        sb.Append("<name>" & SecurityElement(query) & "</name>" & vbLf)
        If hit Is Nothing Then
            sb.Append("<INFO>*** Nothing found *** for " & SecurityElement(query) & "</INFO>" & vbLf)
        Else
            ' Only oname, jradeg and jdedeg are given, looked up in the names file, unlike Sesame,
            ' which also returns fields such as jpos and consults SIMBAD, NED and VizieR.
            sb.Append("<Resolver name=""stand-in""><oname>" & SecurityElement(hit(0)) & "</oname><jradeg>" & hit(1).Trim &
                      "</jradeg><jdedeg>" & hit(2).Trim & "</jdedeg></Resolver>" & vbLf)
        End If
        Return sb.Append("</Target>" & vbLf & "</Sesame>" & vbLf).ToString
    End Function

    Private Function SecurityElement(text As String) As String
        Return System.Security.SecurityElement.Escape(text)
    End Function
#End Region

#Region "Astrometry.net"
    Private Function Login(form As String) As String
        Dim json = RequestJson(If(form.StartsWith("request-json="), form.Substring(13), form))
        ' Any non-blank apikey is accepted, unlike Astrometry.net, which rejects keys that belong
        ' to no account.
        If json Is Nothing OrElse Not json.ContainsKey("apikey") OrElse String.IsNullOrWhiteSpace(CStr(json("apikey"))) Then
            Return ToJson(New Dictionary(Of String, Object) From {{"status", "error"}, {"errormessage", "bad apikey"}})
        End If
        Dim session As String = Guid.NewGuid.ToString("N")
        SyncLock sessions
            sessions.Add(session)
        End SyncLock
        Return ToJson(New Dictionary(Of String, Object) From {{"status", "success"}, {"message", "authenticated user"}, {"session", session}})
    End Function

    Private Function RequestJson(text As String) As Dictionary(Of String, Object)
        Try
            Return CType(New JavaScriptSerializer().DeserializeObject(text), Dictionary(Of String, Object))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Multipart form: the "x y" star list in part "file", the options in field "request-json".
    Private Function Upload(contentType As String, body As Byte()) As String
        Dim boundary As String = "--" & contentType.Substring(contentType.IndexOf("boundary=") + 9).Trim(""""c)
        Dim parts As New Dictionary(Of String, String)
        For Each part In latin.GetString(body).Split({boundary}, StringSplitOptions.None)
            Dim split As Integer = part.IndexOf(vbCrLf & vbCrLf)
            If split < 0 Then Continue For
            Dim head As String = part.Substring(0, split)
            Dim nameAt As Integer = head.IndexOf("name=""") + 6
            If nameAt < 6 Then Continue For
            parts(head.Substring(nameAt, head.IndexOf(""""c, nameAt) - nameAt)) = part.Substring(split + 4).TrimEnd(ControlChars.Cr, ControlChars.Lf)
        Next
        Dim opts = RequestJson(If(parts.ContainsKey("request-json"), parts("request-json"), ""))
        Dim session As Boolean
        SyncLock sessions
            session = opts IsNot Nothing AndAlso opts.ContainsKey("session") AndAlso sessions.Contains(CStr(opts("session")))
        End SyncLock
        If Not session OrElse Not parts.ContainsKey("file") Then
            Return ToJson(New Dictionary(Of String, Object) From {{"status", "error"}, {"errormessage", "no session or no file"}})
        End If
        Dim id As Integer
        Dim job As New Job
        SyncLock jobs
            id = jobs.Count + 1
            jobs(id) = job
        End SyncLock
        Dim stars As String = parts("file")
        ThreadPool.QueueUserWorkItem(Sub() SolveField(job, id, stars, opts))
        ' The hash is a fixed text, unlike Astrometry.net, which returns a hash of the uploaded
        ' file.
        Return ToJson(New Dictionary(Of String, Object) From {{"status", "success"}, {"subid", id}, {"hash", "stand-in"}})
    End Function

    ' Writes the star list as an xyls table and runs solve-field on it; its .wcs file is the answer.
    Private Sub SolveField(job As Job, id As Integer, stars As String, opts As Dictionary(Of String, Object))
        Dim dir As String = Path.Combine(Path.GetTempPath(), "astroservices-" & Process.GetCurrentProcess.Id & "-" & id)
        Directory.CreateDirectory(dir)
        Dim xy = stars.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(
            Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(v) Single.Parse(v, inv)).ToArray).Where(Function(v) v.Length = 2).ToList
        Dim xyls As String = Path.Combine(dir, "stars.xyls")
        WriteXyls(xyls, xy)
        Dim opt = Function(k As String) If(opts.ContainsKey(k), Convert.ToString(opts(k), inv), Nothing)
        Dim args As String = "--x-column X --y-column Y --no-plots --overwrite --dir """ & dir & """"
        ' Without the image size, the list's extent stands for it.
        args &= " --width " & If(opt("image_width"), Math.Ceiling(xy.Max(Function(v) v(0)) + 1).ToString(inv)) &
            " --height " & If(opt("image_height"), Math.Ceiling(xy.Max(Function(v) v(1)) + 1).ToString(inv))
        If opt("crpix_center") = "True" Then args &= " --crpix-center"
        If opt("center_ra") IsNot Nothing Then
            args &= " --ra " & opt("center_ra") & " --dec " & opt("center_dec") & " --radius " & opt("radius")
        End If
        Dim psi As New ProcessStartInfo("solve-field", args & " """ & xyls & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Try
            Using p As Process = Process.Start(psi)
                p.StandardError.ReadToEndAsync()
                Console.WriteLine(p.StandardOutput.ReadToEnd)
                p.WaitForExit()
            End Using
        Catch ex As Exception
            Console.WriteLine("solve-field: " & ex.Message)
        End Try
        Dim wcs As String = Path.Combine(dir, "stars.wcs")
        If File.Exists(wcs) Then job.Wcs = latin.GetString(File.ReadAllBytes(wcs))
        Directory.Delete(dir, True)
        job.Status = If(job.Wcs Is Nothing, "failure", "success")
    End Sub

    ' A FITS file with an empty primary HDU and a BINTABLE of float columns X and Y.
    Private Sub WriteXyls(file As String, xy As List(Of Single()))
        Using fs As New FileStream(file, FileMode.Create)
            Dim card = Sub(key As String, value As String)
                           Dim c As String = If(value Is Nothing, key, key.PadRight(8) & "= " & value.PadLeft(20))
                           Dim b As Byte() = Encoding.ASCII.GetBytes(c.PadRight(80))
                           fs.Write(b, 0, 80)
                       End Sub
            Dim pad = Sub(fill As Byte)
                          While fs.Length Mod 2880 <> 0
                              fs.WriteByte(fill)
                          End While
                      End Sub
            card("SIMPLE", "T") : card("BITPIX", "8") : card("NAXIS", "0") : card("EXTEND", "T") : card("END", Nothing) : pad(32)
            card("XTENSION", "'BINTABLE'") : card("BITPIX", "8") : card("NAXIS", "2") : card("NAXIS1", "8")
            card("NAXIS2", xy.Count.ToString) : card("PCOUNT", "0") : card("GCOUNT", "1") : card("TFIELDS", "2")
            card("TTYPE1", "'X'") : card("TFORM1", "'E'") : card("TTYPE2", "'Y'") : card("TFORM2", "'E'") : card("END", Nothing) : pad(32)
            For Each p In xy
                For Each v In p
                    Dim b As Byte() = BitConverter.GetBytes(v)
                    Array.Reverse(b)
                    fs.Write(b, 0, 4)
                Next
            Next
            pad(0)
        End Using
    End Sub
#End Region

End Module
