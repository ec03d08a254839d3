using System;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Reflection;
using System.Runtime.InteropServices;

using Statistics;
using FITSIO;

namespace ImageData
{
	/// <summary>
	///  converting basic image file formats to a grayscale double array
	///  input files: FITS or Grpahical file formats (JPG, GIF, BMP, TIFF, PNG)
	/// </summary>
	[ComVisible(false)]
	public class Image : IDisposable
	{
		public enum StatisticLevel
		{
			maximal,
			minimal
		}

		[StructLayout(LayoutKind.Explicit)]
		struct bytesToInt
		{
			[FieldOffset(0)] public int val;
			[FieldOffset(0)] public byte B;
			[FieldOffset(1)] public byte G;
			[FieldOffset(2)] public byte R;
			[FieldOffset(3)] public byte A;
		}

		
		#region variables
		int binx_ = 1;
		int biny_ = 1;
		int bitpix;

		bool keep_array;
		bool solved_;

		double centroidBlurWeight_ = 0;
		double black_;
		double[,] kernel = null;
		
		StarCollection stars = new StarCollection();
		bool iscolor;
		bool missingclipvalues;
		string filename = string.Empty;
		double white_;
		ImageStar SelectedStar_;
		ImageStatistics stats;
		int height_;
		int width_;
		int x_;
		int x0_;
		int y_;
		int y0_;
		float[,] pixarray;
		string objectname;
		string OBJCTDEC_;
		string OBJCTRA_;
		PixelFormat pixelformat = PixelFormat.Format16bppGrayScale;
		Bitmap  bitmap;
		Point  Click_;
		public  object Tag;
		FITSHeader primaryHDU;
		string errormessage;
		#endregion
		#region Constructors
		//using a filestream.
		public Image(Stream filestream)
		{
			stars.Image = this;
			byte[] b = new byte[7];
			filestream.Read(b, 0, 7);
			filestream.Position = 0;
			if ("SIMPLE" == System.Text.Encoding.ASCII.GetString(b).TrimEnd())
			{
				FITSImage fit = new FITSImage(filestream, true);
				if (fit.NAXIS == 2)
				{
					filestream.Position = 0;
					FITSHeader h = new FITSHeader(filestream);
					ApplyKeyProperties(h);
					fitsToPixelArray(fit);
					missingclipvalues = (black_ == 0 && white_ == 0);
					fit.Dispose();
				}
				else
				{
					fit.Dispose();
					throw new Exception("Not a 2-axis fits in filestream");
				}
			}
			else
				fromGraphicsFile(filestream);
		}

		
		public Image(string filename)
		{
			this.filename = filename;
			stars.Image = this;
			FileInfo f = new FileInfo(filename);

			if (!f.Exists)
			{
				throw new Exception("File does no exist: " + filename);
			}

			switch (Path.GetExtension(filename).ToLower())
			{
				case ".fit": fromFITS(filename); break;
				case ".fits": fromFITS(filename); break;
				case ".fts": fromFITS(filename); break;
				case ".gz": fromFITS(filename); break;

				case ".jpg": fromGraphicsFile(filename); break;
				case ".jpeg": fromGraphicsFile(filename); break;
				case ".png": fromGraphicsFile(filename); break;
				case ".gif": fromGraphicsFile(filename); break;
				case ".tif": fromGraphicsFile(filename); break;
				case ".tiff": fromGraphicsFile(filename); break;
				case ".bmp": fromGraphicsFile(filename); break;
				default: throw new Exception("No such file: " + filename);
			}
		}
		
		public Image(Bitmap Bitmap)
		{
			stars.Image = this;
			fromGraphicsBitmap(Bitmap);
		}

		private void fromFITS(string filename)
		{
			try
			{
				FITSImage fit = new FITSImage(filename, true);

				if (fit.FileError)
				{
					throw new Exception("Fits file error: " + filename + ", " + fit.ErrorMessage);
				}
				primaryHDU = fit.PrimaryHDU;
				if (fit.NAXIS == 2)
				{
					ApplyKeyProperties(primaryHDU);
					fitsToPixelArray(fit);
					
					fit.Dispose();
					fit = null;
				}
				else
				{
					fit.Dispose();
					fit = null;
					throw new Exception("Not a 2-axis fits: " + filename);
				}
			}
			catch (Exception e)
			{
				errormessage = "Error creating image from FITS: " + e.Message;
				return;
			}
		}

		private void fromGraphicsFile(string filename)
		{
			FileStream str = new FileStream(filename, FileMode.Open, FileAccess.Read);
			fromGraphicsFile(str);
			str.Close();
		}
		
