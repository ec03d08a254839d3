/*
 * xUnit tests that check pixel weights, star finding, colour display, resampling, FITS reading and
 * writing, image statistics, IDL-style helpers and linear regression, each through small synthetic
 * inputs with known answers. Several tests write fixed names in the temporary folder, so they
 * overwrite those files on every run.
 */
using System;
using System.Drawing;
using System.IO;
using FITSIO;
using ImageData;
using Xunit;

public class ImageDataTests
{
	[Fact]
	public void PixwtGivesTheOverlapOfPixelAndCircle()
	{
		// A radius-3 circle centred on the pixel covers it fully; pixel 14 spans 13.5 to 14.5
		// while the circle ends at 13, so it gets nothing.
		Assert.Equal(1.0, Pixel.Pixwt(10, 10, 3, 10, 10), 9);
		Assert.Equal(0.0, Pixel.Pixwt(10, 10, 3, 14, 10), 9);
		// The circle's centre on a corner of the pixel: a quarter of the circle falls into it.
		Assert.Equal(Math.PI * 0.25 / 4, Pixel.Pixwt(9.5, 9.5, 0.5, 10, 10), 9);
		// Summed over every pixel that the circle touches, the weights give its area.
		double r = 100, sum = 0;
		// The range -150..150 holds the whole radius-100 circle around (0.3, -0.2), so every
		// touched pixel is summed.
		for (int y = -150; y <= 150; y++) for (int x = -150; x <= 150; x++) sum += Pixel.Pixwt(0.3, -0.2, r, x, y);
		Assert.Equal(Math.PI * r * r, sum, 6);
	}

	[Fact]
	public void FindPicksTheNearestStoredStarInsideTheApertureBox()
	{
		var img = new ImageData.Image(new float[50, 50]);
		img.Stars.Add(new ImageStar { X = 20, Y = 20 });
		img.Stars.Add(new ImageStar { X = 24, Y = 21 });
		img.Stars.Add(new ImageStar { X = 40, Y = 40 });
		// Around (23, 21) the star at (24, 21) lies 1 away and the one at (20, 20) about 3.16, so
		// the nearer one is expected.
		ImageStar found = img.Find(new Point(23, 21), 0, 10, true);
		Assert.Equal(24, found.X);
		Assert.Equal("unknown", found.CatIdentification);
		Assert.Same(img, found.Image);
		// No stored star lies within the box around (5, 5), so null is expected.
		Assert.Null(img.Find(new Point(5, 5), 0, 10, true));
	}

	[Fact]
	public void FindCentroidsABlurredStarAtTheEdgeAndGivesUpOnAnEmptyBox()
	{
		var pixels = new float[40, 40];
		// Two Gaussian blobs of peak 1000, one centred at (20, 20) and one at (38, 10), only one
		// pixel from the last column.
		for (int x = 0; x < 40; x++) for (int y = 0; y < 40; y++)
			pixels[x, y] = (float)(1000 * Math.Exp(-((x - 20) * (x - 20) + (y - 20) * (y - 20)) / 8.0) + 1000 * Math.Exp(-((x - 38) * (x - 38) + (y - 10) * (y - 10)) / 8.0));
		var img = new ImageData.Image(pixels) { CentroidBlurWeight = 1 };
		// The start point is one pixel off on each axis, yet the centroid is expected within two
		// decimals of (20, 20).
		ImageStar star = img.Find(new Point(21, 19), 0, 11, false);
		Assert.Equal(20, star.X, 2);
		Assert.Equal(20, star.Y, 2);
		Assert.Equal(10, img.Find(new Point(37, 10), 0, 11, false).Y, 1);
		// Near (7, 7) both blobs have fallen to almost nothing, and the test expects a result with
		// X of -1.
		Assert.Equal(-1, img.Find(new Point(7, 7), 0.5, 15, false).X);   // nothing above the background
	}

