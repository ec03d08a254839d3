using System;
using System.Runtime.InteropServices;

namespace ImageData
{
	/// <summary>
	/// Calculates screen pixel values to image pixel values using the GTF (gamma transfer function).
	/// </summary>
	[ComVisible(false)]
	public class ScreenTransferFunction
	{
		/// <summary>
		/// Default shadows clipping in standard deviations.
		/// </summary>
		public const double SHADOWS_CLIP=-2.8;
		/// <summary>
		/// Default target background value.
		/// </summary>
		public const double TARGET_BKG=0.25;
		
		private double c0;
		/// <summary>
		/// Gets calculated screen pixel intensity value for the shadows.
		/// </summary>
		public double ShadowClip
		{
			get{return c0;}
		}
		private double c1;				//used for highlights clipping
		/// <summary>
		/// Gets calculated screen pixel intensity value for the highligths.
		/// </summary>
		public double HighlightClip
		{
			get{return c1;}
		}

		private bool inverted;
		/// <summary>
		/// Gets whether or not the function is inverted.
		/// </summary>
		public bool Inverted
		{
			get{return inverted;}
		}
		
		private double m_;
		/// <summary>
		/// Midtone balance parameter, calculated from target background and shadows clipping.
		/// </summary>
		public double MidtonesBalance
		{
			get{return m_;}
		}
		
		private double ShadowsClipping_=SHADOWS_CLIP;
		/// <summary>
		/// Shadow values beyond this number of standard deviations down from image median are clipped;
		/// highlight values beyond this number of standard deviations up from image median, are overexposed.
		/// </summary>
		public double ShadowsClipping
		{
			get{return ShadowsClipping_;}
		}

		private double TargetBackground_=TARGET_BKG;
		/// <summary>
		/// Gets the target background brightness.
		/// </summary>
		public double TargetBackground
		{
			get{return TargetBackground_;}
		}
		/// <summary>
		/// Initializes a Screen Tranfer Function for the specified image, using default parameters: 
		/// ShadowsClip=SHADOWS_CLIP=-2.8 standard deviations from median
		/// TargetBackground=TARGET_BKG=0.25 normalized intensity (between 0 and 1)
		/// </summary>
		/// <param name="image"></param>
		public ScreenTransferFunction(Image image)
		{
			this.evaluate(image, SHADOWS_CLIP, TARGET_BKG);
		}
		/// <summary>
		/// Initializes a Screen Tranfer Function for the specified image, using given parameters.
		/// </summary>
		/// <param name="image">The Image object.</param>
		/// <param name="ShadowsClipping">Shadow values beyond this number of standard deviations down from image median are clipped;
		/// highlight values beyond this number of standard deviations up from image median, are overexposed.</param>
		/// <param name="TargetBackground">The target background brightness, normalized intensity between 0 and 1.</param>
		public ScreenTransferFunction(Image image, double ShadowsClipping, double TargetBackground)
		{
			this.evaluate(image, ShadowsClipping, TargetBackground);

		}
		/// <summary>
		/// Calculates c0, c1, inverted, and m parameters for GTF.
		/// </summary>
		/// <param name="image">The image used for calculations.</param>
		/// <param name="ShadowsClipping">Shadows clipping for automatic STF.</param>
		/// <param name="TargetBackground">Target background for automatic STF.</param>
		void evaluate(Image image, double ShadowsClipping, double TargetBackground)
		{
			if (image == null) return;
			if (image.Statistics == null)
				image.SetStatistics(0.0,0.0,false);
			double Median=image.Statistics.Median;
			double AvgDev=image.Statistics.AvgDev;
			inverted = Median > 0.5;
			//Note that STF's ShadowsClippingFactor can make c0 go up to MedianPixel+1.5MAD, and RejectionHighPercent can 
			//make c1 as low as MedianPixel-1.5MAD
			//(limiting the code to [0, 1] for robustness):
			if (inverted) {									//Inverted parameters:
				this.c0 = (0.0);							//zero
				this.c1=Median-ShadowsClipping*AvgDev;		//whitepoint set for 2.8 sigmas below Median (default)
				this.c1= ScreenTransferFunction.Range(c1,0.0,1.0);	//in range [0-1]
				this.m_=1.0-FindMidtonesBalance(TargetBackground, this.c1 - Median);	//obtain function adjusted to target background level
			} else {
				this.c0 =Median+ShadowsClipping*AvgDev;
				c0 = ScreenTransferFunction.Range(c0,0.0,1.0);
				this.c1 = 1.0;
				this.m_ = FindMidtonesBalance(TargetBackground, Median - this.c0);
			}
			this.ShadowsClipping_ = ShadowsClipping;
			this.TargetBackground_ = TargetBackground;
		}
		/// <summary>
		/// Sets and gets midtone balance (MTB) for specified target background (v0) to source background (v1) transformation
		/// </summary>
		/// <param name="v0">Base image target background intensity (typically in range 0-0.5).</param>
		/// <param name="v1">Base image background intensity</param>
		/// <returns>The required midtones balance.</returns>
		public static double FindMidtonesBalance(double v0, double v1, double eps=0.00005)
		{
			if (v1 <= 0.0) return 0.0;	// v0 -> 0
			if (v1 >= 1.0) return 1.0;	// v0 -> 1
			double left,right;		//half-intervale ini flage
			double m;					//midtones balance function parameter (middle between left and right)
			v0 = Range(v0, 0.0, 1.0);
			if (v1 < v0) {
				left = 0.0;
				right = 0.5;
			} else {
				left = 0.5;
				right = 1.0;
			}
			while (true) {
				m = (left + right)/2.0;							//equation parameter between left and right
				double v2 = MidtonesTransfer(m, v1);			//apply midtones balance transform
				if (Math.Abs(v2 - v0) < eps)
					return m;
				if (v2 < v0) {
					right = m;		 							// m < m0
				} else {
					left = m;									// m > m0
				}
			}
		}
		#region Helpers (public)
		/// <summary>
		/// Clips a value into a specified range.
		/// </summary>
		/// <param name="v">Value to be clipped.</param>
		/// <param name="minval">Lowest allowed value (usually 0)</param>
		/// <param name="maxval">Highest allowed value</param>
		/// <returns></returns>
		public static double Range(double v, double minval, double maxval)
		{
			if (v < minval)
				return minval;
			if (v > maxval)
				return maxval;
			return v;
		}
		/// <summary>
		/// Midtones Transfer Function (MTF) from Pixinsight's Screen Transfer Function tool, with shortcuts for 0 and 1.
		/// </summary>
		/// <param name="m">Midtone balance.</param>
		/// <param name="x">The value to transform.</param>
		/// <returns>The MTF output value, given a source value x.</returns>
		public static double MidtonesTransfer(double m, double x)
		{
			if (x == 0.0)
				return 0.0;
			if (x == 1.0)
				return 1.0;
			double m_1=m-1;
			return (m_1*x)/((m+m_1)*x-m);
		}
		#endregion
	}
}