		void fromGraphicsFile(Stream stream)
		{
			Bitmap b = (System.Drawing.Bitmap)System.Drawing.Image.FromStream(stream);

			x_ = 0;
			y_ = 0;
			width_ = b.Width;
			height_ = b.Height;
			iscolor = (b.PixelFormat == PixelFormat.Format24bppRgb | b.PixelFormat == PixelFormat.Format32bppArgb | b.PixelFormat == PixelFormat.Format32bppRgb);
			if (b.PixelFormat == PixelFormat.Format32bppArgb)
			{
				bitmap = new Bitmap(b);   // a copy that does not need the stream, which the caller closes
				b.Dispose();
				this.pixelformat = bitmap.PixelFormat;
			}
			else if (b.PixelFormat == PixelFormat.Format8bppIndexed)
			{
				bitpix = 8;
				black_ = 0;
				white_ = 255;
				BitmapData srcdata = b.LockBits(new Rectangle(0, 0, width_, height_), ImageLockMode.ReadOnly, b.PixelFormat);
				bitmap = new Bitmap(width_, height_, PixelFormat.Format32bppArgb);
				BitmapData destdata = bitmap.LockBits(new Rectangle(0, 0, width_, height_), ImageLockMode.ReadWrite, bitmap.PixelFormat);
				int offsetdest = destdata.Stride - (width_ * 4);
				byte[] newpix = new byte[destdata.Stride * height_];
				int offsetsource = srcdata.Stride - width_;
				byte[] grayscalepix = new byte[srcdata.Stride * height_];
				System.Runtime.InteropServices.Marshal.Copy(srcdata.Scan0, grayscalepix, 0, grayscalepix.Length);

				int index = 0;
				int newpixindex = 0;
				for (int r = 0; r < height_; r++)
				{
					for (int c = 0; c < width_; c++)
					{
						byte graylevel = grayscalepix[index++];
						newpix[newpixindex++] = graylevel;
						newpix[newpixindex++] = graylevel;
						newpix[newpixindex++] = graylevel;
						newpix[newpixindex++] = 255;
					}

					index += offsetsource;
					newpixindex += offsetdest;
				}
				b.UnlockBits(srcdata); b.Dispose(); b = null;
				System.Runtime.InteropServices.Marshal.Copy(newpix, 0, destdata.Scan0, newpix.Length);
				bitmap.UnlockBits(destdata);
				grayscalepix = null; newpix = null;
				this.pixelformat = bitmap.PixelFormat;
				iscolor = true;
			}
			else
			{
				//possibly indexed pixelformat but not grayscale ??
				bitmap = new Bitmap(b.Width, b.Height, PixelFormat.Format32bppArgb);
				Graphics g = Graphics.FromImage(bitmap);
				g.DrawImage(b, new Rectangle(new Point(0, 0), b.Size), 0, 0, b.Width, b.Height, GraphicsUnit.Pixel);
				g.Dispose();
				b.Dispose();
				this.pixelformat = bitmap.PixelFormat;
			}

		}

		private void fromGraphicsBitmap(Bitmap Bitmap)
		{
			x_ = 0;
			y_ = 0;
			width_ = Bitmap.Width;
			height_ = Bitmap.Height;
			if (Bitmap.PixelFormat == PixelFormat.Format32bppArgb)
			{
				bitmap = (Bitmap)Bitmap.Clone();
				this.pixelformat = Bitmap.PixelFormat;
			}

			else if (Bitmap.PixelFormat == PixelFormat.Format8bppIndexed)
			{
				bitmap = null;
				black_ = 0;
				white_ = 255;
				BitmapData srcdata = Bitmap.LockBits(new Rectangle(0, 0, width_, height_), ImageLockMode.WriteOnly, Bitmap.PixelFormat);
				pixarray = new float[width_, height_];
				int offsetsource = srcdata.Stride - width_;
				byte[] grayscalepix = new byte[srcdata.Stride * height_];
				System.Runtime.InteropServices.Marshal.Copy(srcdata.Scan0, grayscalepix, 0, grayscalepix.Length);
				int index = 0;
				for (int r = 0; r < height_; r++)
				{
					for (int c = 0; c < width_; c++)
					{
						pixarray[c, r] = grayscalepix[index++];
					}
					index += offsetsource;
				}
				Bitmap.UnlockBits(srcdata);
				this.pixelformat = PixelFormat.Format16bppGrayScale;
			}

			else
			{
				//possibly indexed pixelformat but not grayscale ??
				bitmap = new Bitmap(Bitmap.Width, Bitmap.Height, PixelFormat.Format32bppArgb);
				Graphics g = Graphics.FromImage(bitmap);
				g.DrawImage(Bitmap, new Rectangle(new Point(), Bitmap.Size), 0, 0, Bitmap.Width, Bitmap.Height, GraphicsUnit.Pixel);
				g.Dispose();
				this.pixelformat = Bitmap.PixelFormat;
			}


		}