	[Fact]
	public void AnInvertedColourFileShowsEachChannelInvertedOnce()
	{
		string png = Path.Combine(Path.GetTempPath(), "imagedata_argb.png");
		using (var bmp = new Bitmap(4, 3, System.Drawing.Imaging.PixelFormat.Format32bppArgb))
		{
			for (int x = 0; x < 4; x++) for (int y = 0; y < 3; y++) bmp.SetPixel(x, y, Color.FromArgb(255, 200, 100, 50));
			bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png);
		}
		var view = new View { Image = new ImageData.Image(png) };
		view.Create(1);
		view.Invert = true;
		// Each channel of (200, 100, 50) subtracted from 255 gives (55, 155, 205); setting Invert
		// after Create must invert once, not twice.
		Assert.Equal(Color.FromArgb(255, 55, 155, 205), view.Bitmap.GetPixel(1, 1));
	}

	[Fact]
	public void ResamplingKeepsAFlatFieldFlatAtTheNewSize()
	{
		var flat = new float[40, 30];
		for (int x = 0; x < 40; x++) for (int y = 0; y < 30; y++) flat[x, y] = 0.25f;
		var service = new ResamplingService { Filter = ResamplingFilters.QuadraticBSpline };
		// One target size is smaller and one larger than 40 x 30, so both the widened kernel and
		// the plain one are used.
		foreach (var size in new[] { new Size(17, 11), new Size(95, 70) })
		{
			float[,] res = service.Resample(flat, size.Width, size.Height);
			Assert.Equal(size.Width, res.GetLength(0));
			Assert.Equal(size.Height, res.GetLength(1));
			foreach (float v in res) Assert.Equal(0.25f, v, 5);
		}
	}

	[Fact]
	public void FitsHeaderAndPixelsAreWrittenAndReadBack()
	{
		string file = Path.Combine(Path.GetTempPath(), "fitsio_test.fit");
		var fit = new FITSImage(BitpixNums.BITPIX_FLOAT, 3, 2);
		fit.OBJECT = "M 67";
		fit.SaveDirect(file, new float[] { 1, 2, 3, 4, 5, 6 }, true);
		var h = new FITSHeader(file);
		h.read();
		h.Close();
		Assert.True(h.Exists("NAXIS1", "OBJECT"));
		Assert.Equal("M 67", h.getString("OBJECT"));
		Assert.Equal(3, h.getInteger("NAXIS1"));
		var back = new FITSImage(file, true);
		// Values above 1 are normalised to 0..1 when read.
		Assert.True(back.Normalized);
		// The stored values 1 to 6 read back as (v − 1) / (6 − 1): element [1, 0] holds 2, giving
		// 0.2, and [2, 1] holds 6, giving 1.
		Assert.Equal(0.2f, back.getArrayOfSingle()[1, 0], 5);
		Assert.Equal(1f, back.getArrayOfSingle()[2, 1], 5);
		back.Dispose();
	}

	[Fact]
	public void FitsCardsKeepCommentsQuotesAndRealsUnderAnyCulture()
	{
		var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
		// German formatting uses a comma as decimal separator, so the cards must still parse and
		// write a dot.
		System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
		try
		{
			var exposure = new FITSCard("EXPTIME = 30.5 / exposure".PadRight(80));
			Assert.Equal(30.5, exposure.Value);
			Assert.Equal("exposure", exposure.Comment);
			// A D exponent is read like E: 1.5D+03 equals 1500.
			Assert.Equal(1500.0, new FITSCard("GAIN    =              1.5D+03".PadRight(80)).Value);
			// A doubled quote inside a string stands for one quote, and trailing blanks are
			// dropped.
			Assert.Equal("O'Hara", new FITSCard("OBSERVER= 'O''Hara  '".PadRight(80)).Value);
			foreach (double d in new[] { 1e-5, 123456789.0 })
				Assert.Equal(d, new FITSCard(new FITSCard("SCALE", d, null).ToString()).Value);
		}
		finally
		{
			System.Threading.Thread.CurrentThread.CurrentCulture = culture;
		}
	}

	[Fact]
	public void A16BitImageSavesBackItsOwnValuesAndKeepsAFileItMayNotOverwrite()
	{
		string src = Path.Combine(Path.GetTempPath(), "fitsio_short.fit"), dst = Path.Combine(Path.GetTempPath(), "fitsio_short_out.fit");
		// The file starts four 2880-byte blocks long; after writing, two blocks are expected, so
		// leftover bytes of the older file must not remain.
		File.WriteAllBytes(src, new byte[4 * 2880]);   // an older, longer file under the same name
		var hdr = new FITSHeader();
		hdr.Add("SIMPLE", true, null); hdr.Add("BITPIX", 16, null); hdr.Add("NAXIS", 2, null);
		hdr.Add("NAXIS1", 3, null); hdr.Add("NAXIS2", 2, null); hdr.Add("BZERO", 1000.0, null); hdr.Add("END", null, "");
		// With BZERO 1000 the stored shorts -2000..9000 stand for -1000..10000.
		using (var w = new FITSWriter(src)) { hdr.write(w); w.writeShort(new short[] { -2000, -1000, 0, 2000, 5000, 9000 }); w.writeFill(); }
		Assert.Equal(2 * 2880, new FileInfo(src).Length);
		var img = new FITSImage(src, true);   // no DATAMAX; the values are normalised from -1000 up
		float[] pixels = img.getVectorOfSingle();
		img.Save(dst, true);
		img.Save(dst, true);
		float[] back = new FITSImage(dst, true).getVectorOfSingle();
		for (int i = 0; i < pixels.Length; i++) Assert.Equal(pixels[i], back[i], 4);
		// Saving without permission to overwrite must throw, as must putting shorts into this
		// image; afterwards the pixels must be unchanged.
		Assert.ThrowsAny<Exception>(() => img.Save(dst, false));
		Assert.ThrowsAny<Exception>(() => img.SaveDirect(dst, pixels, false));
		Assert.ThrowsAny<Exception>(() => img.PutArray(new short[6]));
		Assert.Equal(pixels, img.getVectorOfSingle());
	}

	/// <summary>
	/// Returns at most 7 bytes per Read, so readers must loop until a request is filled.
	/// </summary>
	class TrickleStream : MemoryStream
	{
		public TrickleStream(byte[] bytes) : base(bytes) { }
		public override int Read(byte[] buffer, int offset, int count) { return base.Read(buffer, offset, Math.Min(count, 7)); }
	}

	[Fact]
	public void AHeaderReadMidStreamSeeksFromItsOwnStartAndShortReadsAreCompleted()
	{
		string file = Path.Combine(Path.GetTempPath(), "fitsio_stream.fit");
		new FITSImage(BitpixNums.BITPIX_FLOAT, 3, 2).SaveDirect(file, new float[] { 1, 2, 3, 4, 5, 6 }, true);
		// One empty 2880-byte block precedes the FITS bytes, so the header starts at offset 2880.
		byte[] fits = File.ReadAllBytes(file), framed = new byte[2880 + fits.Length];
		fits.CopyTo(framed, 2880);
		var viaReader = new FITSHeader();
		viaReader.read(new FITSReader(new TrickleStream(framed) { Position = 2880 }));
		// The data starts one header block after the header's own start: 2880 + 2880.
		Assert.Equal(2 * 2880, viaReader.Seek(FITSStreamSeek.ToData));
		var viaStream = new FITSHeader();
		viaStream.read(new TrickleStream(framed) { Position = 2880 });
		Assert.Equal(2880, viaStream.Seek(FITSStreamSeek.ToHeader));
		Assert.Equal(1f, new FITSImage(new TrickleStream(fits), true).getVectorOfSingle()[5], 5);
	}
}

