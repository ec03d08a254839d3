/*
 * Represents one FITS image as a primary header plus an in-memory pixel cache of float rows
 * indexed [row][column], and reads and writes it in FITS layout. Reading goes from a file, a gzip
 * file or a stream through readFits, which parses the header, loads the scaling keys into fields
 * and, when asked, pulls every row through arrayToPhysical into the cache and rescales it into a
 * 0..1 range in readImage. The cache can also be filled from caller arrays with PutArray or
 * putline_s after building a blank header with the size constructor. Saving writes the header,
 * then each row after scaleNormalized undoes the rescaling, BZERO and BSCALE. Errors while reading
 * are kept in errormessage and not thrown.
 */
namespace FITSIO {
	using System;
	using System.ComponentModel;
	using System.IO;
	using System.Reflection;
    using System.Linq;
    using System.IO.Compression;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Class FITSImage
    /// </summary>
    [ComVisible(false)]
    public class FITSImage : IDisposable
    {
        #region Instance fields

        /// <summary>
        /// Multiplier used when turning stored pixel values into physical ones. It stays 1.0 unless
        /// the header has BSCALE or the BSCALE setter runs.
        /// </summary>
        private double bscale = 1.0f;
		private FITSReader rdr;
		/// <summary>
		/// Full range of an unsigned 16-bit pixel. It is the fixed divisor for normalizing 16-bit
		/// data and Int32 arrays given to PutArray.
		/// </summary>
		public const double NORM = 65535.0f;

        #region FITS Header Variables

        /// <summary>
        /// Pixel type used for reading and writing rows. It is taken from the header in readFits,
        /// from the size constructor, or from the BITPIX setter.
        /// </summary>
        private BitpixNums bitpix;		
		private double bzero;
        /// <summary>
        /// One float array per image row, so cache[y][x]. It stays null until readImage, PutArray
        /// or putline_s fills it.
        /// </summary>
        private float[][] cache;	  //[rows][columns]                                                            
        /// <summary>
        /// When set by readImage, datamax holds the span and datamin the offset that were removed
        /// to normalize the cache. scaleNormalized multiplies by the span and adds the offset back
        /// before saving. The DATAMAX and DATAMIN setters overwrite both fields.
        /// </summary>
        private double datamax;
        private double datamin;
        private string errormessage;
	    private string filename;

        /// <summary>
        /// Set only when readImage actually rescaled the cache into 0..1.
        /// </summary>
        private bool normalized;
        private FITSHeader primaryHDU;    // primary header
        /// <summary>
        /// Extension header, filled by readFits when EXTEND is true, or created empty on demand by
        /// Extension.
        /// </summary>
        private FITSHeader extensions;

        /// <summary>
        /// Row width and row count used by every loop over the cache. They are kept apart from the
        /// header's NAXIS1 and NAXIS2 cards, which can be changed on their own.
        /// </summary>
        private int naxis1;
        private int naxis2;
	    #endregion

        #endregion

		#region Class FITS Keywords

       
        #region Current Header Keys
   
        /// <summary>
        /// Each keyword property reads its card from the primary header on every get and writes
        /// through SetFITSValue on set. A card is updated in place or added if missing, so setting
        /// a property on a loaded image changes what Save writes.
        /// </summary>
        [Description("The airmass at which the image was acquired")]
        public double AIRMASS { get { return primaryHDU.getDouble("AIRMASS"); } set { SetFITSValue("AIRMASS", value);}}

        [Description("Person, who compiled the data")]
        public string AUTHOR { get { return primaryHDU.getString("AUTHOR"); } set { SetFITSValue("AUTHOR", value); } }
        
        [Description("The azimuth at TIME [deg]")]
        public double AZIMUTH { get { return primaryHDU.getDouble("AZIMUTH"); } set { SetFITSValue("AZIMUTH", value); } }

        /// <summary>
        /// Keywords that contain a hyphen, such as ALT-OBS, appear under C# names with an
        /// underscore. The setter always passes the hyphenated key string to the header.
        /// </summary>
        [Description("The elevation above mean sea level of the observatory")]
        public double ALT_OBS { get { return primaryHDU.getDouble("ALT-OBS"); } set { SetFITSValue("ALT-OBS", value); } }

        [Description("The telescope's aperture diameter in mm")]
        public double APTDIA { get { return primaryHDU.getDouble("APTDIA"); } set { SetFITSValue("APTDIA", value); } }

        [Description("Value in DN added to enforce positivity")]
        public int BIAS { get { return primaryHDU.getInteger("BIAS"); } set { SetFITSValue("BIAS", value); } }

        /// <summary>
        /// Sets the pixel type and resets the scaling keys to fit it. For 16-bit data it writes
        /// BZERO 32768, so a stored -32768 reads back as 0 and 32767 as 65535.
        /// </summary>
        [Description("FITS data structure 16, -32,...")]
        public BitpixNums BITPIX
        {
            // The getter reads the header card and not the bitpix field. It shows the type the
            // header will save, not the one the cache was read with.
            get { return primaryHDU.BITPIX; }
            set{
                bitpix = value;
                // Each branch writes a BITPIX card with its own comment. The scaling setters then
                // update both the header and the fields that scaleNormalized uses.
                switch (value){
                    case BitpixNums.BITPIX_DOUBLE:
                        SetFITSValue("BITPIX", (int) value, "Double Type Array");
                        BZERO = 0.0f;
                        DATAMIN = 0.0;
                        DATAMAX = 1.0;
                        BSCALE = 1.0;
                        break;
                    case BitpixNums.BITPIX_FLOAT:
                        SetFITSValue("BITPIX", (int) value, "Single Type Array");
                        BZERO = 0.0f;
                        DATAMIN = 0.0;
                        DATAMAX = 1.0;
                        BSCALE = 1.0;
                        break;
                    case BitpixNums.BITPIX_SHORT:
                        SetFITSValue("BITPIX", (int) value, "Unsigned Integer");
                        BZERO = 32768f;
                        DATAMIN = 0.0;
                        DATAMAX = NORM;
                        BSCALE = 1.0;
                        break;
                    // For 32-bit integers, only BZERO is set here. DATAMIN, DATAMAX and BSCALE
                    // keep whatever values they already had.
                    case BitpixNums.BITPIX_INT:
                        SetFITSValue("BITPIX", (int) value, "Integer Type Array");
                        BZERO = 2147483648f;
                        break;
                    // An unsupported value writes no BITPIX card. It records an error, which makes
                    // FileError true, but the bitpix field still holds the new value.
                    default:
                        errormessage = "BITPIX " + bitpix + " not supported";
                        break;
                }
            }
        }
        [Description("Image black level")]
        public double CBLACK { get { return primaryHDU.getDouble("CBLACK"); } set { SetFITSValue("CBLACK", value); } }