		//CCD frame
		public Image(int[,] PixelArray)
		{
			stars.Image = this;
			keep_array = true;  
			x_ = 0;
			y_ = 0;
			width_ = PixelArray.GetLength(0);
			height_ = PixelArray.GetLength(1);
			bitpix = -32;

			pixarray = new float[width_, height_];
			for (int r = 0; r < height_; r++)
			{
				for (int c = 0; c < width_; c++)
				{
					pixarray[c, r] = PixelArray[c, r];
				}
			}
			normalizePixelArray(ref pixarray);
		}

		//Flat
		public Image(float[,] PixelArray)
		{
			stars.Image = this;
			pixarray = PixelArray;
			this.keep_array = true;
			bitpix = -32;
			x_ = 0;
			y_ = 0;
			width_ = pixarray.GetLength(0);
			height_ = pixarray.GetLength(1);
			normalizePixelArray(ref pixarray);
		}


		public Image(int[,] PixelArray, Rectangle SubFrame)
		{
			stars.Image = this;
			bitpix = -32;

			width_ = PixelArray.GetLength(0);
			height_ = PixelArray.GetLength(1);
			Rectangle img = new Rectangle(0, 0, width_, height_);
			Rectangle iscet = Rectangle.Intersect(SubFrame, img);

			if (iscet.Width > 0 && iscet.Height > 0)
			{
				x_ = iscet.X;
				y_ = iscet.Y;
				width_ = iscet.Width;
				height_ = iscet.Height;
				pixarray = pixelcopy_(PixelArray, iscet);
				normalizePixelArray(ref pixarray);
			}
		}

		public Image(FITSImage fit)
		{
			stars.Image = this;
			if (fit.NAXIS == 2)
			{
				primaryHDU = fit.PrimaryHDU;
				ApplyKeyProperties(primaryHDU);
				fitsToPixelArray(fit);
			}
			else
				throw new Exception("Not a 2-axis fits");
		}


		private void fitsToPixelArray(FITSImage fit)
		{
			pixarray = fit.getArrayOfSingle();
			missingclipvalues = (black_ == 0 && white_ == 0);
		}


		public Image(Image SourceImage, Rectangle rect)
		{
			Rectangle SourceFrame = new Rectangle(new Point(0, 0), SourceImage.Size);
			basecopy(SourceImage, Rectangle.Intersect(SourceFrame, rect));
			Click_ = new Point(rect.Width / 2, rect.Height / 2);
		}

		public Image(Image img, int clickx, int clicky, int box)
		{
			stars.Image = this;
			int boxx = Math.Min(box, img.width_);
			int boxy = Math.Min(box, img.height_);
			int dx = Math.Min(Math.Max(0, clickx - boxx / 2), img.width_ - boxx);
			int dy = Math.Min(Math.Max(0, clicky - boxy / 2), img.height_ - boxy);

			Rectangle r = new Rectangle(dx, dy, boxx, boxy);

			basecopy(img, r);
			Click_ = new Point(clickx - r.X, clicky - r.Y);
		}

		public Image(Image img, int x, int y, int width, int height)
		{
			stars.Image = this;
			Rectangle newsubframe = Rectangle.Intersect(img.Rect, new Rectangle(x, y, width, height));
			basecopy(img, newsubframe);
		}
		#endregion
		#region helper functions
		void normalizePixelArray(ref float[,] a)
		{
			float maxi = 0.0f;
			for (int r = 0; r < height_; r++)
				for (int c = 0; c < width_; c++)
					if (a[c, r] > maxi)
						maxi = a[c, r];

			float f = 1.0f / maxi;
			for (int r = 0; r < height_; r++)
				for (int c = 0; c < width_; c++)
					a[c, r] *= f;
		}

		#endregion

