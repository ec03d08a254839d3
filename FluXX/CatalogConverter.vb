' Parses tab-separated catalog text into a DataTable: "#Column" lines define typed columns, other
' "#-key=value" lines become table metadata, and a column-name header row opens the tab-separated
' data rows. The file and string entry points both wrap their input in a stream and pass it to
' convertCatalogStream. That method turns each column's format code into a .NET type through
' convertFORTRANformat and parses metadata values through getValue. Column 0 is an auto-numbered
' Index, so data field i-1 fills column i. If parsing throws, the raw input is saved to a temp
' file and the error is rethrown.
Imports System.IO
Imports System.Text

Public Class CatalogConverter

    ''' <summary>
    ''' Stored in each table's "Version" extended property so consumers can tell which layout
    ''' produced it.
    ''' </summary>
    Public Const Version As String = "1"


    Public Shared Function catalogFileToDatatable(ByVal filename As String, ByVal objectName As String) As DataTable
        ' A FileStream is seekable, which the error path in convertCatalogStream needs when it
        ' rewinds the stream to save the input.
        Using mstream As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
            Return convertCatalogStream(mstream, objectName)
        End Using
    End Function

    Public Shared Function catalogStringToDatatable(ByVal catStringBuffer As String, ByVal objectName As String) As DataTable
        ' Encoding.ASCII turns every non-ASCII character into "?", so such text reaches the parser
        ' already altered.
        Dim bytebuffer() As Byte = Encoding.ASCII.GetBytes(catStringBuffer)
        Using mstream As MemoryStream = New MemoryStream(bytebuffer)
            Return convertCatalogStream(mstream, objectName)
        End Using
    End Function

    ''' <summary>
    ''' Disposing the StreamReader also closes strm, so the caller's stream is unusable afterwards.
    ''' Any exception in the loop is wrapped, and the wrapper names a temp copy of the input.
    ''' </summary>
    Public Shared Function convertCatalogStream(ByVal strm As Stream, ByVal objectName As String) As DataTable
        Dim catalog As DataTable = New DataTable("Catalog")
        catalog.ExtendedProperties.Add("Object", objectName)
        ' Index is column 0 and is numbered 1, 2, 3… as rows are added. Every other column is
        ' offset by one from its tab field.
        catalog.Columns.Add("Index", GetType(Integer))
        catalog.Columns("Index").AutoIncrement = True
        catalog.Columns("Index").AutoIncrementSeed = 1
        catalog.Columns("Index").AutoIncrementStep = 1
        catalog.ExtendedProperties.Add("Version", CatalogConverter.Version)
        ' False while still in metadata or before the column-name header has been matched. True
        ' once data rows are being read.
        Dim inRows As Boolean = False
        Using sr As StreamReader = New StreamReader(strm)
            Try