        [Description("The temperature of the CCD detector [°C]")]
        public double CCD_TEMP { get { return primaryHDU.getDouble("CCD-TEMP"); } set { SetFITSValue("CCD-TEMP", value); } }

        [Description("WCS rotation matrix element")]
        public double CD1_1 { get { return primaryHDU.getDouble("CD1_1"); } set { SetFITSValue("CD1_1", value); } }

        [Description("WCS rotation matrix element")]
        public double CD1_2 { get { return primaryHDU.getDouble("CD1_2"); } set { SetFITSValue("CD1_2", value); } }

        [Description("WCS rotation matrix element")]
        public double CD2_1 { get { return primaryHDU.getDouble("CD2_1"); } set { SetFITSValue("CD2_1", value); } }

        [Description("WCS rotation matrix element")]
        public double CD2_2 { get { return primaryHDU.getDouble("CD2_2"); } set { SetFITSValue("CD2_2", value); } }

        [Description("The horizontal angular scale of the image (degree)")]
        public double CDELT1 { get { return primaryHDU.getDouble("CDELT1"); } set { SetFITSValue("CDELT1", value); } }

        [Description("The vertical angular scale of the image (degree)")]
        public double CDELT2 { get { return primaryHDU.getDouble("CDELT2"); } set { SetFITSValue("CDELT2", value); } }

        [Description("The photometric color band (Johnson-Cousins) of the image ")]
        public string CLRBAND { get { return primaryHDU.getString("CLRBAND"); } set { SetFITSValue("CLRBAND", value); } }

        [Description("X of image center")]
        public double CRPIX1 { get { return primaryHDU.getDouble("CRPIX1"); } set { SetFITSValue("CRPIX1", value); } }

        [Description("Y of image center")]
        public double CRPIX2 { get { return primaryHDU.getDouble("CRPIX2"); } set { SetFITSValue("CRPIX2", value); } }

        [Description("The Right Ascension of the center-point of the image (degrees)")]
        public double CRVAL1 { get { return primaryHDU.getDouble("CRVAL1"); } set { SetFITSValue("CRVAL1", value); } }

        [Description("The Declination of the center-point of the image (degrees)")]
        public double CRVAL2 { get { return primaryHDU.getDouble("CRVAL2"); } set { SetFITSValue("CRVAL2", value); } }

        [Description("The plane projection type for mapping XY to RA/Dec coordinates")]
        public string CTYPE1 { get { return primaryHDU.getString("CTYPE1"); } set { SetFITSValue("CTYPE1", value); } }

        [Description("The plane projection type for mapping XY to RA/Dec coordinates")]
        public string CTYPE2 { get { return primaryHDU.getString("CTYPE2"); } set { SetFITSValue("CTYPE2", value); } }

        [Description("The white point of the image")]
        public double CWHITE { get { return primaryHDU.getDouble("CWHITE"); } set { SetFITSValue("CWHITE", value); } }

        /// <summary>
        /// The BSCALE, BZERO, DATAMAX and DATAMIN setters update the header and also the private
        /// field read during scaling, so both stay in step.
        /// </summary>
        [Description("The pixel scale value")]
        public double BSCALE { get { return primaryHDU.getDouble("BSCALE"); } set { bscale = value; SetFITSValue("BSCALE", value); } }

        [Description("The pixel offset")]
        public double BZERO { get { return primaryHDU.getDouble("BZERO"); } set { bzero = value; SetFITSValue("BZERO", value); } }

        [Description("The maximum pixel value in an image")]
        public double DATAMAX { get { return primaryHDU.getDouble("DATAMAX"); } set { SetFITSValue("DATAMAX", value); datamax = value; } }

        [Description("The minimum pixel value in an image")]
        public double DATAMIN { get { return primaryHDU.getDouble("DATAMIN"); } set { SetFITSValue("DATAMIN", value); datamin = value; } }

        [Description("Start of an observation formatted YYYY-MM-DDTHH:MM:SS[.sss...]")]
        public DateTime DATE_OBS
        {
            get
            {
                DateTime result;
                // A slash is changed to a dash before parsing, so slash-separated dates parse the
                // same way as the ISO form. Parsing uses the invariant culture, whatever the
                // machine's locale.
                string s = primaryHDU.getString("DATE-OBS").Replace('/', '-');
                if (DateTime.TryParse(s, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out result ))
                    return result;
                // A missing or unparsable DATE-OBS gives the default DateTime instead of an
                // exception.
                return new DateTime();
            }
            set
            {
                SetFITSValue("DATE-OBS", ISODate(value));
            }
        }

        [Description("The declination of the target object [degrees, sexagesimal]")]
        public string DEC { get { return primaryHDU.getString("DEC"); } set { SetFITSValue("DEC", value); } }        

