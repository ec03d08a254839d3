Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml

Public Class StarExtractor

    ''' <summary>
    ''' Filter applied to each parsed row. Returning False drops the star from the result.
    ''' </summary>
    Private Delegate Function objectCheck(ByVal s As star) As Boolean
    ''' <summary>
    ''' The number format and description of a star property
    ''' </summary>
    Public Class starPropertyFormat
        Inherits Attribute
        ''' <summary>
        ''' A .NET numeric format string, e.g. "F4" for four decimals and "D" for integers.
        ''' </summary>
        Public ReadOnly Property Description As String
        Public ReadOnly Property NumericFormat As String
        Public Sub New(ByVal numericFormat As String, ByVal description As String)
            Me.Description = description
            Me.NumericFormat = numericFormat
        End Sub
    End Class

    ''' <summary>
    ''' One star's physical properties
    ''' </summary>
    Public Class star
        ''' <summary>
        ''' Field names must equal the extractor's column names plus "_", because getVOObjects looks
        ''' fields up by that name.
        ''' </summary>
        Protected Friend X_IMAGE_ As Double
        Protected Friend Y_IMAGE_ As Double
        Protected Friend FLUX_AUTO_ As Double
        Protected Friend FLUX_RADIUS_ As Double
        Protected Friend FWHM_IMAGE_ As Double
        Protected Friend MAG_AUTO_ As Double
        Protected Friend MAGERR_AUTO_ As Double
        Protected Friend FLAGS_ As Integer

        Protected Friend XMIN_IMAGE_ As Integer
        Protected Friend XMAX_IMAGE_ As Integer
        Protected Friend YMIN_IMAGE_ As Integer
        Protected Friend YMAX_IMAGE_ As Integer
        Protected Friend XPEAK_IMAGE_ As Integer
        Protected Friend YPEAK_IMAGE_ As Integer

        Protected Friend ALPHA_J2000_ As Double
        Protected Friend DELTA_J2000_ As Double

        Private index_ As Integer

        ''' <summary>
        ''' A record number 0...n-1
        ''' </summary>
        ''' <returns>The record number</returns>
        <starPropertyFormat("D", "Record index 0..n-1")>
        Public ReadOnly Property Index As Integer
            Get
                Return index_
            End Get
        End Property

        ''' <summary>
        ''' Object position along x [pixel]
        ''' </summary>
        ''' <returns>the value of X_IMAGE</returns>
        <starPropertyFormat("F4", "Object position along x [pixel]")>
        Public ReadOnly Property X_IMAGE As Double
            Get
                Return X_IMAGE_
            End Get
        End Property

        ''' <summary>
        ''' Object position along y [pixel]
        ''' </summary>
        ''' <returns>the value of Y_IMAGE</returns>
        <starPropertyFormat("F4", "Object position along y [pixel]")>
        Public ReadOnly Property Y_IMAGE As Double
            Get
                Return Y_IMAGE_
            End Get
        End Property

        ''' <summary>
        ''' Flux within a Kron-like elliptical aperture [count]
        ''' </summary>
        ''' <returns>The value of FLUX_AUTO</returns>
        <starPropertyFormat("F4", "Flux within a Kron-like elliptical aperture [count]")>
        Public ReadOnly Property FLUX_AUTO As Double
            Get
                Return FLUX_AUTO_
            End Get
        End Property

        ''' <summary>
        ''' The radius in which the flux is measured
        ''' </summary>
        ''' <returns>The radius at which FLUX_AUTO was measured</returns>
        <starPropertyFormat("F4", "The radius in which the flux is measured")>
        Public ReadOnly Property FLUX_RADIUS As Double
            Get
                Return FLUX_RADIUS_
            End Get
        End Property

        ''' <summary>
        ''' The magnitude based on MAG_ZEROPOINT (see sextract.sex file)
        ''' </summary>
        ''' <returns>The magnitude</returns>
        <starPropertyFormat("F4", "The magnitude based on MAG_ZEROPOINT (see sextract.sex file)")>
        Public ReadOnly Property MAG_AUTO As Double
            Get
                Return MAG_AUTO_
            End Get
        End Property

        ''' <summary>
        ''' Magnitude error
        ''' </summary>
        ''' <returns>The error in the magnitude</returns>
        <starPropertyFormat("F4", "Magnitude error")>
        Public ReadOnly Property MAGERR_AUTO As Double
            Get
                Return MAGERR_AUTO_
            End Get
        End Property

        ''' <summary>
        ''' Right ascension of barycenter (J2000) [deg]
        ''' </summary>
        ''' <returns>The RA in degrees</returns>
        <starPropertyFormat("F7", "Right ascension of barycenter (J2000) [deg]")>
        Public ReadOnly Property ALPHA_J2000 As Double
            Get
                Return ALPHA_J2000_
            End Get
        End Property

        ''' <summary>
        ''' Declination of barycenter (J2000) [deg]
        ''' </summary>
        ''' <returns>The DEC in degrees</returns>
        <starPropertyFormat("F7", "Declination of barycenter (J2000) [deg]")>
        Public ReadOnly Property DELTA_J2000 As Double
            Get
                Return DELTA_J2000_
            End Get
        End Property

        ''' <summary>
        ''' FWHM assuming a gaussian core [pixel]
        ''' </summary>
        ''' <returns>The object's FWHM</returns>
        <starPropertyFormat("F4", "FWHM assuming a gaussian core [pixel]")>
        Public ReadOnly Property FWHM_IMAGE As Double
            Get
                Return FWHM_IMAGE_
            End Get
        End Property

        ''' <summary>
        ''' Object type flags, see SExtractor for description
        ''' </summary>
        ''' <returns>The star type flag value</returns>
        <starPropertyFormat("D", "Object type flags, see SExtractor for description")>
        Public ReadOnly Property FLAGS As Integer
            Get
                Return FLAGS_
            End Get
        End Property

        ''' <summary>
        ''' Lower X coordinate of the star box
        ''' </summary>
        ''' <returns>The starting X value for the star box</returns>
        <starPropertyFormat("D", "Lower X coordinate of the star box")>
        Public ReadOnly Property XMIN_IMAGE As Integer
            Get
                Return XMIN_IMAGE_
            End Get
        End Property

        ''' <summary>
        ''' Upper X coordinate of the star box
        ''' </summary>
        ''' <returns>The ending X value for the star box</returns>
        <starPropertyFormat("D", "Upper X coordinate of the star box")>
        Public ReadOnly Property XMAX_IMAGE As Integer
            Get
                Return XMAX_IMAGE_
            End Get
        End Property

        ''' <summary>
        ''' Lower Y coordinate of the star box
        ''' </summary>
        ''' <returns>The starting Y value for the star box</returns>
        <starPropertyFormat("D", "Lower Y coordinate of the star box")>
        Public ReadOnly Property YMIN_IMAGE As Integer
            Get
                Return YMIN_IMAGE_
            End Get
        End Property

        ''' <summary>
        ''' Upper Y coordinate of the star box
        ''' </summary>
        ''' <returns>The ending Y value for the star box</returns>
        <starPropertyFormat("D", "Upper Y coordinate of the star box")>
        Public ReadOnly Property YMAX_IMAGE As Integer
            Get
                Return YMAX_IMAGE_
            End Get
        End Property

        ''' <summary>
        ''' X coordinate of the star peak value
        ''' </summary>
        ''' <returns>The star peak X coordinate</returns>
        <starPropertyFormat("D", "X coordinate of the star peak value")>
        Public ReadOnly Property XPEAK_IMAGE As Integer
            Get
                Return XPEAK_IMAGE_
            End Get
        End Property

        ''' <summary>
        ''' Y coordinate of the star peak value
        ''' </summary>
        ''' <returns>The star peak Y coordinate</returns>
        <starPropertyFormat("D", "Y coordinate of the star peak value")>
        Public ReadOnly Property YPEAK_IMAGE As Integer
            Get
                Return YPEAK_IMAGE_
            End Get
        End Property

        ''' <summary>
        ''' Converts the raw flux value to a magnitude
        ''' </summary>
        ''' <param name="offset">The magnitude offset to be applied</param>
        ''' <returns>The magnitude (raw)</returns>
        Public Function mag(ByVal offset As Double) As Double
            ' MAG_AUTO already includes MAG_ZEROPOINT. The offset shifts it further: 12.3 with an
            ' offset of -0.5 gives 11.8.
            Return MAG_AUTO_ + offset
        End Function

        ''' <summary>
        ''' The default constructor
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Applied once per parsed row. A second call would shift the pixel coordinates by another
        ''' pixel.
        ''' </summary>
        Protected Friend Sub adjustOffsets()
            X_IMAGE_ -= 1
            Y_IMAGE_ -= 1
            XMIN_IMAGE_ -= 1
            XMAX_IMAGE_ -= 1
            YMIN_IMAGE_ -= 1
            YMAX_IMAGE_ -= 1
            XPEAK_IMAGE_ -= 1
            YPEAK_IMAGE_ -= 1
        End Sub

        ''' <summary>
        ''' Returns a List of strings containing the property names of star, except Index
        ''' </summary>
        ''' <returns>The list of names</returns>
        Public Shared Function getParmList() As List(Of String)
            Dim outList As New List(Of String)
            For Each prop As PropertyInfo In GetType(star).GetProperties()
                ' Every public property except Index becomes a requested output column. A new
                ' property needs a field with the matching "_" name.
                If prop.Name <> "Index" Then outList.Add(prop.Name)
            Next
            Return outList
        End Function

        ''' <summary>
        ''' Assigns non-default values to this star's coordinates
        ''' </summary>
        ''' <param name="ra">The right ascension</param>
        ''' <param name="dec">The declination</param>
        ''' <remarks>Similar to setFlux and not intended to be called by the programmer</remarks>
        Public Sub setCoordinates(ByVal ra As Double, ByVal dec As Double)
            ALPHA_J2000_ = ra
            DELTA_J2000_ = dec
        End Sub

        ''' <summary>
        ''' Assigns a non-default value to this star's flux
        ''' </summary>
        ''' <param name="flux">The star's flux</param>
        ''' <remarks>Similarly to setCoordinates and not intended to be called by the programmer</remarks>
        Public Sub setFlux(ByVal flux As Double)
            FLUX_AUTO_ = flux
        End Sub

        ''' <summary>
        ''' Sets the index of this star. There is no verification check that the index is unique.
        ''' </summary>
        ''' <param name="index">The index value to be assigned.</param>
        Public Sub setIndex(ByVal index As Integer)
            index_ = index
        End Sub
    End Class

    ''' <summary>
    ''' A comparer to be used for sorting the list of stars descending by flux value
    ''' </summary>
    Friend Class starFluxComparer
        Implements Generic.IComparer(Of star)

        ''' <summary>
        ''' Higher FLUX_AUTO sorts first, so after sorting, index 0 is the brightest object.
        ''' </summary>
        Public Function Compare(x As star, y As star) As Integer Implements IComparer(Of star).Compare
            Dim outVal As Integer
            If x.FLUX_AUTO > y.FLUX_AUTO Then
                outVal = -1
            ElseIf x.FLUX_AUTO = y.FLUX_AUTO Then
                outVal = 0
            Else
                outVal = 1
            End If
            Return outVal
        End Function
    End Class

    Private extractorJobID_ As String
    Private tempDir As String
    Private valid_ As Boolean
    Private errText_ As String
    Private filename_ As String

    Private parmList As List(Of String)
    Private parmsChanged As Boolean

    Private starCollection_ As New List(Of star)
    Private selectedStars_ As New List(Of star)
    Private usedStars_ As New List(Of star)
    Private voTable_ As String

    ' accessible properties used by sextract.sex
    Private DETECT_MINAREA_ As Double = 5
    Private DETECT_THRESH_ As Double = 1.5
    Private ANALYSIS_THRESH_ As Double = 1.5
    Private ConvolutionFilter_ As Integer = 5
    Private FILTER_ As Boolean = True
    Private FILTER_THRESH_ As Double = 3
    Private PHOT_APERTURES_ As Double = 5
    Private PHOT_AUTOPARAMS_ As Double() = {2.5, 3.5}
    Private SATUR_LEVEL_ As Double = 62000
    Private MAG_ZEROPOINT_ As Double = 25.0
    Private SEEING_FWHM_ As Double = 1.2

    Public ReadOnly Property AvgFluxArea As Double
        Get
            Return avgFluxArea_
        End Get
    End Property
    Private avgFluxArea_ As Double

    ''' <summary>
    ''' Returns the empty string if no error was detected in the last operation including object creation, null if no error was detected
    ''' </summary>
    ''' <returns>The error message</returns>
    Public ReadOnly Property errText As String
        Get
            Return errText_
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the image file
    ''' </summary>
    ''' <returns>The complete filename including path</returns>
    Public ReadOnly Property Filename As String
        Get
            Return filename_
        End Get
    End Property

    ''' <summary>
    ''' Returns whether or not an image extraction error occurred during the last operation
    ''' </summary>
    ''' <returns>True or False</returns>
    Public ReadOnly Property ExtractionError As Boolean
        Get
            Return Not String.IsNullOrEmpty(errText_)
        End Get
    End Property

    ''' <summary>
    ''' Returns the current list of selected stars
    ''' </summary>
    ''' <returns>The selected starts, presumably sorted by FWHM_IMAGE</returns>
    Public ReadOnly Property SelectedStars As List(Of star)
        Get
            Return selectedStars_
        End Get
    End Property

    ''' <summary>
    ''' Returns the list of stars determined from the last image extraction operation or a newly created empty list of stars if no star extraction has yet occurred or an exception occurred in the last operation
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property StarCollection As List(Of star)
        Get
            Return starCollection_
        End Get
    End Property

    ''' <summary>
    ''' Returns the list of stars determined by the averaging algorithm to use for centroiding
    ''' </summary>
    ''' <returns>The list of stars to be used for centroiding</returns>
    Public ReadOnly Property UsedStars As List(Of star)
        Get
            Return usedStars_
        End Get
    End Property

    ''' <summary>
    ''' Returns whether or not the StarExtractor object is valid
    ''' </summary>
    ''' <returns>True or False</returns>
    Public ReadOnly Property valid As Boolean
        Get
            Return valid_
        End Get
    End Property

    ''' <summary>
    ''' Returns the VOTable as a string
    ''' </summary>
    ''' <returns>The votable converted to a long string with CR LF line endings separating the rows</returns>
    Public ReadOnly Property VOTable As String
        Get
            Return voTable_
        End Get
    End Property

    ''' <summary>
    ''' Min # of pixels above threshold (SEx DETECT_MINAREA)
    ''' (5)
    ''' </summary>
    ''' <returns>Integer value > 0</returns>
    Public Property DETECT_MINAREA As Double
        Get
            Return DETECT_MINAREA_
        End Get
        Set(value As Double)
            ' Or keeps the flag set once any property has changed, until setParms writes the .sex
            ' file.
            parmsChanged = parmsChanged Or (DETECT_MINAREA_ <> value)
            DETECT_MINAREA_ = value
        End Set
    End Property

    ''' <summary>
    ''' <para>Detection threshold</para>
    ''' <para>(1.5) (> 0)</para>
    ''' <para>&lt; 0: absolute (in ADUs)</para>
    ''' <para>> 0: relative (in sigmas)</para>
    ''' <para>If &lt; 0.01, set to 0.01</para>
    ''' </summary>
    ''' <returns>Double value</returns>
    Public Property DETECT_THRESH As Double
        Get
            Return DETECT_THRESH_
        End Get
        Set(value As Double)
            parmsChanged = parmsChanged Or (DETECT_THRESH_ <> value)
            DETECT_THRESH_ = value
        End Set
    End Property

    ''' <summary>
    ''' <para> Analysis threshold</para>
    ''' <para> (1.5) > 0</para>
    ''' <para> &lt; 0 : absolute (in ADUs)</para>
    ''' <para>> 0 : relative (in sigmas)</para>
    ''' <para>If &lt; 0.01, set to 0.01</para>
    ''' </summary>
    ''' <returns>Double value</returns>
    Public Property ANALYSIS_THRESH As Double
        Get
            Return ANALYSIS_THRESH_
        End Get
        Set(value As Double)
            parmsChanged = parmsChanged Or (ANALYSIS_THRESH_ <> value)
            ANALYSIS_THRESH_ = value
        End Set
    End Property

    ''' <summary>
    ''' Convolution Filter Dimension (5)
    ''' </summary>
    ''' <returns>Integer value dimension. (3) or (5)</returns>
    Public Property ConvolutionFilter As Integer
        Get
            Return ConvolutionFilter_
        End Get
        Set(value As Integer)
            parmsChanged = parmsChanged Or (ConvolutionFilter_ <> value)
            ConvolutionFilter_ = value
        End Set
    End Property

    ''' <summary>
    ''' <para>Apply filter for detection (Y or N)?</para>
    ''' <para>(Y)</para>
    ''' </summary>
    ''' <returns>boolean value True or False</returns>
    Public Property FILTER As Boolean
        Get
            Return FILTER_
        End Get
        Set(value As Boolean)
            parmsChanged = parmsChanged Or (FILTER_ <> value)
            FILTER_ = value
        End Set
    End Property

    ''' <summary>
    ''' Threshold for relative error on flux filtering
    ''' </summary>
    ''' <returns>decimal value</returns>
    Public Property FILTER_THRESH As Double
        Get
            Return FILTER_THRESH_
        End Get
        Set(value As Double)
            parmsChanged = parmsChanged Or (FILTER_THRESH_ <> value)
            FILTER_THRESH_ = value
        End Set
    End Property

    ''' <summary>
    ''' <para>MAG_APER aperture diameter(s) in pixels</para>
    ''' <para>(5)</para>
    ''' </summary>
    ''' <returns>decimal value</returns>
    Public Property PHOT_APERTURES As Double
        Get
            Return PHOT_APERTURES_
        End Get
        Set(value As Double)
            parmsChanged = parmsChanged Or (PHOT_APERTURES_ <> value)
            PHOT_APERTURES_ = value
        End Set
    End Property

    ''' <summary>
    ''' MAG_AUTO parameters|minimum croft (2.5, 3.5)
    ''' </summary>
    ''' <returns>An array of two double values</returns>
    Public Property PHOT_AUTOPARAMS As Double()
        Get
            Return PHOT_AUTOPARAMS_
        End Get
        Set(value As Double())
            ' Only elements 0 and 1 are compared and written, so value must hold at least two
            ' elements.
            parmsChanged = parmsChanged Or (PHOT_AUTOPARAMS_(0) <> value(0)) Or (PHOT_AUTOPARAMS_(1) <> value(1))
            PHOT_AUTOPARAMS_ = value
        End Set
    End Property

    ''' <summary>
    ''' Level (in ADUs) at which arises saturation (62000.)
    ''' </summary>
    ''' <returns>Double</returns>
    Public Property SATUR_LEVEL As Double
        Get
            Return SATUR_LEVEL_
        End Get
        Set(value As Double)
            parmsChanged = parmsChanged Or (SATUR_LEVEL_ <> value)
            SATUR_LEVEL_ = value
        End Set
    End Property

    ''' <summary>
    ''' Default Magnitude Zero Point value
    ''' </summary>
    ''' <returns>Double</returns>
    Public Property MAG_ZEROPOINT As Double
        Get
            Return MAG_ZEROPOINT_
        End Get
        Set(value As Double)
            parmsChanged = parmsChanged Or (MAG_ZEROPOINT_ <> value)
            MAG_ZEROPOINT_ = value
        End Set
    End Property

    ''' <summary>
    ''' <para>Stellar FWHM in arcseconds (SEEING_FWHM)</para>
    ''' <para>1.2</para>
    ''' </summary>
    ''' <returns>Double</returns>
    Public Property SEEING_FWHM As Double
        Get
            Return SEEING_FWHM_
        End Get
        Set(value As Double)
            parmsChanged = parmsChanged Or (SEEING_FWHM_ <> value)
            SEEING_FWHM_ = value
        End Set
    End Property

    ''' <summary>
    ''' Creates and returns a StarExtractor object
    ''' </summary>
    ''' <param name="extractorJobID">A file name containing only valid filename characters to be appended to the temporary path with the extension ".sex", ".prm", ".cnv" and ".nnw" by this object to identify the various aspects of this star extraction process.</param>
    Public Sub New(Optional ByVal extractorJobID As String = "extract")
        ' Generated files get this timestamp, and any file whose write time differs is rewritten,
        ' so a newly built assembly refreshes stale copies in the temp folder.
        Dim assemblyTimeStamp As DateTime = File.GetLastWriteTime(System.Reflection.Assembly.GetExecutingAssembly.Location)
        extractorJobID_ = extractorJobID
        parmList = star.getParmList()
        ' GetTempPath ends with a separator, so names can be appended directly.
        tempDir = Path.GetTempPath() ' current system path variable TMP
        updateFile(tempDir & extractorJobID_ & ".nnw", "extract.nnw", assemblyTimeStamp)

        Dim sextractParmFilename As String = tempDir & extractorJobID_ & ".prm"
        Dim writeParmFile As Boolean = False
        Dim sextractParmFile As FileInfo
        If Not IO.File.Exists(sextractParmFilename) Then
            writeParmFile = True
        Else
            sextractParmFile = New FileInfo(sextractParmFilename)
            writeParmFile = sextractParmFile.LastWriteTime <> assemblyTimeStamp
        End If
        If writeParmFile Then
            Using writer As New StreamWriter(sextractParmFilename, False)
                writer.WriteLine("# Date " & DateAndTime.Now.ToString)
                ' One property name per line makes the extractor output exactly these columns. The
                ' names must match star field names minus "_" or getVOObjects cannot map them.
                For Each parm As String In parmList
                    writer.WriteLine(parm)
                Next
            End Using
            File.SetLastWriteTime(sextractParmFilename, assemblyTimeStamp)
        End If
        valid_ = String.IsNullOrEmpty(errText_)
        ' Forces the first setParms call to write the .sex file even though no property was set.
        parmsChanged = True
        setParms()
    End Sub

    ''' <summary>
    ''' Prepare the extraction for the filename and determines whether or not it is valid to proceed
    ''' </summary>
    ''' <param name="filename">The full path filename of the image</param>
    Private Sub scan(ByVal filename As String)
        filename_ = filename
        ' When no property changed, setParms resets valid_ to True, so a failure in an earlier
        ' scan does not block this one.
        setParms()
        If valid_ Then
            errText_ = ""
            selectedStars_.Clear()

            Try
                Dim psi As New ProcessStartInfo()
                psi.UseShellExecute = False
                psi.RedirectStandardError = True
                psi.RedirectStandardOutput = True
                psi.CreateNoWindow = True
                ' Only the command-line copy is altered; filename_ keeps the path as given.
                filename = filename.Replace(" ", "|")
                ' "-c" names the config file relative to the working directory. The .sex file and
                ' the .prm, .cnv and .nnw names inside it are all resolved in tempDir.
                psi.Arguments = """" & filename & """ -c " & extractorJobID_ & ".sex"

                Dim exepath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                exepath = Path.GetDirectoryName(exepath)
                ' Makes sure the directory ends with a separator before the executable name is
                ' appended.
                If Not exepath.EndsWith("\") Then exepath &= "\"
                psi.FileName = exepath & "Sextractor.exe"
                ' The extractor must sit next to this assembly. Otherwise the scan stops with
                ' valid_ False and an error message.
                If Not File.Exists(psi.FileName) Then
                    errText_ = Path.GetFileName(psi.FileName) & " not found"
                    valid_ = False
                    Exit Sub
                End If

                ' Must be tempDir, because every file the extractor reads is named without a path.
                psi.WorkingDirectory = tempDir
                Using p As Process = Process.Start(psi)
                    Dim op As StreamReader = p.StandardOutput
                    ' CATALOG_NAME STDOUT sends the whole VOTable to standard output, so this
                    ' string is the catalog.
                    voTable_ = op.ReadToEnd
                    ' Any standard error text makes ExtractionError true, even when the exit code
                    ' is 0.
                    errText_ = p.StandardError.ReadToEnd
                    p.WaitForExit()
                    ' Only a zero exit code leaves the extractor valid for parsing.
                    valid_ = (p.ExitCode = 0)
                End Using

            Catch ex As Exception
                errText_ = ex.Message
                valid_ = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' returns true if a star's FLAGs == 0 and MAG_AUTO < 99
    ''' </summary>
    ''' <param name="s">The star to check</param>
    ''' <returns>True or False</returns>
    Private Function starCheck(ByVal s As star) As Boolean
        ' SExtractor reports a magnitude of 99 when it could not measure one. Such objects and any
        ' flagged object are dropped.
        Return s.FLAGS = 0 And s.MAG_AUTO < 99
    End Function

    ''' <summary>
    ''' Extracts objects from the fits file indicated by filename
    ''' </summary>
    ''' <param name="filename">The full path of fits file to be examined</param>
    ''' <returns>The list of objects in the StarCollection property or an empty list if errors occured or the StarCollection property will also provide the same list</returns>
    Public Function getObjects(ByVal filename As String) As List(Of star)
        scan(filename)
        ' On failure a new empty list is returned and starCollection_ keeps its previous content.
        If Not valid_ Then
            voTable_ = ""
            Return New List(Of star)
        End If
        ' Nothing as the filter keeps every detected object, flagged ones included.
        starCollection_ = getVOObjects(voTable_, Nothing)
        starCollection_.Sort(New starFluxComparer)
        ' Indexes are assigned after sorting, so Index follows brightness order, with 0 the
        ' brightest.
        For i As Integer = 0 To starCollection_.Count - 1
            starCollection_(i).setIndex(i)
        Next
        Return starCollection_
    End Function

    ''' <summary>
    ''' Extracts stars from the fits file indicated by filename
    ''' </summary>
    ''' <param name="filename">The full path of the fits file to be examined</param>
    ''' <returns>THe list of stars in the StarCollection property or an empty list if errors occurred or the StarCollection property will also provide the same list</returns>
    Public Function getStars(ByVal filename As String) As List(Of star)
        scan(filename)
        If Not valid_ Then
            voTable_ = ""
            Return New List(Of star)
        End If
        ' starCheck is applied while parsing, before sorting and indexing, so rejected objects get
        ' no index.
        starCollection_ = getVOObjects(voTable_, AddressOf starCheck)
        starCollection_.Sort(New starFluxComparer)
        For i As Integer = 0 To starCollection_.Count - 1
            starCollection_(i).setIndex(i)
        Next
        Return starCollection_
    End Function

    ''' <summary>
    ''' Converts the votable into a list of object identified by the VOTable format
    ''' </summary>
    ''' <param name="votable">The VOTable Structure</param>
    ''' <param name="checkOK">If present, the function returns a function that returns True or False if the star object is to be retained or not, to be identicaL in function to <code>starCheck</code></param>
    ''' <returns>The list of objects identified by the supplied VOTable</returns>
    Private Function getVOObjects(ByVal votable As String, ByVal checkOK As objectCheck) As List(Of star)
        Dim fldList As New List(Of FieldInfo)
        Dim outList As New List(Of star)
        Dim s As star = Nothing
        Dim ix As Integer = 0
        ' The rows come from voTable_, the text captured from the extractor's standard output.
        Using str As New StringReader(voTable_)
            Using xr As XmlReader = XmlReader.Create(str)
                While Not xr.EOF
                    xr.Read()
                    Select Case xr.NodeType
                        Case XmlNodeType.Element
                            If xr.Name = "TABLEDATA" Then
                                While Not xr.EOF
                                    xr.Read()
                                    Select Case xr.NodeType
                                        Case XmlNodeType.Element
                                            If xr.Name = "TR" Then
                                                s = New star
                                                ' Starts at -1 so the first TD of the row raises it
                                                ' to column 0.
                                                ix = -1
                                            ElseIf xr.Name = "TD" Then
                                                ix += 1
                                            End If
                                        Case XmlNodeType.EndElement
                                            If xr.Name = "TR" Then
                                                ' SExtractor counts pixels from 1. Every pixel
                                                ' coordinate is shifted to 0-based before the filter
                                                ' sees the star.
                                                s.adjustOffsets()
                                                If checkOK IsNot Nothing Then
                                                    If checkOK(s) Then outList.Add(s)
                                                Else
                                                    outList.Add(s)
                                                End If

                                            ElseIf xr.Name = "TABLEDATA" Then
                                                Exit While
                                            End If
                                        Case XmlNodeType.Text
                                            ' ix is the column of the current TD, so the field
                                            ' list order decides which star field receives this
                                            ' cell's text.
                                            Dim fld As FieldInfo = fldList.Item(ix)
                                            Dim val As Object
                                            If fld.FieldType Is GetType(Double) Then
                                                ' Invariant culture makes "1.5" parse the same
                                                ' whatever the machine's decimal separator is.
                                                val = Convert.ToDouble(xr.Value, Globalization.CultureInfo.InvariantCulture)
                                            ElseIf fld.FieldType Is GetType(Integer) Then
                                                val = CInt(xr.Value)
                                            Else
                                                val = xr.Value
                                            End If
                                            fld.SetValue(s, val)
                                    End Select
                                End While
                            End If
                            If xr.Name = "FIELD" Then
                                If xr.AttributeCount > 0 Then
                                    Dim parmName As String = xr.GetAttribute("name")
                                    ' Each FIELD names one output column and is mapped to the star
                                    ' field of the same name plus "_", so fldList position equals
                                    ' column position. FIELD elements precede TABLEDATA, so the
                                    ' list is complete before any row is read.
                                    Dim fldInfo As FieldInfo = GetType(star).GetField(parmName & "_", BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic)
                                    fldList.Add(fldInfo)
                                End If
                            End If
                        Case XmlNodeType.EndElement
                            ' Reading stops at the end of the first TABLE, so only one table is
                            ' ever parsed.
                            If xr.Name = "TABLE" Then Exit While
                        Case XmlNodeType.Text
                    End Select
                End While
            End Using
        End Using
        Return outList
    End Function

    Private Sub updateFile(ByVal filename As String, ByVal defaultFilename As String, ByVal timestamp As DateTime)
        If Not File.Exists(filename) Then
            writeFile(filename, defaultFilename, timestamp)
            Return
        Else
            Dim fi As New FileInfo(filename)
            If fi.LastWriteTime <> timestamp Then
                writeFile(filename, defaultFilename, timestamp)
            End If
        End If
    End Sub

    Private Sub writeFile(ByVal filename As String, ByVal defaultFilename As String, ByVal timestamp As DateTime)
        ' The resource is found by file name only, so the path part of defaultFilename is ignored.
        Dim outBuffer As Byte() = GetResourceBuffer(Path.GetFileName(defaultFilename))
        ' Nothing is written and the timestamp is not set, so updateFile tries again on the next
        ' construction.
        If outBuffer Is Nothing Then Return ' SNH!
        Using outStream As New FileStream(filename, IO.FileMode.Create)
            outStream.Write(outBuffer, 0, outBuffer.Length)
        End Using
        File.SetLastWriteTime(filename, timestamp)
    End Sub

    Private Function GetResourceBuffer(ByVal filename As String) As Byte()
        Dim ary() As String = Assembly.GetCallingAssembly().GetManifestResourceNames
        For Each rcsName As String In ary
            ' Case-insensitive substring match. The first resource whose name contains filename is
            ' used.
            If InStr(rcsName, filename, CompareMethod.Text) Then
                Dim str As Stream = Assembly.GetCallingAssembly().GetManifestResourceStream(rcsName)
                ' The buffer is sized to the full resource length.
                Dim buf(str.Length - 1) As Byte
                str.Read(buf, 0, buf.Length)
                str.Close()
                Return buf
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Extract starts from the StarCollection property into the SelectedStars collection if they have no flag and a positive FWHM
    ''' </summary>
    Public Sub SelectStars()
        selectedStars_ = New List(Of star)
        For Each s In starCollection_
            ' Zero flags and a positive FWHM are required. Objects without a measured FWHM would
            ' otherwise distort the statistics.
            If s.FLAGS = 0 And s.FWHM_IMAGE > 0 Then
                selectedStars_.Add(s)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Extract starts from the StarCollection property into the SelectedStars collection if they have no flag and a positive FWHM, only adding up to maxCount stars
    ''' </summary>
    ''' <param name="maxCount"></param>
    Public Sub SelectStars(ByVal maxCount As Integer)
        selectedStars_ = New List(Of star)
        For Each s In starCollection_
            If s.FLAGS = 0 And s.FWHM_IMAGE > 0 Then
                selectedStars_.Add(s)
                ' Stars are taken in starCollection_ order, which is brightest first, so this
                ' keeps the brightest maxCount. A maxCount of 0 or less never matches and so sets
                ' no limit.
                If selectedStars_.Count = maxCount Then Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' <para>Returns the FWHM of the object</para>
    ''' <para>Also sets the AvgFluxArea property to the average area of the selected stars out to the flux radius in pixels</para>
    ''' </summary>
    ''' <returns>The FWHM value in pixels</returns>
    Public Function getFWHM() As Double
        If StarCollection.Count = 0 Then Return 0
        ' An existing selection, for example one limited by SelectStars(maxCount), is reused
        ' rather than rebuilt.
        If selectedStars_.Count = 0 Then SelectStars()
        If selectedStars_.Count = 0 Then Return 0

        ' Create a local list of selected stars and sort using an iterative techniqe by median +/- 1.5 "sigmas"
        usedStars_.Clear()
        For Each s In selectedStars_
            usedStars_.Add(s)
        Next
        ' One star needs no statistics; its own FWHM is returned.
        If usedStars_.Count = 1 Then
            ' For a single star, AvgFluxArea is π·FLUX_RADIUS², as for many. A radius of 2 gives
            ' about 12.57 pixels².
            avgFluxArea_ = usedStars_(0).FLUX_RADIUS ^ 2 * Math.PI
            Return usedStars_(0).FWHM_IMAGE
        End If

        Dim mean As Double
        Dim median As Double
        Dim sigma As Double

        avgFluxArea_ = 0
        Dim ix As Integer = 0
        Dim cntr As Integer = 0
        ' Each pass drops stars whose FWHM is more than 1.5σ from the median and repeats until a
        ' pass removes none or one star is left. With FWHMs 2.0, 2.1, 2.2 and 6.0 the median is
        ' 2.15 and σ≈1.95, so 6.0 (3.85 away, more than 2.93) goes. The next pass has median 2.1
        ' and σ 0.1 and keeps all three, so 2.1 is returned.
        Do
            cntr = usedStars_.Count
            fwhmStats(usedStars_, mean, median, sigma)
            ' fwhmStats divides by Count - 1, so the loop stops before acting on statistics from a
            ' single star.
            If usedStars_.Count <= 1 Then Exit Do
            ix = 0
            ' The index advances only when nothing was removed, because RemoveAt shifts the next
            ' star into the current slot.
            Do
                If Math.Abs(usedStars_(ix).FWHM_IMAGE - median) > 1.5 * sigma Then
                    usedStars_.RemoveAt(ix)
                Else
                    ix += 1
                End If
            Loop Until ix >= usedStars_.Count
        Loop Until usedStars_.Count = 1 Or usedStars_.Count = cntr
        ' AvgFluxArea is the mean of π·FLUX_RADIUS² over the stars kept. Radii 2 and 3 give (12.57
        ' + 28.27) / 2 ≈ 20.42 pixels².
        For Each s In usedStars_
            avgFluxArea_ += s.FLUX_RADIUS ^ 2 * Math.PI
        Next
        avgFluxArea_ /= usedStars_.Count
        Return median
    End Function

    ''' <summary>
    ''' In-place computation of mean, median and stdDev of the supplied star list
    ''' </summary>
    ''' <param name="list">List of stars to use</param>
    ''' <param name="mean">variable to hold the computed mean</param>
    ''' <param name="median">variable to hold the computed median</param>
    ''' <param name="stdDev">variable to hold the computed standard deviation</param>
    Private Sub fwhmStats(ByVal list As List(Of star), ByRef mean As Double, ByRef median As Double, ByRef stdDev As Double)
        ' Fills a copy of the FWHM values and sorts it, so the order of the star list itself is
        ' unchanged.
        Dim ary(list.Count - 1) As Double
        Dim sum As Double
        For i As Integer = 0 To list.Count - 1
            ary(i) = list(i).FWHM_IMAGE
        Next
        sum = ary.Sum
        Array.Sort(ary) ' sort ascending
        mean = sum / list.Count
        sum = 0.0
        For i As Integer = 0 To list.Count - 1
            sum += (ary(i) - mean) ^ 2
        Next
        ' Sample standard deviation with n - 1. For 2.0, 2.1 and 2.2 the squared deviations sum to
        ' 0.02, and 0.02 / 2 = 0.01 gives σ = 0.1.
        stdDev = sum / (list.Count - 1) ' corrected
        stdDev = Math.Sqrt(stdDev)

        ' With an even count the two middle values are averaged. For sorted 2.0, 2.1, 2.2 and 6.0
        ' that is (2.1 + 2.2) / 2 = 2.15.
        If ary.Count Mod 2 = 0 Then
            Dim upperIndex As Integer = ary.Count / 2
            Dim lowerIndex As Integer = upperIndex - 1
            median = (ary(upperIndex) + ary(lowerIndex)) * 0.5
        Else
            median = ary(ary.Count \ 2)
        End If
    End Sub

    ''' <summary>
    ''' Assures that the paraneters parmsChanged that may be the user property settings are reflected in the SEx Param file for the next extraction run
    ''' </summary>
    Private Sub setParms()
        ' Skips rewriting the .sex file. valid_ is still reset to True, which re-enables scanning
        ' after a previous failure.
        If Not parmsChanged Then
            valid_ = True
            Return
        End If
        Dim sb As New StringBuilder

        sb.AppendLine("# " & Assembly.GetAssembly(Me.GetType).FullName)
        sb.AppendLine("CATALOG_NAME    STDOUT")
        ' The VOTable format is what getVOObjects parses. A different catalog type would yield no
        ' rows.
        sb.AppendLine("CATALOG_TYPE    ASCII_VOTABLE")
        sb.AppendLine("PARAMETERS_NAME " & extractorJobID_ & ".prm ")
        sb.AppendLine("DETECT_TYPE     CCD")
        sb.AppendLine("FLAG_IMAGE      flag.fits")

        'Allow user-defined changes in these parameters
        sb.AppendLine("DETECT_MINAREA  " & DETECT_MINAREA.ToString(Globalization.CultureInfo.InvariantCulture))
        ' Detection threshold
        sb.AppendLine("DETECT_THRESH   " & DETECT_THRESH.ToString(Globalization.CultureInfo.InvariantCulture))

        ' Analysis threshold
        sb.AppendLine("ANALYSIS_THRESH " & ANALYSIS_THRESH.ToString(Globalization.CultureInfo.InvariantCulture))
        ' RELATIVE makes DETECT_THRESH and ANALYSIS_THRESH count in background sigmas, e.g. 1.5
        ' means 1.5σ above background.
        sb.AppendLine("THRESH_TYPE     RELATIVE")

        sb.AppendLine(If(Me.FILTER, "FILTER          Y", "FILTER          N"))
        ' Only 3 and 5 write a mask. For other values FILTER_NAME still names the .cnv file, and
        ' whatever is already in tempDir gets used.
        If ConvolutionFilter = 3 Then
            ' added to allow for 3x3 convolution filter vs. 5x5 filter
            Dim cbsb As New StringBuilder
            cbsb.AppendLine("CONV NORM")
            cbsb.AppendLine("# 3x3 ``all-ground'' convolution mask with FWHM = 2 pixels.")
            cbsb.AppendLine("1 2 1")
            cbsb.AppendLine("2 4 2")
            cbsb.AppendLine("1 2 1")
            IO.File.WriteAllText(tempDir & extractorJobID_ & ".cnv", cbsb.ToString)
        ElseIf ConvolutionFilter = 5 Then
            ' 5x5 gaussian convolution mask
            Dim cbsb As New StringBuilder
            cbsb.AppendLine("CONV NORM")
            cbsb.AppendLine("# 5x5 convolution mask of a gaussian PSF with FWHM = 2.0 pixels.")
            cbsb.AppendLine("0.006319 0.040599 0.075183 0.040599 0.006319")
            cbsb.AppendLine("0.040599 0.260856 0.483068 0.260856 0.040599")
            cbsb.AppendLine("0.075183 0.483068 0.894573 0.483068 0.075183")
            cbsb.AppendLine("0.040599 0.260856 0.483068 0.260856 0.040599")
            cbsb.AppendLine("0.006319 0.040599 0.075183 0.040599 0.006319")
            IO.File.WriteAllText(tempDir & extractorJobID_ & ".cnv", cbsb.ToString)
        End If

        sb.AppendLine("FILTER_NAME     " & extractorJobID_ & ".cnv")

        sb.AppendLine("DEBLEND_NTHRESH 32")
        sb.AppendLine("DEBLEND_MINCONT 0.0001")

        sb.AppendLine("CLEAN           Y")
        sb.AppendLine("CLEAN_PARAM     1.0")
        sb.AppendLine("MASK_TYPE       CORRECT")

        ' User-defined MAG_APER aperture diameter
        sb.AppendLine("PHOT_APERTURES  " & PHOT_APERTURES.ToString(Globalization.CultureInfo.InvariantCulture))

        ' AutoPhoto minimum radius and Kron multiply (smaller radii for smaller minimum apertures)
        sb.AppendLine("PHOT_AUTOPARAMS " & PHOT_AUTOPARAMS(0).ToString(Globalization.CultureInfo.InvariantCulture) & " " & PHOT_AUTOPARAMS(1).ToString(Globalization.CultureInfo.InvariantCulture))

        sb.AppendLine("SATUR_LEVEL     " & SATUR_LEVEL.ToString(Globalization.CultureInfo.InvariantCulture))

        sb.AppendLine("MAG_ZEROPOINT   " & MAG_ZEROPOINT.ToString(Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("MAG_GAMMA       4.0")
        sb.AppendLine("GAIN            1.5 ")
        sb.AppendLine("PIXEL_SCALE     0.0")

        'User-defined value
        sb.AppendLine("SEEING_FWHM     " & SEEING_FWHM.ToString(Globalization.CultureInfo.InvariantCulture))

        ' Filename must contain only valid filename characters...
        sb.AppendLine("STARNNW_NAME    " & extractorJobID_ & ".nnw")

        sb.AppendLine("BACK_SIZE       64 ")
        sb.AppendLine("BACK_FILTERSIZE 3")
        sb.AppendLine("BACK_TYPE       AUTO")
        sb.AppendLine("BACKPHOTO_TYPE  LOCAL")
        sb.AppendLine("BACKPHOTO_THICK 24 ")
        sb.AppendLine("CHECKIMAGE_TYPE NONE")
        sb.AppendLine("MEMORY_OBJSTACK 10000 ")
        sb.AppendLine("MEMORY_PIXSTACK 2000000")
        sb.AppendLine("MEMORY_BUFSIZE  4096")
        ' Suppresses progress output, which keeps standard error empty on a normal run.
        sb.AppendLine("VERBOSE_TYPE    QUIET ")
        sb.AppendLine("# END")

        Try
            IO.File.WriteAllText(tempDir & extractorJobID_ & ".sex", sb.ToString())
            valid_ = True
            ' Cleared only after a successful write, so a failed write is retried on the next
            ' scan.
            parmsChanged = False
        Catch ex As Exception
            valid_ = False
            errText_ = ex.Message
        End Try
    End Sub
End Class
