/*
 * Static helpers for one- and two-dimensional numeric arrays: allocation, index ramps, elementwise
 * arithmetic, sub-ranges, sums, transposes, circular shifts, convolution, extrema and index
 * searches. No method writes into its input arrays; results go into newly allocated arrays, or
 * into a copy made by Copy. Copy, MAX, MIN and the one-argument WHERE accept an Array of any rank.
 * They turn a running linear index into per-dimension indices using the strides from
 * getcumulativelengths, so they visit elements in row-major order. The pairwise mult and sub
 * return null when shapes differ, while WHERE throws for element types it does not handle.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;
using System.Linq;


namespace Statistics
{
    /// <summary>
    /// Holds only static members and no state, so calls are independent and can come in any order;
    /// ComVisible(false) keeps the type from being exposed to COM.
    /// </summary>
    [ComVisible(false)]
    public class IDL
    {
        /// <summary>
        /// Returns the an array of bools with given dimension
        /// </summary>
        /// <param name="dim1"></param>
        /// <returns></returns>
        public static bool[] BoolArr(int dim1)
        {
            return new bool[dim1];
        }

        
        /// <summary>
        /// Allocates a zero-filled byte matrix of dim1 by dim2; a negative size throws
        /// OverflowException, as any array creation does.
        /// </summary>
        public static byte[,] bytarr(int dim1, int dim2)
        {
            return new byte[dim1, dim2];
        }

        /// <summary>
        /// Filters a matrix with a square kernel whose side is read from Kernel's first dimension
        /// only, then divides each output cell by Scale. Center picks one of two alignments
        /// described below; both return an array the same size as Mat.
        /// </summary>
        public static double[,] CONVOL(double[,] Mat, double[,] Kernel, bool Center, double Scale = 1.0)
        {
            int kerneldim = Kernel.GetLength(0);
            int image_x = Mat.GetLength(0);
            int image_y = Mat.GetLength(1);
            double[,] resOut = new double[image_x, image_y];
            if (Center == true)
            {
                // Offsets run from -kernelposition to kerneldim-1-kernelposition: a 3x3 kernel
                // gives kernelposition 1 and offsets -1..1, while a 4x4 kernel gives 2 and offsets
                // -2..1, one more on the negative side.
                int kernelposition = kerneldim / 2;
                for (int X = 0; X <= image_x - 1; X++)
                {
                    for (int Y = 0; Y <= image_y - 1; Y++)
                    {
                        for (int Xoff = 0; Xoff <= kerneldim - 1; Xoff++)
                        {
                            for (int Yoff = 0; Yoff <= kerneldim - 1; Yoff++)
                            {
                                int Xcal = X + Xoff - kernelposition;
                                int Ycal = Y + Yoff - kernelposition;
                                // Neighbours outside the image are skipped, which acts like zero
                                // padding; at cell (0,0) with a 3x3 kernel only the four weights
                                // Kernel[1..2,1..2] contribute. The kernel is applied unflipped,
                                // so Kernel[0,0] weights Mat[X-1,Y-1].
                                if (Xcal > -1 & Ycal > -1 & Xcal < image_x & Ycal < image_y)
                                {
                                    resOut[X, Y] += (Mat[Xcal, Ycal] * Kernel[Xoff, Yoff]);
                                }
                            }
                        }

                        // The division is done once per cell after the sum; the default Scale of 1
                        // leaves sums unchanged, and a Scale of 0 gives infinities or NaN under
                        // double arithmetic rather than an exception.
                        resOut[X, Y] /= Scale;
                    }
                }
            }
            else
            {
                for (int X = 0; X <= image_x - 1; X++)
                {
                    for (int Y = 0; Y <= image_y - 1; Y++)
                    {
                        for (int Xoff = 0; Xoff <= kerneldim - 1; Xoff++)
                        {
                            for (int Yoff = 0; Yoff <= kerneldim - 1; Yoff++)
                            {
                                // Only cells whose indices are both at least kerneldim-1 are
                                // computed, so the first kerneldim-1 rows and columns stay 0; with
                                // a 3x3 kernel every cell with X<2 or Y<2 is 0. The test does not
                                // depend on the offsets and keeps X-Xoff and Y-Yoff from going
                                // negative.
                                if (X >= (kerneldim - 1) & Y >= (kerneldim - 1))
                                {
                                    // Offsets are subtracted here, so the kernel is flipped:
                                    // Kernel[0,0] weights Mat[X,Y] and Kernel[2,2] weights
                                    // Mat[X-2,Y-2]. The window therefore ends at the output cell
                                    // instead of being centred on it.
                                    resOut[X, Y] += (Mat[X - Xoff, Y - Yoff] * Kernel[Xoff, Yoff]);
                                }
                            }
                        }

                        resOut[X, Y] /= Scale;
                    }
                }
            }
            return resOut;
        }

        /// <summary>
        /// One-dimensional filter with the kernel centred on each sample and not flipped (Kernel[0]
        /// weights Vec[n-Midpoint]), each result then divided by Scale.
        /// </summary>
        public static double[] CONVOL(double[] Vec, double[] Kernel, double Scale = 1.0)
        {
            int N = Vec.GetLength(0);
            int M = Kernel.GetLength(0);
            int Midpoint = M / 2;
            double[] Res = new double[N];
            for (int n = 0; n <= N - 1; n++)
            {
                for (int m = 0; m <= M - 1; m++)
                {
                    // Samples closer than Midpoint to either end stay 0, which keeps every read
                    // inside Vec. For N=10 and a kernel of 3, Midpoint is 1 and only n=1..8 are
                    // filled. A kernel of 4 gives Midpoint 2, fills n=2..7 and reads
                    // Vec[n-2..n+1].
                    if (n >= Midpoint & n < (N - Midpoint))
                    {
                        Res[n] += Vec[n + m - Midpoint] * Kernel[m];
                    }
                }

                // Scale also divides the unfilled edge samples, which stay 0 for any nonzero
                // Scale.
                Res[n] /= Scale;
            }

            return Res;
        }

        /// <summary>
        /// Copies an array, including nested arrays. Other objects are returned as they are.
        /// </summary>
        /// <param name="objectToCopy"></param>
        /// <returns></returns>
        public static Object Copy(Object objectToCopy)
        {
            if (objectToCopy == null)
            {
                return null;
            }
            else
            {
                object ObjectCopy;
                if (objectToCopy.GetType().IsArray)
                {
                    Array source = (Array)objectToCopy;
                    // Clone gives a new array with the same bounds; for value-type elements that
                    // already copies the data, so no element-by-element walk is needed.
                    Array copyArray = (Array)source.Clone();
                    // For reference-type elements, such as the inner arrays of a jagged array,
                    // each slot is replaced by a recursive Copy, so arrays are duplicated at every
                    // depth while non-array objects inside stay shared.
                    if (!source.GetType().GetElementType().IsValueType)
                    {
                        int[] position = new int[source.Rank];
                        int[] cum_length = getcumulativelengths(source);
                        for (int n = 0; n <= source.Length - 1; n++)
                        {
                            // Converts the linear index n into one index per dimension using
                            // row-major strides: for a 2x3 array the strides are [3,1], so n=4
                            // gives position [4/3%2, 4/1%3] = [1,1].
                            for (int r = source.Rank - 1; r >= 0; r--)
                                position[r] = n / cum_length[r] % source.GetLength(r);
                            copyArray.SetValue(Copy(source.GetValue(position)), position);
                        }
                    }
                    ObjectCopy = copyArray;
                    return ObjectCopy;
                }
                else
                    return objectToCopy;
            }
        }

        /// <summary>
        /// Builds the ramp 0, 1, ..., count-1 as doubles; a count of 0 gives an empty array and a
        /// negative count throws OverflowException at allocation.
        /// </summary>
        public static double[] Findgen(int count)
        {
            double[] ary = new double[count];
            for (int i = 0; i <= ary.Length - 1; i++)
                ary[i] = i;
            return ary;
        }

        public static double[,] @float(int[,] intarray)
        {
            int n0 = intarray.GetLength(0);
            int n1 = intarray.GetLength(1);
            double[,] ary = new double[n0, n1];
            for (int i = 0; i <= n0 - 1; i++)
            {
                for (int j = 0; j <= n1 - 1; j++)
                    ary[i, j] = Convert.ToDouble(intarray[i, j]);
            }

            return ary;
        }

        /// <summary>
        /// One-dimensional form of the int-to-double conversion, element by element into a new
        /// array.
        /// </summary>
        public static double[] @float(int[] intarray)
        {
            int n0 = intarray.GetLength(0);
            double[] ary = new double[n0];
            for (int i = 0; i <= n0 - 1; i++)
                ary[i] = Convert.ToDouble(intarray[i]);
            return ary;
        }

        /// <summary>
        /// Returns the an array of floats with given dimension
        /// </summary>
        /// <param name="dim1"></param>
        /// <returns></returns>
        public static double[] fltarr(int dim1)
        {
            return new double[dim1];
        }
        /// <summary>
        /// Returns the an array of floats with given dimension
        /// </summary>
        /// <param name="dim1"></param>
        /// <param name="dim2"></param>
        /// <returns></returns>
        public static double[,] fltarr(int dim1, int dim2)
        {
            return new double[dim1, dim2];
        }


        /// <summary>
        /// Integer counterpart of Findgen: element i holds i, so Indgen(4) is [0,1,2,3].
        /// </summary>
        public static int[] Indgen(int count)
        {
            int[] ary = new int[count];
            for (int i = 0; i <= ary.Length - 1; i++)
                ary[i] = i;
            return ary;
        }

        /// <summary>
        /// Returns the an array of integers with given dimension
        /// </summary>
        /// <param name="dim1"></param>
        /// <returns></returns>
        public static int[] IntArr(int dim1)
        {
            return new int[dim1];
        }
        /// <summary>
        /// Returns the an array of integers with given dimension
        /// </summary>
        /// <param name="dim1"></param>
        /// <param name="dim2"></param>
        /// <returns></returns>
        public static int[,] IntArr(int dim1, int dim2)
        {
            return new int[dim1, dim2];
        }

        /// <summary>
        /// Scans every element of a float matrix for the smallest value and widens it to double.
        /// Starting from float.MaxValue means an empty matrix returns float.MaxValue, and NaN
        /// elements never compare less, so they are passed over.
        /// </summary>
        public static double MatMin(float[,] mat)
        {
            float min = float.MaxValue;

            float currentValue;
            foreach (float valueTemp in mat)
            {
                currentValue = valueTemp;
                if (currentValue < min)
                    min = currentValue;
            }

            return min;
        }

        /// <summary>
        /// Largest element of an int or double array of any rank, returned boxed; other element
        /// types give null. The running value is a double even for int arrays, so the boxed result
        /// is always a double and must be unboxed as one.
        /// </summary>
        public static object MAX(System.Array a)
        {

            Type aType = a.GetType();
            if (aType.IsArray)
            {
                int[] i = new int[a.Rank];
                int[] cum_length = getcumulativelengths(a);
                if (aType.GetElementType() == typeof(int))
                {
                    // Seeded with int.MinValue so any element can replace it; an empty int array
                    // returns int.MinValue converted to double.
                    double mean = int.MinValue;
                    for (int n = 0; n < a.Length; n++)
                    {
                        // Same row-major stride conversion as in Copy, turning n into the index
                        // tuple i.
                        for (int r = a.Rank - 1; r >= 0; r--)
                            i[r] = n / cum_length[r] % a.GetLength(r);
                        int val = (int)a.GetValue(i);
                        if (val > mean)
                            mean = val;
                    }
                    return mean;
                }

                else if (aType.GetElementType() == typeof(double))
                {
                    // double.MinValue is the most negative finite double, and an empty array
                    // returns it; NaN elements fail the comparison and are ignored.
                    double mean = double.MinValue;
                    for (int n = 0; n < a.Length; n++)
                    {
                        for (int r = a.Rank - 1; r >= 0; r--)
                            i[r] = n / cum_length[r] % a.GetLength(r);
                        double val = (double)a.GetValue(i);
                        if (val > mean)
                            mean = val;
                    }
                    return mean;
                }
                else
                    return null;

            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Mirror of MAX: smallest element of an int or double array of any rank, boxed as a double
        /// in both cases, or null for other element types.
        /// </summary>
        public static object MIN(System.Array a)
        {

            Type aType = a.GetType();
            if (aType.IsArray)
            {
                int[] i = new int[a.Rank];
                int[] cum_length = getcumulativelengths(a);
                if (aType.GetElementType() == typeof(int))
                {
                    // An empty int array returns int.MaxValue as a double, and an empty double
                    // array returns double.MaxValue.
                    double mean = int.MaxValue;
                    for (int n = 0; n < a.Length; n++)
                    {
                        for (int r = a.Rank - 1; r >= 0; r--)
                            i[r] = n / cum_length[r] % a.GetLength(r);
                        int val = (int)a.GetValue(i);
                        if (val < mean)
                            mean = val;
                    }
                    return mean;
                }

                else if (aType.GetElementType() == typeof(double))
                {
                    double mean = double.MaxValue;
                    for (int n = 0; n < a.Length; n++)
                    {
                        for (int r = a.Rank - 1; r >= 0; r--)
                            i[r] = n / cum_length[r] % a.GetLength(r);
                        double val = (double)a.GetValue(i);
                        if (val < mean)
                            mean = val;
                    }
                    return mean;
                }
                else
                    return null;

            }
            else
            {
                return null;
            }
        }
        /// <summary>
        /// Elementwise (Hadamard) product, not a matrix product; returns null if the shapes differ
        /// in either dimension.
        /// </summary>
        public static double[,] mult(double[,] m1, double[,] m2)
        {
            int x_range = m1.GetLength(0);
            int y_range = m1.GetLength(1);
            if (x_range != m2.GetLength(0) | y_range != m2.GetLength(1))
            {
                return null;
            }
            else
            {
                double[,] resOut = new double[x_range, y_range];
                for (int i = 0; i <= x_range - 1; i++)
                {
                    for (int j = 0; j <= y_range - 1; j++)
                        resOut[i, j] = m1[i, j] * m2[i, j];
                }

                return resOut;
            }
        }

        /// <summary>
        /// Elementwise product of equal-length vectors, or null when the lengths differ; two empty
        /// vectors give an empty result.
        /// </summary>
        public static double[] mult(double[] v1, double[] v2)
        {
            if (v1.Length != v2.Length)
            {
                return null;
            }
            else
            {
                double[] resOut = new double[v1.Length];
                for (int i = 0; i <= resOut.Length - 1; i++)
                    resOut[i] = v1[i] * v2[i];
                return resOut;
            }
        }

        /// <summary>
        /// Multiplies every element by scalar into a new array of the same length.
        /// </summary>
        public static double[] mult(double[] v1, double scalar)
        {
            double[] resOut = new double[v1.Length];
            for (int i = 0; i <= resOut.Length - 1; i++)
                resOut[i] = v1[i] * scalar;
            return resOut;
        }

        /// <summary>
        /// Based on IDL's REPLICATE method.  Returns a 1D array where all values = input value.  Returned array is the type of the passed value.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="dim1">Array Dimension 1</param>
        /// <returns></returns>
        public static object REPLICATE(object value, int dim1)
        {
            // The type test is exact, so a boxed long, float or short yields null instead of being
            // converted; a null value throws NullReferenceException at GetType.
            if (value.GetType() == typeof(int))
            {
                int[] ary = IDL.IntArr(dim1);
                for (int i = 0; i <= dim1 - 1; i++)
                    ary[i] = Convert.ToInt32(value);
                return ary;
            }
            else if (value.GetType() == typeof(double))
            {
                double[] ary = IDL.fltarr(dim1);
                for (int i = 0; i <= dim1 - 1; i++)
                    ary[i] = Convert.ToDouble(value);
                return ary;
            }
            else
                return null;
        }

        /// <summary>
        /// Based on IDL's REPLICATE method, returns a 2D array where all values = input value.  
        /// </summary>
        /// <param name="n"></param>
        /// <param name="dim1">Array Dimension 1</param>
        /// <param name="dim2">Array Dimension 2 </param>
        /// <returns></returns>
        public static int[,] REPLICATE(int n, int dim1, int dim2)
        {
            //replicates 2D integer array
            int[,] ary = new int[dim1, dim2];
            // Every one of the dim1 x dim2 cells receives n, so REPLICATE(7, 2, 3) is a 2x3 matrix
            // of sevens.
            for (int i = 0; i <= dim1 - 1; i++)
            {
                for (int j = 0; j <= dim2 - 1; j++)
                    ary[i, j] = n;
            }

            return ary;
        }


        /// <summary>
        /// Shifts a matrix circularly by x along the first dimension and by y along the second,
        /// each through the one-dimensional Shift. Columns are read from A and written into the
        /// copy, then rows are read back from that copy, so the two shifts combine. Example:
        /// [[1,2],[3,4]] with x=1, y=0 gives [[3,4],[1,2]].
        /// </summary>
        public static double[,] Shift(double[,] A, int x, int y)
        {
            // Starting from a copy means that when x is 0 the row pass still works on A's values,
            // and A itself is never modified.
            double[,] Ashifted = (double[,])IDL.Copy(A);
            if (x != 0)
            {
                double[] Column = fltarr(A.GetLength(0));
                for (int j = 0; j <= A.GetLength(1) - 1; j++)
                {
                    for (int i = 0; i <= A.GetLength(0) - 1; i++)
                        Column[i] = A[i, j];
                    double[] colShifted = Shift(Column, x);
                    for (int i = 0; i <= colShifted.Length - 1; i++)
                        Ashifted[i, j] = colShifted[i];
                }
            }
            if (y != 0)
            {
                // One Row buffer is reused for every row, which works because the one-dimensional
                // Shift copies its input before rotating.
                double[] Row = fltarr(A.GetLength(1));
                for (int i = 0; i <= A.GetLength(0) - 1; i++)
                {
                    for (int j = 0; j <= A.GetLength(1) - 1; j++)
                        Row[j] = Ashifted[i, j];
                    double[] rowShifted = Shift(Row, y);
                    for (int j = 0; j <= rowShifted.Length - 1; j++)
                        Ashifted[i, j] = rowShifted[j];
                }
            }

            return Ashifted;
        }

        /// <summary>
        /// Rotates a vector circularly: a positive n moves elements toward higher indices with
        /// wrap-around, so [1,2,3] with n=1 becomes [3,1,2] and with n=-1 becomes [2,3,1]. The
        /// rotation is done one step at a time, so it costs |n| passes, and a shift by the array's
        /// length returns the original order.
        /// </summary>
        public static double[] Shift(double[] A, int n)
        {
            double[] res = (double[])IDL.Copy(A);
            int resLength = res.Length;
            if (n < 0)
            {
                for (int k = 0; k <= (-n) - 1; k++)
                {
                    // Each pass saves the first element, slides the rest down by one and puts the
                    // saved value at the end.
                    double temp = res[0];
                    for (int i = 1; i <= resLength - 1; i++)
                        res[i - 1] = res[i];
                    res[resLength - 1] = temp;
                }
            }
            else if (n > 0)
            {
                for (int k = 0; k <= n - 1; k++)
                {
                    // Each pass saves the last element and slides the rest up by one, working from
                    // the top down so no value is overwritten before it is read, then puts the
                    // saved value first.
                    double temp = res[resLength - 1];
                    for (int i = resLength - 1; i >= 1; i--)
                        res[i] = res[i - 1];
                    res[0] = temp;
                }
            }

            return res;
        }

        /// <summary>
        /// Extracts Values[StartIndex..EndIndex], both ends inclusive, and subtracts Reduction from
        /// each. StartIndex 2, EndIndex 4 and Reduction 10 on [0,10,20,30,40,50] gives [10,20,30].
        /// EndIndex = StartIndex-1 gives an empty array, and indices outside Values throw
        /// IndexOutOfRangeException.
        /// </summary>
        public static double[] SkySub(double[] Values, int StartIndex, int EndIndex, double Reduction = 0)
        {
            double[] Res = new double[EndIndex - StartIndex + 1];
            for (int i = 0; i <= Res.Length - 1; i++)
                Res[i] = Values[i + StartIndex] - Reduction;
            return Res;
        }

        /// <summary>
        /// Same inclusive extraction for int input; each int is widened to double before Reduction
        /// is subtracted, so the results are fractional when Reduction is.
        /// </summary>
        public static double[] SkySub(int[] Values, int StartIndex, int EndIndex, double Reduction = 0)
        {
            double[] Res = new double[EndIndex - StartIndex + 1];
            for (int i = 0; i <= Res.Length - 1; i++)
                Res[i] = Values[i + StartIndex] - Reduction;
            return Res;
        }

        /// <summary>
        /// Float input is widened to double, so the subtraction runs in double precision.
        /// </summary>
        public static double[] SkySub(float[] Values, int StartIndex, int EndIndex, double Reduction = 0)
        {
            double[] Res = new double[EndIndex - StartIndex + 1];
            for (int i = 0; i <= Res.Length - 1; i++)
                Res[i] = Values[i + StartIndex] - Reduction;
            return Res;
        }

        /// <summary>
        /// Elementwise a - b for equal-length int vectors, or null on a length mismatch; int
        /// subtraction wraps on overflow unless the build enables overflow checking.
        /// </summary>
        public static int[] sub(int[] a, int[] b)
        {
            int lengthA = a.Length;
            if (b.Length != lengthA)
            {
                return null;
            }
            else
            {
                int[] resOut = IntArr(lengthA);
                for (int i = 0; i <= lengthA - 1; i++)
                    resOut[i] = a[i] - b[i];
                return resOut;
            }
        }

        /// <summary>
        /// Two-dimensional form: null unless both dimensions match, otherwise a - b cell by cell.
        /// </summary>
        public static int[,] sub(int[,] a, int[,] b)
        {
            int X = a.GetLength(0);
            int Y = a.GetLength(1);
            if (b.GetLength(0) != X | b.GetLength(1) != Y)
            {
                return null;
            }
            else
            {
                int[,] resOut = IntArr(X, Y);
                for (int i = 0; i <= X - 1; i++)
                {
                    for (int j = 0; j <= Y - 1; j++)
                        resOut[i, j] = a[i, j] - b[i, j];
                }

                return resOut;
            }
        }

        /// <summary>
        /// Double vector difference with the same null-on-mismatch rule; NaN and infinities carry
        /// through the usual IEEE arithmetic.
        /// </summary>
        public static double[] sub(double[] a, double[] b)
        {
            int lengthA = a.Length;
            if (b.Length != lengthA)
            {
                return null;
            }
            else
            {
                double[] resOut = fltarr(lengthA);
                for (int i = 0; i <= lengthA - 1; i++)
                    resOut[i] = a[i] - b[i];
                return resOut;
            }
        }

        /// <summary>
        /// Double matrix difference; null unless both dimensions of b equal those of a.
        /// </summary>
        public static double[,] sub(double[,] a, double[,] b)
        {
            int X = a.GetLength(0);
            int Y = a.GetLength(1);
            if (b.GetLength(0) != X | b.GetLength(1) != Y)
            {
                return null;
            }
            else
            {
                double[,] resOut = fltarr(X, Y);
                for (int i = 0; i <= X - 1; i++)
                {
                    for (int j = 0; j <= Y - 1; j++)
                        resOut[i, j] = a[i, j] - b[i, j];
                }

                return resOut;
            }
        }

        /// <summary>
        /// Subtracts the same scalar from every element; the scalar overloads need no size check
        /// and never return null.
        /// </summary>
        public static int[] sub(int[] a, int b)
        {
            int lengthA = a.Length;
            int[] resOut = IntArr(lengthA);
            for (int i = 0; i <= lengthA - 1; i++)
                resOut[i] = a[i] - b;
            return resOut;
        }

        /// <summary>
        /// Matrix form of the scalar subtraction, same shape as a.
        /// </summary>
        public static int[,] sub(int[,] a, int b)
        {
            int X = a.GetLength(0);
            int Y = a.GetLength(1);
            int[,] resOut = IntArr(X, Y);
            for (int i = 0; i <= X - 1; i++)
            {
                for (int j = 0; j <= Y - 1; j++)
                    resOut[i, j] = a[i, j] - b;
            }

            return resOut;
        }

        /// <summary>
        /// Double vector minus a scalar, into a new array of the same length.
        /// </summary>
        public static double[] sub(double[] a, double b)
        {
            int lengthA = a.Length;
            double[] resOut = fltarr(lengthA);
            for (int i = 0; i <= lengthA - 1; i++)
                resOut[i] = a[i] - b;
            return resOut;
        }

        /// <summary>
        /// Double matrix minus a scalar, cell by cell into a new matrix.
        /// </summary>
        public static double[,] sub(double[,] a, double b)
        {
            int X = a.GetLength(0);
            int Y = a.GetLength(1);
            double[,] resOut = fltarr(X, Y);
            for (int i = 0; i <= X - 1; i++)
            {
                for (int j = 0; j <= Y - 1; j++)
                    resOut[i, j] = a[i, j] - b;
            }

            return resOut;
        }

        /// <summary>
        /// Copies the inclusive block image[fromX..toX, fromY..toY] into a new matrix whose [0,0]
        /// is image[fromX,fromY]; fromX=1, toX=3 gives 3 rows. The outer loop runs over the second
        /// dimension, but each cell is written once, so the loop order does not change the result.
        /// </summary>
        public static int[,] SubArray(int[,] image, int fromX, int toX, int fromY, int toY)
        {
            int NewXrange = toX - fromX + 1;
            int NewYrange = toY - fromY + 1;
            int[,] subArray = IntArr(NewXrange, NewYrange);
            for (int i = 0; i <= NewYrange - 1; i++)
            {
                for (int j = 0; j <= NewXrange - 1; j++)
                    subArray[j, i] = image[j + fromX, i + fromY];
            }

            return subArray;
        }

        /// <summary>
        /// Double form of SubArray with the same inclusive bounds; it yields the same values as
        /// SubMat for doubles.
        /// </summary>
        public static double[,] SubArray(double[,] image, int fromX, int toX, int fromY, int toY)
        {
            int NewXrange = toX - fromX + 1;
            int NewYrange = toY - fromY + 1;
            double[,] subArray = fltarr(NewXrange, NewYrange);
            for (int i = 0; i <= NewYrange - 1; i++)
            {
                for (int j = 0; j <= NewXrange - 1; j++)
                    subArray[j, i] = image[j + fromX, i + fromY];
            }

            return subArray;
        }
        /// <summary>
        /// Acesses sub-portion of array, override of SubMat(int) for double types
        /// </summary>
        /// <param name="mat">Input array</param>
        /// <param name="x1">Start Index for dimension 1</param>
        /// <param name="x2">End Index for dimension 1</param>
        /// <param name="y1">Start Index for dimension 2</param>
        /// <param name="y2">End Index for dimension 2</param>
        /// <returns></returns>
        public static double[,] SubMat(double[,] mat, int x1, int x2, int y1, int y2)
        {
            //creates new matrix that is a sub-matrix of the input matrix
            //x2, and y2 are inclusive

            double[,] resOut = new double[x2 - x1 + 1, y2 - y1 + 1];
            // The loops are bounded by the result's size, so reads cover mat[x1..x2, y1..y2];
            // x1=2, x2=5 gives 4 rows. An index past mat's bounds throws IndexOutOfRangeException.
            for (int x = 0; x < resOut.GetLength(0); x++)
            {
                for (int y = 0; y < resOut.GetLength(1); y++)
                    resOut[x, y] = mat[x + x1, y + y1];
            }

            return resOut;
        }

        /// <summary>
        /// Acesses sub-portion of array, override of SubMat(double) for int types
        /// </summary>
        /// <param name="mat">Input array</param>
        /// <param name="x1">Start Index for dimension 1</param>
        /// <param name="x2">End Index for dimension 1</param>
        /// <param name="y1">Start Index for dimension 2</param>
        /// <param name="y2">End Index for dimension 2</param>
        /// <returns></returns>
        public static int[,] SubMat(int[,] mat, int x1, int x2, int y1, int y2)
        {
            // Same inclusive bounds as the double SubMat; x2=x1 and y2=y1 give a 1x1 copy of that
            // cell.
            int[,] resOut = new int[x2 - x1 + 1, y2 - y1 + 1];
            for (int x = 0; x < resOut.GetLength(0); x++)
            {
                for (int y = 0; y < resOut.GetLength(1); y++)
                    resOut[x, y] = mat[x + x1, y + y1];
            }

            return resOut;
        }

        /// <summary>
        /// Maps true to 1 and false to 0.
        /// </summary>
        public static int ToInteger(bool boolval)
        {
            if (boolval)
            {
                return 1;
            }
            else
            {
                return 0;
            }
        }
        /// <summary>
        /// Returns the sum of squares of elements
        /// </summary>
        /// <param name="Values"></param>
        /// <returns></returns>
        public static double TotalSqrd(double[] Values)
        {
            double ret = 0;
            foreach (double d in Values)
                ret += Math.Pow(d, 2d);
            return ret;
        }
        /// <summary>
        /// Each square is computed in double but added into a float, so the total keeps only float
        /// precision before it is widened to double on return.
        /// </summary>
        public static double TotalSqrd(float[] Values)
        {
            float ret = 0;
            foreach (float d in Values)
                ret += (float)Math.Pow(d, 2d);
            return ret;
        }
        /// <summary>
        /// Returns the sum of elements
        /// </summary>
        /// <param name="Values"></param>
        /// <returns></returns>
        public static double Total(double[] Values)
        {
            double ret = 0;
            foreach (double d in Values)
                ret += d;
            return ret;
        }
        /// <summary>
        /// Sums in float and returns float, so long arrays can lose low-order precision.
        /// </summary>
        public static float Total(float[] Values)
        {
            float ret = 0;
            foreach (float d in Values)
                ret += d;
            return ret;
        }
        /// <summary>
        /// The integer sum wraps silently on overflow unless the build enables overflow checking;
        /// an empty array totals 0.
        /// </summary>
        public static int Total(int[] Values)
        {
            int ret = 0;
            foreach (int d in Values)
                ret += d;
            return ret;
        }
        /// <summary>
        /// Returns the double total of this matrix
        /// </summary>
        /// <param name="mat"></param>
        /// <returns></returns>
        public static double Total(double[,] mat)
        {
            double total = 0;

            double valueTemp;
            // foreach over a multidimensional array visits every cell, so the sum covers the whole
            // matrix whatever its shape; an empty matrix totals 0.
            foreach (double valueLoopTemp in mat)
            {
                valueTemp = valueLoopTemp;
                total += valueTemp;
            }

            return total;
        }

        /// <summary>
        /// Custom Total function that returns the sum of a 2d array over a specified direction
        /// </summary>
        /// <param name="mat"></param>
        /// <returns></returns>
        public static double[] Total(double[,] mat, int dimension)
        {
            // Dimension 1 sums over the first index, giving Ny sums; dimension 2 sums over the
            // second, giving Nx sums. For [[1,2,3],[4,5,6]] (Nx=2, Ny=3), dimension 1 gives
            // [5,7,9] and dimension 2 gives [6,15]. Any other dimension value leaves resOut null.
            double[] resOut = null;
            int Nx = mat.GetLength(0);
            int Ny = mat.GetLength(1);
            if (dimension == 1)
            {
                resOut = new double[Ny];
                for (int i = 0; i <= Ny - 1; i++)
                {
                    for (int j = 0; j <= Nx - 1; j++)
                        resOut[i] += mat[j, i];
                }
            }
            else if (dimension == 2)
            {
                resOut = new double[Nx];
                for (int i = 0; i <= Nx - 1; i++)
                {
                    for (int j = 0; j <= Ny - 1; j++)
                        resOut[i] += mat[i, j];
                }
            }

            return resOut;
        }

        /// <summary>
        /// Custom Total function that returns the sum of a 2d array over a specified direction
        /// </summary>
        /// <param name="mat"></param>
        /// <returns></returns>
        public static int[] Total(int[,] mat, int dimension)
        {
            // Integer version with the same dimension numbering; sums can wrap on overflow, and
            // other dimension values return null.
            int[] resOut = null;
            int Nx = mat.GetLength(0);
            int Ny = mat.GetLength(1);
            if (dimension == 1)
            {
                resOut = new int[Ny];
                for (int i = 0; i <= Ny - 1; i++)
                {
                    for (int j = 0; j <= Nx - 1; j++)
                        resOut[i] += mat[j, i];
                }
            }
            else if (dimension == 2)
            {
                resOut = new int[Nx];
                for (int i = 0; i <= Nx - 1; i++)
                {
                    for (int j = 0; j <= Ny - 1; j++)
                        resOut[i] += mat[i, j];
                }
            }

            return resOut;
        }

        /// <summary>
        /// Swaps the two indices, so an nRow x nCol input becomes nCol x nRow with result[x,y] =
        /// mat[y,x]; a 2x3 matrix becomes 3x2.
        /// </summary>
        public static int[,] Transpose(int[,] mat)
        {
            int nRow = mat.GetLength(0);
            int nCol = mat.GetLength(1);
            var transposeRes = new int[nCol, nRow];
            for (int x = 0; x < nCol; x++)
            {
                for (int y = 0; y < nRow; y++)
                    transposeRes[x, y] = mat[y, x];
            }

            return transposeRes;
        }

        /// <summary>
        /// Double version of Transpose with the same index swap.
        /// </summary>
        public static double[,] Transpose(double[,] mat)
        {
            int nRow = mat.GetLength(0);
            int nCol = mat.GetLength(1);
            var transposeRes = new double[nCol, nRow];
            for (int x = 0; x < nCol; x++)
            {
                for (int y = 0; y < nRow; y++)
                    transposeRes[x, y] = mat[y, x];
            }

            return transposeRes;
        }

        /// <summary>
        /// Multiply two arrays element by element 
        /// </summary>
        /// <param name="v1"></param>
        /// <param name="v2"></param>
        /// <returns></returns>
        public static double[] VProd(double[] v1, double[] v2)
        {
            // The result length comes from v1: a shorter v2 throws IndexOutOfRangeException, and
            // extra elements of a longer v2 are ignored. Unlike mult, there is no null result on a
            // mismatch.
            double[] resOut = new double[v1.Length];
            for (int i = 0; i <= v1.Length - 1; i++)
                resOut[i] = v1[i] * v2[i];
            return resOut;
        }

        /// <summary>
        /// Multiply three arrays element by element 
        /// </summary>
        /// <param name="v1"></param>
        /// <param name="v2"></param>
        /// <param name="v3"></param>
        /// <returns></returns>
        public static double[] VProd(double[] v1, double[] v2, double[] v3)
        {
            // Same sizing rule with three inputs: v1 sets the length, and v2 and v3 must each be
            // at least that long.
            double[] resOut = new double[v1.Length];
            for (int i = 0; i <= v1.Length - 1; i++)
                resOut[i] = v1[i] * v2[i] * v3[i];
            return resOut;
        }

        /// <summary>
        /// Returns, boxed as object, an int[] of the row-major linear indices of the nonzero
        /// elements in an int or double array of any rank. For example, the 2x2 int array
        /// [[0,5],[7,0]] gives [1,2]. Other element types throw.
        /// </summary>
        public static object WHERE(System.Array a)
        {
            Type aType = a.GetType().GetElementType();
            // The ArrayList collects boxed ints, and ToArray(typeof(int)) turns them into an int[]
            // at the end, which is empty when nothing matches.
            var myWhere = new ArrayList();
            int[] cubeposition = new int[a.Rank];
            int[] cum_length = getcumulativelengths(a);
            if (aType == typeof(int))
            {
                for (int ix = 0; ix < a.Length; ix++)
                {
                    // Same stride arithmetic as in Copy; only ix is recorded, not the
                    // per-dimension position.
                    for (int r = a.Rank - 1; r >= 0; r--)
                        cubeposition[r] = ix / cum_length[r] % a.GetLength(r);
                    if ((int)a.GetValue(cubeposition) != 0)
                        myWhere.Add(ix);
                }
            }
            else if (aType == typeof(double))
            {
                for (int ix = 0; ix < a.Length; ix++)
                {
                    for (int r = a.Rank - 1; r >= 0; r--)
                        cubeposition[r] = ix / cum_length[r] % a.GetLength(r);
                    // Only exact zero, including -0.0 because it compares equal, is excluded; NaN
                    // counts as nonzero.
                    if ((double)a.GetValue(cubeposition) != 0)
                        myWhere.Add(ix);
                }
            }
            else
            {
                throw new Exception("Array type not implemented in WHERE");
            }

            return myWhere.ToArray(typeof(int));
        }

        /// <summary>
        /// Returns the linear indices whose elements satisfy "element compare variable", where
        /// compare is one of =, &gt;, &lt;, &gt;=, &lt;=. foreach walks a multidimensional array in
        /// row-major order, so count matches the indices produced by the one-argument WHERE. Any
        /// other compare string matches nothing and yields an empty array, not an error.
        /// </summary>
        public static int[] WHERE(System.Array a, string compare, object variable)
        {

            var myWhere = new ArrayList();
            int count = 0;
            Type aType = a.GetType().GetElementType();
            // The boxed type must match exactly: passing the int 5 for a double array throws
            // instead of converting, and a null variable throws NullReferenceException.
            if (aType != variable.GetType())
                throw new Exception("WHERE, Type of variable must match Array elements");

            if (aType == typeof(int))
            {
                // The operator is tested once and a separate loop runs for it; count advances for
                // every element, matched or not, so it stays equal to the element's linear index.
                int valu = (int)variable;
                if (compare == "=")
                {
                    foreach (int value in a)
                    {
                        if (value == valu)
                        {
                            myWhere.Add(count);
                        }

                        count += 1;
                    }
                }
                else if (compare == ">")
                {
                    foreach (int value in a)
                    {
                        if (value > valu)
                        {
                            myWhere.Add(count);
                        }

                        count += 1;
                    }
                }
                else if (compare == "<")
                {
                    foreach (int value in a)
                    {
                        if (value < valu)
                        {
                            myWhere.Add(count);
                        }

                        count += 1;
                    }
                }
                else if (compare == ">=")
                {
                    foreach (int value in a)
                    {
                        if (value >= valu)
                        {
                            myWhere.Add(count);
                        }

                        count += 1;
                    }
                }
                else if (compare == "<=")
                {
                    foreach (int value in a)
                    {
                        if (value <= valu)
                        {
                            myWhere.Add(count);
                        }

                        count += 1;
                    }
                }
            }
            else if (aType == typeof(double))
            {
                double valu = (double)variable;
                if (compare == "=")
                {
                    foreach (double value in a)
                    {
                        // Equality on doubles is exact, so values that differ only by rounding are
                        // not matched, and NaN never satisfies any of the operators.
                        if (value == valu)
                        {
                            myWhere.Add(count);
                        }

                        count += 1;
                    }
                }
                else if (compare == ">")
                {
                    foreach (double value in a)
                    {
                        if (value > valu)
                        {
                            myWhere.Add(count);
                        }

                        count += 1;
                    }
                }
                else if (compare == "<")
                {
                    foreach (double value in a)
                    {
                        if (value < valu)
                        {
                            myWhere.Add(count);
                        }

                        count += 1;
                    }
                }
                else if (compare == ">=")
                {
                    foreach (double value in a)
                    {
                        if (value >= valu)
                        {
                            myWhere.Add(count);
                        }

                        count += 1;
                    }
                }
                else if (compare == "<=")
                {
                    foreach (double value in a)
                    {
                        if (value <= valu)
                        {
                            myWhere.Add(count);
                        }

                        count += 1;
                    }
                }
            }
            else
            {
                throw new Exception("Array type not implemented in WHERE");
            }

            return (int[])myWhere.ToArray(typeof(int));
        }

        /// <summary>
        /// Returns the row-major stride of each dimension, the product of the lengths of all later
        /// dimensions. For lengths 2x3x4 it gives [12,4,1]; dividing a linear index by ret[r] and
        /// taking the remainder by GetLength(r) recovers that dimension's index. A zero-length
        /// dimension makes Length 0, so the callers' loops never run.
        /// </summary>
        private static int[] getcumulativelengths(System.Array a)
        {
            int[] ret = new int[a.Rank];
            for (int r = 0; r < a.Rank; r++)
            {
                int clength = 1;
                for (int rr = r + 1; rr < a.Rank; rr++)
                    clength *= a.GetLength(rr);
                ret[r] = clength;
            }
            return ret;
        }
    }
}