        [Description("The current gain [electrons]")]
        public double EGAIN { get { return primaryHDU.getDouble("EGAIN"); } set { SetFITSValue("EGAIN", value); } }

        /// <summary>
        /// True only when the END card is the last entry of the header's card string table.
        /// </summary>
        [Description("Set to TRUE, if the END statemend was read")]
        public bool END { get { return primaryHDU.IndexOf("END") == primaryHDU.CardStringTable.Length - 1; } set { SetFITSValue("END", value); } }

        [Description("The elevation at TIME [deg]")]
        public double ELEVATIO { get { return primaryHDU.getDouble("ELEVATIO"); } set { SetFITSValue("ELEVATIO", value); } }

        [Description("The Equinox for the image center RA/Dec [2000.0]")]
        public double EQUINOX { get { return primaryHDU.getDouble("EQUINOX"); } set { SetFITSValue("EQUINOX", value); } }

        [Description("The exposure duration (seconds)")]
        public double EXPOSURE { get { return primaryHDU.getDouble("EXPOSURE"); } set { SetFITSValue("EXPOSURE", value); } }

        [Description("This header has an extend")]
        public bool EXTEND { get { return primaryHDU.getBoolean("EXTEND"); } set { SetFITSValue("EXTEND", value); } }
        
        [Description("The name of the filter used ")]
        public string FILTER { get { return primaryHDU.getString("FILTER"); } set { SetFITSValue("FILTER", value); } }

        [Description("Focal lenght of the telescope [mm]")]
        public double FOCALLEN { get { return primaryHDU.getDouble("FOCALLEN"); } set { SetFITSValue("FOCALLEN", value); } }

        [Description("The full-width-half-max (FWHM) of the stars")]
        public double FWHM { get { return primaryHDU.getDouble("FWHM"); } set { SetFITSValue("FWHM", value); } }

        [Description("The atmospheric humidity at the observatory [%[")]
        public double HUMIDITY { get { return primaryHDU.getDouble("HUMIDITY"); } set { SetFITSValue("HUMIDITY", value);} }

        [Description("horizontal angular scale [arc-seconds/pixel]")]
     
        public double IMGSCALX {get { return primaryHDU.getDouble("IMGSCALX"); } set { SetFITSValue("IMGSCALX", value); } }

        [Description("vertical angular scale [arc-seconds/pixel]")]
        public double IMGSCALY { get { return primaryHDU.getDouble("IMGSCALY"); } set { SetFITSValue("IMGSCALY", value); } }

        [Description("The image type (image, dark, bias, flat)")]
        public string IMAGETYP { get { return primaryHDU.getString("IMAGETYP"); } set { SetFITSValue("IMAGETYP", value); } }

        [Description("The name of the camera used")]
        public string INSTRUME { get { return primaryHDU.getString("INSTRUME"); } set { SetFITSValue("INSTRUME", value); } }
        
        [Description("[deg +N WGS84] Geodetic latitude")]
        public double LAT_OBS { get { return primaryHDU.getDouble("LAT-OBS"); } set { SetFITSValue("LAT-OBS", value); } }

        [Description("[deg +E WGS84] Geodetic longitude")]
        public double LONG_OBS { get { return primaryHDU.getDouble("LONG-OBS"); } set { SetFITSValue("LONG-OBS", value); } }

        [Description("The number of axis used in this file")]
        public int NAXIS { get { return primaryHDU.getInteger("NAXIS"); } set { SetFITSValue("NAXIS", value); } }

        /// <summary>
        /// Setting NAXIS1 or NAXIS2 changes the loop bounds at once. Existing cache rows are not
        /// resized, so the two can disagree until the cache is filled again.
        /// </summary>
        [Description("The number of pixels in a row (X)")]
        public int NAXIS1 { get { return primaryHDU.getInteger("NAXIS1"); } set { naxis1 = value; SetFITSValue("NAXIS1", value);} }

        [Description("The number of pixels in a column (Y)")]
        public int NAXIS2 { get { return primaryHDU.getInteger("NAXIS2"); } set { naxis2 = value; SetFITSValue("NAXIS2", value);} }

        [Description("The name of the object in this image")]
        public string OBJECT { get { return primaryHDU.getString("OBJECT"); } set { SetFITSValue("OBJECT", value); } }

        [Description("[dms +N J2000] Target declination")]
        public string OBJCTDEC { get { return primaryHDU.getString("OBJCTDEC"); } set { SetFITSValue("OBJCTDEC", value); } }

        [Description("[hms J2000] Target right ascension")]
        public string OBJCTRA { get { return primaryHDU.getString("OBJCTRA"); } set { SetFITSValue("OBJCTRA", value); } }

        [Description("The name of the observatory")]
        public string OBSERVAT { get { return primaryHDU.getString("OBSERVAT"); } set { SetFITSValue("OBSERVAT", value); } }

        [Description("The name of the observer")]
        public string OBSERVER { get { return primaryHDU.getString("OBSERVER"); } set { SetFITSValue("OBSERVER", value); } }
        
        [Description("The position angle of the image (degrees)")]
        public double POSANGLE { get { return primaryHDU.getDouble("POSANGLE"); } set { SetFITSValue("POSANGLE", value); } }        

        [Description("The atmospheric pressure at the observatory (mb)")]
        public double PRESSURE { get { return primaryHDU.getDouble("PRESSURE"); } set { SetFITSValue("PRESSURE", value); } }

        [Description("Target rightAscension in sexagesimal format")]
        public string RA { get { return primaryHDU.getString("RA"); } set { SetFITSValue("RA", value); } }

        [Description("Fifth Fundamental Catalogue (FK5)")]
        public string RADECSYS { get { return primaryHDU.getString("RADECSYS"); } set { SetFITSValue("RADECSYS", value); } }

        [Description("Temperature setpoint for the CCD")]
        public double SET_TEMP { get { return primaryHDU.getDouble("SET-TEMP"); } set { SetFITSValue("SET-TEMP", value); } }
  
