/*
 * Names the resampling filter kernels; View picks QuadraticBSpline when it scales a float pixel
 * array.
 */
namespace ImageData
{
    public enum ResamplingFilters
    {
        Box,
        Triangle,
        Hermite,
        Bell,
        CubicBSpline,
        Lanczos3,
        Mitchell,
        Cosine,
        CatmullRom,
        Quadratic,
        QuadraticBSpline,
        CubicConvolution,
        Lanczos8
    }
}