public class StatisticsTests
{
	[Fact]
	public void ImageStatisticsLocateThePixelsOfAnOblongFrameAndLeaveThemUnscaled()
	{
		var pixels = new float[10, 8];   // [x, y]
		// Values stay within 100..112, so the planted 900 and -20 are the unique extremes in a
		// frame that is wider than tall.
		for (int x = 0; x < 10; x++) for (int y = 0; y < 8; y++) pixels[x, y] = 100 + (x * 8 + y) * 7 % 13;
		pixels[7, 2] = 900;
		pixels[2, 5] = -20;
		var stats = new Statistics.ImageStatistics(pixels, 0, 1.0);
		Assert.Equal(new Point(7, 2), stats.MaxPos);
		Assert.Equal(new Point(2, 5), stats.MinPos);
		Assert.Equal(900, stats.White);
		Assert.Equal(stats.StdDev, stats.Sigma, 6);
		var copy = stats.Copy();
		copy.getBackGround();
		stats.getHistogram();
		stats.getBackGround();
		// The copy gets its background without a histogram first, and the averages must still
		// match.
		Assert.Equal(copy.AvgBrightness, stats.AvgBrightness, 9);
		Assert.Equal(1, stats.Histogram[0]);
	}

	[Fact]
	public void IdlWhereAndShiftActOnEveryNonzeroElementAndBothAxes()
	{
		// WHERE returns the indices of the nonzero elements, here 1 and 3.
		Assert.Equal(new[] { 1, 3 }, (int[])Statistics.IDL.WHERE(new[] { 0, 5, 0, 2 }));
		var a = new double[3, 3];
		a[0, 0] = 1;
		// Shifting by 1 on the first axis and 2 on the second moves the element at [0, 0] to [1,
		// 2].
		Assert.Equal(1, Statistics.IDL.Shift(a, 1, 2)[1, 2]);
	}
}

public class RegressionTests
{
	[Fact]
	public void LinearRegressionRecoversInterceptAndSlope()
	{
		double b = 0, c = 0;
		// The points lie on y = 1 + 0.5x, so the intercept 1 and the slope 0.5 are expected.
		Regression.Regression.LinearRegression(new double[] { 0.5, 1, 2, 4 }, new double[] { 1.25, 1.5, 2, 3 }, ref b, ref c);
		Assert.Equal(1.0, b, 9);
		Assert.Equal(0.5, c, 9);
	}
}