        [Description("IXSALOR Astronomy Software, Class ImageData.FITS")]
        public bool SIMPLE { get { return primaryHDU.getBoolean("SIMPLE"); } set { SetFITSValue("SIMPLE", value); } }

        [Description("Sidereal Time at start in sexagesimal format")]
        public string ST { get { return primaryHDU.getString("ST"); } set { SetFITSValue("ST", value); } }

        [Description("Brand name of the software maker")]
        public string SWMODIFY { get { return primaryHDU.getString("SWMODIFY"); } set { SetFITSValue("SWMODIFY", value); } }

        [Description("Brand name of the telescope")]
        public string TELESCOP { get { return primaryHDU.getString("TELESCOP"); } set { SetFITSValue("TELESCOP", value); } }

        [Description("Ambient temperature")]
        public double TEMPERAT { get { return primaryHDU.getDouble("TEMPERAT"); } set { SetFITSValue("TEMPERAT", value); } }

        [Description("Binning o pixels along the X-axis")]
        public int XBINNING { get { return primaryHDU.getInteger("XBINNING"); } set { SetFITSValue("XBINNING", value); } }

        [Description("X-offset of the subframe")]
        public int XORGSUBF { get { return primaryHDU.getInteger("XORGSUBF"); } set { SetFITSValue("XORGSUBF", value); } }

        [Description("Pixelsize in X direction [microns]")]
        public double XPIXSZ { get { return primaryHDU.getDouble("XPIXSZ"); } set { SetFITSValue("XPIXSZ", value); } }

        [Description("Pixelsize in X direction [microns]")]
        public double XPIXELSZ { get { return primaryHDU.getDouble("XPIXELSZ"); } set { SetFITSValue("XPIXELSZ", value); } }

        [Description("Binning o pixels along the Y-axis")]
        public int YBINNING { get { return primaryHDU.getInteger("YBINNING"); } set { SetFITSValue("YBINNING", value); } }

        [Description("Y-offset of the subframe")]
        public int YORGSUBF { get { return primaryHDU.getInteger("YORGSUBF"); } set { SetFITSValue("YORGSUBF", value); } }

        [Description("Pixelsize in Y direction [microns]")]
        public double YPIXELSZ { get { return primaryHDU.getDouble("YPIXELSZ"); } set { SetFITSValue("YPIXELSZ", value); } }

        [Description("Pixelsize in Y direction [microns]")]
        public double YPIXSZ { get { return primaryHDU.getDouble("YPIXSZ"); } set { SetFITSValue("YPIXSZ", value); } }

        [Description("The reference magnitude used to compute the magnitude from flux values for this plate")]
        public double ZMAG { get { return primaryHDU.getDouble("ZMAG"); } set { SetFITSValue("ZMAG", value); } }

        #endregion

		#endregion
		    			
		#region Properties
        public string ErrorMessage { get { return errormessage; } }

        /// <summary>
        /// True as soon as any error text was recorded, whether from the header, the image data or
        /// an unsupported BITPIX.
        /// </summary>
        public bool FileError { get { return errormessage != null;  } }

        public string Filename { get { return filename; } }
        
        public bool Normalized { get { return normalized; } }
        
        public FITSHeader Extension
        {
            get
            {
                // Created on first access, so callers never get null even when the file had no
                // extension.
                if (extensions == null)
                    extensions = new FITSHeader();
                return extensions;
            }
        }

        public FITSHeader PrimaryHDU { get { return primaryHDU; } }
        #endregion
        
        #region Constructor

       
        
        /// <summary>
        /// Throws only for a null or empty name. Read failures are stored in ErrorMessage together
        /// with the stack trace, so check FileError after construction.
        /// </summary>
        public FITSImage(string Filename, bool ReadAll)        
		{
			if (string.IsNullOrEmpty(Filename))  throw new Exception("Null FITS Identifier String");

			filename = Filename;
            FileInfo info = new FileInfo(filename);
            
            try
            {
                // The extension check ignores case. A .gz file is inflated in full into memory
                // first, and then always read with all pixels, whatever ReadAll says.
                if (Path.GetExtension(filename).ToLower() == ".gz")
                {
                    using (MemoryStream memstream = new MemoryStream())
                    {
                        using (FileStream aa = info.OpenRead())
                        {
                            using (GZipStream gz = new GZipStream(aa, CompressionMode.Decompress))
                            {
                                gz.CopyTo(memstream);
                                // The buffer is rewound after the copy so that the header reader
                                // starts at byte 0 of the inflated data.
                                memstream.Position = 0;
                            }
                        }
                        readFits(memstream, true);
                        memstream.Close();
                    };
                }
                else
                // read filestream
                    using (FileStream fs = info.OpenRead())
                    {
                        readFits(fs, ReadAll);
                        fs.Close();
                    }
            }
            catch (Exception ex)
            {
                // Exceptions from opening the file or reading it end up here instead of reaching
                // the caller.
                errormessage = "Error reading FITS stream: " + ex.Message + "\r\n" + ex.StackTrace;
            }
		}
		
