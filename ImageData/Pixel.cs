using System;

namespace ImageData
{
	/// <summary>
	/// Pixel weights for aperture photometry.
	/// </summary>
	public static class Pixel
	{
		/// <summary>
		/// Fraction of pixel (x, y), the unit square centred at (x, y), that lies inside the circle of radius r centred at (xc, yc).
		/// </summary>
		public static double Pixwt(double xc, double yc, double r, int x, int y)
		{
			double x0 = Math.Max(x - 0.5 - xc, -r), x1 = Math.Min(x + 0.5 - xc, r);
			double y0 = y - 0.5 - yc, y1 = y + 0.5 - yc;
			if (x1 <= x0) return 0;
			double[] cuts = { x0, x1, Chord(r, y0), -Chord(r, y0), Chord(r, y1), -Chord(r, y1) };
			Array.Sort(cuts);
			double area = 0;
			for (int i = 0; i < cuts.Length - 1; i++)
			{
				double a = Math.Max(cuts[i], x0), b = Math.Min(cuts[i + 1], x1);
				if (b <= a) continue;
				double s = Chord(r, (a + b) / 2);
				bool topCircle = s < y1, bottomCircle = -s > y0;
				if ((topCircle ? s : y1) <= (bottomCircle ? -s : y0)) continue;
				area += (topCircle ? CircleIntegral(r, b) - CircleIntegral(r, a) : y1 * (b - a))
					- (bottomCircle ? CircleIntegral(r, a) - CircleIntegral(r, b) : y0 * (b - a));
			}
			return area;
		}

		// Half chord of the circle at offset t from its centre (0 outside it).
		static double Chord(double r, double t)
		{
			return Math.Sqrt(Math.Max(r * r - t * t, 0));
		}

		// Integral of the half chord from 0 to t.
		static double CircleIntegral(double r, double t)
		{
			t = Math.Max(-r, Math.Min(r, t));
			return 0.5 * (t * Chord(r, t) + r * r * Math.Asin(t / r));
		}
	}
}