		/// <summary>
		/// Sets a position (known star position) and returns the ImageStar object;
		/// </summary>
		public ImageStar Find(Point clickPos, double background, int aperture, bool fromStarCollection)
		{
			if (stars.Count == 0 || !fromStarCollection)
			{
				ImageStar star = new ImageStar();
				star.Image = this;
				star.X = -1;
				star.Y = -1;

				if (pixarray == null)
				{
					return star;
				}

				Point iPeak = maxPixLoc(pixarray, background, clickPos, aperture);
				star.Saturated = (pixarray[iPeak.X, iPeak.Y] > 59000);

				double[] dpos = CentroidByCentreOfMass(pixarray, background, iPeak, aperture);
				if (dpos != null)
				{
					star.X = dpos[0];
					star.Y = dpos[1];
					star.PeakValue = pixarray[(int)star.X, (int)star.Y];

					star.RawFlux = getFlux(pixarray, background, star.X, star.Y, aperture);

				}
				return star;
			}

			double dist = int.MaxValue;
			ImageStar res = null;
			double dx = clickPos.X;
			double dy = clickPos.Y;
			Rectangle r = new Rectangle(clickPos.X - aperture / 2, clickPos.Y - aperture / 2, aperture, aperture);
			foreach (ImageStar st in stars)
			{
				if (r.Contains((int)st.X, (int)st.Y))
				{
					double dist1 = (Math.Pow(st.X - dx, 2) + Math.Pow(st.Y - dy, 2));
					if (dist1 < dist)
					{
						dist = dist1;
						res = st;
					}
				}
			}
			if (res != null)
			{
				if (res.CatIdentification == null)
				{
					res.CatIdentification = "unknown";
				}
				if (res.PeakValue == 0)
				{
					res.PeakValue = pixarray[(int)res.X, (int)res.Y];
				}
				res.Image = this;
			}
			return res;
		}

		/// <summary>
		/// Locates a position in a region around the clicked position with highest aperture flux.  
		/// (in the local boxsize-area, and maximal measured using the aperture radius. 
		/// returns the position in the array with maximal aperture flux in the box around the clicked position. 
		/// </summary>
		/// <param name="pixmat"> value array</param>
		/// <param name="background">background value</param>
		/// <param name="clickPoint">position</param>
		/// <param name="searchSquare">clickposition different from center of gravity position would result in flux errors. Thus we set it to the center of the search square as clickpos</param>
		/// <param name="aperture">circular aperture</param>
		/// <returns></returns>
		public Point maxPos(float[,] pixmat, double background, Point clickPoint, int searchSquare, double aperture)
		{
			Rectangle imgframe = new Rectangle(0, 0, pixmat.GetLength(0), pixmat.GetLength(1));
			//Center method
			int xORIG = clickPoint.X - searchSquare / 2;
			int yORIG = clickPoint.Y - searchSquare / 2;
			Rectangle searchFrame = new Rectangle(xORIG, yORIG, searchSquare, searchSquare);
			searchFrame = Rectangle.Intersect(imgframe, searchFrame);
			Point peakloc = new Point();
			double maxval = 0.0;

			for (int r = searchFrame.Y; r < searchFrame.Bottom; r++)
				for (int c = searchFrame.X; c < searchFrame.Right; c++)
				{
					double flux = getFlux(pixmat, background, c + 0.5, r + 0.5, aperture); //Pixel centers
					if (flux > maxval)
					{
						maxval = flux;
						peakloc = new Point(c, r);
					}
				}

			return peakloc;
		}

		/// <summary>
		/// Locates a position in a region around the clicked position with highest pixel value 
		/// (in the local boxsize-area,
		/// returns the position in the array with maximal value in the box around the clicked position. 
		/// </summary>
		/// <param name="pixmat"> value array</param>
		/// <param name="background">background value</param>
		/// <param name="clickPoint">position</param>
		/// <param name="aperture">side of the search square</param>
		/// <returns></returns>
		public Point maxPixLoc(float[,] pixmat, double background, Point clickPoint, int aperture)
		{
			Rectangle imgframe = new Rectangle(0, 0, pixmat.GetLength(0), pixmat.GetLength(1));
			int xORIG = clickPoint.X - aperture / 2;
			int yORIG = clickPoint.Y - aperture / 2;
			Rectangle searchFrame = new Rectangle(xORIG, yORIG, aperture, aperture);
			searchFrame = Rectangle.Intersect(imgframe, searchFrame);
			Point peakloc = new Point();
			double maxval = 0;

			for (int r = searchFrame.Y; r < searchFrame.Bottom; r++)
				for (int c = searchFrame.X; c < searchFrame.Right; c++)
				{
					double value = pixmat[c, r] - background;
					if (value > maxval)
					{
						maxval = value;
						peakloc = new Point(c, r);
					}
				}

			return peakloc;
		}

