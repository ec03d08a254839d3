''' <summary>
''' Builds VizieR and Sesame query URLs; only constraints and spaces get any escaping.
''' </summary>
Public Class CatalogQueryHelper

    ''' <summary>
    ''' Creates the HTTP query for Vizier catalogs
    ''' </summary>
    ''' <param name="server">Server URL</param>
    ''' <param name="catalog">Catalog name or catalog enum.</param>
    ''' <param name="ra">R.A. center (J2000) in degrees.</param>
    ''' <param name="dec">Dec. center (J2000) in degrees.</param>
    ''' <param name="radius">Cone radius in arc-minutes.</param>
    ''' <param name="fields">List of fields. Nothing or "all" for all fields; an empty list returns an empty query.</param>
    ''' <param name="constraints">Constraints in comma separated list or string with "," delimiters.</param>
    ''' <param name="maxCount">Maximum number of sources.</param>
    ''' <returns>Query the Vizier HTTP query.</returns>
    Public Shared Function QueryVizierURL(server As String, catalog As String, ra As Double, dec As Double, radius As Double, fields As List(Of String), constraints As String, maxCount As Integer) As String
        ' RA must lie in [0, 360) or an empty string is returned; Dec is not checked.
        If ra < 0 Or ra >= 360 Then Return String.Empty
        ' Basics
        Dim url As String = server
        ' End with a "/"
        If Not url.EndsWith("/") Then url = url & "/"
        ' The catalog name is inserted unescaped.
        url = url & "?-source=" & catalog.Trim()
        ' Formatting uses the invariant culture's decimal point under any culture; an RA of
        ' 83.6331 gives "83.633100".
        url = url & "&-c.ra=" & ra.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
        url = url & "&-c.dec=" & dec.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
        ' Radius is in arc-minutes with two decimals, so 2.5 gives "2.50".
        url = url & "&-c.rm=" & radius.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
        url = url & "&-out.max=" & maxCount.ToString
        If fields IsNot Nothing Then
            ' An empty list yields an empty string, while Nothing requests all columns.
            If fields.Count = 0 Then Return String.Empty
            ' "all" anywhere in the list selects every column and the other names are ignored.
            If fields.Contains("all") Then               'Simple
                url = url & "&-out.all=1"   'All columns
            Else
                url = url & "&-out=" & Join(fields.ToArray, ",") 'Required fields
            End If
        Else
            url = url & "&-out.all=1"       'All columns
        End If
        If Not String.IsNullOrEmpty(constraints) Then       'Check for optional constraints
            Dim fstr As String = constraints.Trim
            If Not String.IsNullOrEmpty(fstr) Then
                ' Turns a list like "Vmag<12,B-V>0.5" into "Vmag=%3C12&B-V=%3E0.5"; the order is
                ' safe because none of the inserted escapes contain a later target character.
                fstr = fstr.Replace(",", "&")
                fstr = fstr.Replace("<", "=%3C")
                fstr = fstr.Replace(">", "=%3E")
                fstr = fstr.Replace("+", "%2B")
                fstr = fstr.Replace("/", "%2F")
                fstr = fstr.Replace("!", "=!")
                url = url & "&" & fstr
            End If
        End If
        Return url
    End Function
    ''' <summary>
    ''' Creates the HTTP query for rectangular areas
    ''' </summary>
    ''' <param name="ra">R.A. center (J2000) in degrees.</param>
    ''' <param name="dec">Dec. center (J2000) in degrees.</param>
    ''' <param name="width">Width of rectangle.</param>
    ''' <param name="height">Height of rectangle.</param>
    Public Shared Function QueryVizierURL(server As String, catalog As String, ra As Double, dec As Double, width As Double, height As Double, fields As List(Of String), constraints As String, maxCount As Integer) As String
        If ra < 0 Or ra >= 360 Then Return String.Empty
        ' Basics
        Dim url As String = server
        ' End with a "/"
        If Not url.EndsWith("/") Then url = url & "/"
        url = url & "?-source=" & catalog.Trim()
        url = url & "&-c.ra=" & ra.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
        url = url & "&-c.dec=" & dec.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
        ' The box is width/height with one decimal, so 10 and 5 give "10.0/5.0".
        url = url & "&-c.bm=" & width.ToString("0.0", Globalization.CultureInfo.InvariantCulture) & "/" & height.ToString("0.0", Globalization.CultureInfo.InvariantCulture)
        url = url & "&-out.max=" & maxCount.ToString
        If fields IsNot Nothing Then
            ' Unlike the cone query, an empty list gives a bare "&-out=" and "all" has no special
            ' meaning.
            url = url & "&-out=" & Join(fields.ToArray, ",") 'Required fields
        Else
            url = url & "&-out.all=1"       'All columns
        End If
        If Not String.IsNullOrEmpty(constraints) Then       'Check for optional constraints
            Dim fstr As String = constraints.Trim
            If Not String.IsNullOrEmpty(fstr) Then
                fstr = fstr.Replace(",", "&")
                fstr = fstr.Replace("<", "=%3C")
                fstr = fstr.Replace(">", "=%3E")
                fstr = fstr.Replace("+", "%2B")
                fstr = fstr.Replace("/", "%2F")
                fstr = fstr.Replace("!", "=!")
                url = url & "&" & fstr
            End If
        End If
        Return url
    End Function
    ''' <summary>
    ''' 'https://cdsweb.u-strasbg.fr/cgi-bin/nph-sesame?-o?Objektname
    ''' </summary>
    ''' <param name="SesameURL">Sesame URL</param>
    Public Shared Function ResolveURL(SesameURL As String, Objectname As String, allIdentifiers As Boolean, outputFluxes As Boolean) As String
        Dim url As String = SesameURL
        ' End with a "/"
        If Not url.EndsWith("/") Then url = url & "/"
        url = url & "-o"
        If allIdentifiers Then url = url & "I"
        If outputFluxes Then url = url & "f"
        url = url & "x"
        url = url & "?" & Objectname
        'Funktioniert nicht UTF8-Codierung wird nicht wieder zurückdecodiert
        'Daher : nur Leerzeichen ersetzen und Codierung weglassen
        url = Replace(url, " ", "%20")
        Return url
    End Function

End Class
