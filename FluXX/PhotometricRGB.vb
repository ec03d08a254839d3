''' <summary>
''' Wraps a catalog DataTable, either freshly downloaded or reloaded from an XML file, and exposes
''' it as a cursor over a DataView. The downloaded-table constructor drops rows holding NaN in any
''' Double column, adds derived columns and stamps the "MagicNumber" property. Then, if the catalog
''' centre matches the WCS reference point, it fills converted R/G/B magnitudes, fluxes and an ID
''' string. The file constructor reloads a saved table and recomputes pixel X/Y through the WCS.
''' Both constructors rely on verification() to resolve column indexes and set valid_, and create
''' view_ only when valid. Record accessors read the row at RecordIndex in view_, so RowFilter, Sort
''' and findID change which row they see.
''' </summary>
Public Class PhotometricRGB
    'fluxx catalog classes inherit from this class
    'please name the magic number differently for new catalogs

    Public Class catPropertyFormat
        Inherits System.Attribute
        Public ReadOnly Property Description As String
            Get
                Return description_
            End Get
        End Property
        Public ReadOnly Property NumericFormat As String
            Get
                Return numericFormat_
            End Get
        End Property
        ''' <summary>
        ''' Arguments are format first, then description, matching the tagged properties below, e.g.
        ''' ("F7", "Object RightAscension [deg]"); a format of "D" marks integer values and "" marks
        ''' text or flags.
        ''' </summary>
        Public Sub New(numericFormat As String, description As String)
            description_ = description
            numericFormat_ = numericFormat
        End Sub
        Private description_ As String
        Private numericFormat_ As String
    End Class

    ''' <summary>
    ''' Written into the table's extended properties by the download constructor and required to
    ''' match in verification(), so a saved file is only accepted if it carries this exact value.
    ''' </summary>
    Private Const magicNumber As String = "CAT0000"

    Private Const SDSS As String = "SDSS-DR9"
    Private Const APASS As String = "APASS"

    ''' <summary>
    ''' Column indexes stay -1 until verification() resolves them with Columns.IndexOf, which also
    ''' returns -1 for a missing column; verification treats -1 in a required slot as an invalid
    ''' catalog.
    ''' </summary>
    Private colRA As Integer = -1
    Private colDE As Integer = -1
    Private colrmag As Integer = -1
    Private colgmag As Integer = -1
    Private colBmag As Integer = -1
    Private colTransformedRmag As Integer = -1
    Private colTransformedGmag As Integer = -1
    Private colTransformedBmag As Integer = -1
    Private colRFlux As Integer = -1
    Private colGFlux As Integer = -1
    Private colBFlux As Integer = -1

    Private colcl As Integer = -1
    Private colVmag As Integer = -1
    Private colr_mag As Integer = -1
    Private colg_mag As Integer = -1
    Private coli_mag As Integer = -1
    Private colNobs As Integer = -1


    Private colX As Integer = -1
    Private colY As Integer = -1
    Private colID As Integer = -1
    Private colUsed As Integer = -1

    ''' <summary>
    ''' -1 means "before the first record", so the first moveToNext() lands on view row 0.
    ''' </summary>
    Private recordIndex_ As Integer = -1

    <catPropertyFormat("", "Name of the catalog")>
    Public ReadOnly Property catalogName As String
        Get
            Return catalogName_
        End Get
    End Property
    Private catalogName_ As String

    <catPropertyFormat("", "Version of Class PhotometricRGB")>
    Public ReadOnly Property Version As String
        Get
            Return version_
        End Get
    End Property

    <catPropertyFormat("F7", "Catalog RightAscension center point [deg]")>
    Public ReadOnly Property catRAJ2000 As Double
        Get
            Return catRAJ2000_
        End Get
    End Property
    <catPropertyFormat("F7", "Catalog Declination center point [deg]")>
    Public ReadOnly Property catDEJ2000 As Double
        Get
            Return catDEJ2000_
        End Get
    End Property


    <catPropertyFormat("F4", "Catalog selection maximum magnitude")>
    Public ReadOnly Property maxMag As Double
        Get
            Return maxMag_
        End Get
    End Property

    <catPropertyFormat("F4", "Catalog selection minimum magnitude")>
    Public ReadOnly Property minMag As Double
        Get
            Return minMag_
        End Get
    End Property

    <catPropertyFormat("F4", "Catalog selection radius [arc min]")>
    Public ReadOnly Property radius As Double
        Get
            Return radius_
        End Get
    End Property

    <catPropertyFormat("D", "Number of deleted rows")>
    Public ReadOnly Property deletedRows As Integer
        Get
            Return deleteCount_
        End Get
    End Property

    <catPropertyFormat("", "Catalog valid flag")>
    Public ReadOnly Property valid As Boolean
        Get
            Return valid_
        End Get
    End Property

    <catPropertyFormat("", "Catalog end of table reached")>
    Public ReadOnly Property EOT As Boolean
        Get
            ' Needs view_, which exists only for a valid catalog. True once the cursor has moved
            ' past the last row of the current view, not only of the table.
            Return recordIndex_ >= view_.Count
        End Get
    End Property
    <catPropertyFormat("D", "Current record index")>
    Public Property RecordIndex As Integer
        Get
            Return recordIndex_
        End Get
        Set(value As Integer)
            recordIndex_ = value
        End Set
    End Property
    Public Function moveToNext() As Boolean
        ' Increments first and then tests, so a loop such as Do While Not moveToNext() visits rows
        ' 0 to Count-1 starting from -1 and stops after the last.
        recordIndex_ += 1
        Return EOT
    End Function

    <catPropertyFormat("D", "Catalog record count")>
    Public ReadOnly Property TableCount As Integer
        Get
            ' Counts every row of the table, while ViewCount counts only rows passing the current
            ' RowFilter.
            Return table_.Rows.Count
        End Get
    End Property
    <catPropertyFormat("D", "Catalog selection view count")>
    Public ReadOnly Property ViewCount As Integer
        Get
            Return view_.Count
        End Get
    End Property

    ''' <summary>
    ''' Each per-record accessor indexes view_ with recordIndex_ without checking bounds; callers
    ''' should check recordValid first, since -1 or Count is outside the view.
    ''' </summary>
    <catPropertyFormat("F7", "Object RightAscension [deg]")>
    Public ReadOnly Property RAJ2000 As Double
        Get
            Return view_(recordIndex_).Row(colRA)
        End Get
    End Property

    <catPropertyFormat("F7", "Object Declination [deg]")>
    Public ReadOnly Property DEJ2000 As Double
        Get
            Return view_(recordIndex_).Row(colDE)
        End Get
    End Property

    <catPropertyFormat("F4", "Object location X")>
    Public ReadOnly Property X As Double
        Get
            Return view_(recordIndex_).Row(colX)
        End Get
    End Property

    <catPropertyFormat("F4", "Object location Y")>
    Public ReadOnly Property Y As Double
        Get
            Return view_(recordIndex_).Row(colY)
        End Get
    End Property

    <catPropertyFormat("F4", "Object magnitude in the R-band")>
    Public ReadOnly Property Rmag As Double
        Get
            Return view_(recordIndex_).Row(colTransformedRmag)
        End Get
    End Property

    <catPropertyFormat("F4", "Object magnitude in the G-band")>
    Public ReadOnly Property Gmag As Double
        Get
            Return view_(recordIndex_).Row(colTransformedGmag)
        End Get
    End Property

    <catPropertyFormat("F4", "Object magnitude in the B-band")>
    Public ReadOnly Property Bmag As Double
        Get
            Return view_(recordIndex_).Row(colTransformedBmag)
        End Get
    End Property

    <catPropertyFormat("F4", "Object flux in the R-band")>
    Public ReadOnly Property Rflux As Double
        Get
            Return view_(recordIndex_).Row(colRFlux)
        End Get
    End Property

    <catPropertyFormat("F4", "Object flux in the G-band")>
    Public ReadOnly Property Gflux As Double
        Get
            Return view_(recordIndex_).Row(colGFlux)
        End Get
    End Property

    <catPropertyFormat("F4", "Object flux in the B-band")>
    Public ReadOnly Property Bflux As Double
        Get
            Return view_(recordIndex_).Row(colBFlux)
        End Get
    End Property

    <catPropertyFormat("", "Current record valid flag")>
    Public ReadOnly Property recordValid As Boolean
        Get
            ' Unlike EOT this also rejects -1, so it is the test to use before reading fields of
            ' the current record.
            Return recordIndex_ > -1 And recordIndex_ < view_.Count
        End Get
    End Property

    <catPropertyFormat("", "Object generic identification")>
    Public ReadOnly Property ID As String
        Get
            Return view_(recordIndex_).Row(colID)
        End Get
    End Property
    <catPropertyFormat("", "Object 'in use' flag")>
    Public Property Used As Boolean
        Get
            ' A column added when loading an older file holds DBNull for existing rows until a
            ' value is assigned here.
            Return view_(recordIndex_).Row(colUsed)
        End Get
        Set(value As Boolean)
            ' Writes straight into the underlying DataRow, so the change is in the table and is
            ' saved by Save.
            view_(recordIndex_).Row(colUsed) = value
        End Set
    End Property

    ''' <summary>
    ''' Only meaningful for SDSS catalogs; for other catalogs colcl and colNobs are never resolved
    ''' and stay -1.
    ''' </summary>
    <catPropertyFormat("D", "SDSS selection class")>
    Public ReadOnly Property cl As Integer
        Get
            Return view_(recordIndex_).Row(colcl)
        End Get
    End Property

    <catPropertyFormat("D", "APASS observation count")>
    Public ReadOnly Property nobs As Integer
        Get
            Return view_(recordIndex_).Row(colNobs)
        End Get
    End Property
    ''' <summary>
    ''' Changing the filter or sort reorders the view, so an existing RecordIndex then points at a
    ''' different row.
    ''' </summary>
    Public Property RowFilter As String
        Get
            Return view_.RowFilter
        End Get
        Set(value As String)
            view_.RowFilter = value
        End Set
    End Property
    Public Property Sort As String
        Get
            Return view_.Sort
        End Get
        Set(value As String)
            view_.Sort = value
        End Set
    End Property


    Public ReadOnly Property Table As DataTable
        Get
            Return table_
        End Get
    End Property
    Public ReadOnly Property View As DataView
        Get
            Return view_
        End Get
    End Property
    Public Sub New(downloadedTable As DataTable, minMag As Double, maxMag As Double,
                   wcs As WCSTransform.WCS, converterVersion As String)


        ' verification() requires the table's "Version" property to equal this value.
        minVersion = converterVersion

        table_ = downloadedTable

        With table_
            ' Positions of Double columns are collected first so each row is tested only against
            ' numeric columns.
            Dim ColIsDouble As New List(Of Integer)
            Dim colIndex As Integer = 0
            For Each column As DataColumn In .Columns
                If column.DataType Is GetType(Double) Then ColIsDouble.Add(colIndex)
                colIndex += 1
            Next
            ' Select() returns an array snapshot, so rows can be marked deleted while iterating;
            ' Exit For stops at the first NaN so each bad row is deleted and counted once.
            For Each r As DataRow In table_.Select
                For Each colnum As Integer In ColIsDouble
                    If Double.IsNaN(r.Item(colnum)) Then
                        r.Delete()
                        deleteCount_ += 1
                        Exit For
                    End If
                Next
                'remove nan
            Next
            ' Deleted rows stay in Rows until AcceptChanges removes them, which keeps them out of
            ' the transform and ID loops below.
            If deleteCount_ > 0 Then table_.AcceptChanges()
            ' Hashtable-style Add throws on an existing key, as Columns.Add does on an existing
            ' name, so the incoming table must not already carry these properties or columns.
            .ExtendedProperties.Add("MaxMag", maxMag)
            .ExtendedProperties.Add("MinMag", minMag)
            ' Without a type argument the column is a String column.
            .Columns.Add("ID")
            .Columns.Add("*Rmag", GetType(Double))
            .Columns.Add("*Gmag", GetType(Double))
            .Columns.Add("*Bmag", GetType(Double))
            .Columns.Add("RFlux", GetType(Double))
            .Columns.Add("GFlux", GetType(Double))
            .Columns.Add("BFlux", GetType(Double))
            .Columns.Add("X", GetType(Double))
            .Columns.Add("Y", GetType(Double))
            .ExtendedProperties.Add("MagicNumber", magicNumber)


            ' Runs after the columns are added, because it looks them up by name; the other
            ' required properties such as "Catalog", "Version" and "Radius" must already be on the
            ' incoming table.
            verification()
            ' Both centre coordinates must match the WCS reference values within 1e-6 degrees,
            ' with arcdiff handling wrap-around; otherwise the catalog can remain valid but the
            ' added columns stay empty.
            If valid_ AndAlso (Math.Abs(arcdiff(wcs.CRVAL1, catRAJ2000_)) < 0.000001 And Math.Abs(arcdiff(wcs.CRVAL2, catDEJ2000_)) < 0.000001) Then
                For Each r As DataRow In table_.Rows
                    'transform
                    Select Case Me.catalogName
                        Case SDSS
                            transformSDSS(r)
                        Case APASS
                            transformAPASS(r)
                    End Select
                Next
                'set ids
                For Each r As DataRow In table_.Rows
                    ' Builds the ID as RA with six decimals followed by signed Dec. RA 10.5 and
                    ' Dec 5.25 give "10.500000+5.250000". The negative section has no leading
                    ' zero, so Dec -0.5 gives "-.500000".
                    Dim id = CDbl(r(colRA)).ToString("0.000000") & String.Format("{0:+0.000000;-#.000000}", CDbl(r(colDE)))
                    r.Item(colID) = id
                Next
                ' Commits the filled columns as unchanged values so the table starts with no
                ' pending edits.
                table_.AcceptChanges()
            End If
        End With
        ' As for a catalog read from a file, EOT, ViewCount and the record accessors need the view.
        If valid_ Then view_ = New DataView(table_)

    End Sub
    Private filename As String = String.Empty
    Public Sub New(filename As String, minMag As Double, maxMag As Double,
                  wcs As WCSTransform.WCS)

        ' The table and its extended properties come only from the file; the minMag and maxMag
        ' arguments are not used in this path.
        table_ = New DataTable
        table_.ReadXml(filename)
        ' minVersion is taken from the same property that verification() reads as version_, so for
        ' a file the version comparison always matches.
        minVersion = table_.ExtendedProperties.Item("Version")
        If Not table_.Columns.Contains("Used") Then
            table_.Columns.Add("Used", GetType(Boolean))
            'Used is new property, possibly the first to save to catalog.
        End If
        colUsed = table_.Columns.IndexOf("Used")
        Me.filename = filename
        verification()
        If valid_ Then
            ' 1/15 is the degrees-to-hours factor, so RA 150 degrees is passed to SKYtoXY as 10.
            Dim rad As Double = 1.0 / 15
            For Each r As DataRow In table_.Rows
                Dim RA As Double = r.Item(colRA)
                Dim DE As Double = r.Item(colDE)
                ' X and Y are recomputed for every row on each load, overwriting stored positions
                ' with ones for the current WCS.
                wcs.SKYtoXY(RA * rad, DE)
                r.Item(colX) = wcs.X
                r.Item(colY) = wcs.Y
            Next
            view_ = New DataView(table_)
        End If
    End Sub
    Public Sub Save(filename As String)
        ' Skips writing when the target is the file this catalog was loaded from; a downloaded
        ' catalog has an empty filename, so any non-empty name is written. The schema is included
        ' so a later ReadXml restores column types.
        If filename <> Me.filename Then table_.WriteXml(filename, XmlWriteMode.WriteSchema)
    End Sub
    Private Sub verification()
        ' An exception, such as a stored property that does not convert, leaves the catalog
        ' invalid.
        Try
            With table_
                ' A missing key yields Nothing, which fails the comparison below rather than
                ' throwing.
                Dim magicCheck As String = .ExtendedProperties.Item("MagicNumber")
                version_ = .ExtendedProperties.Item("Version")
                ' Both comparisons are always evaluated because And does not short-circuit; the
                ' result is false unless the marker and version both match.
                valid_ = (magicCheck = magicNumber And version_ = minVersion)
                If valid_ Then
                    catalogName_ = .ExtendedProperties.Item("Catalog")
                    colX = .Columns.IndexOf("X")
                    colY = .Columns.IndexOf("Y")
                    colID = .Columns.IndexOf("ID")
                    colTransformedRmag = .Columns.IndexOf("*Rmag")
                    colTransformedGmag = .Columns.IndexOf("*Gmag")
                    colTransformedBmag = .Columns.IndexOf("*Bmag")

                    ' Requires every derived column added by the download constructor.
                    valid_ = (colX > -1 And colY > -1 _
                              And colTransformedRmag > -1 And colTransformedGmag > -1 And colTransformedBmag > -1 And colID > -1)

                    If valid_ Then
                        ' A catalog name matching neither case skips the survey-specific checks,
                        ' leaving valid_ true so only the flux and property checks below apply.
                        Select Case Me.catalogName
                            Case SDSS
                                colRA = .Columns.IndexOf("RAJ2000")
                                colDE = .Columns.IndexOf("DEJ2000")
                                valid_ = colRA > -1 And colDE > -1

                                If valid_ Then
                                    colgmag = .Columns.IndexOf("gmag")
                                    colrmag = .Columns.IndexOf("rmag")
                                    colcl = .Columns.IndexOf("cl")

                                    valid_ = (colgmag > -1 And colrmag > -1 And colcl > -1)
                                End If
                            Case APASS
                                colRA = .Columns.IndexOf("RAJ2000")
                                colDE = .Columns.IndexOf("DEJ2000")
                                valid_ = colRA > -1 And colDE > -1

                                If valid_ Then
                                    colBmag = .Columns.IndexOf("Bmag")
                                    colVmag = .Columns.IndexOf("Vmag")
                                    colg_mag = .Columns.IndexOf("g'mag")
                                    colr_mag = .Columns.IndexOf("r'mag")
                                    coli_mag = .Columns.IndexOf("i'mag")
                                    colNobs = .Columns.IndexOf("nobs")
                                    valid_ = (colBmag > -1 And colVmag > -1 _
                                         And colg_mag > -1 And colr_mag > -1 And coli_mag > -1 _
                                         And colNobs > -1)
                                End If
                        End Select
                        If valid_ Then
                            colRFlux = .Columns.IndexOf("RFlux")
                            colGFlux = .Columns.IndexOf("GFlux")
                            colBFlux = .Columns.IndexOf("BFlux")

                            valid_ = (colRFlux > -1 And colGFlux > -1 And colBFlux > -1)
                        End If
                        If valid_ Then
                            ' All five properties are required. Assignments convert stored values
                            ' to Double implicitly, so a value that does not convert throws and
                            ' lands in the Catch.
                            If .ExtendedProperties.ContainsKey("MaxMag") And .ExtendedProperties.ContainsKey("MinMag") _
                                And .ExtendedProperties.ContainsKey("RAJ2000") And .ExtendedProperties.ContainsKey("DEJ2000") And
                                .ExtendedProperties.ContainsKey("Radius") Then
                                maxMag_ = .ExtendedProperties.Item("MaxMag")
                                minMag_ = .ExtendedProperties.Item("MinMag")
                                catRAJ2000_ = .ExtendedProperties.Item("RAJ2000")
                                catDEJ2000_ = .ExtendedProperties.Item("DEJ2000")
                                radius_ = .ExtendedProperties.Item("Radius")
                            Else
                                valid_ = False
                            End If
                        End If
                    Else
                        valid_ = False
                    End If
                End If
            End With
        Catch ex As Exception
            valid_ = False
        End Try
    End Sub

    ''' <summary>
    ''' view_ is Nothing unless the constructor found the catalog valid, so view-based members need
    ''' a valid catalog.
    ''' </summary>
    Private table_ As DataTable
    Private version_ As String
    Private minVersion As String
    Private catRAJ2000_ As Double
    Private catDEJ2000_ As Double
    Private maxMag_ As Double
    Private minMag_ As Double
    Private radius_ As Double
    Private deleteCount_ As Integer
    Private valid_ As Boolean
    Private view_ As DataView
    Private Sub transformSDSS(row As DataRow)
        'From SDSS 9 Webpage form 12/5/2018
        'SDSS -> Johnson
        'V =  g - 0.5784 (g - r) - 0.0038
        'B = g + 0.3130 (g - r) + 0.2271
        'SDSS -> Cousins
        'R =  r - 0.1837 (g - r) - 0.0971
        'I =  r - 1.2444 (r - i) - 0.3820
        'SDSS-U filters
        'SDSS-Z filters
        Dim g_mag As Double = row.Item(colgmag)
        ' Example with g 15 and r 14.5, so g-r is 0.5: B = 15.3836, V = 14.707, R = 14.31105.
        Dim r_mag As Double = row.Item(colrmag)
        Dim Bmag = g_mag + 0.3130 * (g_mag - r_mag) + 0.2271
        Dim Vmag = g_mag - 0.5784 * (g_mag - r_mag) - 0.0038
        Dim Rmag = r_mag - 0.1837 * (g_mag - r_mag) - 0.0971
        ' The G slot receives the V magnitude and its flux, so the R/G/B columns hold R, V and B
        ' values.
        row.Item(colRFlux) = flux(Rmag, -21.61)
        row.Item(colGFlux) = flux(Vmag, -21.12)
        row.Item(colBFlux) = flux(Bmag, -20.45)
        row.Item(colTransformedRmag) = Rmag
        row.Item(colTransformedGmag) = Vmag
        row.Item(colTransformedBmag) = Bmag
    End Sub
    Private Sub transformAPASS(row As DataRow)
        Dim B As Double = row.Item(colBmag)
        Dim V As Double = row.Item(colVmag)
        Dim rp As Double = row.Item(colr_mag)
        Dim gp As Double = row.Item(colg_mag)
        Dim ip As Double = row.Item(coli_mag)
        'Transmission www.aavso.org/content/apass-dr9
        Dim Tgp As Double = gp - -0.035 * (gp - rp - 0.53)
        Dim Trp As Double = rp - -0.035 * (rp - ip - 0.21)
        'Color transform Fiorucci & Munari (2003)
        Dim Tr As Double = Trp - 0.1837 * (Tgp - Trp) - 0.0971
        row.Item(colRFlux) = flux(Tr, -21.61)
        ' B and V are stored as read, so only the R channel is converted.
        row.Item(colGFlux) = flux(V, -21.12)
        row.Item(colBFlux) = flux(B, -20.45)
        row.Item(colTransformedRmag) = Tr
        row.Item(colTransformedGmag) = V
        row.Item(colTransformedBmag) = B

    End Sub
    Public Function findID(id As String) As Boolean
        ' Replaces any existing RowFilter; single quotes are doubled so an ID containing a quote
        ' cannot end the filter literal. The filter stays in place afterwards, so iteration sees
        ' only matching rows until RowFilter is reset.
        view_.RowFilter = "ID = '" & Replace(id, "'", "''") & "'"
        If view_.Count = 0 Then
            recordIndex_ = -1
        Else
            ' The cursor is left on the first match, or at -1 when nothing matches, so recordValid
            ' is false after a failed search.
            recordIndex_ = 0
        End If
        Return view_.Count > 0
    End Function
    Private Function arcdiff(x As Double, y As Double) As Double
        ' force difference to +/- 180 degree range
        Dim dd As Double = x - y
        If (dd >= -180) And (dd < 180) Then
            Return dd
        Else
            ' Shifts the difference into [-180, 180). Example: x 359.5, y 0.5 gives dd 359, then
            ' 359 - floor(539/360)*360 = -1.
            Return dd - Math.Floor((dd + 180) / 360) * 360
        End If
    End Function
    Private Function flux(mag As Double, zeropoint As Double) As Double
        ' Standard magnitude-to-flux relation: a magnitude equal to the zeropoint gives 1, and
        ' each 2.5 magnitudes fainter divides the flux by 10.
        Return 10 ^ (-(mag - zeropoint) * 0.4)
    End Function
    Public Function clone() As PhotometricRGB
        ' MemberwiseClone is a shallow copy: the clone has its own recordIndex_ but shares table_
        ' and view_, so filter, sort and Used changes affect both.
        Return MemberwiseClone()
    End Function


End Class