		//AIJ (Pixel centers as input. centroidX, centroidY between 0 and 1.. which could represent a star falling in between 4 pixels)
		private double getFlux(float[,] pixmap, double background, double centroidX, double centroidY, double aperture)
		{
			Rectangle imgframe = new Rectangle(0, 0, pixmap.GetLength(0), pixmap.GetLength(1));
			Rectangle roi = new Rectangle((int)(centroidX - aperture / 2.0) - 1, (int)(centroidY - aperture / 2.0) - 1, (int)aperture + 1, (int)aperture + 1);  //inputs pixel numbers starting at 0
			roi = Rectangle.Intersect(roi, imgframe);
			double retval = 0;
			for (int row = 0; row <= roi.Height - 1; row++)
			{
				for (int col = 0; col <= roi.Width - 1; col++)
				{
					int icol = col + roi.X;
					int irow = row + roi.Y;
					double value = pixmap[icol, irow] - background;
					if (value < 0) { value = 0; }

					double weight = Pixel.Pixwt(centroidX, centroidY, aperture / 2.0, icol, irow);
					retval += value * weight;
				}
			}
			return retval;
		}

		/// <summary>
		/// Centroids centre of mass using MaxPos as the initial position. - 
		/// </summary>
		/// <param name="pixmat"></param>
		/// <param name="background"></param>
		/// <param name="clickPos"></param>
		/// <param name="BoxSize"></param>
		/// <returns></returns>
		private double[] CentroidByCentreOfMass(float[,] pixmat, double background, Point clickPos, int BoxSize)
		{
			int w = pixmat.GetLength(0);
			int h = pixmat.GetLength(1);

			Rectangle searchSquare = new Rectangle(clickPos.X - BoxSize / 2, clickPos.Y - BoxSize / 2, BoxSize, BoxSize);
			searchSquare = Rectangle.Intersect(new Rectangle(0, 0, w, h), searchSquare);
			w = searchSquare.Width;
			h = searchSquare.Height;


			if (searchSquare.Width < 7 || searchSquare.Height < 7)
				return null;

			int plus_x = searchSquare.X;
			int plus_y = searchSquare.Y;
			double sumX = 0.0;
			double sumY = 0.0;
			double[,] pixarray = new double[w, h];
			for (int row = 0; row <= h - 1; row++)
			{
				for (int col = 0; col <= w - 1; col++)
				{
					pixarray[col, row] = pixmat[col + plus_x, row + plus_y] - background;
					if (pixarray[col, row] < 0) { pixarray[col, row] = 0; }
				}
			}

			if (kernel != null)  //do 2d gausian filtering of this. 
				Blur(pixarray, kernel);

			double sum = 0.0;
			for (int row = 0; row <= h - 1; row++)
				for (int col = 0; col <= w - 1; col++)
				{
					double value = pixarray[col, row];
					if (value < 0) { value = 0; }
					sum += (double)value;
				}
			if (sum == 0)
				return null;

			for (int col = 0; col <= w - 1; col++)
				for (int row = 0; row <= h - 1; row++)
				{
					double value = pixarray[col, row];
					if (value < 0) { value = 0; }
					sumX += col * value;
				}
			sumX = sumX / sum;

			for (int row = 0; row <= h - 1; row++)
				for (int col = 0; col <= w - 1; col++)
				{
					double value = pixarray[col, row];
					if (value < 0) { value = 0; }

					sumY += row * value;
				}
			sumY = sumY / sum;
			return new double[] { plus_x + sumX, plus_y + sumY };
		}

		/// <summary>
		/// Returns the value from the pixelarray. Caller must ensure that x and y are within safe limits
		/// </summary>
		public float GetPixel(int x, int y)
		{
			if (x < 0 | x >= width_ | y < 0 | y >= height_)
			{
				throw new Exception("GetPixel, bad parameters x =" + x.ToString() + ", y=" + y.ToString());
			}
			if (pixarray == null)
			{
				return bitmap.GetPixel(x, y).GetBrightness();
			}

			return pixarray[x, y];
		}

		public float GetPixel(Point p)
		{
			return GetPixel(p.X, p.Y);
		}


		public Color GetPixelColor(int x, int y)
		{
			if (x < 0 | x >= width_ | y < 0 | y >= height_)
				throw new Exception("GetPixel, bad parameters x =" + x.ToString() + ", y=" + y.ToString());
			return bitmap.GetPixel(x, y);
		}