		/// <summary>
		/// The caller keeps ownership of the stream, which is not closed here. With readall false
		/// only the header, and the extension when present, are read.
		/// </summary>
		public FITSImage(Stream fs, bool readall)
		{
			try{
			    readFits(fs, readall);
			} catch (Exception ex){
		        errormessage = "Error reading FITS stream: " + ex.Message + "\r\n" + ex.StackTrace;
			}
		}
		
		
		/// <summary>
		/// Builds a blank image whose header holds only the cards written below. Before Save, the
		/// cache must be filled with PutArray or putline_s, one entry for each of the naxis2 rows.
		/// </summary>
		public FITSImage(BitpixNums bitpix, int naxis1_, int naxis2_)
		{
			naxis1 = naxis1_; naxis2 = naxis2_; this.bitpix = bitpix;
			// initialize primary header
			primaryHDU = new FITSHeader();
			primaryHDU.Add("SIMPLE", true, "IXSALOR Astronomy Software, Camera Services");
			primaryHDU.Add("BITPIX", (int)bitpix, "FITS data structure");
			primaryHDU.Add("NAXIS", 2, "The number of axis used in this file");
			primaryHDU.Add("NAXIS1", naxis1_, "The number of pixels in a row (X)");
			primaryHDU.Add("NAXIS2", naxis2_, "The number of pixels in a column (Y)");
			// The observation time defaults to the moment of construction in UTC, formatted by
			// ISODate.
			primaryHDU.Add("DATE-OBS", ISODate(DateTime.UtcNow), "UTC Start of observation");
			primaryHDU.Add("END", null, string.Empty);		
		}

		#endregion
		
		/// <summary>
		/// Reads the product name from the assembly attribute of the assembly that contains this
		/// class.
		/// </summary>
		public static string ProductName {
			get {
				return 
					((AssemblyProductAttribute)(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(AssemblyProductAttribute)))).Product;
			}
		}
				
		public bool PlateSolved
		{
			get
			{
				return primaryHDU.ContainsWCS();
			}
		}
		
		
        public double Rotation
        {
            // Gives the angle, in degrees, of the CD matrix's first row. For example, CD1_1 = 0
            // and CD1_2 = 0.0001 give atan2 of 90°. An image without WCS keys gives 0.
            get { return PlateSolved ? (180.0/Math.PI) * Math.Atan2(CD1_2, CD1_1) : 0.0f; }
		}
		

        /// <summary>
        /// Return the image cache as a two dimensional array [x, y].
        /// </summary>
        /// <returns></returns>
        public float[,] getArrayOfSingle()
        {
            // Transposes the row-major cache into [x, y]. With naxis1 = 3 and naxis2 = 2,
            // cache[1][2] becomes work[2, 1]. The cache must already be loaded.
            float[,] work = new float[naxis1,naxis2];

            for (int i = 0; i < naxis2; i++)
            {
                float[] line = cache[i];
                for (int k = 0; k < naxis1; k++)
                    work[k, i] = (float)line[k];
            }
            return work;
        }

        public float[] getVectorOfSingle()
        {
            // Flattens the cache row by row, with x changing fastest, so pixel (x, y) lands at y *
            // naxis1 + x. For example, (2, 1) in a 3-wide image lands at index 5.
            float[] work = new float[naxis1 * naxis2];

            int index = 0;
            for (int i = 0; i < naxis2; i++)
            {
                float[] line = cache[i];
                for (int k = 0; k < naxis1; k++)
                    work[index++] = (float)line[k];
            }
            return work;
        }

		/// <summary>
		/// Read 1 line from input file. Apply the BSCALE, BZERO factors
		///    to convert values from the physical units used by the CCD controller
		///    to calibrated units.
		/// </summary>
		/// <returns></returns>
		private float[] arrayToPhysical(FITSReader rdr, double bscale, double bzero)
		{
			// Reads exactly one row of naxis1 values from the current reader position, so calls
			// must come in row order after the header has been read.
			float[] line = new float[naxis1];
			
			switch (bitpix){
			case BitpixNums.BITPIX_DOUBLE:
				line = rdr.readDouble(naxis1);
				break;
			case BitpixNums.BITPIX_FLOAT:
				line = rdr.readFloat(naxis1);
				break;
			case BitpixNums.BITPIX_SHORT:
				short[] sh = rdr.readShort(naxis1);
				for ( int i=0; i < naxis1; i++) line[i] = (float) sh[i];
				break;
			case BitpixNums.BITPIX_INT:
				int[] it = rdr.readInteger(naxis1);
				for ( int i=0; i < naxis1; i++) line[i] = (float) it[i];
				break;
			default: throw new Exception("BITPIX not supported");
			}          

			// Stored values become physical as raw * BSCALE + BZERO. For 16-bit data with BZERO
			// 32768, a raw -32768 gives 0. The loop is skipped when the scaling is the identity.
			if (bscale != 1.0 || bzero != 0.0)
			{
                float fbscale = (float)bscale;
                float fbzero = (float)bzero;
                for (int i = 0; i < naxis1; i++)
                    line[i] = line[i] * fbscale + fbzero;
			}
			return line;
		}
        
		private float[] scaleNormalized(int lineIndex)
		{
			// Works on a copy, so saving never changes the cached row.
			float[] line = (float[])cache[lineIndex].Clone();
            float fdatamax = (float)datamax;
            float fdatamin = (float)datamin;
            float fbzero = (float)bzero;
            float fbscale = (float)(1.0 / bscale);
		    // Reverses readImage and arrayToPhysical in one step: (v * span + offset - BZERO) /
		    // BSCALE. For 16-bit data with span 65535, offset 0 and BZERO 32768, v = 1.0 gives
		    // 32767. When BZERO is 0 and BSCALE is 1, the copy is returned as it is.
		    if (bzero != 0.0 || bscale != 1.0)
		    {
			for (int k=0; k < naxis1; k++)
				    line[k] = (line[k] * fdatamax + fdatamin - fbzero) * fbscale;
		    }
            
			return line;
		}
		