' Target of the GoTo jumps in the header check, which restart the outer loop with inRows still
' False.
ReadNextLine:
                While True
                    Dim line As String = sr.ReadLine
                    If (line Is Nothing) Then
                        Exit While
                    End If

                    ' A blank line is skipped before any row has been added, but ends the table
                    ' once at least one row exists.
                    If (String.IsNullOrEmpty(line)) Then
                        If (catalog.Rows.Count > 0) Then
                            Exit While
                        Else
                            Continue While
                        End If
                    End If
                    If (line.StartsWith("#")) Then
                        If (line.StartsWith("#Column")) Then
                            ' add column
                            Dim result() As String = Split(line, vbTab)
                            Dim newColumnName As String = result(1)
                            Dim newColumnFormat As String = (result(2)).Trim(CChar("("), CChar(")")).ToUpper
                            Dim newSysType As Type = Nothing
                            Dim newLen As Integer = 0
                            Dim newDecimals As Integer
                            Dim newNumericFormat As String = String.Empty
                            ' An unknown format letter or a non-numeric width throws here, so one
                            ' bad column definition aborts the whole parse.
                            CatalogConverter.convertFORTRANformat(newColumnFormat, newSysType, newLen, newDecimals, newNumericFormat)
                            Dim col As DataColumn = catalog.Columns.Add(newColumnName, newSysType)
                            col.ExtendedProperties.Add("Format", newColumnFormat)
                            If (Not (String.IsNullOrEmpty(newNumericFormat))) Then
                                col.ExtendedProperties.Add("NumericFormat", newNumericFormat)
                            End If
                            col.ExtendedProperties.Add("Length", newLen)
                            ' The defaults (0.0, 0, empty string) stay in place for any column a
                            ' short data row does not reach.
                            If (newSysType Is GetType(Double)) Then
                                col.ExtendedProperties.Add("Decimals", newDecimals)
                                col.DefaultValue = 0.0
                            ElseIf (newSysType Is GetType(Integer)) Then
                                col.DefaultValue = 0
                            ElseIf (newSysType Is GetType(String)) Then
                                col.DefaultValue = String.Empty
                            End If
                            col.ExtendedProperties.Add("Description", result(3))
                        Else
                            ' Other "#" lines that match none of these prefixes are ignored. A key
                            ' whose line has no single "=" is stored as String.Empty.
                            If (line.StartsWith("#-source")) Then
                                catalog.ExtendedProperties.Add("Catalog", getValue(line))
                            End If
                            If (line.StartsWith("#-c.ra")) Then
                                catalog.ExtendedProperties.Add("RAJ2000", getValue(line))
                            End If
                            If (line.StartsWith("#-c.dec")) Then
                                catalog.ExtendedProperties.Add("DEJ2000", getValue(line))
                            End If
                            If (line.StartsWith("#-c.rm")) Then
                                catalog.ExtendedProperties.Add("Radius", getValue(line))
                            End If
                            If (line.StartsWith("#-c.bm")) Then
                                ' For "#-c.bm=10 20", getValue returns the string "10 20", which
                                ' is split on the space into Width "10" and Radius "20". Any other
                                ' piece count stores nothing.
                                Dim bvalues As Object = Split(CStr(getValue(line)), " ")
                                If (bvalues.GetType.IsArray) Then
                                    If (bvalues.Length = 2) Then
                                        catalog.ExtendedProperties.Add("Width", bvalues(0))
                                        catalog.ExtendedProperties.Add("Radius", bvalues(1))
                                    End If
                                End If
                            End If
                        End If
                    ElseIf (catalog.Columns.Count <> 1) Then
                        If (Not (inRows)) Then
                            ' skip #Column area but make sure we've gotten all columns defined
                            While (Not (inRows))
                                Dim columnNames() As String = Split(line, vbTab)
                                Dim cnt As Integer = 0
                                If (columnNames.Count = catalog.Columns.Count - 1) Then
                                    For Each s As String In columnNames
                                        If (catalog.Columns.Contains(s)) Then
                                            cnt += 1
                                        End If
                                    Next
                                End If
                                ' After a matching header, the next two lines are read and thrown
                                ' away, normally a units line and a dash line. If either is
                                ' missing or empty, control jumps back with inRows still False.
                                If (cnt = catalog.Columns.Count - 1) Then
                                    ' all columns accounted for
                                    line = sr.ReadLine
                                    If (String.IsNullOrEmpty(line)) Then
                                        GoTo ReadNextLine
                                    End If
                                    ' next line may not have -----------------
                                    line = sr.ReadLine
                                    If (String.IsNullOrEmpty(line)) Then
                                        GoTo ReadNextLine
                                    End If
                                    inRows = True
                                Else
                                    Exit While
                                End If
                            End While
                        Else
                            ' A line made only of tabs ends the table, just as a blank line does.
                            If (String.IsNullOrEmpty(line.Trim(Chr(9)))) Then
                                Exit While
                            End If
                            Dim resultCollection() As String = Split(line, vbTab)
                            Dim row As DataRow = catalog.NewRow
                            For i As Integer = 1 To catalog.Columns.Count - 1
                                ' Stops once the fields run out, so a row with 2 fields in a
                                ' 4-column table fills columns 1 and 2 and leaves 3 and 4 at their
                                ' defaults. Extra fields are ignored.
                                If (i = resultCollection.Length + 1) Then
                                    Exit For
                                End If
                                Dim dc As DataColumn = catalog.Columns(i)
                                If (dc.DataType Is GetType(String)) Then
                                    row(dc) = resultCollection(i - 1)
                                ElseIf (dc.DataType Is GetType(Double)) Then
                                    Dim dval As Double
                                    ' Parsed with the invariant culture. An unparseable or empty
                                    ' field is stored as NaN, not as the default.
                                    If (Double.TryParse(resultCollection(i - 1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dval)) Then
                                        row(i) = dval
                                    Else
                                        row(i) = Double.NaN
                                    End If
                                ElseIf (dc.DataType Is GetType(Integer)) Then
                                    Dim ival As Integer
                                    ' Uses the current culture. A failed parse, for example an
                                    ' empty field, is stored as Integer.MinValue.
                                    If (Integer.TryParse(resultCollection(i - 1), ival)) Then
                                        row(i) = ival
                                    Else
                                        row(i) = Integer.MinValue
                                    End If
                                End If
                            Next
                            catalog.Rows.Add(row)
                        End If
                    End If
                End While

            Catch ex As Exception
                ' On any exception, the whole input is copied to a temp file, whose name the
                ' rethrown exception reports to the caller.
                Dim tempFilename As String = Path.GetTempFileName
                ' The stream is rewound and read in full from the start, so this path depends on a
                ' seekable stream with a known Length.
                strm.Position = 0
                Using writeStream As FileStream = New FileStream(tempFilename, FileMode.Create)
                    Dim buffer() As Byte = Array.CreateInstance(GetType(Byte), strm.Length)
                    strm.Read(buffer, 0, buffer.Length)
                    writeStream.Write(buffer, 0, buffer.Length)
                End Using
                Throw New Exception(ex.Message & " (catalog data saved to " & tempFilename & ")", ex)
            End Try

        End Using
        Return catalog
    End Function

    Private Shared Function getValue(ByVal keyValue As String) As Object
        ' The key part is not used. Only the text after a single "=" matters, so "a=b=c" or a line
        ' without "=" yields String.Empty.
        Dim values() As String = Split(keyValue.Trim, "=")
        If (values.Length = 2) Then
            Dim key As String = values(0)
            Dim val As String = values(1)
            ' "#-c.rm=10/20" gives an Object array {10.0, 20.0}. Every numeric part goes through
            ' Double.TryParse first, so whole numbers also come back as Double.
            If (val.Contains("/")) Then
                values = Split(val, "/")
                Dim rtn As List(Of Object) = New List(Of Object)
                For Each s As String In values
                    ' A part that is not numeric is kept as the raw string, without trimming.
                    If (IsNumeric(s)) Then
                        Dim d As Double
                        If (Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)) Then
                            rtn.Add(d)
                        Else
                            Dim devl As Integer
                            If (Integer.TryParse(s, devl)) Then
                                rtn.Add(devl)
                            Else
                                rtn.Add(s)
                            End If
                        End If
                    Else
                        rtn.Add(s)
                    End If
                Next
                Return rtn.ToArray
            ElseIf (IsNumeric(val)) Then
                ' Without "/", a "." selects Double and its absence selects Integer. "12.5" gives
                ' 12.5, "30" gives 30, and a failed parse gives Nothing.
                If (val.Contains(".")) Then
                    Dim doubleVal As Double
                    If (Double.TryParse(val, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, doubleVal)) Then
                        Return doubleVal
                    Else
                        Return Nothing
                    End If
                Else
                    Dim intVal As Integer
                    If (Integer.TryParse(val, intVal)) Then
                        Return intVal
                    Else
                        Return Nothing
                    End If
                End If
            Else
                ' A non-numeric value such as a catalog name is returned as a trimmed string.
                Return val.Trim
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Outputs go to the ByRef arguments. "A" gives String with len 0, "F" gives Double with a
    ''' "F&lt;decimals&gt;" format, and "I" gives Integer with a "N&lt;width&gt;" format.
    ''' </summary>
    Public Shared Sub convertFORTRANformat(ByVal format As String, ByRef sysType As Type, ByRef len As Integer, ByRef decimals As Integer, ByRef numericFormat As String)
        Dim tmp As String = format.Trim(CChar("("), CChar(")")).ToUpper
        Dim t As Char = tmp.Chars(0)
        Select Case t
            Case "A"
                sysType = GetType(String)
                len = 0
                decimals = 0
                numericFormat = String.Empty
            Case "F"
                sysType = GetType(Double)
                ' "F8.3" becomes "8.3" and sets len 8, decimals 3 and format "F3". "F8" sets
                ' decimals 0 and format "F0".
                Dim fVals() As String = Split(tmp.Substring(1), ".")
                len = CInt(fVals(0))
                If (fVals.Length = 1) Then
                    decimals = 0
                Else
                    decimals = CInt(fVals(1))
                End If
                numericFormat = "F" & decimals.ToString
            Case "I"
                sysType = GetType(Integer)
                ' "I5" sets len 5 and format "N5". A bare "I" sets len 0 and format "N".
                If (tmp.Length > 1) Then
                    len = CInt(tmp.Substring(1))
                    numericFormat = "N" & len.ToString
                Else
                    len = 0
                    numericFormat = "N"
                End If
                decimals = 0
            ' An empty format also fails, one step earlier, when Chars(0) is read on the empty
            ' string.
            Case Else
                Throw New Exception("Unknown format " & format & " in convertFORTRANformat")
        End Select
    End Sub
End Class