		#region variables
		/// <summary>Gets the BinX of camera for image.</summary>
		public int BinX
		{
			get { return binx_; }
		}

		/// <summary>Gets the BinY of camera for image.</summary>
		public int BinY
		{
			get { return biny_; }
		}

		/// <summary>
		/// Image creator may set a centroiding blurweight.
		/// </summary>
		public double CentroidBlurWeight
		{
			get { return centroidBlurWeight_; }
			set
			{
				this.centroidBlurWeight_ = value;
				if (value == 0)
				{
					kernel = null;
					return;
				}
				kernel = calculateKernel(3, centroidBlurWeight_);
			}
		}

		/// <summary>
		/// Gets  Bitmap representation ( 32 argb representation ) of the pixelarray
		/// </summary>
		public Bitmap Bitmap
		{
			get { return bitmap; }
		}

		/// <summary>Gets the number of bits per pixels</summary>
		public int BitPix
		{
			get { return bitpix; }
		}

		/// <summary>Gets or sets blackpoint level (minimum pixel value)</summary>
		public double Black
		{
			get { return black_; }
			set { black_ = value; }
		}

		/// <summary>Gets the clicked position sent from CreateFromSubImage. Points at an appropriate star in the image.</summary>
		public Point Click
		{
			get { return Click_; }
		}

		/// <summary> </summary>
		public string ErrorMessage
		{
			get { return errormessage; }
		}

		public DateTime ExposureStartUTC { get { return exposureStart; } }
		DateTime exposureStart;


		/// <summary>Gets Filename for image, empty if image was not read from disk</summary>
		public string Filename
		{
			get { return filename; }
		}


		/// <summary> Gets Height, y-size of image </summary>
		public int Height
		{
			get { return height_; }
		}

		/// <summary>Stores image statistic values</summary>
		public Statistics.ImageStatistics ImageStatistics
		{
			get { return stats; }
		}

		///<summary>Checks if it is a Graphicsbitmap with 3 color axis</summary>
		public bool IsColor
		{
			get { return iscolor; }
		}

		/// <summary>Checks for existing blackpoints and whitepoints in FITS header</summary>
		public bool MissingClipValues
		{
			get { return missingclipvalues; }
		}


		/// <summary>Any star selected in the image. Affected by the Find function</summary>
		public ImageStar SelectedStar
		{
			get { return SelectedStar_; }
			set { SelectedStar_ = value; }
		}



		/// <summary> </summary>
		public StarCollection Stars
		{
			get { return stars; }
		}


		/// <summary>Gets the location of the Image</summary>
		public Point Location
		{
			get { return new Point(x_, y_); }
		}

		/// <summary>Gets Objects declination if stored in FITS header</summary>
		public string OBJCTDEC
		{
			get { return OBJCTDEC_; }
		}

		/// <summary>Gets Objects right ascension if stored in FITS header</summary>
		public string OBJCTRA
		{
			get { return OBJCTRA_; }
		}

		/// <summary>Gets  Objects name if stored in FITS header</summary>
		public string ObjectName
		{
			get { return objectname; }
		}

		/// <summary> Gets the offset area) in whichthe Image resides</summary>
		public Size Offset
		{
			get { return new Size(x0_, y0_); }
		}


		/// <summary> Gets the array of pixelvalues</summary>
		public float[,] PixelArray
		{
			get { return pixarray; }
		}

		/// <summary>Gets the pixelformat</summary>
		public PixelFormat PixelFormat
		{
			get { return pixelformat; }
		}


		/// <summary>Gets primary fits header data unit (incl keyword/text array in case of FITS file)</summary>
		public FITSHeader PrimaryHDU
		{
			get { return primaryHDU; }
			set
			{
				primaryHDU = value;
				if (primaryHDU != null)
					ApplyKeyProperties(primaryHDU);
			}
		}

		/// <summary>Gets the rectangle representation of the image</summary>
		public Rectangle Rect
		{
			get { return new Rectangle(this.Location, this.Size); }
		}


		/// <summary>Gets the image Size, in a structure containing image width and height.</summary>
		public Size Size
		{
			get { return new Size(width_, height_); }
		}

		/// <summary>Indicates platesolved image</summary>
		public bool Solved
		{
			get { return solved_; }
		}


		/// <summary>Gets image statistic values of this image</summary>
		public ImageStatistics Statistics
		{
			get { return stats; }
		}

		/// <summary>Gets white-blackpoint range</summary>
		public double BandWidth { get { return white_ - black_; } }


