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
		Assert.Equal(1.0, Pixel.Pixwt(10, 10, 3, 10, 10), 9);
		Assert.Equal(0.0, Pixel.Pixwt(10, 10, 3, 14, 10), 9);
		// The circle's centre on a corner of the pixel: a quarter of the circle falls into it.
		Assert.Equal(Math.PI * 0.25 / 4, Pixel.Pixwt(9.5, 9.5, 0.5, 10, 10), 9);
		// Summed over every pixel that the circle touches, the weights give its area.
		double r = 100, sum = 0;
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
		ImageStar found = img.Find(new Point(23, 21), 0, 10, true);
		Assert.Equal(24, found.X);
		Assert.Equal("unknown", found.CatIdentification);
		Assert.Same(img, found.Image);
		Assert.Null(img.Find(new Point(5, 5), 0, 10, true));
	}

	[Fact]
	public void ResamplingKeepsAFlatFieldFlatAtTheNewSize()
	{
		var flat = new float[40, 30];
		for (int x = 0; x < 40; x++) for (int y = 0; y < 30; y++) flat[x, y] = 0.25f;
		var service = new ResamplingService { Filter = ResamplingFilters.QuadraticBSpline };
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
		Assert.Equal(0.2f, back.getArrayOfSingle()[1, 0], 5);
		Assert.Equal(1f, back.getArrayOfSingle()[2, 1], 5);
		back.Dispose();
	}
}

public class RegressionTests
{
	[Fact]
	public void LinearRegressionRecoversInterceptAndSlope()
	{
		double b = 0, c = 0;
		Regression.Regression.LinearRegression(new double[] { 0.5, 1, 2, 4 }, new double[] { 1.25, 1.5, 2, 3 }, ref b, ref c);
		Assert.Equal(1.0, b, 9);
		Assert.Equal(0.5, c, 9);
	}
}
