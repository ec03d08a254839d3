using System.Collections.Generic;

namespace ImageData
{
	/// <summary>
	/// A star located in an Image: position (pixels), peak value, aperture flux and its catalog identification.
	/// </summary>
	public class ImageStar
	{
		public Image Image;
		public double X;
		public double Y;
		public double PeakValue;
		public double RawFlux;
		public bool Saturated;
		public string CatIdentification;
		public double InnerAperture;

		public ImageStar Clone()
		{
			return (ImageStar)MemberwiseClone();
		}
	}

	/// <summary>
	/// The stars of an Image.
	/// </summary>
	public class StarCollection : List<ImageStar>
	{
		public Image Image;
	}
}
