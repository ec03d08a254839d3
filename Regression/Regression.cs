/*
 * Least-squares fitting of straight lines and parabolas to x/y point pairs, with results returned
 * through ref parameters. The two collection overloads of LinearRegression split their input into
 * x and y arrays and pass them to the array overload, which computes the intercept and slope.
 * ParabelRegression builds the 3×3 normal equations, solves them by Cramer's rule through
 * Determinant3, and also returns the parabola's vertex.
 */
using System;
using System.Collections;
using Microsoft.VisualBasic.CompilerServices;

namespace Regression
{
    public class Regression
    {
        public Regression()
        {
        }
        /// <summary>
        /// Each element must be indexable with 0 and 1, giving x and y. Both are read late-bound
        /// and converted to double. With fewer than two points, b and c are left as the caller
        /// passed them.
        /// </summary>
        public static void LinearRegression(ArrayList points, ref double b, ref double c)
        {
            int count = points.Count;
            if (count >= 2)
            {
                double[] x = new double[count];
                double[] y = new double[count];
                for (int i = 0; i < count; i++)
                {
                    object point = points[i];
                    x[i] = Conversions.ToDouble(NewLateBinding.LateIndexGet(point, new object[] { 0 }, null));
                    y[i] = Conversions.ToDouble(NewLateBinding.LateIndexGet(point, new object[] { 1 }, null));
                }
                LinearRegression(x, y, ref b, ref c);
            }
        }
        /// <summary>
        /// Column 0 holds x and column 1 holds y for each row.
        /// </summary>
        public static void LinearRegression(double[,] points, ref double b, ref double c)
        {
            int length = points.GetLength(0);
            if (length >= 2)
            {
                double[] x = new double[length];
                double[] y = new double[length];
                for (int i = 0; i < length; i++)
                {
                    x[i] = points[i, 0];
                    y[i] = points[i, 1];
                }
                LinearRegression(x, y, ref b, ref c);
            }
        }
        /// <summary>
        /// Fits y = b + c·x, with c = Σ(x−x̄)(y−ȳ) / Σ(x−x̄)². For (0,1),(1,3),(2,5): x̄=1, ȳ=3,
        /// sums 4 and 2, so c=2 and b=1. Only the first x.Length entries of y are read.
        /// </summary>
        public static void LinearRegression(double[] x, double[] y, ref double b, ref double c)
        {
            int n = x.Length;
            if (n >= 2)
            {
                double meanX = 0.0;
                double meanY = 0.0;
                int i;
                for (i = 0; i < n; i++)
                {
                    meanX += x[i];
                    meanY += y[i];
                }
                meanX /= n;
                meanY /= n;
                double sumXY = 0.0;
                double sumXX = 0.0;
                for (i = 0; i < n; i++)
                {
                    sumXY += (x[i] - meanX) * (y[i] - meanY);
                    sumXX += Math.Pow(x[i] - meanX, 2.0);
                }
                // When all x values are (nearly) equal, the slope is undefined, so b and c keep
                // their incoming values.
                if (!(sumXX < 1E-16))
                {
                    c = sumXY / sumXX;
                    b = meanY - c * meanX;
                }
            }
        }

        /// <summary>
        /// Fits y = a·x² + b·x + c and returns the vertex (xs, ys). There is no guard, so fewer
        /// than three distinct x values make det zero and yield infinite or NaN results instead of
        /// an exception.
        /// </summary>
        public static void ParabelRegression(double[,] table1, ref double a, ref double b, ref double c, ref double xs, ref double ys)
        {
            int length = table1.GetLength(0);
            double sumX = 0.0;
            double sumY = 0.0;
            double sumXY = 0.0;
            double sumXX = 0.0;
            double sumXXX = 0.0;
            double sumXXXX = 0.0;
            double sumXXY = 0.0;
            int i;
            for (i = 0; i < length; i++)
            {
                double x = table1[i, 0];
                double y = table1[i, 1];
                sumX += x;
                sumY += y;
                sumXY += x * y;
                sumXX += x * x;
                sumXXY += x * x * y;
                sumXXX += x * x * x;
                sumXXXX += x * x * x * x;
            }
            // Coefficient matrix of the normal equations for the unknowns (c, b, a). Because it is
            // symmetric, replacing a row with the right-hand side has the same determinant as
            // replacing the matching column, as Cramer's rule requires.
            double[,] matrix = new double[,]
            {
                {
                    length,
                    sumX,
                    sumXX
                },
                {
                    sumX,
                    sumXX,
                    sumXXX
                },

                {
                    sumXX,
                    sumXXX,
                    sumXXXX
                }
            };
            double det = Determinant3(matrix);
            // Row 0 replaced by (Σy, Σxy, Σx²y) solves for the constant term c.
            matrix[0, 0] = sumY;
            matrix[0, 1] = sumXY;
            matrix[0, 2] = sumXXY;
            matrix[1, 0] = sumX;
            matrix[1, 1] = sumXX;
            matrix[1, 2] = sumXXX;
            matrix[2, 0] = sumXX;
            matrix[2, 1] = sumXXX;
            matrix[2, 2] = sumXXXX;
            double detC = Determinant3(matrix);
            matrix[0, 0] = length;
            matrix[0, 1] = sumX;
            matrix[0, 2] = sumXX;

            // Row 1 replaced solves for the linear coefficient b.
            matrix[1, 0] = sumY;
            matrix[1, 1] = sumXY;
            matrix[1, 2] = sumXXY;
            matrix[2, 0] = sumXX;
            matrix[2, 1] = sumXXX;
            matrix[2, 2] = sumXXXX;
            double detB = Determinant3(matrix);
            matrix[0, 0] = length;
            matrix[0, 1] = sumX;
            matrix[0, 2] = sumXX;
            matrix[1, 0] = sumX;
            matrix[1, 1] = sumXX;
            matrix[1, 2] = sumXXX;
            // Row 2 replaced solves for the quadratic coefficient a.
            matrix[2, 0] = sumY;
            matrix[2, 1] = sumXY;
            matrix[2, 2] = sumXXY;
            double detA = Determinant3(matrix);
            a = detA / det;
            b = detB / det;
            c = detC / det;
            // Vertex: ys = c − b²/(4a) and xs = −b/(2a). An a of zero (a straight line) gives
            // infinite or NaN values.
            ys = (4.0 * a * c - Math.Pow(b, 2.0)) / (4.0 * a);
            xs = -b / (2.0 * a);

        }

        /// <summary>
        /// Rule of Sarrus: three diagonal products minus three anti-diagonal products. The identity
        /// matrix gives 1.
        /// </summary>
        public static double Determinant3(double[,] mat)
        {
            return mat[0, 0] * mat[1, 1] * mat[2, 2] + mat[0, 1] * mat[1, 2] * mat[2, 0] + mat[0, 2] * mat[1, 0] * mat[2, 1] - mat[2, 0] * mat[1, 1] * mat[0, 2] - mat[2, 1] * mat[1, 2] * mat[0, 0] - mat[2, 2] * mat[1, 0] * mat[0, 1];
        }
    }
}