		/// <summary>
		/// Undo the BZERO and BSCALE computations and write the line to disk
		/// </summary>
		private void physicalToArray(int lineIndex, FITSWriter wtr)
		{
			float[] line = scaleNormalized(lineIndex);        // normalized lines have BZERO = 0, BSCALE = 1.0 to save time

			// The row is converted to the type set by the bitpix field, which can differ from a
			// BITPIX card that was set directly through SetFITSValue.
			switch (bitpix){
			case BitpixNums.BITPIX_DOUBLE:
				double[] db = new double[naxis1];
				for ( int i=0; i < naxis1; i++) db[i] = line[i];
				wtr.writeDouble(db);
				break;
			case BitpixNums.BITPIX_FLOAT:
				wtr.writeFloat(line);
				break;
			case BitpixNums.BITPIX_SHORT:
				short[] sh = new short[naxis1];
				// Float-to-integer casts drop the fraction toward zero, for example -0.5 becomes
				// 0, and no value is rounded.
				for ( int i=0; i < naxis1; i++) sh[i] = (short) (line[i]);
				wtr.writeShort(sh);
				break;
			case BitpixNums.BITPIX_INT:
				int[] it = new int[naxis1];
				for ( int i=0; i < naxis1; i++) it[i] = (int)(line[i]);
				wtr.writeInteger(it);
				break;
			default: throw new Exception("BITPIX not supported");
			}
		}
				
		private void readFits(Stream fs, bool readAll)
		{
			// create a reader
            rdr = new FITSReader(fs);

			// read primary header
			try{
				// initialize primary header
				primaryHDU = new FITSHeader(rdr);
				// A header failure is only recorded here. The Valid check below then decides
				// whether any data is read.
				primaryHDU.read();
			} catch (Exception ex){
                errormessage = "Error reading primary header: "+ ex.Message;
			}
			
			// read image from disk: not recommended for all operations. Here we want to use local cache to
			// we don't throw an exception here if the required BITPIX array is not supported
			if (primaryHDU.Valid)
			{
				// Pixel data is loaded only when asked. The extension is looked at either way.
				if (readAll)
				{
					try{
                        bitpix = primaryHDU.BITPIX;

						// read calibration values and other statics
						if (primaryHDU.Exists("BSCALE")) bscale = BSCALE;
						// Each field is overwritten only when its key is present. Otherwise the
						// defaults stay: BSCALE 1, BZERO 0, DATAMAX and DATAMIN 0.
						if (primaryHDU.Exists("BZERO")) bzero = BZERO;
						if (primaryHDU.Exists("DATAMAX")) datamax = DATAMAX;
						if (primaryHDU.Exists("DATAMIN")) datamin = DATAMIN;
						// Only the first two axes are used. The image is always read as naxis2
						// rows of naxis1 pixels.
						naxis1 = primaryHDU.NAXIS[0];
						naxis2 = primaryHDU.NAXIS[1];
						// Rejects negative sizes before they are used to allocate the cache.
						if (naxis1 < 0 || naxis2 < 0)
							throw new Exception("Invalid image dimensions " + naxis1 + " x " + naxis2);
						if (fs.CanSeek)
						{
							// The product is computed in long so large sizes cannot overflow. For
							// example, 4096 x 4096 at 16 bits needs 33,554,432 bytes. The whole
							// stream length, header included, is the bound, so this only catches
							// sizes that can never fit.
							long required = (long)naxis1 * naxis2 * (Math.Abs((int)bitpix) / 8);
							if (required > fs.Length)
								throw new Exception("Image dimensions " + naxis1 + " x " + naxis2 + " exceed the size of the FITS stream");
						}
						// The reader is positioned just after the header, which is why readImage
						// must run only after primaryHDU.read.
						readImage();
					} catch (Exception ex){
						errormessage = "Error reading image data: " + ex.Message;					
					}
				}
                
                // EXTEND is read from the header, so an image with no EXTEND card is treated as
                // false.
                if (EXTEND)
				{
					try {
						extensions = primaryHDU.getExtension();
					} catch (Exception ex){
						// A broken extension is replaced with an empty header and is not reported
						// in errormessage.
						extensions = new FITSHeader(); ex.Message.ToString();
					}
				}
			} else
			{
				// This message replaces any earlier header error text.
				errormessage = "Error reading primary header: missing mandatory keys";
			}
		}

        private void readImage()
        {
            // The running minimum and maximum start at the opposite extremes, so the first row
            // sets both.
            float dmax = float.MinValue;
            float dmin = float.MaxValue;

            // A row of zero width makes Max throw. readFits then catches it and records it as an
            // image-data error.
            cache = new float[naxis2][];        // cache["y"]["x"]
            for (int row=0; row< naxis2; row++)
            {
                // Each row is in physical units before it goes into the cache.
                float[] line = arrayToPhysical(rdr, bscale, bzero);    // read physical values
                dmax = Math.Max(dmax, line.Max());
                dmin = Math.Min(dmin, line.Min());           
                cache[row] = line;
            }

            // normalize values in data cache
            float norm;
            // 16-bit data uses the fixed 1/65535 scale and lowers the offset to at most 0, so the
            // full unsigned range maps onto 0..1. Other types stretch their own minimum-to-maximum
            // range. For example, 100..1100 gives norm 1/1000 and maps 600 to 0.5.
            if (BITPIX == BitpixNums.BITPIX_SHORT)
            {
                norm = 1.0f / (float)NORM;
                dmin = Math.Min(dmin, 0.0f);
            }
            else
                norm = 1.0f / (dmax - dmin);

            datamax = 1.0; datamin = 0.0;   // the scale and offset that scaleNormalized undoes
            // Data whose maximum is not above 1, or that is flat, is left unchanged, with span 1
            // and offset 0. For example, the 100..1100 image is rescaled and stores span 1000 and
            // offset 100.
            if (dmax > 1.0f && dmin < dmax)
            {
                for (int row = 0; row < cache.Length; row++)
                {
                    float[] line = cache[row];
                    for (int col = 0; col < line.Length; col++)
                        line[col] = (line[col] - dmin) * norm;
                }
                normalized = true;
                // The span and offset are saved so that scaleNormalized can rebuild the physical
                // values when the image is saved.
                datamax = 1.0 / norm; datamin = dmin;
            }
        }


