' Stand-in for the Krystalware.UploadHelper library, which no package registry here serves: only the
' members that FluXX calls. A real multipart/form-data POST through HttpWebRequest.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text

Public Class UploadFile
    Public ReadOnly Data As Stream, FieldName As String, FileName As String, ContentType As String
    Public Sub New(data As Stream, fieldName As String, fileName As String, contentType As String)
        Me.Data = data : Me.FieldName = fieldName : Me.FileName = fileName : Me.ContentType = contentType
    End Sub
End Class

Public Class HttpUploadHelper
    ''' <summary>Posts the form fields and the files to url and returns the response text.</summary>
    Public Shared Function Upload(url As String, files As UploadFile(), form As NameValueCollection) As String
        Dim boundary As String = "----------" & DateTime.Now.Ticks.ToString("x")
        Dim body As New MemoryStream
        Dim put = Sub(s As String)
                      Dim b = Encoding.UTF8.GetBytes(s)
                      body.Write(b, 0, b.Length)
                  End Sub
        For Each key As String In form.Keys
            put("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & key & """" & vbCrLf & vbCrLf & form(key) & vbCrLf)
        Next
        For Each f In files
            put("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.FieldName & """; filename=""" & f.FileName & """" & vbCrLf &
                "Content-Type: " & f.ContentType & vbCrLf & vbCrLf)
            f.Data.CopyTo(body)
            put(vbCrLf)
        Next
        put("--" & boundary & "--" & vbCrLf)

        Dim request = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.ContentLength = body.Length
        Using rs = request.GetRequestStream()
            body.WriteTo(rs)
        End Using
        Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function
End Class