		/// <summary>Gets subframe area of this image</summary>
		public Rectangle SubFrame
		{
			get { return new Rectangle(new Point(x0_, y0_), Size); }
		}

		/// <summary>Indicates a valid image, valid = false if something in the input shouldnt be accepted, see code..</summary>
		public bool valid { get { return string.IsNullOrEmpty(errormessage); } }

		/// <summary>Gets or sets image whitepoint value</summary>
		public double White
		{
			get { return white_; }
			set { white_ = value; }
		}


		/// <summary>Gets width, x-size of image</summary>
		public int Width
		{
			get { return width_; }
		}


		/// <summary>Gets offset x in CCD chip, only affects sub-frame images</summary>
		public int X
		{
			get { return x_; }
		}
		/// <summary>Gets frame x in whole CCD (or subframe x if this is a sub-frame of another image)/chip, only affects sub-frame images</summary>
		public int X0
		{
			get { return x0_; }
		}
		/// <summary>Gets offset y in CCD chip, only affects sub-frame images</summary>
		public int Y
		{
			get { return y_; }
		}
		/// <summary>Gets frame  X in whole CCD (or subframe Y coordinate of this is a sub-frame of another image)/chip, only affects sub-frame images</summary>
		public int Y0
		{
			get { return y0_; }
		}
		#endregion

		#region methods
		/// <summary>
		/// Reads image properties (size, exposure start, object, coordinates, binning, clip values, plate solution) from a header
		/// </summary>
		public void ApplyKeyProperties(FITSHeader hdu)
		{
			iscolor = (hdu.getInteger("NAXIS") == 3);
			width_ = hdu.NAXIS[0];
			height_ = hdu.NAXIS[1];
			if (hdu.IndexOf("DATE-OBS") > -1)
			{
				DateTime.TryParse(hdu.getString("DATE-OBS"), out exposureStart);
			}
			if (hdu.IndexOf("OBJECT") > -1)
			{
				objectname = hdu.getString("OBJECT");
			}
			if (hdu.IndexOf("OBJCTDEC") > -1 && hdu.IndexOf("OBJCTRA") > -1)
			{
				OBJCTDEC_ = hdu.getString("OBJCTDEC");
				OBJCTRA_ = hdu.getString("OBJCTRA");
			}
			if (hdu.IndexOf("XBINNING") > -1 && hdu.IndexOf("YBINNING") > -1)
			{
				binx_ = hdu.getInteger("XBINNING");
				biny_ = hdu.getInteger("YBINNING");
			}
			if (hdu.IndexOf("CBLACK") > -1 && hdu.IndexOf("CWHITE") > -1)
			{
				black_ = hdu.getDouble("CBLACK");
				white_ = hdu.getDouble("CWHITE");
			}
			solved_ = hdu.ContainsWCS();
		}

		/// <summary>Overrides whatever statistics has been previously set on this image. See also SetStatistics.</summary>
		/// <param name="BlackpointLevel">BlackpointLevel</param>
		/// <param name="WhitepointLevel">WhitepointLevel</param>
		public void SetStatistics(double BlackpointLevel, double WhitepointLevel, bool calculateBackground)
		{
			stats = new ImageStatistics(pixarray, BlackpointLevel, WhitepointLevel);
			black_ = stats.Black;
			white_ = stats.White;
		}

		public void SetStatistics(ImageStatistics statisticinfo)
		{
			stats = statisticinfo.Copy();
			black_ = stats.Black;
			white_ = stats.White;
		}


		/// <summary> Sets the camera binningmode of the image.</summary>
		/// <param name="binx">Camera binning in x direction. Camera must implement this functionality</param>
		/// <param name="biny">Camera binning in y direction. Camera must implement this functionality</param>
		public void SetBinning(int binx, int biny)
		{
			binx_ = binx;
			biny_ = biny;
		}

		/// <summary>
		/// Sets the white and blackpoint levels
		/// </summary>
		/// <param name="black"></param>
		/// <param name="white"></param>
		public void SetBlackWhite(double black, double white)
		{
			this.black_ = black;
			this.white_ = white;
		}