        /// <summary>
        /// Provide an external image cache to the FITSImage class. This method is used 
        /// to supply a standard one dimensional array to the cache and convert to
        /// a two dimensional cache.
        /// </summary>
       
        public void PutArray(object imagearray)
		{
            // Accepts int, float or double arrays, either flat in row-major order or shaped [x, y]
            // as getArrayOfSingle returns them.
            if (imagearray == null)
                throw new Exception("ImageArray is NULL");

            Type imgtype = imagearray.GetType();

            if (!imgtype.IsArray)
				throw new Exception("ImageArray is not declared as array");

            if (((Array)imagearray).Rank == 1)
            {
                // The length is checked against the header's NAXIS1 × NAXIS2, but the copy loops
                // use the naxis1 and naxis2 fields. When the length does not match, the cache
                // stays as it was and no exception is raised.
                if (((Array) imagearray).GetLength(0) == NAXIS1 * NAXIS2)
                {
                    // Keeps the old cache so that an unsupported element type can restore it
                    // before throwing.
                    float[][] previous = cache;
                    cache = new float[naxis2][];
                    string arraytype = imgtype.Name;
                    switch (arraytype)
                    {
                        case "Int32[]":
                            // Integer array
                            int[] ia = (int[])imagearray;
                            // Integer input is treated as unsigned 16-bit counts and divided by
                            // 65535, so 65535 becomes 1.0. This matches the normalized form
                            // readImage produces.
                            float iascale = 1.0f / (float)NORM;

                            int index1 = 0;
                            for (int j = 0; j < naxis2; j++)
                            {
                                float[] row = new float[naxis1];
                                for (int i = 0; i < naxis1; i++)
                                    row[i] = ia[index1++] * iascale;
                                cache[j] = row;
                            }
                            break;
                        case "Single[]":
                            // Singles
                            int index = 0;
                            float[] imgdata = (float[])imagearray;
                            for (int j = 0; j < naxis2; j++)
                            {
                                float[] line = new float[naxis1];
                                // Copies one row of naxis1 values starting at the row's offset in
                                // the flat array.
                                Array.ConstrainedCopy(
                                    (float[])imagearray,
                                    index,
                                    line,
                                    0,
                                    naxis1);
                                cache[j] = line;
                                index += naxis1;
                            }
                            break;
                        case "Double[]":
                            // Doubles
                            double[] dval = (double[])imagearray;
                            int index2 = 0;
                            for (int j = 0; j < naxis2; j++)
                            {
                                float[] dline = new float[naxis1];
                                for (int i = 0; i < naxis1; i++)
                                    dline[i] = (float)dval[index2++];
                                cache[j] = dline;
                            }
                            break;
                        // The old cache goes back in place before the exception, so a failed call
                        // leaves the image as it was.
                        default: cache = previous; throw new Exception("ImageArray type " + arraytype + " not supported");
                    }
                }
            }
            else if (((Array)imagearray).Rank == 2)
            {
                // Two-dimensional input must be indexed [x, y] with the first dimension equal to
                // NAXIS1.
                if (((Array)imagearray).GetLength(0) == NAXIS1 &&
                    ((Array)imagearray).GetLength(1) == NAXIS2)
                {
                    cache = new float[naxis2][];
                    string arraytype = imgtype.Name;
                    switch (arraytype)
                    {
                        case "Int32[,]":
                            // Integer array
                            int[,] ia = (int[,])imagearray;
                            float iascale = 1.0f / (float)NORM;

                            for (int j = 0; j < naxis2; j++)
                            {
                                float[] row = new float[naxis1];
                                for (int i = 0; i < naxis1; i++)
                                    row[i] = ia[i, j] * iascale;
                                // Each row is copied again by putline_s, so the cache never shares
                                // storage with the caller's array.
                                putline_s(row, j);
                            }
                            break;
                        case "Single[,]":
                            // Singles
                            float[,] fa = (float[,])imagearray;
                            for (int j = 0; j < naxis2; j++)
                            {
                                float[] row = new float[naxis1];
                                for (int i = 0; i < naxis1; i++)
                                    row[i] = fa[i, j];
                                putline_s(row, j);
                            }
                            break;
                        case "Double[,]":
                            // Doubles
                            double[,] da = (double[,])imagearray;
                            for (int j = 0; j < naxis2; j++)
                            {
                                float[] row = new float[naxis1];
                                for (int i = 0; i < naxis1; i++)
                                    row[i] = (float)da[i, j];
                                putline_s(row, j);
                            }
                            break;
                        default: return;
                    }
                }
            }
            else
                throw new Exception("ImageArray must have one or two dimensions");

        }

        /// <summary>
		/// Supply one line to the internal image cache (overwrite a previous data line)
		/// </summary>
		/// <param name="line"></param>
		/// <param name="index"></param>
		public void putline_s(float[] line, int index)
		{
			// The cache is created on first use with naxis2 empty rows, so rows can be supplied
			// one at a time in any order.
			if (cache == null) cache = new float[naxis2][];
			float[] l = new float[naxis1];
            // The row always has length naxis1. A shorter input leaves zeros at the end, and a
            // longer one makes Array.Copy throw.
            System.Array.Copy(line, l, line.Length);
			cache[index] = l;
		}

