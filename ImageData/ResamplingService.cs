/*
 * Resizes a two-dimensional float array indexed [x, y] with a separable filter in two passes.
 * Resample first filters along x into an intermediate array of the new width and the old height,
 * then filters that array along y. For each target pixel, Contributions turns the selected Filter
 * into normalized weights over a run of source pixels: Support gives the kernel's half width and
 * Kernel evaluates it, with Cubic and Sinc as helpers. Filter is read on every weight computation,
 * so setting it between calls changes the next result.
 */
using System;

namespace ImageData
{
	/// <summary>
	/// Resamples a pixel array to a new size with a separable filter (ResamplingFilters).
	/// </summary>
	public class ResamplingService
	{
		public ResamplingFilters Filter = ResamplingFilters.Box;

		/// <summary>
		/// Returns input resampled to nWidth x nHeight, first along x, then along y.
		/// </summary>
		public float[,] Resample(float[,] input, int nWidth, int nHeight)
		{
			// w and h are the source sizes along the first and the second index.
			int w = input.GetLength(0), h = input.GetLength(1);
			float[,] work = new float[nWidth, h];
			float[,] output = new float[nWidth, nHeight];
			for (int x = 0; x < nWidth; x++)
			{
				double[] weights; int first;
				// The weights depend only on the target column, so they are computed once per x
				// and reused for every row.
				Contributions(w, nWidth, x, out weights, out first);
				for (int y = 0; y < h; y++)
				{
					double v = 0;
					// first + k stays within 0..w-1 because Contributions clamps the range of
					// contributing pixels.
					for (int k = 0; k < weights.Length; k++) v += weights[k] * input[first + k, y];
					work[x, y] = (float)v;
				}
			}
			// The second pass reads only work, which already has the target width, so it filters
			// nWidth columns rather than w.
			for (int y = 0; y < nHeight; y++)
			{
				double[] weights; int first;
				Contributions(h, nHeight, y, out weights, out first);
				for (int x = 0; x < nWidth; x++)
				{
					double v = 0;
					for (int k = 0; k < weights.Length; k++) v += weights[k] * work[x, first + k];
					output[x, y] = (float)v;
				}
			}
			return output;
		}

		// Normalized weights of the source pixels first.. that make target pixel i of a line of n from a line of size.
		void Contributions(int size, int n, int i, out double[] weights, out int first)
		{
			// When shrinking, stretch equals scale so the kernel widens to cover every source
			// pixel folded into one target; when enlarging it stays 1.
			double scale = (double)size / n, stretch = Math.Max(scale, 1.0);
			// Maps the target pixel's centre into source coordinates: size 40, n 17, i 0 gives
			// scale ≈ 2.353 and centre ≈ 0.676; Box then has radius ≈ 1.176, so source pixels 0
			// and 1 contribute.
			double centre = (i + 0.5) * scale - 0.5, radius = Support() * stretch;
			first = Math.Max(0, (int)Math.Ceiling(centre - radius));
			int last = Math.Min(size - 1, (int)Math.Floor(centre + radius));
			// If no source index falls inside the radius, the nearest pixel, clamped into the
			// line, is used alone.
			if (last < first) { first = Math.Min(size - 1, Math.Max(0, (int)Math.Round(centre))); last = first; }
			weights = new double[last - first + 1];
			double sum = 0;
			// Dividing by stretch maps the source offset back into kernel units; in the example
			// above, pixels 0 and 1 sit at about -0.287 and 0.138, both inside Box's 0.5, so each
			// gets 1.
			for (int k = 0; k < weights.Length; k++) sum += weights[k] = Kernel((first + k - centre) / stretch);
			// Normalizing makes the weights sum to 1, so a constant line stays constant; if they
			// sum to zero, every pixel gets an equal share.
			for (int k = 0; k < weights.Length; k++) weights[k] = sum == 0 ? 1.0 / weights.Length : weights[k] / sum;
		}

		/// <summary>
		/// Half width of the kernel in kernel units; the default of 2 covers CubicBSpline, Mitchell
		/// and CatmullRom.
		/// </summary>
		double Support()
		{
			switch (Filter)
			{
				case ResamplingFilters.Box: return 0.5;
				case ResamplingFilters.Triangle: case ResamplingFilters.Hermite: case ResamplingFilters.Cosine: return 1;
				case ResamplingFilters.Bell: case ResamplingFilters.Quadratic: case ResamplingFilters.QuadraticBSpline: return 1.5;
				case ResamplingFilters.Lanczos3: case ResamplingFilters.CubicConvolution: return 3;
				case ResamplingFilters.Lanczos8: return 8;
				default: return 2;
			}
		}

		double Kernel(double x)
		{
			double t = Math.Abs(x);
			// Offsets beyond the support weigh nothing, so the piecewise formulas below are never
			// used past their last piece.
			if (t > Support()) return 0;
			switch (Filter)
			{
				case ResamplingFilters.Box: return 1;
				case ResamplingFilters.Triangle: return 1 - t;
				case ResamplingFilters.Hermite: return (2 * t - 3) * t * t + 1;
				case ResamplingFilters.Cosine: return (Math.Cos(Math.PI * t) + 1) / 2;
				case ResamplingFilters.Bell: case ResamplingFilters.QuadraticBSpline: return t < 0.5 ? 0.75 - t * t : 0.5 * (t - 1.5) * (t - 1.5);
				case ResamplingFilters.Quadratic: return t < 0.5 ? 1 - 2 * t * t : t * t - 2.5 * t + 1.5;
				case ResamplingFilters.CubicBSpline: return Cubic(t, 1, 0);
				case ResamplingFilters.Mitchell: return Cubic(t, 1 / 3.0, 1 / 3.0);
				case ResamplingFilters.CatmullRom: return Cubic(t, 0, 0.5);
				case ResamplingFilters.Lanczos3: return Sinc(t) * Sinc(t / 3);
				case ResamplingFilters.Lanczos8: return Sinc(t) * Sinc(t / 8);
				default: // CubicConvolution
					if (t < 1) return 4 / 3.0 * t * t * t - 7 / 3.0 * t * t + 1;
					if (t < 2) return -7 / 12.0 * t * t * t + 3 * t * t - 59 / 12.0 * t + 2.5;
					return t * t * t / 12 - 2 / 3.0 * t * t + 1.75 * t - 1.5;
			}
		}

		// Cubic filters of the Mitchell-Netravali family.
		static double Cubic(double t, double b, double c)
		{
			// b and c select a member of the family: (1, 0) gives the cubic B-spline, (1/3, 1/3)
			// Mitchell and (0, 0.5) Catmull-Rom; this piece holds for t below 1, the next one up
			// to 2.
			if (t < 1) return ((12 - 9 * b - 6 * c) * t * t * t + (-18 + 12 * b + 6 * c) * t * t + (6 - 2 * b)) / 6;
			return ((-b - 6 * c) * t * t * t + (6 * b + 30 * c) * t * t + (-12 * b - 48 * c) * t + (8 * b + 24 * c)) / 6;
		}

		static double Sinc(double x)
		{
			// The zero case returns the limit 1 instead of dividing 0 by 0.
			return x == 0 ? 1 : Math.Sin(Math.PI * x) / (Math.PI * x);
		}
	}
}