		private void basecopy(Image img, Rectangle r)
		{
			if (r.Width > 0 && r.Height > 0)
			{
				FieldInfo[] fi = typeof(Image).GetFields(BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic);
				foreach (FieldInfo f in fi)
				{
					if (f.FieldType == typeof(int) | f.FieldType == typeof(double) | f.FieldType == typeof(bool) | f.FieldType == typeof(string)) //Copy only simple constant fields.
						f.SetValue(this, f.GetValue(img));
				}

				x0_ = r.X;
				y0_ = r.Y;
				x_ += r.X;
				y_ += r.Y;
				width_ = r.Width;
				height_ = r.Height;
				pixarray = pixelcopy(img.pixarray, r);
				pixelformat = img.PixelFormat;
				if (pixelformat == PixelFormat.Format32bppArgb)
				{
					//no GetPixel
					bitmap = new Bitmap(width_, height_, PixelFormat.Format32bppArgb);
					Graphics g = Graphics.FromImage(bitmap);
					g.DrawImage(img.bitmap, new Rectangle(new Point(), this.Size), r.X, r.Y, r.Width, r.Height, GraphicsUnit.Pixel);
					g.Dispose();
				}

				foreach (ImageStar star in img.Stars)
				{
					if (this.SubFrame.Contains((int)star.X, (int)star.Y))
					{
						ImageStar newStar = star.Clone();
						newStar.X -= x0_;
						newStar.Y -= y0_;
						this.stars.Add(newStar);
					}
				}
			}
			else
			{
				errormessage = "Bad frame: " + r.ToString();
			}
		}


		int[,] pixelcopy(int[,] sourcearray, Rectangle subf)
		{
			int[,] newarray = new int[subf.Width, subf.Height];
			for (int r = 0; r < subf.Height; r++)
				for (int c = 0; c < subf.Width; c++)
					newarray[c, r] = sourcearray[subf.X + c, subf.Y + r];
			return newarray;
		}
		float[,] pixelcopy(float[,] sourcearray, Rectangle subf)
		{
			if (sourcearray == null)
				return null;
			float[,] newarray = new float[subf.Width, subf.Height];
			for (int r = 0; r < subf.Height; r++)
				for (int c = 0; c < subf.Width; c++)
					newarray[c, r] = sourcearray[subf.X + c, subf.Y + r];
			return newarray;
		}

		float[,] pixelcopy_(int[,] sourcearray, Rectangle subf)
		{
			float[,] newarray = new float[subf.Width, subf.Height];

			for (int r = 0; r < subf.Height; r++)
				for (int c = 0; c < subf.Width; c++)
					newarray[c, r] = sourcearray[subf.X + c, subf.Y + r];
			return newarray;

		}

		void applyConstValue(ref float[,] a, float value, float maxClip, float minClip)
		{
			for (int i = 0; i < a.GetLength(1); i++)
				for (int j = 0; j < a.GetLength(0); j++)
				{
					a[j, i] += value;
					if (a[j, i] > maxClip)
						a[j, i] = maxClip;
					if (a[j, i] < minClip)
						a[j, i] = minClip;
				}
		}



		static double[,] calculateKernel(int lenght, double weight)
		{
			double[,] kernel = new double[lenght, lenght];
			double kernelsum = 0;
			int foff = lenght / 2;
			double distancesquare = 0;
			double factor = 1 / (2 * Math.PI * Math.Pow(weight, 2));

			for (int y = -foff; y <= foff; y++)
				for (int x = -foff; x <= foff; x++)
				{
					distancesquare = (x * x + y * y) / (2 * (weight * weight));
					kernel[y + foff, x + foff] = factor * Math.Exp(-distancesquare);
					kernelsum += kernel[y + foff, x + foff];
				}


			for (int x = 0; x < lenght; x++)
				for (int y = 0; y < lenght; y++)
					kernel[x, y] /= kernelsum;

			return kernel;
		}

		void Blur(double[,] mat, double[,] kernel)
		{
			int w = mat.GetLength(0);
			int h = mat.GetLength(1);

			int foff = (kernel.GetLength(0) - 1) / 2;
			double[,] source = (double[,])mat.Clone();


			for (int y = foff; y < h - foff; y++)
			{
				for (int x = foff; x < w - foff; x++)
				{
					mat[x, y] = 0;
					for (int h0 = -foff; h0 < (foff + 1); h0++)
					{
						for (int w0 = -foff; w0 < (foff + 1); w0++)
						{
							mat[x, y] += kernel[w0 + foff, h0 + foff] * source[x + w0, y + h0];
						}
					}
				}
			}
		}

		#endregion

		#region IDisposable Members

		public void Dispose()
		{
			if (!keep_array)
			{
				pixarray = null;
			}

			if (stars != null)
			{
				stars.Clear();
				stars = null;
			}

			if (bitmap != null)
				bitmap.Dispose();
			bitmap = null;
		}

		#endregion
	}
}