        /// <summary>
        /// Writes the header and then the given flat array exactly as it is, with no scaling and no
        /// use of the cache. Only Single[] and Double[] are written. The caller must make sure the
        /// header's BITPIX and sizes match the array.
        /// </summary>
        public void SaveDirect(string filename, object imagearray, bool overwrite = true)
        {
            string error = String.Empty;

            string path = Path.GetDirectoryName(filename);
            if (!string.IsNullOrEmpty(path) && !Directory.Exists(path))
                throw new Exception("Failed to create file " + filename + ". The specified path does not exist");


            // With overwrite false and an existing file, FileMode.CreateNew below throws, and that
            // error is raised to the caller.
            if (File.Exists(filename))
                if (overwrite)
                    try
                    {
                        File.Delete(filename);
                    }
                    catch (Exception ex)
                    {
                        error = ex.Message;
                    }
            try
            {
                // All failures inside this block are collected as message text and raised again
                // below as one plain Exception.
                var fs = new FileStream(filename, overwrite ? FileMode.Create : FileMode.CreateNew);
                var wtr = new FITSWriter(fs);

                // Output primary header
                primaryHDU.write(wtr);
                // Any other array type writes no pixel data, only the header and the fill.
                var imgtype = imagearray.GetType();
                if (imgtype.Name == "Single[]")
                {
                    var imagesingle = imagearray as float[];
                    wtr.writeFloat(imagesingle);
                }
                if (imgtype.Name == "Double[]")
                {
                    var imagedouble = imagearray as double[];
                    wtr.writeDouble(imagedouble);
                }

                // The data is padded after the last value, whichever array type was written.
                wtr.writeFill();
                fs.Flush();
                fs.Close();
                fs.Dispose();
             }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            // A later error replaces an earlier delete error, so only the last message reaches the
            // caller.
            if (!string.IsNullOrEmpty(error))
                throw new Exception(error);
        }
        
        /// <summary>
        /// Has the same path, overwrite and error handling as SaveDirect, but writes the cached
        /// image through Save(Stream).
        /// </summary>
        public void Save(string filename, bool overwrite = true)
        {
            string error = String.Empty;

            string path = Path.GetDirectoryName(filename);
            if (!string.IsNullOrEmpty(path) && !Directory.Exists(path))
                throw new Exception("Failed to create file " + filename + ". The specified path does not exist");

            if (File.Exists(filename))
                if (overwrite)
                    try
                    {
                        File.Delete(filename);
                    }
                    catch (Exception ex)
                    {
                        error = ex.Message;
                    }
            try
            {
                var fs = new FileStream(filename, overwrite ? FileMode.Create : FileMode.CreateNew);
                // The stream overload leaves the stream open. This method closes the file it
                // created itself.
                Save(fs);
                fs.Close();
                fs.Dispose();
                fs = null;
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            if (!string.IsNullOrEmpty(error)) 
                throw new Exception(error);
        }

        /// <summary>
        /// Writes the header, then naxis2 rows in order. Every cache row must be present, and the
        /// stream is flushed but not closed.
        /// </summary>
        public void Save(Stream fs)
        {
            var wtr = new FITSWriter(fs);

            // Output primary header
            primaryHDU.write(wtr);
            // Output calibrated image: apply BZERO, BSCALE
            for (int i = 0; i < naxis2; i++)
                physicalToArray(i, wtr);
            // Write the fill blanks as per standard
            wtr.writeFill();

            fs.Flush();
        }

		public bool KeyExists(string key)
		{
			// Checks only the primary header, not the extension.
			return primaryHDU.Exists(key);
		}

		public object GetFITSValue(string key)
		{
			// The key is trimmed so that keys read from fixed-width card text still match.
			key = key.Trim();
			// A key whose card has no value, such as END or COMMENT, raises KeyException in the
			// same way as an absent key.
			object val = primaryHDU.getValue(key);
			if (val != null) return val;
			else
				throw new KeyException(key);
		}

        public void RemoveFITSValue(string key)
        {
            primaryHDU.RemoveKey(key); 
        }

		public void SetFITSValue(string key, object val, string comment = null)
		{
			// COMMENT, HISTORY and blank keys always add a new card that carries only the comment
			// text. The value is ignored, and repeated calls pile up cards.
			if (key == "COMMENT" || key == "HISTORY" || key == String.Empty)
			{
				FITSCard cmt = new FITSCard(key, null, comment);
				primaryHDU.Insert(cmt);
			} else
			{
				// An existing card keeps its place. Its value is replaced and its comment is set
				// to the argument, which is null when none is given.
				if (primaryHDU.IndexOf(key) > -1)
				{
					primaryHDU.setValue(key, val);
					primaryHDU.setComment(key, comment);
				}
				else
				{
					// A missing key is added as a new card. Its position is chosen by the header's
					// Insert.
					FITSCard card = new FITSCard(key, val, comment);
					primaryHDU.Insert(card);
				}
			}
		}

        /// <summary>
        /// Builds an ISO-style timestamp by hand with two-digit fields and three-digit
        /// milliseconds. For example, 7 h 5 min 3 s 42 ms gives T07:05:03.042. The year is not
        /// padded.
        /// </summary>
        private static string ISODate(DateTime d)
        {
            return d.Year + "-" + 
                   d.Month.ToString("0").PadLeft(2,'0') + "-" +
                   d.Day.ToString("0").PadLeft(2, '0') + "T" +
                   d.Hour.ToString("0").PadLeft(2, '0') + ":" +
                   d.Minute.ToString("0").PadLeft(2, '0') + ":" +
                   d.Second.ToString("0").PadLeft(2, '0') + "." +
                   d.Millisecond.ToString("0").PadLeft(3, '0');
        }

        /// <summary>
        /// Raised by GetFITSValue when a key has no value.
        /// </summary>
        private class KeyException : Exception
		{
			  public KeyException() {}
			  public KeyException(string key) : base("Property not set: " + key){}
		}
		#region Dispose
		/// <summary>
		/// Releases the header and cache rows so they can be collected. The reader and its stream
		/// are not touched, so a stream passed to the constructor must still be closed by its
		/// owner.
		/// </summary>
		public void Dispose() {
			primaryHDU = null;
			if (cache != null)
			{
				for (int i=0; i < cache.Length; i++)
					cache[i] = null;
				cache = null;
			}
		}
  		#endregion
	}
}
