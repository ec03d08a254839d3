' Reads world-coordinate keywords from a FITS header and converts between image pixel positions
' (X/Y) and sky coordinates (RA/Dec). Construction runs init, which loads the CD matrix, reference
' pixel and value, projection type, optional SIP polynomial coefficients, image size and
' observation date. It also precomputes the inverse CD matrix and derives pixel scales and compass
' position angles by projecting two nearby sky points. XYtoSKY and SKYtoXY keep no return value;
' they write into shared fields that callers read back through X, Y, RightAscension and
' Declination. Right ascension is in hours at the public surface and in degrees internally, and
' only TAN projections (with or without SIP) are converted.
Option Explicit On

Imports System.Globalization
Imports FITSIO

Namespace WCSTransform


    ''' <summary>
    ''' WCS
    ''' Contains the Image Transform Data and Functions to convert between RA/Dec and X/Y Coordinates
    ''' </summary>
    Public Class WCS

        ''' <summary>
        ''' Degree/radian conversion factors, e.g. 180 * Rad = π and π * Deg = 180.
        ''' </summary>
        Private Const Rad As Double = 2 * Math.PI / 360.0
        Private Const Deg As Double = 360.0 / (2 * Math.PI)

        ''' <summary>
        ''' CTYPE1 decides the projection type in init; after the axis swap, index 1 always names
        ''' the right-ascension axis.
        ''' </summary>
        Private CTYPE1_ As String
        Private CTYPE2_ As String
        Private CUNIT1_ As String
        Private CUNIT2_ As String

        ''' <summary>
        ''' CD matrix maps pixel offsets from CRPIX to intermediate coordinates in degrees;
        ''' tan2radec applies it directly and tan2pix applies cd_inverse.
        ''' </summary>
        Private CD1_1_ As Double
        Private CD1_2_ As Double
        Private CD2_1_ As Double
        Private CD2_2_ As Double

        Private CRPIX1_ As Double
        Private CRPIX2_ As Double

        Private CRVAL1_ As Double
        Private CRVAL2_ As Double

        ''' <summary>
        ''' SIP polynomial orders, read only when the header reports SIP; loadcoeff treats each as
        ''' the highest power, so order 0 still yields a 1x1 array.
        ''' </summary>
        Private A_ORDER_ As Int32
        Private B_ORDER_ As Int32
        Private AP_ORDER_ As Int32
        Private BP_ORDER_ As Int32

        Private IMAGEW_ As Int32
        Private IMAGEH_ As Int32

        ''' <summary>
        ''' A and B correct a pixel before deprojection (transformPoint), AP and BP correct after
        ''' projection (reverseTransformPoint); when left Nothing, f returns 0 and no correction is
        ''' applied.
        ''' </summary>
        Private A As Double(,)
        Private B As Double(,)
        Private AP As Double(,)
        Private BP As Double(,)

        ''' <summary>
        ''' Inverse of CD in row order {m11, m12, m21, m22}, used by tan2pix to turn degrees back
        ''' into pixel offsets.
        ''' </summary>
        Private cd_inverse As Double()

        Private containsSIP_ As Boolean
        Private containsTarget_ As Boolean

        ''' <summary>
        ''' Position angles in degrees in [0,360), ordered north, east, south, west.
        ''' </summary>
        Private nesw_ As Double()
        ''' <summary>
        ''' Defaults to the UTC time at construction and keeps that value when DATE-OBS is missing
        ''' or cannot be parsed.
        ''' </summary>
        Private Date_OBS_ As Date = Now.ToUniversalTime()
        Private JulianDate_ As Double
        Private declination_ As Double
        ''' <summary>
        ''' Angles are Atan2 of a pixel offset from CRPIX, in degrees counterclockwise from the +X
        ''' axis.
        ''' </summary>
        Private pa_north_ As Double
        Private pa_east_ As Double
        ''' <summary>
        ''' Pixel scales in arcseconds per pixel for axes 1 and 2.
        ''' </summary>
        Private scales_ As Double()

        ''' <summary>
        ''' Current sky position, RA in hours; overwritten by every XYtoSKY or SKYtoXY call together
        ''' with x_ and y_.
        ''' </summary>
        Private rightascension_ As Double
        Private rotation_ As Double

        ''' <summary>
        ''' Parsed from OBJCTDEC/OBJCTRA by SexagesimalToDouble with no unit conversion, so each
        ''' keeps the unit its first sexagesimal field uses.
        ''' </summary>
        Private targetDec As Double

        Private targetRa As Double
        Private ttype As TransformationTypes

        ''' <summary>
        ''' When false, init skips every WCS field and both conversion methods throw.
        ''' </summary>
        Private valid_ As Boolean

        Private x_ As Double
        Private y_ As Double

        ''' <summary>
        '''  Creates the WCS Object and Reads in the necessary parameters from the FITS Header
        ''' </summary>
        ''' <param name="filename">The FITS File to read the Header</param>
        Public Sub New(ByVal filename As String)
            ' Closing in Finally releases the file even when read or init throws.
            Dim FITS As FITSIO.FITSHeader = New FITSIO.FITSHeader(filename)
            Try
                FITS.read()
                init(FITS)
            Finally
                FITS.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Creates the WCS Object and Reads in the necessary parameters from the FITS Header
        ''' </summary>
        ''' <param name="primaryHDU">FITS Headerdata</param>
        Public Sub New(primaryHDU As FITSIO.FITSHeader)
            ' This overload leaves the header open; the caller keeps ownership of it.
            init(primaryHDU)
        End Sub

        ''' <summary>
        ''' Steps run in a fixed order because the closing probe projections through SKYtoXY need
        ''' valid_, ttype, cd_inverse and the wrapped CRVAL1 all set first.
        ''' </summary>
        Private Sub init(ByVal primaryHDU As FITSHeader)

            ' Target coordinates are read before the WCS check, so they are filled even for
            ' headers without a WCS; a malformed value throws and aborts construction.
            If (primaryHDU.ContainsTarget()) Then
                targetDec = SexagesimalToDouble(primaryHDU.getString("OBJCTDEC"))
                targetRa = SexagesimalToDouble(primaryHDU.getString("OBJCTRA"))
                containsTarget_ = True
            End If

            valid_ = primaryHDU.ContainsWCS()

            If (valid_) Then

                ' Reading CD Matrix
                CD1_1_ = primaryHDU.getDouble("CD1_1")
                CD1_2_ = primaryHDU.getDouble("CD1_2")
                CD2_1_ = primaryHDU.getDouble("CD2_1")
                CD2_2_ = primaryHDU.getDouble("CD2_2")

                CRPIX1_ = primaryHDU.getDouble("CRPIX1")
                CRPIX2_ = primaryHDU.getDouble("CRPIX2")

                CRVAL1_ = primaryHDU.getDouble("CRVAL1")
                CRVAL2_ = primaryHDU.getDouble("CRVAL2")

                CTYPE1_ = primaryHDU.getString("CTYPE1")
                CTYPE2_ = primaryHDU.getString("CTYPE2")

                ' Only the orders are read here; the coefficients are loaded later, and only if
                ' CTYPE1 also contains SIP.
                If (primaryHDU.ContainsSIP()) Then

                    containsSIP_ = True

                    A_ORDER_ = primaryHDU.getInteger("A_ORDER")
                    B_ORDER_ = primaryHDU.getInteger("B_ORDER")
                    AP_ORDER_ = primaryHDU.getInteger("AP_ORDER")
                    BP_ORDER_ = primaryHDU.getInteger("BP_ORDER")

                End If

                If (primaryHDU.Exists("CUNIT1", "CUNIT2")) Then
                    CUNIT1_ = primaryHDU.getString("CUNIT1")
                    CUNIT2_ = primaryHDU.getString("CUNIT2")
                End If

                If (primaryHDU.Exists("DATE-OBS")) Then
                    Try
                        ' CDate parses with the current culture; any failure is swallowed and the
                        ' default time stays.
                        Date_OBS_ = CDate(primaryHDU.getString("DATE-OBS"))

                    Catch ex As Exception

                    End Try
                End If
                ' Computed even without DATE-OBS, in which case it reflects the construction time.
                JulianDate_ = DateToJulianDate(Date_OBS)

                ' A two-axis image takes its size from NAXIS; otherwise IMAGEW/IMAGEH are used if
                ' present, and a missing one stays 0.
                If (primaryHDU.NAXIS.Length = 2) Then
                    IMAGEW_ = primaryHDU.NAXIS(0)
                    IMAGEH_ = primaryHDU.NAXIS(1)
                Else

                    If (primaryHDU.Exists("IMAGEW")) Then
                        IMAGEW_ = primaryHDU.getInteger("IMAGEW")
                    End If

                    If (primaryHDU.Exists("IMAGEH")) Then
                        IMAGEH_ = primaryHDU.getInteger("IMAGEH")
                    End If
                End If

                ' If axis 1 is declination, the CD rows and the CRVAL/CTYPE pairs are exchanged so
                ' that index 1 refers to right ascension in everything below.
                If (CTYPE1.StartsWith("DEC")) Then
                    swap(CD1_1_, CD2_1_)
                    swap(CD1_2_, CD2_2_)

                    swap(CRVAL1_, CRVAL2_)
                    swap(CTYPE1_, CTYPE2_)

                End If

                ' Example: CD1_1 = -0.001, CD2_2 = 0.001, cross terms 0 gives det = -1e-6 and
                ' cd_inverse = {-1000, 0, 0, 1000}; a singular CD (det 0) gives infinite or NaN
                ' entries.
                Dim det As Double = CD1_1 * CD2_2 - CD1_2 * CD2_1
                cd_inverse = New Double() {CD2_2 / det, -CD1_2 / det, -CD2_1 / det, CD1_1 / det}

                ' Chosen by substring of CTYPE1: "RA---TAN-SIP" gives TAN Or SIP, "RA---TAN" gives
                ' TAN, and SIN, LINEAR or unknown otherwise.
                If (CTYPE1.Contains("TAN")) Then

                    If (CTYPE1.Contains("SIP")) Then

                        loadcoeff(primaryHDU, "A", A_ORDER, A)
                        loadcoeff(primaryHDU, "B", B_ORDER, B)
                        loadcoeff(primaryHDU, "AP", AP_ORDER, AP)
                        loadcoeff(primaryHDU, "BP", BP_ORDER, BP)

                        ttype = TransformationTypes.TAN Or
                        TransformationTypes.SIP
                    Else
                        ttype = TransformationTypes.TAN
                    End If

                ElseIf (CTYPE1.Contains("SIN")) Then
                    ttype = TransformationTypes.SIN
                ElseIf (CTYPE1.Contains("LINEAR")) Then
                    ttype = TransformationTypes.LINEAR
                Else
                    ttype = TransformationTypes.unknown
                End If

                ' Wraps CRVAL1 into [0,360): -10 becomes 350 and 370 becomes 10.
                Do Until CRVAL1_ < 360
                    CRVAL1_ -= 360
                Loop
                Do Until CRVAL1_ >= 0
                    CRVAL1_ += 360
                Loop

                x_ = CRPIX1_
                y_ = CRPIX2_

                ' Seeds the current position with the reference point, RA in hours, e.g. CRVAL1
                ' 150 gives 10 h.
                rightascension_ = CRVAL1_ / 15.0
                declination_ = CRVAL2_

                ' Per-axis scale in degrees per pixel as the length of each CD row, e.g. CD1_1 =
                ' -0.0005, CD1_2 = 0 gives 0.0005°, stored below as 1.8 arcsec.
                Dim cdelt1 As Double = Math.Sqrt(CD1_1 * CD1_1 + CD1_2 * CD1_2)
                Dim cdelt2 As Double = Math.Sqrt(CD2_1 * CD2_1 + CD2_2 * CD2_2)
                Dim ra0 As Double = RightAscension
                Dim dec0 As Double = Declination

                ' Projects a point one pixel-scale east (cdelt1 / 15 converts degrees to hours)
                ' and reads its pixel position back; for non-TAN projections this call throws, so
                ' construction of such a header fails here.
                SKYtoXY((ra0 + (cdelt1 / 15)), dec0)

                Dim x As Double = x_
                Dim y As Double = y_

                pa_east_ = Math.Atan2(y - CRPIX2_, x - CRPIX1_) * Deg
                ' Atan2 yields (-180,180]; adding 360 below -90 shifts the range to [-90,270),
                ' e.g. -120 becomes 240.
                If (pa_east_ < -90) Then
                    pa_east_ += 360
                End If

                ' A point one pixel-scale north in declination gives the north position angle the
                ' same way.
                SKYtoXY(ra0, (dec0 + cdelt2))

                Dim x2 As Double = x_
                Dim y2 As Double = y_

                pa_north_ = Math.Atan2(y2 - CRPIX2_, x2 - CRPIX1_) * Deg
                If (pa_north_ < -90) Then
                    pa_north_ += 360
                End If

                ' South and west lie opposite north and east; inCircle below wraps them, e.g. 250
                ' + 180 = 430 becomes 70.
                Dim pa_south As Double = pa_north_ + 180
                Dim pa_west As Double = pa_east_ + 180

                ' Rotation is the north angle minus 90, so north pointing straight along +Y (90°)
                ' gives rotation 0.
                If (pa_north_ < -90) Then
                    rotation_ = 270 + PA_North
                Else
                    rotation_ = (pa_north_ - 90)
                End If

                ' The two probe projections overwrote the current position; restoring it leaves X,
                ' Y, RightAscension and Declination at the reference point.
                x_ = CRPIX1_
                y_ = CRPIX2_

                rightascension_ = ra0
                declination_ = dec0


                pa_east_ = inCircle(pa_east_)
                pa_north_ = inCircle(pa_north_)
                pa_south = inCircle(pa_south)
                pa_west = inCircle(pa_west)

                nesw_ = New Double() {pa_north_, pa_east_, pa_south, pa_west}

                scales_ = New Double() {cdelt1 * 3600, cdelt2 * 3600}

            End If
        End Sub

        ''' <summary>
        ''' VB copies each field into the Object parameter and back out after the call, so this
        ''' works for both the Double and String pairs.
        ''' </summary>
        Private Sub swap(ByRef a As Object, ByRef b As Object)
            Dim c As Object = a
            a = b
            b = c

        End Sub

        ''' <summary>
        ''' Restores only the sky position to the reference value; X and Y keep their last values.
        ''' </summary>
        Public Sub Reset()
            rightascension_ = CRVAL1_ / 15.0
            declination_ = CRVAL2_
        End Sub

        ''' <summary>
        ''' The pixel is stored before the validity checks, so X and Y change even when an exception
        ''' follows; results appear in RightAscension (hours) and Declination (degrees).
        ''' </summary>
        Public Sub XYtoSKY(ByVal x As Double, ByVal y As Double)

            x_ = x
            y_ = y

            If (valid) Then

                If ((ttype And TransformationTypes.TAN) = TransformationTypes.TAN) Then

                    If ((ttype And TransformationTypes.SIP) = TransformationTypes.SIP) Then
                        ' SIP path applies the A/B distortion to the pixel first, then deprojects
                        ' the corrected position.
                        Dim result As Double() = transformPoint(x, y)
                        result = tan2radec(result(0), result(1))

                        rightascension_ = result(0) / 15.0
                        declination_ = result(1)


                    Else

                        Dim result As Double() = tan2radec(x, y)
                        rightascension_ = result(0) / 15.0
                        declination_ = result(1)


                    End If
                Else
                    Throw New Exception(ttype.ToString() & " Projection not supported")
                End If
            Else
                Throw New Exception("WCS is not valid")
            End If
        End Sub

        ''' <summary>
        ''' Input RA is in hours and is multiplied by 15 before projection; the sky position is
        ''' stored before the checks, and the pixel result lands in X and Y.
        ''' </summary>
        Public Sub SKYtoXY(ByVal RightAscension As Double, ByVal Declination As Double)
            rightascension_ = RightAscension
            declination_ = Declination

            If (valid) Then

                If ((ttype And TransformationTypes.TAN) = TransformationTypes.TAN) Then
                    If ((ttype And TransformationTypes.SIP) = TransformationTypes.SIP) Then

                        ' Projects to an ideal pixel first, then applies the AP/BP polynomials to
                        ' reach the distorted pixel.
                        Dim result As Double() = tan2pix(RightAscension * 15, Declination)
                        result = reverseTransformPoint(result(0), result(1))

                        x_ = result(0)
                        y_ = result(1)

                    Else
                        Dim result As Double() = tan2pix(RightAscension * 15, Declination)
                        x_ = result(0)
                        y_ = result(1)
                    End If
                Else
                    Throw New Exception(ttype.ToString() & " Projection not supported")
                End If
            Else
                Throw New Exception("WCS is not valid")
            End If


        End Sub

        ''' <summary>
        ''' The CD, CRVAL and CTYPE properties return values after the declination-first axis swap
        ''' in init.
        ''' </summary>
        Public ReadOnly Property A_ORDER As Int32
            Get
                Return Me.A_ORDER_
            End Get
        End Property

        Public ReadOnly Property B_ORDER As Int32
            Get
                Return Me.B_ORDER_
            End Get
        End Property

        Public ReadOnly Property AP_ORDER As Int32
            Get
                Return Me.AP_ORDER_
            End Get
        End Property


        Public ReadOnly Property BP_ORDER As Int32
            Get
                Return Me.BP_ORDER_
            End Get
        End Property


        Public ReadOnly Property ContainsSIP As Boolean
            Get
                Return containsSIP_
            End Get
        End Property


        ''' <summary>
        ''' Declared without an As clause, so the property is typed Object.
        ''' </summary>
        Public ReadOnly Property ContainsTarget
            Get
                Return containsTarget_
            End Get
        End Property

        Public ReadOnly Property CTYPE1 As String
            Get
                Return Me.CTYPE1_
            End Get
        End Property


        Public ReadOnly Property CTYPE2 As String
            Get
                Return Me.CTYPE2_
            End Get
        End Property


        Public ReadOnly Property CUNIT1 As String
            Get
                Return Me.CUNIT1_
            End Get
        End Property


        Public ReadOnly Property CUNIT2 As String
            Get
                Return Me.CUNIT2_
            End Get
        End Property

        Public ReadOnly Property CD1_1 As Double
            Get
                Return Me.CD1_1_
            End Get
        End Property

        Public ReadOnly Property CD1_2 As Double
            Get
                Return Me.CD1_2_
            End Get
        End Property

        Public ReadOnly Property CD2_1 As Double
            Get
                Return Me.CD2_1_
            End Get
        End Property

        Public ReadOnly Property CD2_2 As Double
            Get
                Return Me.CD2_2_
            End Get
        End Property

        Public ReadOnly Property CRPIX1 As Double
            Get
                Return Me.CRPIX1_
            End Get
        End Property

        Public ReadOnly Property CRPIX2 As Double
            Get
                Return Me.CRPIX2_
            End Get
        End Property

        Public ReadOnly Property CRVAL1 As Double
            Get
                Return Me.CRVAL1_
            End Get
        End Property

        Public ReadOnly Property CRVAL2 As Double
            Get
                Return Me.CRVAL2_
            End Get
        End Property

        Public ReadOnly Property Date_OBS As Date
            Get
                Return Me.Date_OBS_
            End Get
        End Property

        Public ReadOnly Property Declination As Double
            Get
                Return declination_
            End Get
        End Property

        Public ReadOnly Property IMAGEW As Int32
            Get
                Return Me.IMAGEW_
            End Get
        End Property

        Public ReadOnly Property IMAGEH As Int32
            Get
                Return Me.IMAGEH_
            End Get
        End Property

        Public ReadOnly Property JulianDate As Double
            Get
                Return JulianDate_
            End Get
        End Property

        ''' <summary>
        ''' Both arrays stay Nothing when the header has no WCS.
        ''' </summary>
        Public ReadOnly Property Scales As Double()
            Get
                Return scales_
            End Get
        End Property

        Public ReadOnly Property NESW As Double()
            Get
                Return nesw_
            End Get
        End Property

        Public ReadOnly Property PA_East As Double
            Get
                Return pa_east_
            End Get
        End Property

        Public ReadOnly Property PA_North As Double
            Get
                Return pa_north_
            End Get
        End Property

        Public ReadOnly Property RightAscension As Double
            Get
                Return rightascension_
            End Get
        End Property

        Public ReadOnly Property Rotation As Double
            Get
                Return rotation_
            End Get
        End Property

        Public ReadOnly Property TargetDeclination As Double
            Get
                Return targetDec
            End Get
        End Property

        Public ReadOnly Property TargetRightAscension As Double
            Get
                Return targetRa
            End Get
        End Property

        Public ReadOnly Property TransformationType As TransformationTypes
            Get
                Return ttype
            End Get
        End Property

        Public ReadOnly Property valid As Boolean
            Get
                Return valid_
            End Get
        End Property


        Public ReadOnly Property X As Double
            Get
                Return Me.x_
            End Get
        End Property

        Public Property Xincr As Double = 1 / 60.0

        Public ReadOnly Property Y As Double
            Get
                Return Me.y_
            End Get
        End Property

        Public Property Yincr As Double = 1 / 60.0

        ''' <summary>
        ''' Builds an (order+1)x(order+1) array and fills mat(i, j) from keywords such as "A_2_0";
        ''' absent keywords leave 0. Order 2 gives a 3x3 array read from A_0_0 through A_2_2. ByRef
        ''' lets the caller's field receive the new array.
        ''' </summary>
        Private Sub loadcoeff(ByVal pHdu As FITSHeader, ByVal OrderIndex As String, ByVal order As Integer, ByRef mat As Double(,))
            mat = New Double(order, order) {}

            For i = 0 To order
                For j = 0 To order
                    Dim name As String = OrderIndex & "_" & i.ToString() & "_" & j.ToString()

                    If (pHdu.Exists(name)) Then
                        mat(i, j) = pHdu.getDouble(name)
                    End If
                Next
            Next

        End Sub


        ''' <summary>
        ''' Sums coeff(i, j) · u^i · v^j over the whole array, e.g. A_2_0 = 1e-6 with u = 100, v = 0
        ''' contributes 0.01 pixel; Nothing yields 0.
        ''' </summary>
        Private Shared Function f(ByVal u As Double, ByVal v As Double, ByVal coeff As Double(,)) As Double
            Dim result As Double = 0

            If (coeff IsNot Nothing) Then
                For i = 0 To coeff.GetLength(0) - 1
                    For j = 0 To coeff.GetLength(1) - 1

                        result += coeff(i, j) * (u ^ i) * (v ^ j)

                    Next
                Next
            End If

            Return result

        End Function

        ''' <summary>
        ''' Offsets are measured from the reference pixel, e.g. px = 1100 with CRPIX1 = 1000 gives u
        ''' = 100; the polynomial result is added to the original pixel.
        ''' </summary>
        Private Function transformPoint(ByVal px As Double, ByVal py As Double) As Double()

            Dim u As Double = px - CRPIX1
            Dim v As Double = py - CRPIX2

            Return New Double() {px + f(u, v, A), py + f(u, v, B)}

        End Function


        ''' <summary>
        ''' Same shape as transformPoint but with the AP/BP coefficients, used after projection in
        ''' SKYtoXY.
        ''' </summary>
        Private Function reverseTransformPoint(px As Double, py As Double) As Double()

            Dim u As Double = px - CRPIX1
            Dim v As Double = py - CRPIX2

            Return New Double() {px + f(u, v, AP), py + f(u, v, BP)}

        End Function

        ''' <summary>
        ''' Gnomonic forward projection: RA/Dec in degrees are rotated into native angles phi/theta
        ''' about the reference point, turned into intermediate xi/eta in degrees, then mapped to
        ''' pixels through cd_inverse plus CRPIX.
        ''' </summary>
        Private Function tan2pix(ByVal ra As Double, ByVal dec As Double) As Double()
            ra *= Rad
            dec *= Rad

            Dim rac As Double = CRVAL1 * Rad
            Dim decc As Double = CRVAL2 * Rad

            Dim phic As Double = 0
            ' phic is π except when the reference lies exactly at the north pole.
            If (decc <> (Math.PI / 2)) Then
                phic = Math.PI
            End If


            Dim phi As Double = (phic + Math.Atan2(-Math.Cos(dec) * Math.Sin(ra - rac), Math.Sin(dec) * Math.Cos(decc) - Math.Cos(dec) * Math.Sin(decc) * Math.Cos(ra - rac)))


            Dim theta As Double = Math.Asin(Math.Sin(dec) * Math.Sin(decc) + Math.Cos(dec) * Math.Cos(decc) * Math.Cos(ra - rac))

            ' At the reference point theta is π/2, Tan is huge, and xi and eta fall to about 0, so
            ' the pixel equals CRPIX; a point 90° away (theta 0) divides by zero.
            Dim xi As Double = Deg * Math.Sin(phi) / Math.Tan(theta)
            Dim eta As Double = -Deg * Math.Cos(phi) / Math.Tan(theta)

            Dim x As Double = cd_inverse(0) * xi + cd_inverse(1) * eta + CRPIX1
            Dim y As Double = cd_inverse(2) * xi + cd_inverse(3) * eta + CRPIX2

            Return New Double() {x, y}

        End Function

        ''' <summary>
        ''' Inverse of tan2pix: pixel offset through CD to xi/eta in degrees, then radius rho and
        ''' native angles, then a spherical rotation back to RA/Dec in degrees with RA wrapped into
        ''' [0,360).
        ''' </summary>
        Private Function tan2radec(ByVal px As Double, ByVal py As Double) As Double()
            Dim rac As Double = CRVAL1 * Rad
            Dim decc As Double = CRVAL2 * Rad

            Dim xc As Double = CRPIX1
            Dim yc As Double = CRPIX2

            Dim phic As Double = Math.PI
            ' Pole test matching tan2pix, so both directions use the same native longitude of the
            ' reference.
            If decc >= Math.PI / 2 Then
                phic = 0
            End If

            Dim u As Double = px - xc
            Dim v As Double = py - yc

            Dim xi As Double = CD1_1 * u + CD1_2 * v
            Dim eta As Double = CD2_1 * u + CD2_2 * v

            Dim rho As Double = Math.Sqrt(xi * xi + eta * eta)

            Dim phi As Double = Math.Atan2(xi, -eta)
            ' Atan2(180, π·rho) equals atan(1 / rho in radians), the TAN native latitude; rho 0
            ' gives π/2 and returns the reference point exactly.
            Dim theta As Double = Math.Atan2(180, Math.PI * rho)

            Dim ra As Double = rac + Math.Atan2(-Math.Cos(theta) * Math.Sin(phi - phic), (Math.Sin(theta) * Math.Cos(decc) - Math.Cos(theta) * Math.Sin(decc) * Math.Cos(phi - phic)))
            Dim dec As Double = Math.Asin(Math.Sin(theta) * Math.Sin(decc) + Math.Cos(theta) * Math.Cos(decc) * Math.Cos(phi - phic))

            ra *= Deg
            dec *= Deg
            While (ra < 0)
                ra += 360
            End While
            While (ra >= 360)
                ra -= 360
            End While

            Return New Double() {ra, dec}

        End Function

        ''' <summary>
        ''' converts right ascension and declination in sexagesimal notation to a double value
        ''' </summary>
        ''' <param name="sx">string with the sexagesimal expression</param>
        ''' <returns>double value with degrees</returns>
        Friend Shared Function SexagesimalToDouble(ByVal sx As String) As Double

            ' Replaces °, ', " and : with spaces and collapses runs of spaces so every notation
            ' splits into fields the same way.
            Dim sx_ As String = sx
            Dim separator As String() = New String(3) {}
            separator(0) = "°"
            separator(1) = "'"
            separator(2) = """"
            separator(3) = ":"

            For Each c As Char In separator
                sx_ = sx_.Replace(CStr(c), " ")
            Next

            Do
                sx_ = sx_.Replace("  ", " ")
            Loop Until sx_.IndexOf("  ") < 0

            Dim opt As String() = sx_.Trim().Split(" "c)
            Dim h As Integer
            Dim ns As Integer
            Dim s As Double

            ' Exactly three fields are required, parsed with en-US rules so the decimal mark is
            ' "."; any other shape, such as "12 30" or an empty string, throws below.
            If (opt.Length = 3 AndAlso (Int32.TryParse(opt(0), NumberStyles.Number,
            New CultureInfo("en-US"), h) And
            Int32.TryParse(opt(1), NumberStyles.Number,
            New CultureInfo("en-US"), ns) And
            Double.TryParse(opt(2), NumberStyles.Number,
            New CultureInfo("en-US"), s))) Then
                Dim sign As Double = 1.0
                ' Sign comes from the first field's text, since h parses "-00" as 0: "-00:30:00"
                ' gives -0.5. Example: "-12:30:36" gives -(12 + 0.5 + 0.01) = -12.51.
                If opt(0).StartsWith("-") Then
                    sign = -1.0
                End If
                Return sign * (Math.Abs(CDbl(h)) + ns / 60.0 + s / 3600.0)
            Else

                Throw New Exception("Not a valid sexagesimal number: " & sx)
            End If


        End Function

        ''' <summary>
        ''' determines the relationship between a calendar date and the Julian day which is the
        ''' number of days since -4712 january 1 at noon.
        ''' </summary>
        ''' <param name="UTC">Coordinated Universal Time</param>
        Private Function DateToJulianDate(ByVal UTC As Date) As Double
            ' Whole seconds only; fractions of a second are dropped.
            Dim jday As Integer

            Dim year As Integer = UTC.Year
            Dim month As Integer = UTC.Month
            Dim day As Integer = UTC.Day

            Dim hh As Integer = UTC.Hour
            Dim nn As Integer = UTC.Minute
            Dim ss As Double = UTC.Second

            ' Day fraction shifted by -0.5 because Julian days begin at noon, e.g. 18:00 gives
            ' 0.75 - 0.5 = 0.25.
            Dim jtime As Double = ((hh + ((nn + (ss / 60.0)) / 60.0)) / 24.0) - 0.5

            ' Dates before 15 October 1582 use the Julian-calendar formula; later dates use the
            ' Gregorian one below.
            If (year < 1582) Or (year = 1582 And ((month < 10) Or (month = 10 And day < 15))) Then

                jday = CType(367 * year -
                        Int(7 * (Int(year + 5001 + Fix(((month - 9) / 7))) / 4)) _
                        + Int(275 * month / 9) _
                        + day + 1.729777 * (10 ^ 6), Integer)
            Else
                ' Traced for 2000-01-01 12:00: centuryFlag -1, terms 2483334 + 336 - 51 + 1 -
                ' 32075 = 2451545, plus jtime 0 gives JD 2451545.0.
                Dim centuryFlag As Integer = CType(Fix(((month - 14) / 12)), Integer)
                jday = CType(Int(1461 * (year + 4800 + centuryFlag) / 4) _
                        + Int(367 * (month - 2 - 12 * centuryFlag) / 12) _
                        - Int(3 * Int((year + 4900 + centuryFlag) / 100) / 4) + day - 32075, Integer)

            End If

            Return jtime + jday
        End Function

        ''' <summary>
        ''' Wraps any angle into [0,360) by whole turns, e.g. 430 gives 70 and -30 gives 330.
        ''' </summary>
        Private Function inCircle(angle As Double) As Double

            While (angle >= 360)
                angle -= 360
            End While
            While (angle < 0)
                angle += 360
            End While

            Return angle

        End Function

    End Class


End Namespace
